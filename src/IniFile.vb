''' <summary>
''' The settings reader f: Settings.ini in MyDoc()\WebCheck, a [Global] section, then one section
''' for each register, named by its fiscal number, or del for a deleted register. The file is read
''' anew on each call, so a missing file or key gives the default.
''' </summary>
Class IniFile

    Private Class Section
        Friend Name As String
        Friend Keys As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    End Class

    Private Function Sections() As List(Of Section)
        Dim Rez As New List(Of Section)
        Dim FilePath As String = MyDoc() & "\WebCheck\Settings.ini"
        If Not System.IO.File.Exists(FilePath) Then Return Rez

        For Each s As String In System.IO.File.ReadAllLines(FilePath)
            s = s.Trim
            If s.StartsWith("[") AndAlso s.EndsWith("]") Then
                Rez.Add(New Section With {.Name = s.Substring(1, s.Length - 2).Trim})
            ElseIf Rez.Count > 0 AndAlso s.Contains("=") AndAlso Not s.StartsWith(";") Then
                Dim Key As String = s.Substring(0, s.IndexOf("=")).Trim
                If Not Rez(Rez.Count - 1).Keys.ContainsKey(Key) Then Rez(Rez.Count - 1).Keys(Key) = s.Substring(s.IndexOf("=") + 1).Trim
            End If
        Next

        Return Rez
    End Function

    ''' <summary>
    ''' Every section but [Global], in file order.
    ''' </summary>
    Private Function Registers() As List(Of Section)
        Return Sections().FindAll(Function(x) Not x.Name.Equals("Global", StringComparison.OrdinalIgnoreCase))
    End Function

    Friend Function GetString(ByVal eSection As String, ByVal eKey As String, ByVal eDefault As String) As String
        Dim Found As Section = Sections().Find(Function(x) x.Name.Equals(eSection.Trim, StringComparison.OrdinalIgnoreCase))
        If Found Is Nothing OrElse Not Found.Keys.ContainsKey(eKey) Then Return eDefault
        Return Found.Keys(eKey)
    End Function

    Friend Function StringGetFn(ByVal Fn As String, ByVal eKey As String) As String
        Return GetString(Fn, eKey, "")
    End Function

    Friend Function IntegerGetFn(ByVal Fn As String, ByVal eKey As String) As Integer
        Dim Rez As Integer
        Integer.TryParse(StringGetFn(Fn, eKey), Rez)
        Return Rez
    End Function

    Friend ReadOnly Property IndexMaxFn As Integer
        Get
            Return Registers().Count
        End Get
    End Property

    ''' <summary>
    ''' The i-th register section from 1, "" outside 1 to IndexMaxFn.
    ''' </summary>
    Friend Function NameFn(ByVal i As Integer) As String
        Dim List As List(Of Section) = Registers()
        If i < 1 Or i > List.Count Then Return ""
        Return List(i - 1).Name
    End Function

End Class
