Imports System.Configuration.Install
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.ServiceProcess
Imports System.Text
Imports System.Threading
Imports DorreRa
Imports Xunit

Public Class SchedulerTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own run folder, with
    ''' LinkOPC running and U1 in place, and Dispose removes it afterwards.
    ''' </summary>
    Private ReadOnly run As New RunFolder()

    Public Sub Dispose() Implements IDisposable.Dispose
        run.Dispose()
    End Sub

    <Fact>
    Public Sub StartRunsAPassAtOnceThenPausesContinuesAndStopsUnderMonoService()
        run.StopLinkOPC()
        run.AddBACnetZone("Z1", 101, 4)
        ' Unlike the other tests, which drive IxlaNex in this process, this one starts the service
        ' as its own process through start.sh.
        Dim info As New ProcessStartInfo("bash", RunFolder.Quote(RunFolder.Top & "/001_DorreRa/start.sh") & " " & RunFolder.Quote(run.Path)) With {.UseShellExecute = False}
        Using service As Process = Process.Start(info)
            Try
                ' fSchedulerLastTime being filled within 10 seconds shows that the first pass ran
                ' right after start rather than after a timer period.
                RunFolder.WaitFor(Function() Not IsDBNull(run.Sql("SELECT fSchedulerLastTime FROM tbl_Status WHERE fPK = @p0", "18000000000000000000")), 10)
                Assert.Contains("Started service", run.Log())
                ' The lock file holds the service's process id, which the signals below are sent
                ' to.
                Dim pid As String = File.ReadAllText(run.Path & "/DorreRa.lock").Trim()

                ' USR1 is expected to pause the service: the request added now is due, yet after
                ' 17 seconds it is still not executed.
                RunFolder.Run("kill", "-USR1 " & pid)
                run.AddOverride("O1", "Z1", Now.AddMinutes(-1), Now.AddMinutes(30))
                Thread.Sleep(17000)
                Assert.Equal(0L, run.Field("O1", "fExecuted"))

                ' USR2 resumes, and the due request must be executed within 20 seconds.
                RunFolder.Run("kill", "-USR2 " & pid)
                RunFolder.WaitFor(Function() CLng(run.Field("O1", "fExecuted")) = 1, 20)

                ' TERM must end the process within 10 seconds and remove the lock file on the way
                ' out.
                RunFolder.Run("kill", "-TERM " & pid)
                Assert.True(service.WaitForExit(10000))
                Assert.False(File.Exists(run.Path & "/DorreRa.lock"))
            Finally
                ' Kills any process whose command line holds the run path, so a failing assertion
                ' does not leave the service running past Dispose.
                If Not service.HasExited Then RunFolder.Run("pkill", "-f " & RunFolder.Quote(run.Path))
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub PassSwitchesDueZonesOnThroughBacwpAndTheOPCServer()
        run.AddBACnetZone("ZB", 201, 4)
        ' An OPC zone, switched through the LinkOPC server that the run folder started.
        run.AddOPCZone("ZO", 202, "Activation")
        ' OB and OO are due now; OF starts in five minutes, so the pass must leave it alone.
        run.AddOverride("OB", "ZB", Now.AddMinutes(-1), Now.AddMinutes(30))
        run.AddOverride("OO", "ZO", Now.AddMinutes(-1), Now.AddMinutes(44))
        run.AddOverride("OF", "ZB", Now.AddMinutes(5), Now.AddMinutes(30))
        ' cancelled, and ends today, so it must stay off
        run.AddOverride("OCX", "ZB", Now.AddMinutes(-1), Now.Date.AddHours(23).AddMinutes(59))
        run.Sql("UPDATE tbl_Executed_Overrides SET fCancelled = 1 WHERE fPK = @p0", "OCX")

        ' One pass, run on the test thread, so its effects can be checked as soon as it returns.
        RunFolder.NewService().TimerFireEvent(Nothing)

        Assert.Equal(1L, run.Field("OB", "fExecuted"))
        Assert.Equal(1L, run.Field("OO", "fExecuted"))
        ' The OPC request also gets its execute time stamped.
        Assert.IsType(Of Date)(run.Field("OO", "fSchedulerExecuteTime"))
        Assert.Equal(0L, run.Field("OF", "fExecuted"))
        Assert.Equal(0L, run.Field("OCX", "fExecuted"))
        ' the minutes left: 45 requested, one or two gone since the start minute
        Assert.InRange(CInt(RunFolder.OPCValue("Activation.@202.AV.PV#1")), 43, 44)
        Assert.Contains("ACTIVATED Zone #201", run.Log())
        ' The pass also stamps fSchedulerLastDate in the status row.
        Assert.IsType(Of Date)(run.Sql("SELECT fSchedulerLastDate FROM tbl_Status WHERE fPK = @p0", "18000000000000000000"))
    End Sub

    <Fact>
    Public Sub ATimerCallWhileAPassRunsLeavesThatPassToFinish()
        ' Ten due requests make the pass long enough for a second timer call to land in the middle
        ' of it.
        For zone As Integer = 211 To 220
            run.AddBACnetZone("ZP" & zone, zone, 4)
            run.AddOverride("OP" & zone, "ZP" & zone, Now.AddMinutes(-1), Now.AddMinutes(30))
        Next
        Dim service As IxlaNex = RunFolder.NewService()
        ' The first pass runs on a worker thread.
        Dim pass As Task = Task.Run(Sub() service.TimerFireEvent(Nothing))
        ' The first OK line in the log shows that this pass is under way.
        RunFolder.WaitFor(Function() run.Log().Contains(": OK OP"), 20)

        ' A second timer call on the test thread while the first pass is running.
        service.TimerFireEvent(Nothing)

        ' The first pass must finish within 30 seconds and leave all ten requests executed.
        Assert.True(pass.Wait(30000))
        Assert.Equal(10L, run.Sql("SELECT COUNT(*) FROM tbl_Executed_Overrides WHERE fExecuted = 1"))
    End Sub

    <Fact>
    Public Sub FailedSendRaisesTheTryCountOnEachPass()
        ' An empty tag gives the OPC server an invalid item, so this write fails.
        run.AddOPCZone("ZX", 203, "")
        run.AddOverride("OX", "ZX", Now.AddMinutes(-1), Now.AddMinutes(30))
        ' a BACnet zone whose tool cannot be run
        run.AddBACnetZone("ZT", 210, 4)
        run.AddOverride("OT", "ZT", Now.AddMinutes(-1), Now.AddMinutes(30))
        ' With bacwp removed, BACnet sends fail as well.
        File.Delete(run.Path & "/C:/ZALDETIA Controls/BACnetTools/bacwp.exe")
        Dim service As IxlaNex = RunFolder.NewService()

        ' Two passes: each failed send adds one to fExecuteTryCount and leaves the request
        ' unexecuted.
        service.TimerFireEvent(Nothing)
        service.TimerFireEvent(Nothing)

        Assert.Equal(0L, run.Field("OX", "fExecuted"))
        Assert.Equal(2L, run.Field("OX", "fExecuteTryCount"))
        Assert.Equal(2L, run.Field("OT", "fExecuteTryCount"))
        Assert.Contains("OPC_E_INVALIDITEMID", run.Log())
    End Sub

    <Fact>
    Public Sub CurtailmentMovesTheCurtailedRequestsEndToNowPlusTheMinutesLeft()
        run.AddOPCZone("ZC", 204, "Curtail")
        run.AddOPCZone("ZL", 209, "Curtail")
        ' OR ends in three minutes; the curtailing requests below run from a minute ago for ten
        ' minutes.
        run.AddOverride("OR", "ZC", Now.AddMinutes(-30), Now.AddMinutes(3))
        ' ends on a later day, at midnight, a time of day earlier than now
        run.AddOverride("ORL", "ZL", Now.AddMinutes(-30), Now.Date.AddDays(2))
        ' Marks the two requests made so far as executed, so they count as running when they are
        ' curtailed; the rows added after keep fExecuted at 0.
        run.Sql("UPDATE tbl_Executed_Overrides SET fExecuted = 1")
        run.AddOverride("OC", "ZC", Now.AddMinutes(-1), Now.AddMinutes(9), type:=2, curtailed:="OR")
        run.AddOverride("OCL", "ZL", Now.AddMinutes(-1), Now.AddMinutes(9), type:=2, curtailed:="ORL")
        ' names no curtailed request: sent, and only logged
        run.AddOverride("OCU", "ZC", Now.AddMinutes(-1), Now.AddMinutes(9), type:=2)

        RunFolder.NewService().TimerFireEvent(Nothing)

        For Each curtailed As String In {"OR", "ORL"}
            ' Joins the stored date and time of day back into one moment, the reverse of how
            ' AddOverride split them.
            Dim newEnd As Date = CDate(run.Field(curtailed, "fEndDate")).Add(CDate(run.Field(curtailed, "fEndTime")).TimeOfDay)
            ' The curtailing request has about nine minutes left, so the new end must fall between
            ' seven and nine minutes from now, whatever day the old end was on.
            Assert.InRange(newEnd, Now.AddMinutes(7), Now.AddMinutes(9))
        Next
        ' All three type 2 requests are sent, OCU included, though it names no curtailed request.
        Assert.Equal(3L, run.Sql("SELECT COUNT(*) FROM tbl_Executed_Overrides WHERE fType = 2 AND fExecuted = 1"))
        Assert.Contains("CURTAILED Zone #204", run.Log())
        Assert.Contains("CURTAILED Zone #209", run.Log())
        Assert.Contains("unknown rCurtail PK", run.Log())
        ' The pass is expected to queue three notifications with this action.
        Assert.Equal(3L, run.Sql("SELECT COUNT(*) FROM tbl_Notifications WHERE fAction = @p0", "is being deactivated at"))
    End Sub

    <Fact>
    Public Sub DeactivationSwitchesEndedBACnetZonesOffButLeavesRunningOnes()
        run.AddBACnetZone("ZD", 205, 2)
        run.AddBACnetZone("ZK", 206, 4)
        ' OD on ZD ended two minutes ago and nothing else runs on ZD, so ZD must be switched off.
        run.AddOverride("OD", "ZD", Now.AddMinutes(-20), Now.AddMinutes(-2))
        run.AddOverride("OK1", "ZK", Now.AddMinutes(-20), Now.AddMinutes(-2))
        ' ZK has an ended request, OK1, and a running one, OK2, so OK1 must not switch the zone
        ' off.
        run.AddOverride("OK2", "ZK", Now.AddMinutes(-5), Now.AddMinutes(30))
        run.AddBACnetZone("ZG", 207, 4)
        run.AddOverride("OG", "ZG", Now.AddMinutes(-20), Now.AddMinutes(-2))
        ' All four are marked executed so they count as switched on.
        run.Sql("UPDATE tbl_Executed_Overrides SET fExecuted = 1")
        ' the log then holds what bacwp printed for each write
        Dim detail As FieldInfo = GetType(IxlaNex).GetField("DEBUG_MODE_LINE_DETAIL", BindingFlags.NonPublic Or BindingFlags.Static)
        detail.SetValue(Nothing, True)
        Try
            RunFolder.NewService().TimerFireEvent(Nothing)
        Finally
            ' Restored in Finally so that later tests in this process see the flag off even if the
            ' pass throws.
            detail.SetValue(Nothing, False)
        End Try

        Assert.IsType(Of Date)(run.Field("OD", "fDeactivatedTime"))
        ' OK1 keeps a null deactivated time because its zone still has OK2 running.
        Assert.IsType(Of DBNull)(run.Field("OK1", "fDeactivatedTime"))
        Assert.Contains("DEACTIVATED Zone #205", run.Log())
        ' a generic BACnet zone gets 0 minutes written to the point its activation set
        Assert.Contains("WriteProperty device 207 object 2:1 property 85 priority 1 index -1 tag 2 value 0", run.Log())
    End Sub

    <Fact>
    Public Sub FailedActivationPastTheRetryCountIsResentFromTheRetryListOnTheFourthPass()
        run.AddOPCZone("ZR", 207, "Retry")
        ' ends tomorrow, so the try count keeps it out of the activation query
        run.AddOverride("ORT", "ZR", Now.AddMinutes(-1), Now.AddDays(1))
        ' A try count of 5 is already past the retry count, so only the retry list can bring this
        ' request back.
        run.Sql("UPDATE tbl_Executed_Overrides SET fExecuteTryCount = 5 WHERE fPK = @p0", "ORT")
        ' With LinkOPC stopped, the next send fails.
        run.StopLinkOPC()
        Dim service As IxlaNex = RunFolder.NewService()

        service.TimerFireEvent(Nothing)
        ' The failed pass adds one to the try count.
        Assert.Equal(6L, run.Field("ORT", "fExecuteTryCount"))
        run.StartLinkOPC()
        ' With LinkOPC back, the second and third passes still leave the request unexecuted; the
        ' fourth resends it from the retry list.
        service.TimerFireEvent(Nothing)
        service.TimerFireEvent(Nothing)
        Assert.Equal(0L, run.Field("ORT", "fExecuted"))
        service.TimerFireEvent(Nothing)

        Assert.Equal(1L, run.Field("ORT", "fExecuted"))
        ' RetryRequests is shared state, and a request that was sent successfully is no longer in
        ' it.
        Assert.Equal(-1, RetryRequests.FindIndex("ORT"))
    End Sub

    <Fact>
    Public Sub ActivationQueuesANotificationForTheRequestingUserWithAnEmailAddress()
        ' U2 has no e-mail address, so its request is switched on but raises no notification.
        run.Sql("INSERT INTO tbl_USER (fPK, fFirstName, fLastName) VALUES (@p0, @p1, @p2)", "U2", "No", "Mail")
        run.AddBACnetZone("ZN", 208, 4)
        Dim start As Date = Now.AddMinutes(-1)
        run.AddOverride("ON1", "ZN", start, start.AddMinutes(30))
        run.AddOverride("ON2", "ZN", start, start.AddMinutes(30), user:="U2")
        ' reseeds Rnd so that the next key runs past 20 characters and must be cut to them
        VBMath.Rnd(-3)

        RunFolder.NewService().TimerFireEvent(Nothing)

        Assert.Equal(1L, run.Field("ON2", "fExecuted"))
        ' Only one notification, for U1's request ON1.
        Assert.Equal(1L, run.Sql("SELECT COUNT(*) FROM tbl_Notifications"))
        Assert.Equal("Ada Lovelace|ada@example.com|ZN|208|1|is active until|0",
                     run.Sql("SELECT fUser || '|' || fEmail || '|' || fZone || '|' || fZoneNumber || '|' || fType || '|' || fAction || '|' || fSent FROM tbl_Notifications"))
        ' The notification's start time is the request's start cut to the whole minute.
        Assert.Equal(start.ToString("yyyy-MM-dd HH:mm:00"), CDate(run.Sql("SELECT fStartTime FROM tbl_Notifications")).ToString("yyyy-MM-dd HH:mm:ss"))
        Assert.StartsWith("92", CStr(run.Sql("SELECT fPK FROM tbl_Notifications")))
    End Sub

    <Fact>
    Public Sub ConflictIsFoundOnlyWithAnotherUsersExecutedRequestOnTheZone()
        run.Sql("INSERT INTO tbl_USER (fPK, fFirstName, fLastName) VALUES (@p0, @p1, @p2)", "U2", "Bo", "Other")
        run.AddBACnetZone("ZF", 210, 4)
        run.AddOverride("OU", "ZF", Now.AddMinutes(-5), Now.AddMinutes(60), user:="U2")
        ' U2's request on ZF counts as executed and runs from five minutes ago for an hour.
        run.Sql("UPDATE tbl_Executed_Overrides SET fExecuted = 1")
        Dim service As IxlaNex = RunFolder.NewService()
        ' Opened first, because ConflictOnThisZone is called here without a pass.
        Assert.True(service.OpenDB_Connection())

        ' A 30 minute request from now by U1 overlaps U2's running request, so a conflict is
        ' found.
        Assert.True(service.ConflictOnThisZone(Now, 30, "ZF", "U1"))
        ' The same window for U2 itself is no conflict, as only other users' requests count.
        Assert.False(service.ConflictOnThisZone(Now, 30, "ZF", "U2"))
    End Sub

    <Fact>
    Public Sub SendMessageSendsOneHtmlMessageOverSmtp()
        ' Port 0 lets the system pick a free port, which is read back from LocalEndpoint and
        ' passed to SendMessage.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim received As New StringBuilder
        ' The fake server runs on its own thread while SendMessage talks to it on this one.
        Dim server As Task = Task.Run(Sub() Converse(listener, received))

        ' The file is attached, so its name must show up in the message.
        File.WriteAllText(run.Path & "/schedule.txt", "Lobby 08:00-18:00")
        Call New mySendMail().SendMessage("Zone 101 is on", "<b>Lobby</b> until 18:00", "", "ada@example.com", "bo@example.com", run.Path & "/schedule.txt", "127.0.0.1",
                                          CType(listener.LocalEndpoint, IPEndPoint).Port, "scheduler@example.com", "secret", False, False)
        ' The conversation must finish within 10 seconds, through QUIT or through the client
        ' closing.
        Assert.True(server.Wait(10000))
        listener.Stop()

        Dim mail As String = received.ToString()
        Assert.Contains("MAIL FROM:<scheduler@example.com>", mail)
        Assert.Contains("RCPT TO:<ada@example.com>", mail)
        Assert.Contains("RCPT TO:<bo@example.com>", mail)
        Assert.Contains("name=schedule.txt", mail)
        Assert.Contains("Subject: Zone 101 is on", mail)
        Assert.Contains("text/html", mail)
    End Sub

    ''' <summary>The server's side of one SMTP conversation, written down line by line.</summary>
    Private Shared Sub Converse(ByVal listener As TcpListener, ByVal received As StringBuilder)
        ' CRLF line ends as SMTP uses, and AutoFlush so that each reply reaches the client as soon
        ' as it is written.
        Using client As TcpClient = listener.AcceptTcpClient(), stream As NetworkStream = client.GetStream(),
              reader As New StreamReader(stream), writer As New StreamWriter(stream) With {.AutoFlush = True, .NewLine = vbCrLf}
            ' The 220 greeting opens the exchange; an SMTP client waits for it before sending any
            ' command.
            writer.WriteLine("220 localhost")
            Dim inData As Boolean = False
            Do
                Dim line As String = reader.ReadLine()
                ' A null line means the client closed the connection.
                If line Is Nothing Then Exit Do
                ' Every line is recorded, message text included, so the asserts can search both
                ' the headers and the attachment.
                received.AppendLine(line)
                If inData Then
                    ' Inside DATA no replies are sent until a lone dot ends the message.
                    If line = "." Then
                        inData = False
                        writer.WriteLine("250 queued")
                    End If
                ElseIf line.StartsWith("DATA") Then
                    inData = True
                    writer.WriteLine("354 end with .")
                ElseIf line.StartsWith("QUIT") Then
                    writer.WriteLine("221 bye")
                    Exit Do
                Else
                    ' Any other command, such as EHLO, MAIL FROM or RCPT TO, is simply accepted.
                    writer.WriteLine("250 ok")
                End If
            Loop
        End Using
    End Sub

    <Fact>
    Public Sub InstallUtilRunsTheInstallerOfServiceBelroTecAsLocalSystemStartingAutomatically()
        ' Runs installutil under Mono in the build output folder; Run throws if it exits nonzero,
        ' so a failed install fails the test.
        Dim output As String = RunFolder.Run("mono", "/usr/lib/mono/4.5/installutil.exe DorreRa.exe", RunFolder.Top & "/001_DorreRa/src/bin/Debug/net48")
        Assert.Contains("OnCommitted", output)

        ' The installers are then checked in this process by building ProjectInstaller directly.
        Dim installers As InstallerCollection = New ProjectInstaller().Installers
        Dim service As ServiceInstaller = installers.OfType(Of ServiceInstaller)().Single()
        Assert.Equal("BelroTec", service.ServiceName)
        Assert.Equal(ServiceStartMode.Automatic, service.StartType)
        Assert.Equal(ServiceAccount.LocalSystem, installers.OfType(Of ServiceProcessInstaller)().Single().Account)
    End Sub

End Class
