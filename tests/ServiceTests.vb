Imports System.IO
Imports System.Reflection
Imports Xunit

''' <summary>
''' Drives Service1's timer handlers as the timers would, on files under MyDoc() (a fresh HOME).
''' Each handler that starts a timer has it stopped at once, so nothing ticks in the background.
''' </summary>
Public Class ServiceTests

    Private ReadOnly Svc As New Service1
    Private ReadOnly Dir As String = Path.Combine(MyDoc(), "WebCheck")
    Private ReadOnly LogPath As String = Path.Combine(Dir, "Temp", "log_" & DateTime.Now.Year & ".txt")

    Public Sub New()
        ' Deleting the whole WebCheck folder clears settings, register files and logs left by an
        ' earlier test. PRRO is recreated because Prro reads register files from it.
        If Directory.Exists(Dir) Then Directory.Delete(Dir, True)
        Directory.CreateDirectory(Path.Combine(Dir, "PRRO"))
        ' W1 is a module field shared by all tests, so a register taken earlier would still be
        ' held. Finalization ignores its argument and clears Reg and StatusFN.
        W1.Finalization("")
    End Sub

    Private Sub Tick(ByVal Handler As String)
        ' The handlers are non-public instance methods taking a sender and EventArgs, so
        ' reflection calls them with a Nothing sender.
        Svc.GetType().GetMethod(Handler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Svc, New Object() {Nothing, EventArgs.Empty})
        ' Timer0 to Timer3 are stopped after every call, whether or not the handler started them,
        ' so no tick runs during the asserts.
        For i As Integer = 0 To 3
            CType(Svc.GetType().GetProperty("Timer" & i, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Svc), Timers.Timer).Stop()
        Next
    End Sub

    Private Shared Function Register(ByVal Fn As String, ByVal Extra As String) As String
        ' Extra comes before the defaults, and IniFile keeps the first value of a repeated key, so
        ' Extra overrides them. For example, "On=0" wins over the later On=1. The TIN is "1" plus
        ' the FN, matching the register file Load writes.
        Return "[" & Fn & "]" & vbLf & Extra & vbLf & "On=1" & vbLf & "TIN=1" & Fn & vbLf & "Path=" & Path.GetTempPath() & vbLf &
               "OfflineMin=10" & vbLf & "OfflineMax=50" & vbLf & "shiftclosetime=9999" & vbLf
    End Function

    ''' <summary>
    ''' Writes the settings and each register's file, then loads the queues as Timer0 does.
    ''' </summary>
    Private Sub Load(ByVal Switch As String, ParamArray Registers() As String)
        Dim Text As String = "[Global]" & vbLf & "WebCheckPRROManagementService=" & Switch & vbLf
        For Each r As String In Registers
            Text &= r
            ' The FN is the text between "[" and the first "]", so "[11]..." gives "11".
            Dim Fn As String = r.Substring(1, r.IndexOf("]") - 1)
            ' Each register starts with an open shift, Z 0, online, and 3 reserve numbers, which
            ' is below OfflineMin 10.
            File.WriteAllText(Path.Combine(Dir, "PRRO", Fn), "TIN=1" & Fn & vbLf & "Shift=1" & vbLf & "Z=0" & vbLf & "OffLine=0" & vbLf & "Reserve=3" & vbLf)
        Next
        File.WriteAllText(Path.Combine(Dir, "Settings.ini"), Text)
        Tick("Timer0_Tick")
    End Sub

    Private Function State(ByVal Fn As String) As String
        Return File.ReadAllText(Path.Combine(Dir, "PRRO", Fn))
    End Function

    Private Function LogLines() As String()
        ' No file means nothing was logged, so an empty array is returned.
        If Not File.Exists(LogPath) Then Return New String() {}
        Return File.ReadAllLines(LogPath)
    End Function

    <Fact>
    Public Sub Timer0LoadsEachEnabledRegisterIntoItsQueue()
        Load("1", Register("11", "Pull=1"), Register("22", "Pull=2"), Register("33", "Pull=3"),
             Register("44", "Pull=1" & vbLf & "On=0"), Register("del", "Pull=1"), Register("55", "Pull=12"), Register("66", "Pull=5"))

        ' 55, whose Pull is 12, is expected in queue 1 after 11. Counter 2 shows that 44 (On=0)
        ' and the del section were left out.
        Assert.Equal({"11", "55"}, {Pull(1)(1), Pull(1)(2)})
        Assert.Equal(2, Pull(1).Counter)
        Assert.Equal("22", Pull(2)(1))
        Assert.Equal("33", Pull(3)(1))
        Assert.Equal("66", Pull(5)(1))
        Dim r As rFN = Pull(1).PathFn("55")
        Assert.Equal({"155", Path.GetTempPath(), "10", "50"}, {r.TIN, r.PathBase, r.MinNumber, r.MaxNumber})
        ' The padded FN is looked up with the same padding it was added with.
        Pull(1).AddFn(" 77 ", "177", "", "", "")
        Assert.Equal("177", Pull(1).PathFn(" 77 ").TIN)
    End Sub

    <Fact>
    Public Sub ShiftIsClosedOnceADayAfterItsTime()
        ' A log two years old is expected to be deleted by the ticks.
        Dim OldLog As String = Path.Combine(Dir, "Temp", "log_" & (DateTime.Now.Year - 2) & ".txt")
        Directory.CreateDirectory(Path.GetDirectoryName(OldLog))
        File.WriteAllText(OldLog, "")
        ' shiftclosetime=-1 overrides 9999.
        Load("0", Register("11", "shiftclosetime=-1" & vbLf & "shiftCashInOut=1"))

        Tick("Timer1_Tick")
        ' Two ticks but one log line: the shift is closed only once.
        Tick("Timer1_Tick")

        Assert.Single(LogLines())
        ' Z goes from 0 to 1, and shiftCashInOut=1 adds the cash-out text.
        Assert.Contains("Автоматичне закриття зміни" & vbTab & "<Status FN='11' Code='0' Text='Z-report done, shift closed, cash taken out' Z='1'/>", LogLines()(0))
        Assert.Contains("Shift=0", State("11"))
        Assert.Contains("Z=1", State("11"))
        Assert.False(File.Exists(OldLog))
    End Sub

    <Fact>
    Public Sub SettingsRulesAndDefaults()
        Load("0", Register("11", "shiftclosetime=22:00"), "[del]" & vbLf & "Pull=1" & vbLf)

        Tick("Timer1_Tick")

        Assert.Empty(LogLines())
        Assert.Contains("Shift=1", State("11"))
        Assert.Equal({"", "d", "22:00"}, {f.StringGetFn("11", "Absent"), f.GetString("Global", "Absent", "d"), f.StringGetFn("11", "shiftclosetime")})
        ' "22:00" fails Integer.TryParse and gives 0. NameFn(2) is del because [Global] is not
        ' counted.
        Assert.Equal({"0", "del"}, {f.IntegerGetFn("11", "shiftclosetime").ToString, f.NameFn(2)})
        ' IndexMaxFn counts 11 and del. A missing section gives 0.
        Assert.Equal({2, 0}, {f.IndexMaxFn, f.IntegerGetFn("77", "Pull")})
    End Sub

    <Fact>
    Public Sub OfflineCheckReservesNumbersAndFinalizesOnTheNextTick()
        Load("1", Register("11", "Pull=1"))

        Tick("Timer1_Tick")
        ' Reserve 3 is below OfflineMin 10, so it is topped up to OfflineMax 50.
        Assert.Contains("Reserve=50", State("11"))
        Assert.Equal("11", W1.StatusFN)

        ' The register stays taken until the next tick releases it.
        Tick("Timer1_Tick")
        Assert.Equal("", W1.StatusFN)
    End Sub

    <Fact>
    Public Sub OfflineCheckReservesNothingWhenSwitchedOffOrTheRegisterDoesNotMatch()
        Load("0", Register("11", "Pull=1"))
        Tick("Timer1_Tick")
        Assert.Contains("Reserve=3", State("11"))

        ' 22 points at a missing folder, and 33's TIN=0 overrides TIN=133. 44's file is then
        ' rewritten as offline.
        Load("1", Register("22", "Path=/no/such/folder"), Register("33", "TIN=0"), Register("44", ""))
        File.WriteAllText(Path.Combine(Dir, "PRRO", "44"), "TIN=144" & vbLf & "Shift=1" & vbLf & "OffLine=1" & vbLf & "Reserve=3")
        For i As Integer = 1 To 3
            Tick("Timer1_Tick")
            Assert.Equal("", W1.StatusFN)
        Next
        Assert.All({"22", "33", "44"}, Sub(Fn) Assert.Contains("Reserve=3", State(Fn)))
    End Sub

End Class
