' Runs as a Windows service that, on a one-shot start timer, loads the configured FN entries into
' numbered Spisok pools and then drives pools 1 to 3 with their own repeating timers. Each pool
' handler takes the next FN round-robin and runs ReportZ for it once per day after its configured
' close time. It then checks offline state through the matching Offline function and sets its next
' interval from the outcome. Handlers stop their timer on entry and restart it on exit, so a slow
' pass is not re-entered by further Elapsed events.
Imports System.ServiceProcess
Imports System.Globalization
Imports System.Threading
Imports System.Timers


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class Service1
    Inherits System.ServiceProcess.ServiceBase


    Private WithEvents Timer0 As New System.Timers.Timer
    Private WithEvents Timer1 As New System.Timers.Timer
    Private WithEvents Timer2 As New System.Timers.Timer
    Private WithEvents Timer3 As New System.Timers.Timer


    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Ukrainian culture is used but with '.' as decimal separator and a space as group
        ' separator, so a number formats as 1 234.5; it is set on the thread that runs OnStart.
        Dim MovaUkr As New System.Globalization.CultureInfo("uk-UA")
        MovaUkr.NumberFormat.NumberDecimalSeparator = "."
        MovaUkr.NumberFormat.NumberGroupSeparator = " "
        Thread.CurrentThread.CurrentCulture = MovaUkr
        Thread.CurrentThread.CurrentUICulture = MovaUkr

        ' Timer intervals are in milliseconds, so 60 * 60 * 10 = 36000 ms: the pools are first
        ' loaded about 36 seconds after start.
        Timer0.Interval = 60 * 60 * 10
        Timer0.Start()

    End Sub

    ''' <summary>
    ''' All ten Spisok objects (indices 0 to 9) are replaced, dropping any earlier contents.
    ''' LoadPull then fills pools 1 to 9, and a timer is started only for each of pools 1 to 3 that
    ''' received at least one FN.
    ''' </summary>
    Private Sub Timer0_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer0.Elapsed

        For i As Int32 = 0 To 9
            Pull(i) = New Spisok()
        Next

        LoadPull()
        ' Each W object gets its pool number before its timer is started.
        W1.ServerSetGet.PullNumber = 1
        If Pull(1).Counter > 0 Then
            ' In milliseconds: 20 * 1 * 60 = 1200 ms here, 30 * 60 = 1800 ms for pool 2 and 45 *
            ' 60 = 2700 ms for pool 3. These apply only to the first tick; each handler then sets
            ' its own interval.
            Timer1.Interval = 20 * 1 * 60
            Timer1.Start()
        Else
            ' An empty pool leaves its timer stopped, so its handler never runs.
            Timer1.Stop()
        End If

        W2.ServerSetGet.PullNumber = 2
        If Pull(2).Counter > 0 Then
            Timer2.Interval = 30 * 1 * 60
            Timer2.Start()
        Else
            Timer2.Stop()
        End If

        W3.ServerSetGet.PullNumber = 3
        If Pull(3).Counter > 0 Then
            Timer3.Interval = 45 * 1 * 60
            Timer3.Start()
        Else
            Timer3.Stop()
        End If
        ' Timer0 is started only in OnStart and stopped here, so the pools are loaded once per
        ' service start.
        Timer0.Stop()
    End Sub


    Protected Overrides Sub OnStop()
        ' Add code here to perform any tear-down necessary to stop your service.
    End Sub


    ''' <summary>
    ''' Processes one FN of pool 1 per tick. The next delay is 5000 ms after the offline-path
    ''' Initialization succeeded and 3000 ms after it failed. It is 1000 ms when Offline1 returned
    ''' False or when an FN named by StatusFN had to be finalized first.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Elapsed
        Dim WorkYear = DateTime.Now.Year
        ' One log file per year; deleting the file from two years back keeps the current and
        ' previous year's logs.
        Log.PathFile = MyDoc() & "\WebCheck\Temp\log_" & WorkYear.ToString & ".txt"
        Dim OldLogFile As String = MyDoc() & "\WebCheck\Temp\log_" & (DateTime.Now.Year - 2).ToString & ".txt"
        If System.IO.File.Exists(OldLogFile) Then
            System.IO.File.Delete(OldLogFile)
        End If

        ' Every path below reaches Timer1.Start. When FormTimerShow is True nothing is done and
        ' the previous interval is kept.
        Timer1.Stop()

        With W1
            Dim FnXML As String
            Dim FnS As String
            .ServerSetGet.TypWork = 2020
            If Not .ServerSetGet.FormTimerShow Then

                ' A new FN is taken only when StatusFN is empty; otherwise that FN is finalized
                ' and the tick retries after 1000 ms.
                If .StatusFN = "" Then

                    ' NextFn wraps after the last entry and returns an empty string only when the
                    ' pool is empty.
                    FnS = Pull(1).NextFn

                    If FnS <> "" Then
                        FnXML = "<InputParameters><Parameters FN='" & FnS & "' /></InputParameters>"
                        Dim Path As rFN

                        ' CloseShift returns True at most once per FN per day, after the FN's
                        ' close time. It records the day itself, so if Initialization fails below,
                        ' the close is not attempted again that day.
                        If CloseShift(FnS, 1) Then
                            .ServerSetGet.TypWork = 2019
                            If .Initialization(FnXML) Then
                                Dim RepZxml As String
                                ' shiftCashInOut='1' is added to the ReportZ parameters only when
                                ' that FN setting is exactly 1.
                                If f.IntegerGetFn(FnS, "shiftCashInOut") = 1 Then
                                    RepZxml = "<InputParameters><Parameters FN='" & FnS & "'" & " Operatorid=''" & " shiftCashInOut='1'" & "/></InputParameters>"
                                Else
                                    RepZxml = "<InputParameters><Parameters FN='" & FnS & "'" & " Operatorid=''" & "/></InputParameters>"
                                End If
                                .ReportZ(RepZxml)
                                ' The status is read right after ReportZ and before Finalization,
                                ' and that text is what gets logged.
                                Dim s As String = .StatusBarXML
                                .Finalization(FnXML)
                                Log.SaveTextToLog(FnS, "Автоматичне закриття зміни", s, "")
                            End If

                        End If

                        ' TypWork returns to 2020 whether or not ReportZ ran, before the offline
                        ' check.
                        .ServerSetGet.TypWork = 2020
                        ' Path holds empty strings if FnS is not found in pool 1.
                        Path = Pull(1).PathFn(FnS)
                        If Offline1(FnXML, FnS, Path.TIN, Path.PathBase, Path.MinNumber, Path.MaxNumber) Then
                            If .Initialization(FnXML) Then
                                Timer1.Interval = 5000
                            Else
                                Timer1.Interval = 3000
                            End If
                        Else
                            Timer1.Interval = 1000
                        End If
                        t1 += 1
                    End If

                Else

                    ' Finalizes the FN named by StatusFN with the same parameter shape used for a
                    ' new FN.
                    FnXML = "<InputParameters><Parameters FN='" & .StatusFN & "'/></InputParameters>"
                    .Finalization(FnXML)
                    Timer1.Interval = 1000
                End If

            End If

        End With
        Timer1.Start()

    End Sub

    ''' <summary>
    ''' Returns True, which makes the caller call Initialization, only when the global flag is '1'
    ''' and InitializationFormal succeeds. Beyond that, OffLine must be set, RequestOfflineNumbers
    ''' must return True, or this must be the FN's first successful check of the day.
    ''' </summary>
    Private Function Offline1(ByVal FnXML As String, ByVal FnS As String, ByVal eTIN As String,
                          ByVal FnP As String, ByVal minNo As String, ByVal maxNo As String) As Boolean
        ' Any value other than '1', including the '' default for a missing key, returns False,
        ' giving the caller a 1000 ms next interval.
        If f.GetString("Global", "WebCheckPRROManagementService", "") <> "1" Then
            Return False
        End If

        With W1
            .ServerSetGet.TypWork = 2025
            If .InitializationFormal(FnS, FnP, eTIN) Then
                Offline1 = .ServerSetGet.OffLine
                ' RequestOfflineNumbers is called only when OffLine is False, with the FN's
                ' OfflineMin and OfflineMax strings.
                If Not Offline1 Then Offline1 = .ServerSetGet.RequestOfflineNumbers(minNo, maxNo)
                .Finalization(FnXML)
                ' DayFn returns the stored day and stamps today, so this forces True only on the
                ' first call per day. Stored '0' against today 14 gives True; a later call on the
                ' 14th compares '14' to '14' and keeps the computed result.
                If Pull(1).DayFn(FnS) <> DateTime.Now.Day.ToString Then Offline1 = True
            Else
                Offline1 = False
            End If
            ' TypWork is restored to 2020 on both branches.
            .ServerSetGet.TypWork = 2020
        End With

    End Function

    ''' <summary>
    ''' Same sequence as Timer1_Tick, for pool 2 with W2, Offline2 and Timer2.
    ''' </summary>
    Private Sub Timer2_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer2.Elapsed

        Dim WorkYear = DateTime.Now.Year
        Log.PathFile = MyDoc() & "\WebCheck\Temp\log_" & WorkYear.ToString & ".txt"
        Dim OldLogFile As String = MyDoc() & "\WebCheck\Temp\log_" & (DateTime.Now.Year - 2).ToString & ".txt"
        If System.IO.File.Exists(OldLogFile) Then
            System.IO.File.Delete(OldLogFile)
        End If

        Timer2.Stop()

        With W2
            Dim FnXML As String
            Dim FnS As String
            .ServerSetGet.TypWork = 2020
            If Not .ServerSetGet.FormTimerShow Then

                If .StatusFN = "" Then

                    FnS = Pull(2).NextFn

                    If FnS <> "" Then
                        FnXML = "<InputParameters><Parameters FN='" & FnS & "'/></InputParameters>"

                        Dim Path As rFN


                        If CloseShift(FnS, 2) Then
                            .ServerSetGet.TypWork = 2019
                            If .Initialization(FnXML) Then
                                Dim RepZxml As String
                                If f.IntegerGetFn(FnS, "shiftCashInOut") = 1 Then
                                    RepZxml = "<InputParameters><Parameters FN='" & FnS & "'" & " Operatorid=''" & " shiftCashInOut='1'" & "/></InputParameters>"
                                Else
                                    RepZxml = "<InputParameters><Parameters FN='" & FnS & "'" & " Operatorid=''" & "/></InputParameters>"
                                End If

                                .ReportZ(RepZxml)
                                Dim s As String = .StatusBarXML
                                .Finalization(FnXML)
                                Log.SaveTextToLog(FnS, "Автоматичне закриття зміни", s, "")
                            End If

                        End If

                        .ServerSetGet.TypWork = 2020
                        Path = Pull(2).PathFn(FnS)
                        If Offline2(FnXML, FnS, Path.TIN, Path.PathBase, Path.MinNumber, Path.MaxNumber) Then
                            If .Initialization(FnXML) Then
                                Timer2.Interval = 5000
                            Else
                                Timer2.Interval = 3000
                            End If
                        Else
                            Timer2.Interval = 1000
                        End If
                        t2 += 1
                    End If

                Else

                    FnXML = "<InputParameters><Parameters FN='" & .StatusFN & "'/></InputParameters>"
                    .Finalization(FnXML)
                    Timer2.Interval = 1000
                End If

            End If

        End With
        Timer2.Start()
    End Sub


    ''' <summary>
    ''' Same checks as Offline1, for pool 2 with W2.
    ''' </summary>
    Private Function Offline2(ByVal FnXML As String, ByVal FnS As String, ByVal eTIN As String,
                      ByVal FnP As String, ByVal minNo As String, ByVal maxNo As String) As Boolean
        If f.GetString("Global", "WebCheckPRROManagementService", "") <> "1" Then
            Return False
        End If

        With W2
            .ServerSetGet.TypWork = 2025
            If .InitializationFormal(FnS, FnP, eTIN) Then
                Offline2 = .ServerSetGet.OffLine
                If Not Offline2 Then Offline2 = .ServerSetGet.RequestOfflineNumbers(minNo, maxNo)
                .Finalization(FnXML)
                If Pull(2).DayFn(FnS) <> DateTime.Now.Day.ToString Then Offline2 = True
            Else
                Offline2 = False
            End If
            .ServerSetGet.TypWork = 2020
        End With

    End Function


    ''' <summary>
    ''' Same sequence as Timer1_Tick, for pool 3 with W3, Offline3 and Timer3.
    ''' </summary>
    Private Sub Timer3_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer3.Elapsed

        Dim WorkYear = DateTime.Now.Year
        Log.PathFile = MyDoc() & "\WebCheck\Temp\log_" & WorkYear.ToString & ".txt"
        Dim OldLogFile As String = MyDoc() & "\WebCheck\Temp\log_" & (DateTime.Now.Year - 2).ToString & ".txt"
        If System.IO.File.Exists(OldLogFile) Then
            System.IO.File.Delete(OldLogFile)
        End If

        Timer3.Stop()

        With W3
            Dim FnXML As String
            Dim FnS As String
            .ServerSetGet.TypWork = 2020
            If Not .ServerSetGet.FormTimerShow Then

                If .StatusFN = "" Then

                    FnS = Pull(3).NextFn

                    If FnS <> "" Then
                        FnXML = "<InputParameters><Parameters FN='" & FnS & "'/></InputParameters>"
                        Dim Path As rFN

                        If CloseShift(FnS, 3) Then
                            .ServerSetGet.TypWork = 2019
                            If .Initialization(FnXML) Then
                                Dim RepZxml As String
                                If f.IntegerGetFn(FnS, "shiftCashInOut") = 1 Then
                                    RepZxml = "<InputParameters><Parameters FN='" & FnS & "'" & " Operatorid=''" & " shiftCashInOut='1'" & "/></InputParameters>"
                                Else
                                    RepZxml = "<InputParameters><Parameters FN='" & FnS & "'" & " Operatorid=''" & "/></InputParameters>"
                                End If
                                .ReportZ(RepZxml)
                                Dim s As String = .StatusBarXML
                                .Finalization(FnXML)
                                Log.SaveTextToLog(FnS, "Автоматичне закриття зміни", s, "")
                            End If

                        End If

                        .ServerSetGet.TypWork = 2020
                        Path = Pull(3).PathFn(FnS)
                        If Offline3(FnXML, FnS, Path.TIN, Path.PathBase, Path.MinNumber, Path.MaxNumber) Then
                            If .Initialization(FnXML) Then
                                Timer3.Interval = 5000
                            Else
                                Timer3.Interval = 3000
                            End If
                        Else
                            Timer3.Interval = 1000
                        End If
                        t3 += 1
                    End If

                Else

                    FnXML = "<InputParameters><Parameters FN='" & .StatusFN & "'/></InputParameters>"
                    .Finalization(FnXML)
                    Timer3.Interval = 1000
                End If

            End If

        End With
        Timer3.Start()
    End Sub

    ''' <summary>
    ''' Same checks as Offline1, for pool 3 with W3.
    ''' </summary>
    Private Function Offline3(ByVal FnXML As String, ByVal FnS As String, ByVal eTIN As String,
                      ByVal FnP As String, ByVal minNo As String, ByVal maxNo As String) As Boolean
        If f.GetString("Global", "WebCheckPRROManagementService", "") <> "1" Then
            Return False
        End If

        With W3
            .ServerSetGet.TypWork = 2025
            If .InitializationFormal(FnS, FnP, eTIN) Then
                Offline3 = .ServerSetGet.OffLine
                If Not Offline3 Then Offline3 = .ServerSetGet.RequestOfflineNumbers(minNo, maxNo)
                .Finalization(FnXML)
                If Pull(3).DayFn(FnS) <> DateTime.Now.Day.ToString Then Offline3 = True
            Else
                Offline3 = False
            End If
            .ServerSetGet.TypWork = 2020
        End With

    End Function


    ''' <summary>
    ''' Row 6 of the pool holds the day of the last automatic close, and shiftclosetime is compared
    ''' against minutes since midnight. Example: closetime '1380' at 23:05 gives 1385 &gt; 1380, so
    ''' the day is stamped and True returned; later calls that day see the stamp and return False.
    ''' </summary>
    Private Function CloseShift(ByVal eFn As String,
                                  ByVal ePullN As Integer) As Boolean


        ' Only the day of the month is compared, not month or year.
        If Pull(ePullN).ShiftDayFn(eFn) <> DateTime.Now.Day.ToString Then
            Dim closeTime As String = f.StringGetFn(eFn, "shiftclosetime")
            ' CInt rounds the fractional minutes to the nearest whole minute.
            Dim timeNow As Integer = CInt(DateTime.Now.TimeOfDay.TotalMinutes)

            ' A blank or non-numeric closetime never triggers a close, and AndAlso keeps CInt from
            ' running on it.
            If IsNumeric(closeTime) AndAlso timeNow > CInt(closeTime) Then
                Pull(ePullN).ShiftDayFn(eFn, True)
                CloseShift = True
            Else
                CloseShift = False
            End If
        Else
            CloseShift = False
        End If
    End Function

    ''' <summary>
    ''' Reads every configured FN slot from 1 to IndexMaxFn and adds the enabled ones to their pool;
    ''' the result is always True.
    ''' </summary>
    Private Function LoadPull() As Boolean
        Dim fn As String = ""

        With f
            For iq As Integer = 1 To .IndexMaxFn

                ' Slots named 'del' in any letter case, or blank, are skipped.
                If .NameFn(iq).Trim.ToLower = "del" Then Continue For
                If .NameFn(iq).Trim = "" Then Continue For


                fn = .NameFn(iq)
                ' Only FNs whose On setting is greater than zero are loaded.
                If .IntegerGetFn(fn, "On") > 0 Then
                    Dim pullIndex As Integer = .IntegerGetFn(fn, "Pull")
                    ' A Pull setting outside 1 to 9 puts the FN in pool 1, so this loop never
                    ' fills pool 0.
                    If pullIndex < 1 Or pullIndex > 9 Then pullIndex = 1
                    ' The name is passed untrimmed because AddFn trims it; TIN, Path and the
                    ' offline range are stored as read.
                    All.Pull(pullIndex).AddFn(fn, .StringGetFn(fn, "TIN"), .StringGetFn(fn, "Path"), .StringGetFn(fn, "OfflineMin"), .StringGetFn(fn, "OfflineMax"))


                End If
            Next
        End With

        Return True
    End Function

    'UserService overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' Run blocks until the service is stopped.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New Service1}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Service Component Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        '
        'Service1
        '
        Me.ServiceName = "Service1"

    End Sub

End Class
