''' <summary>
''' Keeps a growable list of FN entries for one pool, each with its TIN, path, offline number range
''' and two day stamps, and returns lookups as rFN values. Entries live in columns 1 to SpC of a
''' 7-row string array, so ReDim Preserve can grow the last dimension. A shared cursor nT drives
''' round-robin selection.
''' </summary>
Structure rFN

    Friend TIN As String
    Friend PathBase As String
    Friend MinNumber As String
    Friend MaxNumber As String

End Structure

Class Spisok

    ''' <summary>
    ''' Count of entries; column 0 of Sp is never filled.
    ''' </summary>
    Private SpC As Int32 = 0
    ''' <summary>
    ''' Rows: 0 FN, 1 TIN, 2 day of last DayFn call, 3 path, 4 min number, 5 max number, 6 day of
    ''' last automatic close.
    ''' </summary>
    Private Sp(6, SpC) As String
    ''' <summary>
    ''' Cursor shared by NextFn and the Fn and Path properties: reading Fn(2) makes the next NextFn
    ''' return entry 3.
    ''' </summary>
    Private nT As Integer = 0

    Friend ReadOnly Property Counter As Integer
        Get
            Return SpC
        End Get

    End Property

    Default Friend ReadOnly Property Fn(ByVal i As Integer) As String
        Get
            If i < 1 Or i > SpC Then Return ""
            nT = i
            Return Sp(0, i)
        End Get

    End Property
    Friend ReadOnly Property Path(ByVal i As Integer) As String
        Get
            If i < 1 Or i > SpC Then Return ""
            nT = i
            Return Sp(3, i)
        End Get

    End Property

    Friend Function NextFn() As String

        If SpC < 1 Then
            nT = 0
            Return ""
        End If

        If SpC = 1 Then
            nT = 1
            Return Sp(0, 1)
        End If

        ' Example with SpC = 3: nT 3 becomes 4, which wraps to 1.
        nT += 1
        If nT > SpC Then nT = 1

        Return Sp(0, nT)
    End Function

    Friend Function DayFn(ByVal FN As String) As String
        If SpC < 1 Then
            Return ""
        End If

        FN = FN.Trim

        For n As Integer = 1 To SpC
            If Sp(0, n) = FN Then
                DayFn = Sp(2, n)
                ' The previous stamp is returned and today recorded, so a caller's comparison with
                ' today differs only once per day.
                Sp(2, n) = DateTime.Now.Day.ToString
                Return DayFn
            End If

        Next

        Return ""
    End Function

    Friend Function ShiftDayFn(ByVal FN As String, Optional ByVal RemDay As Boolean = False) As String
        If SpC < 1 Then
            Return ""
        End If

        FN = FN.Trim

        For n As Integer = 1 To SpC
            If Sp(0, n) = FN Then
                ShiftDayFn = Sp(6, n)
                ' The stamp changes only when RemDay is True, so plain calls just read it.
                If RemDay Then Sp(6, n) = DateTime.Now.Day.ToString
                Return ShiftDayFn
            End If

        Next

        Return ""
    End Function

    Friend Function PathFn(ByVal FN As String) As rFN
        Dim Rez As rFN
        Rez.PathBase = ""
        Rez.MinNumber = ""
        Rez.MaxNumber = ""
        Rez.TIN = ""

        If SpC < 1 Then
            Return Rez
        End If

        FN = FN.Trim

        For n As Integer = 1 To SpC
            If Sp(0, n) = FN Then
                Rez.PathBase = Sp(3, n).Trim
                Rez.MinNumber = Sp(4, n).Trim
                Rez.MaxNumber = Sp(5, n).Trim
                Rez.TIN = Sp(1, n).Trim
                Return Rez
            End If

        Next

        Return Rez
    End Function

    ''' <summary>
    ''' Resets every entry's row-2 stamp to '0' so the next DayFn comparison differs.
    ''' </summary>
    Friend Function DayFnZero() As Boolean
        For n As Integer = 1 To SpC
            Sp(2, n) = "0"
        Next

        Return True
    End Function


    Friend Function AddFn(ByVal Fn As String,
                          ByVal FnTIN As String,
                          ByVal FnP As String,
                          ByVal minN As String,
                          ByVal maxN As String) As Boolean
        ' Blank names are rejected, but duplicates are not checked; lookups by name return the
        ' first match.
        If Fn.Trim = "" Then Return False
        SpC += 1
        ReDim Preserve Sp(6, SpC)
        Sp(0, SpC) = Fn.Trim
        Sp(1, SpC) = FnTIN
        Sp(2, SpC) = "0"
        Sp(3, SpC) = FnP
        Sp(4, SpC) = minN
        Sp(5, SpC) = maxN
        Sp(6, SpC) = "0"

        Return True
    End Function


End Class
