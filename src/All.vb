''' <summary>
''' Globals that Service1 reads: the queues, the engine of queues 1 to 3, the settings, the log
''' and the tick counters.
''' </summary>
Module All

    ''' <summary>
    ''' Queues 0 to 9; Timer0_Tick fills them and LoadPull files registers into 1 to 9.
    ''' </summary>
    Friend Pull(9) As Spisok

    Friend W1 As New PRROEngine.Prro
    Friend W2 As New PRROEngine.Prro
    Friend W3 As New PRROEngine.Prro

    Friend f As New IniFile
    Friend Log As New LogFile

    Friend t1 As Integer = 0
    Friend t2 As Integer = 0
    Friend t3 As Integer = 0

    Friend Function MyDoc() As String
        Return Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
    End Function

End Module
