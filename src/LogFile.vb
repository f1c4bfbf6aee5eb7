''' <summary>
''' The log writer Log: one line a call appended to PathFile, which each tick sets to the year's log.
''' </summary>
Class LogFile

    Friend PathFile As String = ""

    ''' <summary>
    ''' Queues 1 to 3 write from their own timer threads, so calls wait for each other.
    ''' </summary>
    Private ReadOnly Guard As New Object

    Friend Sub SaveTextToLog(ByVal Fn As String, ByVal Text As String, ByVal Status As String, ByVal Extra As String)
        SyncLock Guard
            System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(PathFile))
            System.IO.File.AppendAllText(PathFile, DateTime.Now.ToString("dd.MM.yyyy HH:mm:ss") & vbTab & Fn & vbTab & Text & vbTab & Status & vbTab & Extra & Environment.NewLine, System.Text.Encoding.UTF8)
        End SyncLock
    End Sub

End Class
