' A stand-in for the engine that runs a software cash register (PRRO) and for the tax service's
' fiscal server behind it; neither can be had here. Each register that the server knows is a
' key=value file named by its fiscal number (FN) in MyDocuments/WebCheck/PRRO: TIN, Shift (1 open,
' 0 closed), Z (the number of the last Z-report), OffLine (1 when it can't reach the server) and
' Reserve (how many reserve offline fiscal numbers it holds).

Public Class Prro

    Public ReadOnly ServerSetGet As New ServerSettings(Me)

    ''' <summary>
    ''' The FN of the register that is taken, "" when none.
    ''' </summary>
    Public Property StatusFN As String = ""

    ''' <summary>
    ''' The status of the last call: FN, result code (0 is success) and text, and after a Z-report
    ''' its number.
    ''' </summary>
    Public Property StatusBarXML As String = ""

    ''' <summary>
    ''' The taken register's file, Nothing when none is taken.
    ''' </summary>
    Friend Reg As Dictionary(Of String, String)

    Private Shared Function FilePath(ByVal Fn As String) As String
        Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "WebCheck", "PRRO", Fn.Trim)
    End Function

    Private Shared Function Read(ByVal Fn As String) As Dictionary(Of String, String)
        If Fn.Trim = "" OrElse Not IO.File.Exists(FilePath(Fn)) Then Return Nothing
        Dim Rez As New Dictionary(Of String, String)
        For Each s As String In IO.File.ReadAllLines(FilePath(Fn))
            If s.Contains("=") Then Rez(s.Substring(0, s.IndexOf("=")).Trim) = s.Substring(s.IndexOf("=") + 1).Trim
        Next
        Return Rez
    End Function

    Friend Function Value(ByVal Key As String) As String
        If Reg Is Nothing OrElse Not Reg.ContainsKey(Key) Then Return ""
        Return Reg(Key)
    End Function

    Friend Sub Save()
        IO.File.WriteAllLines(FilePath(StatusFN), Reg.Select(Function(p) p.Key & "=" & p.Value))
    End Sub

    Private Sub Status(ByVal Fn As String, ByVal Code As Integer, ByVal Text As String, Optional ByVal Z As String = "")
        StatusBarXML = "<Status FN='" & Fn & "' Code='" & Code & "' Text='" & Text & "'" & If(Z = "", "", " Z='" & Z & "'") & "/>"
    End Sub

    Private Shared Function Attribute(ByVal Xml As String, ByVal Name As String) As String
        Dim Parameters As XElement = XElement.Parse(Xml).Element("Parameters")
        If Parameters Is Nothing OrElse Parameters.Attribute(Name) Is Nothing Then Return ""
        Return Parameters.Attribute(Name).Value
    End Function

    Private Function Take(ByVal Fn As String, ByVal Found As Dictionary(Of String, String)) As Boolean
        Reg = Found
        StatusFN = Fn
        Status(Fn, 0, "Register taken")
        Return True
    End Function

    ''' <summary>
    ''' Takes the register named by the FN of the Parameters element, through the server.
    ''' </summary>
    Public Function Initialization(ByVal Xml As String) As Boolean
        Dim Fn As String = Attribute(Xml, "FN")
        Dim Found As Dictionary(Of String, String) = Read(Fn)
        If Found Is Nothing Then
            Status(Fn, 1, "Unknown register")
            Return False
        End If
        If Found.ContainsKey("OffLine") AndAlso Found("OffLine") = "1" Then
            Status(Fn, 2, "No connection with the fiscal server")
            Return False
        End If
        Return Take(Fn, Found)
    End Function

    ''' <summary>
    ''' Takes the register without the server, when path is an existing folder and tin its TIN.
    ''' </summary>
    Public Function InitializationFormal(ByVal Fn As String, ByVal Path As String, ByVal TIN As String) As Boolean
        Dim Found As Dictionary(Of String, String) = Read(Fn)
        If Found Is Nothing OrElse Not IO.Directory.Exists(Path) OrElse Not Found.ContainsKey("TIN") OrElse Found("TIN") <> TIN.Trim Then
            Status(Fn, 1, "Register not found")
            Return False
        End If
        Return Take(Fn, Found)
    End Function

    Public Sub ReportZ(ByVal Xml As String)
        If StatusFN = "" Then
            Status(Attribute(Xml, "FN"), 3, "No register taken")
        ElseIf Value("Shift") <> "1" Then
            Status(StatusFN, 4, "The shift is closed already")
        Else
            Reg("Shift") = "0"
            Reg("Z") = (Val(Value("Z")) + 1).ToString
            Save()
            Status(StatusFN, 0, "Z-report done, shift closed" & If(Attribute(Xml, "shiftCashInOut") = "1", ", cash taken out", ""), Reg("Z"))
        End If
    End Sub

    Public Sub Finalization(ByVal Xml As String)
        Reg = Nothing
        StatusFN = ""
    End Sub

End Class

Public Class ServerSettings

    Private ReadOnly Engine As Prro

    Public PullNumber As Integer
    Public TypWork As Integer

    Friend Sub New(ByVal eEngine As Prro)
        Engine = eEngine
    End Sub

    ''' <summary>
    ''' Always False: the stand-in shows no form.
    ''' </summary>
    Public ReadOnly Property FormTimerShow As Boolean

    Public ReadOnly Property OffLine As Boolean
        Get
            Return Engine.Value("OffLine") = "1"
        End Get
    End Property

    ''' <summary>
    ''' Tops the taken register up to max reserve numbers when it is online and holds fewer than min;
    ''' blank counts as 0.
    ''' </summary>
    Public Function RequestOfflineNumbers(ByVal min As String, ByVal max As String) As Boolean
        If Engine.Reg Is Nothing OrElse OffLine OrElse Val(Engine.Value("Reserve")) >= Val(min) Then Return False
        Engine.Reg("Reserve") = CInt(Val(max)).ToString
        Engine.Save()
        Return True
    End Function

End Class
