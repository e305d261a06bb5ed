' Runs as a Windows service that, on a repeating threading timer, reads due override requests from
' an Access database over one shared ADODB connection, switches each zone on through an OPC server
' or by running an external BACnet write tool, and writes back success, try counts and end times.
' The same pass then switches off BACnet zones whose requests have ended, hands repeated failures
' to RetryRequests and RetryDeactivations, and queues notification rows for requesting users.
' TimerFireEvent sets skipProcessing and stops oTimer while it works, then closes the connection,
' clears the flag and rearms the timer in its Finally block. The OPC helpers share one static
' server object and static single-item arrays.
Imports System.ServiceProcess
Imports System.Threading
Imports System.IO

Imports ADODB
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class IxlaNex
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Shared so that the shared device and OPC helpers write to the same file as the instance
    ''' code. It is rebuilt in OnStart and at the start of every timer pass, so a pass after
    ''' midnight starts writing to a new file whose name carries that day's month, day and year.
    ''' </summary>
    Public Shared LogFileName As String = ""
    ''' <summary>
    ''' Folder for the daily log files. File.AppendAllText creates a missing file but not a missing
    ''' folder, so every log write throws if this folder does not exist.
    ''' </summary>
    Dim LogFilePath As String = "C:\ZoneDial\Logs\"

    Public both_Web_and_Telephone_Required As Boolean = False
#Region "SMTP"
    Public bDoingSMTPNotifications As Boolean = False
    Private notifyEngineering As Boolean = True
    Private ENG_NOTIFY_LEAD_TIME As Integer = 60         ' how many seconds before scheduled event should they be notified
    Private notify_engineering_list() As String = {"notify1@mail.example", "notify2@mail.example"}
#End Region

    Private bCheckForPhoneModule As Boolean = True

    ''' <summary>
    ''' The constructor is private, so the instance comes from Main in this class.
    ''' CanPauseAndContinue makes the service control manager deliver pause and continue, which
    ''' OnPause and OnContinue handle by stopping and rearming oTimer.
    ''' </summary>
    Private Sub New()
        MyBase.New()
        InitializeComponent()
        Me.CanPauseAndContinue = True
    End Sub

#Region "OVERRIDE - constants"
    ''' <summary>
    ''' Values of the fType column of tbl_Executed_Overrides. Only CURTAIL_OVERRIDE is tested by the
    ''' code here, and the literal fType = 2 in the activation query matches it; ordering that query
    ''' by fType places the other two types ahead of curtailments.
    ''' </summary>
    Public Const SCHEDULED_OVERRIDE As Integer = 0
    Public Const IMMEDIATE_OVERRIDE As Integer = 1
    Public Const CURTAIL_OVERRIDE As Integer = 2
    ''' <summary>
    ''' Set inside OpenDB_Connection just before each open, so it always names the same database
    ''' file.
    ''' </summary>
    Private DataSourceName As String
#End Region

#Region "DB Compaction"
    Private CompactDB_History As Collection = New Collection
    Private DB_Compaction_Log As Hashtable = New Hashtable
#End Region

#Region "File utilities"
    Dim fso As New Scripting.FileSystemObject
#End Region

    Private AppClosed As Boolean = False
    Private tempFireCount As Integer = 1
    ''' <summary>
    ''' Shared switches for extra log lines. Nothing in this class assigns them after start-up; only
    ''' DEBUG_MODE_RETRYLIST starts as True, and the others must be changed here and rebuilt to get
    ''' their output.
    ''' </summary>
    Private Shared DEBUG_MODE_FIRE_EVENT As Boolean = False
    Private Shared DEBUG_MODE_KEY_MILESTONES As Boolean = False
    Private Shared DEBUG_MODE_CURTAILMENT As Boolean = False
    Private Shared DEBUG_MODE_LINE_DETAIL As Boolean = False
    Public Shared DEBUG_MODE_RETRYLIST As Boolean = True
    Private Shared DEBUG_MODE_OPC As Boolean = False
    Private Shared DEBUG_MODE_TIMER_FIRE As Boolean = False
    Private Shared DEBUG_MODE_DB As Boolean = False

#Region "Persistent DB connection"
    ''' <summary>
    ''' One connection reused by every pass. OpenDB_Connection opens it only when closed and the
    ''' Finally of TimerFireEvent closes it, so ConflictOnThisZone, updateCurtailedRequest and the
    ''' retry lists need it to be open when they run.
    ''' </summary>
    Dim activeConn As New ADODB.Connection
#End Region

#Region "Log management attributes"
    Private LogsFolder As DirectoryInfo
#End Region

#Region "DB Maintenance variables"
    Private lastMaintenanceDate As Date = New Date(2008, 3, 21)
#End Region

#Region "OPC attributes and methods"
    ''' <summary>
    ''' One OPC server object shared by every send. getOPCServer replaces it when it is missing or
    ''' when a new instance is forced, and the catch block of SendOverrideRequest_to_ControlSystem
    ''' replaces it after an RPC failure.
    ''' </summary>
    Private Shared Server As OPCAutomation.OPCServer
    ''' <summary>
    ''' Advanced after each send and used both in the group name and as the item's client handle, so
    ''' every send adds a group with a name not used by the previous one. It goes back to 1 once it
    ''' passes MAX_INT32_VALUE.
    ''' </summary>
    Private Shared Unique_ClientHandle As Integer = 1
    ''' <summary>
    ''' With 2, a send makes at most two SyncWrite calls; a read retry count of 1 allows one
    ''' SyncRead before writing.
    ''' </summary>
    Private Const OPC_WRITE_RETRY_COUNT As Integer = 2
    Private Const OPC_READ_RETRY_COUNT As Integer = 1

    ''' <summary>
    ''' Activation rows whose stored fExecuteTryCount is above this are left out of the query. It
    ''' also sizes inFailedPKs (indices 0 to 6 for a value of 5) and decides when a failing row is
    ''' handed to RetryRequests.
    ''' </summary>
    Public MAX_RETRY_COUNT As Short = 5

    ''' <summary>
    ''' The OPC automation calls take these as 1-based arrays, so only index 1 is filled and read;
    ''' index 0 stays unused. ItemIDs, ClientHandles, DataTypes and accessPaths are rewritten at the
    ''' start of every send.
    ''' </summary>
    Private Shared ItemIDs(1) As String ' Array of Strings , each string is an item name
    Private Shared accessPaths(1) As String ' Array of Strings
    Private Shared ClientHandles(1) As Integer ' Client handle for each item
    Private Shared DataTypes(1) As Short ' Server data type for each item
    Private Shared Int32Values(1) As Integer ' Integer array of values
    Private Shared Values(1) As Object ' Array of Objects
    ''' <summary>
    ''' Filled by AddItems. Errors is then overwritten by SyncRead, SyncWrite and Remove, and
    ''' printOPC_Error reports whatever Errors(1) holds from the latest of those calls.
    ''' </summary>
    Private Shared serverHandles As Array
    Private Shared Errors As Array
#End Region

    ''' <summary>
    ''' Both are 15 seconds. OnStart fires the first pass at once and repeats every
    ''' HEARTBEAT_INTERVAL; after each pass and on continue the timer is rearmed with
    ''' TIMER_INTERVAL, so the period stays 15 seconds unless these two differ.
    ''' </summary>
    Private Const TIMER_INTERVAL As Integer = 15000
    Private Const HEARTBEAT_INTERVAL As Integer = 15000

    ''' <summary>
    ''' True for the whole of a pass; a timer callback that finds it set returns at once without
    ''' touching the timer or the connection.
    ''' </summary>
    Private skipProcessing As Boolean = False

    Private timerThread As Thread
    ''' <summary>
    ''' Only disabled in OnStop; the passes are driven by oTimer.
    ''' </summary>
    Private Timer1 As New Timers.Timer

    Private bCheckPhoneModule As Boolean = True
    Private evlMain As New EventLog()
    Private curHeartBeatLineNumber As Int16 = -1
    ''' <summary>
    ''' Bound for Unique_ClientHandle, kept below the Integer maximum so the increment cannot
    ''' overflow.
    ''' </summary>
    Private Const MAX_INT32_VALUE As Integer = 2000000000

    Private tDelegate As TimerCallback
    ''' <summary>
    ''' Drives every pass through tDelegate. Change(Infinite, Infinite) stops it without disposing
    ''' it, so OnContinue and the Finally of a pass can rearm it with Change.
    ''' </summary>
    Private oTimer As Threading.Timer
    ''' <summary>
    ''' Rebuilt at the start of each pass by ReDim Notifications(0); entries are appended from index
    ''' 1 while slot 0 stays Nothing, which is why the e-mail stage reads from index 1.
    ''' </summary>
    Private Notifications(0) As String


    ''' <summary>
    ''' Logs the assembly version and location to the day's file, then creates oTimer with a due
    ''' time of 0, so the first pass starts at once on a thread-pool thread and repeats every
    ''' HEARTBEAT_INTERVAL. A failure anywhere in start-up is written to the event log by the outer
    ''' catch; the service still reports as started.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        Try
            Dim Version As Version

            Try
                ' In its own Try so a failing event-log write does not stop the service from
                ' starting.
                EventLog.WriteEntry("ZALDETIA ZoneDial Scheduler started")
            Catch ex As Exception

            End Try

            LogFileName = LogFilePath & "Scheduler_Log" & Format(Now(), "_MM_dd_yyyy") & ".log"
            Version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version

            ' Each log line starts with the time formatted as hh:mm:sst and lowercased; t is the
            ' first letter of AM or PM, so a line written at 9:05:07 in the morning begins with
            ' 09:05:07a.
            File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": Version = " & Version.ToString & "  Working directory = " & System.Reflection.Assembly.GetExecutingAssembly().Location.ToString & vbCrLf)
            File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": Started service " & vbCrLf)

            tDelegate = AddressOf Me.TimerFireEvent
            ' Me is passed as the timer state and arrives as the sender argument of
            ' TimerFireEvent.
            oTimer = New Threading.Timer(tDelegate, Me, 0, HEARTBEAT_INTERVAL)
        Catch ex As Exception
            Try
                EventLog.WriteEntry("ZALDETIA ZoneDial Scheduler failure during start")

                EventLog.WriteEntry(ex.Message)
                EventLog.WriteEntry(ex.InnerException.ToString)
                EventLog.WriteEntry(ex.StackTrace)

            Catch ex1 As Exception

            End Try

        End Try
    End Sub

    ''' <summary>
    ''' Stops the timer without disposing it, so OnContinue can rearm it; a pass that is already
    ''' running carries on to its end.
    ''' </summary>
    Protected Overrides Sub OnPause()
        MyBase.OnPause()
        Try
            EventLog.WriteEntry("ZALDETIA ZoneDial Scheduler paused")

            oTimer.Change(Timeout.Infinite, Timeout.Infinite)

        Catch ex As Exception

        End Try
    End Sub
    Protected Overrides Sub OnContinue()
        MyBase.OnContinue()
        Try
            EventLog.WriteEntry("ZALDETIA ZoneDial Scheduler continuing")

            ' Rearmed with a due time of TIMER_INTERVAL, so the first pass after a resume comes 15
            ' seconds later rather than at once.
            oTimer.Change(TIMER_INTERVAL, TIMER_INTERVAL)

        Catch ex As Exception

        End Try
    End Sub
    Protected Overrides Sub OnStop()
        Try
            EventLog.WriteEntry("ZALDETIA ZoneDial Scheduler stopped")

            ' Stops further passes; the timer object itself is kept.
            oTimer.Change(Timeout.Infinite, Timeout.Infinite)

        Catch ex As Exception

        End Try
        Me.Timer1.Enabled = False


    End Sub


    ''' <summary>
    ''' One scheduler pass, called by oTimer with the service as sender. It works in three stages
    ''' over activeConn: sending due activations, writing their outcomes as batched UPDATEs and
    ''' running RetryRequests.RetryAll, then deactivating ended BACnet requests, running
    ''' RetryDeactivations and inserting notification rows. Each stage collects quoted primary keys
    ''' into comma-separated lists and writes one UPDATE ... IN (...) per outcome instead of one per
    ''' row. Errors are only logged; the Finally closes rs and the connection and rearms the timer
    ''' for the next pass.
    ''' </summary>
    Public Sub TimerFireEvent(ByVal sender As System.Object)


        Dim sSQL As String

        Dim rs As Recordset
        Dim inCount As Int16 = 0
        Dim idxCount As Int16 = 0
        Dim inSuccessfulPKs As String = ""
        '
        Dim inFailedPKs(MAX_RETRY_COUNT + 1) As String
        ' Quoted, comma-separated PKs of requests switched off in this pass, set in
        ' fDeactivatedTime by one UPDATE.
        Dim strExecutedDeactivationPKs As String = ""
        ' Indices 0 to 50; the index is the new deactivation try count. The deactivation query
        ' keeps rows with fDeactivateTryCount below 50, so a stored 49 becomes 50 and still fits
        ' the last slot.
        Dim inFailedDeactivationPKs(51) As String
        ' Hold Jet date literals wrapped in # characters, ready to drop straight into the UPDATE
        ' text and to pass to the retry lists.
        Dim EXECUTE_EVENT_TIME As String = ""
        Dim EXECUTE_EVENT_DATE As String = ""
        '
        Dim timeString As String
        Dim timeCurrent As Date
        Dim curDayString As String
        Dim prevEventDateTime As Date
        ' Becomes True once rs holds a recordset, so the Finally only tries to close rs when one
        ' was opened.
        Dim bConnectionOpened As Boolean = False

        ' A call that comes while a pass is running returns here, before the Try, so the Finally
        ' block below runs only for the pass that set the flag.
        If Me.skipProcessing Then Exit Sub

        Try

            ' The index is the new activation try count and each slot collects the quoted PKs that
            ' failed with that count. Slots start as empty strings rather than Nothing, because
            ' later code tests them against "" and appends with &=.
            For i As Integer = 0 To inFailedPKs.Length - 1
                inFailedPKs(i) = ""
            Next

            ' Drops the previous pass's notification entries; slot 0 stays empty.
            ReDim Notifications(0)

            If Me.oTimer Is Nothing Then
                If DEBUG_MODE_LINE_DETAIL Then
                    File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": remote timer = nothing" & vbCrLf)
                End If
            Else
                If DEBUG_MODE_LINE_DETAIL Then
                    File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": remote timer found" & vbCrLf)
                End If
            End If
            If DEBUG_MODE_FIRE_EVENT Then
                File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": Timer fired event" & vbCrLf)
            End If

            If DEBUG_MODE_LINE_DETAIL Then
                File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": start processing " & vbCrLf)
            End If


            If DEBUG_MODE_TIMER_FIRE Then
                File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": ENTER " & vbCrLf)
            End If

            ' The flag is set and the timer stopped before any slow work; the Finally clears the
            ' flag and rearms the timer, also after an Exit Sub or an exception.
            Me.skipProcessing = True
            Me.oTimer.Change(Timeout.Infinite, Timeout.Infinite)
            If DEBUG_MODE_TIMER_FIRE Then
                File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": timer reset " & vbCrLf)
            End If

            ' try to periodically close previous and open new log file
            Me.LogFileName = Me.LogFilePath & "Scheduler_Log" & Format(Now(), "_MM_dd_yyyy") & ".log"

            ' A failed open is tried once more before giving up. Exit Sub inside the Try still
            ' runs the Finally, which closes the connection and rearms the timer, so the next tick
            ' tries again.
            If Not Me.OpenDB_Connection() Then
                If Me.OpenDB_Connection = False Then
                    File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": open Database failed" & vbCrLf)

                    Exit Sub
                End If
            End If

            ' record the time the scheduler last ran
            Try
                ' Records the time of this pass in the status row; hh:mm:ss tt gives a 12-hour
                ' time with AM or PM inside the # literal. A failure here is logged three ways and
                ' the pass carries on.
                activeConn.Execute("UPDATE tbl_Status SET fSchedulerLastTime = #" & Format(DateTime.Now, "hh:mm:ss tt") & "#,  fSchedulerLastDate = #" & CStr(DateTime.Now) & "# WHERE fPK = '18000000000000000000'")
            Catch ex As Exception
                File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": " & ex.Message & vbCrLf)
                File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": " & ex.ToString & vbCrLf)
                File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": " & ex.StackTrace & vbCrLf)
            End Try

            If DEBUG_MODE_LINE_DETAIL Then
                File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": Entering timer handler" & vbCrLf)
            End If


            Dim ThisDate As Date
            Dim ThisTime As Date
            Dim EndThisDate As Date
            Dim EndThisTime As Date
            Dim ThisDateTime As Date
            Dim EndThisDateTime As Date
            Dim TimeDuration As Object
            Dim MinuteDuration As Object
            Dim TotalMinutes As Double
            Dim bValidRequest As Boolean
            Dim notificationEntry As String = ""
            Dim excludedZonePKList As String = ""
            Dim sNotification As String
            Dim zoneNumber As Integer

            ' set up curtailment arrays so we can use transactions to prevent false reversals
            Dim arrCurtailPKS() As String
            ' Filled from index 1 by successful curtailments and read back before the batched
            ' updates; ReDim Preserve keeps one spare slot above the count.
            Dim arrCurtailEndTime() As Date
            Dim arrCurtailEndDate() As Date
            Dim Curtail_EndTime As Date
            Dim Curtail_EndDate As Date

            ' initialize the query timestamp to be at least one minute ahead of the true timestamp
            timeCurrent = DateTime.Now
            ' The start-time bound in the query is one minute ahead of now, so a request starting
            ' within the next minute is already fetched; the row loop still skips rows whose start
            ' is after the real current time.
            timeCurrent = DateAdd("n", 1, timeCurrent)

            ' string displaying the current time
            timeString = timeCurrent.ToString("T")

            ' limiting the window of time for activations to the past 9 hours beyond the circuit's scheduled start time.
            Dim oldestEventStartDateTime As Date = DateAdd("h", -9, Date.Now)
            Dim curTimeFromOldestEventSTartDateTime As String
            Dim curTimeFromOldestEventStartDTAdjusted As String

            ' The earliest start considered is nine hours before now; its date string is the lower
            ' bound on fStartDate.
            prevEventDateTime = oldestEventStartDateTime
            curTimeFromOldestEventSTartDateTime = prevEventDateTime.Date.ToString("d")

            ' fStartTime is compared without its date, so when the nine-hour window crosses
            ' midnight the time bound drops to midnight. At 03:00 the window begins at 18:00 the
            ' day before and the bound becomes 12:00:00 AM; at 14:00 it stays 05:00:00.
            If prevEventDateTime.Date < timeCurrent.Date Then
                curTimeFromOldestEventStartDTAdjusted = "12:00:00 AM"
            Else
                curTimeFromOldestEventStartDTAdjusted = prevEventDateTime.ToString("T")
            End If

            If DEBUG_MODE_LINE_DETAIL Then
                File.AppendAllText(Me.LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": Building SQL query" & vbCrLf)
            End If

            ' Assigning the Date to a String gives only the short date, because VB leaves out a
            ' midnight time part; this string fills every # literal for today in both queries.
            curDayString = Date.Now.Date

            ' Build the Query
            ' The first fields, TEO.fEndTime and TEO.fEndDate, are the ones read back by name below.
            sSQL = "SELECT TEO.fEndTime , TEO.fEndDate , TZ.fName AS ZoneName, TZ.*, TEO.fType, TEO.rCurtailedRequest, " _
                & " TEO.fTimeDuration,  TEO.fDurationMinutes, TEO.fStartDate, TEO.fStartTime, TEO.rRequestingUser, " _
                & " TEO.fCallConfirmedTime, TEO.fCallConfirmedDate,  " _
                & " TEO.fExecuteTryCount, TEO.fPK as fPK, TZ.fPK as ZonePK, TEO.fExecuted, TEC.fEndDate, TEC.fEndTime " _
                & " FROM (tbl_Executed_Overrides TEO INNER JOIN tbl_Zone TZ ON TEO.rZone = TZ.fPK) " _
                & "LEFT OUTER JOIN tbl_Executed_Overrides TEC ON TEO.rCurtailedRequest = TEC.fPK " _
                & " WHERE (TEO.fCancelled IS NULL OR TEO.fCancelled = 0) AND " _
                & " (TEO.fExecuteTryCount IS NULL OR TEO.fExecuteTryCount <= " & MAX_RETRY_COUNT & ") AND ((" _
                & " ((TEO.fStartDate < #" & curDayString & "#) OR (TEO.fStartDate = #" & curDayString & "# AND TEO.fStartTime <= #" & timeString & "#)) AND " _
                & " TEO.fStartDate >= #" & curTimeFromOldestEventSTartDateTime & "# AND TEO.fStartTime >= #" & curTimeFromOldestEventStartDTAdjusted & "# AND " _
                & " ((TEO.fEndTime > #" & timeString & "# AND TEO.fEndDate = #" & curDayString & "#) OR " _
                & " (TEO.fEndDate > #" & curDayString & "#)))  OR (TEO.fType = 2 AND TEO.fStartDate = #" & curDayString & "# OR TEO.fEndDate = #" & curDayString & "#)) " _
                & " ORDER BY TEO.fType, TEO.fStartDate, TEO.fStartTime, TEO.fTimeDuration DESC, TEO.fDurationMinutes DESC"
            If DEBUG_MODE_LINE_DETAIL Then
                File.AppendAllText(Me.LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": sSQL =" & sSQL & vbCrLf)
            End If

            ' The query returns uncancelled requests at or under MAX_RETRY_COUNT tries that
            ' started within the window and end after the shifted time, plus rows of fType 2 that
            ' start today and any row that ends today. Ordering by fType puts running activations
            ' before curtailments, so by the time a curtailment row is read its zone is already in
            ' excludedZonePKList and can be taken out again.
            rs = activeConn.Execute(sSQL)
            bConnectionOpened = True

            ' Get a list of zone numbers that cannot be deactivated because a request is still running on them


            If DEBUG_MODE_LINE_DETAIL Then
                File.AppendAllText(Me.LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": temp table built" & vbCrLf)
            End If

            ' Counts successful curtailments in this pass and is the last filled index of the
            ' three curtailment arrays.
            Dim iCurtailedRequestCount As Integer = 0

            ' Every branch in the loop body must call MoveNext exactly once before the next test,
            ' or the loop never ends.
            While rs.EOF = False

                ThisDate = CDate(rs.Fields("fStartDate").Value)
                ThisTime = CDate(rs.Fields("fStartTime").Value)
                ' Both tbl_Executed_Overrides aliases have fEndDate and fEndTime, so these columns
                ' are read with the TEO prefix here and with the TEC prefix for the curtailed
                ' request further down.
                EndThisDate = CDate(rs.Fields("TEO.fEndDate").Value)
                EndThisTime = CDate(rs.Fields("TEO.fEndTime").Value)

                ' Dates and times are stored in separate fields; they are joined here at whole
                ' minutes, with seconds dropped, so a request stored to start at 10:05 counts as
                ' started from 10:05:00.
                ThisDateTime = New Date(ThisDate.Year, ThisDate.Month, ThisDate.Day, ThisTime.Hour, ThisTime.Minute, 0)
                EndThisDateTime = New Date(EndThisDate.Year, EndThisDate.Month, EndThisDate.Day, EndThisTime.Hour, EndThisTime.Minute, 0)

                ' Rows fetched through the one-minute look-ahead that have not yet started are
                ' passed over until a later pass.
                If ThisDateTime > Date.Now Then
                    rs.MoveNext()
                Else
                    ' A non-curtailment request running now puts its zone into excludedZonePKList,
                    ' so the deactivation stage of this pass leaves that zone alone even when an
                    ' older request on it has ended. The row then goes on to the fExecuted check
                    ' below.
                    If Date.Now >= ThisDateTime And Date.Now <= EndThisDateTime And rs.Fields("fType").Value <> CURTAIL_OVERRIDE Then

                        ' the request is running now, so its zone must not be deactivated in this pass
                        If excludedZonePKList.Trim.Length = 0 Then
                            ' The list has the form 'A','B' so it can be placed straight into NOT
                            ' IN ( ... ) in the deactivation query.
                            excludedZonePKList = "'" & rs.Fields("ZonePK").Value & "'"
                        Else
                            excludedZonePKList &= ",'" & rs.Fields("ZonePK").Value & "'"
                        End If
                    ElseIf rs.Fields("fType").Value = CURTAIL_OVERRIDE Then

                        ' A curtailment already carried out is passed over; the IsDBNull test
                        ' comes first because fExecuted may be null on these rows.
                        If (Not IsDBNull(rs.Fields("fExecuted").Value)) AndAlso rs.Fields("fExecuted").Value <> 0 Then
                            rs.MoveNext()
                            Continue While
                        End If

                        zoneNumber = CInt(rs.Fields("fZoneNumber").Value)
                        ' Takes this zone's PK text out of the exclusion list so that its earlier
                        ' request can be switched off later in this pass. The quotes and comma
                        ' around it stay: 'A','B' with B removed becomes 'A','', and the empty
                        ' entry matches no zone.
                        excludedZonePKList = excludedZonePKList.Replace(CStr(rs.Fields("ZonePK").Value), "")

                    ElseIf rs.Fields("fExecuted").Value = 0 And Date.Now < EndThisDateTime Then
                        ' Do nothing.  Just allow the code to flow down

                    Else
                        ' A non-curtailment request that has already ended is skipped here;
                        ' switching it off is left to the deactivation stage.
                        rs.MoveNext()
                        Continue While
                    End If

                    ' Requests already executed only add their zone to the exclusion list above
                    ' and are not sent again.
                    If rs.Fields("fExecuted").Value <> 0 Then
                        rs.MoveNext()
                    Else

                        ' Null hour and minute fields count as 0. TotalMinutes is the requested
                        ' length: 2 hours and 30 minutes give 150.
                        TimeDuration = 0
                        If Not IsDBNull(rs.Fields("fTimeDuration").Value) Then TimeDuration = rs.Fields("fTimeDuration").Value
                        MinuteDuration = 0
                        If Not IsDBNull(rs.Fields("fDurationMinutes").Value) Then MinuteDuration = rs.Fields("fDurationMinutes").Value
                        TotalMinutes = TimeDuration * 60 + MinuteDuration

                        Dim minutesSinceStart As Long
                        minutesSinceStart = DateDiff(DateInterval.Minute, ThisDateTime, Date.Now)
                        ' Only the time that is left is sent, and never less than one minute. With
                        ' 150 minutes requested and a start 40 minutes ago, 110 is sent; with a
                        ' start 200 minutes ago the difference is -50 and 1 is sent.
                        TotalMinutes = Math.Max(1, TotalMinutes - minutesSinceStart)

                        If DEBUG_MODE_LINE_DETAIL Then
                            File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": processing " & rs.Fields("fPK").Value & vbCrLf)
                        End If

                        ' fBACnet = 0 selects the OPC path; any other value selects the external
                        ' BACnet write tool.
                        If rs.Fields("fBACnet").Value = 0 Then
                            ' is a macro 
                            If rs.Fields("fType").Value = CURTAIL_OVERRIDE AndAlso Not IsDBNull(rs.Fields("TEC.fEndDate").Value) Then
                                ' requesting macro is a CURTAIL
                                ' skip it if the end date and time of the curtailed request have already passed;
                                ' one with no curtailed request is sent, and only logged below

                                Dim cEndDate As Date = rs.Fields("TEC.fEndDate").Value
                                ' Combined with its date below, because the end of the curtailed
                                ' request is stored as a separate date and time.
                                Dim cEndTime As Date = rs.Fields("TEC.fEndTime").Value

                                cEndTime = New Date(cEndDate.Year, cEndDate.Month, cEndDate.Day, cEndTime.Hour, cEndTime.Minute, cEndTime.Second)


                                ' Once the curtailed request has already ended, there is
                                ' nothing left to curtail, and the row is skipped without counting
                                ' as a failure.
                                If cEndTime < DateTime.Now Then
                                    rs.MoveNext()
                                    Continue While
                                End If

                            End If

                            ' For curtailments SendOverrideRequest_to_ControlSystem skips its
                            ' read-before-write check, so the shorter remaining time is written
                            ' even when the device holds a longer one.
                            bValidRequest = SendOverrideRequest_to_ControlSystem(rs.Fields("fOPCTagName").Value, rs.Fields("fDeviceAddress").Value, rs.Fields("fInstanceNumber").Value, TotalMinutes, _
                                                                                 rs.Fields("fObjectCode").Value, rs.Fields("fAttribute").Value, rs.Fields("fType").Value)
                        Else

                            If TotalMinutes <= 0 Then

                            ElseIf Utilities.isASIC1Device(rs.Fields("fBACnetDeviceCode").Value) Then
                                ' BACnet rows choose their write by device code in this order, and
                                ' a code no test matches gets the generic activateBACnetDevice.
                                ' The ASIC1 and BACiQ writes carry no duration, so those zones
                                ' stay on until the deactivation stage switches them off.
                                bValidRequest = activateASIC1BACnetDevice(rs.Fields("fDeviceAddress").Value)

                            ElseIf Utilities.isASIC3Device(rs.Fields("fBACnetDeviceCode").Value) Then
                                bValidRequest = updateASIC3BACnetDevice(rs.Fields("fDeviceAddress").Value, rs.Fields("fInstanceNumber").Value, TotalMinutes)

                            ElseIf Utilities.isBACiQDevice(rs.Fields("fBACnetDeviceCode").Value) Then
                                bValidRequest = activateBACiQDevice(rs.Fields("fDeviceAddress").Value)

                            ElseIf Utilities.isJACEDevice(rs.Fields("fBACnetDeviceCode").Value) Then
                                bValidRequest = activateJACEDevice(rs.Fields("fDeviceAddress").Value, rs.Fields("fInstanceNumber").Value, TotalMinutes)

                            Else
                                bValidRequest = activateBACnetDevice(rs.Fields("fDeviceAddress").Value, rs.Fields("fInstanceNumber").Value, TotalMinutes)
                            End If
                        End If

                        ' bValidRequest is True only when the OPC send or the device tool reported
                        ' success for this row.
                        If bValidRequest Then
                            ' OK - successful exit
                            File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": OK " & rs.Fields("fPK").Value & vbCrLf)

                            'start build of successful activation notification msg
                            notificationEntry = rs.Fields("rRequestingUser").Value
                            'Requesting user ID
                            notificationEntry = notificationEntry & "~" & rs.Fields("ZoneName").Value
                            'Zone name
                            notificationEntry = notificationEntry & "~" & rs.Fields("fZoneNumber").Value
                            'Zone Number
                            notificationEntry = notificationEntry & "~" & ThisDateTime.ToString("MM/dd/yyyy HH.mm.s")
                            'Start time and date of request
                            notificationEntry = notificationEntry & "~" & EndThisDateTime.ToString("MM/dd/yyyy HH.mm.s")
                            'End time and date of request

                            If rs.Fields("fType").Value = CURTAIL_OVERRIDE Then
                                ' Each successful curtailment takes the next index from 1 up;
                                ' ReDim Preserve grows the arrays one slot at a time with one
                                ' spare, so after the first curtailment they run from 0 to 2.
                                iCurtailedRequestCount += 1
                                ReDim Preserve arrCurtailPKS(iCurtailedRequestCount + 1)
                                ReDim Preserve arrCurtailEndTime(iCurtailedRequestCount + 1)
                                ReDim Preserve arrCurtailEndDate(iCurtailedRequestCount + 1)
                                ' The 0 after the tilde marks a curtailment and the 1 below an
                                ' activation; the e-mail stage reads this field back as the
                                ' notification type and the text after it as the action.
                                notificationEntry &= "~0~is being deactivated at"

                                ' A curtailment with no curtailed request is stored as UNK, which
                                ' the update loop below only logs.
                                If Not IsDBNull(rs.Fields("rCurtailedRequest").Value) Then
                                    arrCurtailPKS(iCurtailedRequestCount) = rs.Fields("rCurtailedRequest").Value
                                Else
                                    arrCurtailPKS(iCurtailedRequestCount) = "UNK"
                                End If

                                ' The new end of the curtailed request is now plus the minutes
                                ' sent; time and date come from the same value, so the date moves
                                ' on when the sum crosses midnight: 23:50 plus 20 minutes gives
                                ' 00:10 the next day.
                                Curtail_EndTime = Date.Now
                                Curtail_EndDate = Date.Now
                                Curtail_EndTime = DateAdd(DateInterval.Minute, TotalMinutes, Curtail_EndTime)
                                Curtail_EndDate = DateAdd(DateInterval.Minute, TotalMinutes, Curtail_EndDate)

                                arrCurtailEndTime(iCurtailedRequestCount) = Curtail_EndTime
                                arrCurtailEndDate(iCurtailedRequestCount) = Curtail_EndDate

                            Else
                                notificationEntry &= "~1~is active until"
                            End If

                            RetryRequests.Remove(rs.Fields("fPK").Value)

                            Dim idx As Integer
                            ' The length before growing is the next free index; with the empty
                            ' slot 0, the first entry of a pass lands at index 1.
                            idx = Notifications.Length

                            ReDim Preserve Notifications(idx)
                            Notifications(idx) = notificationEntry

                        Else
                            ' OK - failure
                            File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": FAIL " & rs.Fields("fPK").Value & vbCrLf)
                            ' A row whose try count is null is never handed to RetryRequests here;
                            ' it only gets its count set to 1 below.
                            If Not IsDBNull(rs.Fields("fExecuteTryCount").Value) Then

                                ' With MAX_RETRY_COUNT at 5, a row whose stored count is 4 reaches
                                ' 5 on this failure and is handed to RetryRequests with its
                                ' remaining minutes and end time.
                                If (rs.Fields("fExecuteTryCount").Value + 1) >= MAX_RETRY_COUNT Then

                                    Dim deviceCode As Integer = 0
                                    ' A null device code is passed as 0.
                                    If Not IsDBNull(rs.Fields("fBACnetDeviceCode").Value) Then deviceCode = CInt(rs.Fields("fBACnetDeviceCode").Value)

                                    RetryRequests.Add(New RetryRequest( _
                                        CStr(rs.Fields("fPK").Value), _
                                        rs.Fields("fOPCTagName").Value, _
                                        rs.Fields("fDeviceAddress").Value, _
                                        rs.Fields("fInstanceNumber").Value, _
                                        TotalMinutes, _
                                        rs.Fields("fObjectCode").Value, _
                                        rs.Fields("fAttribute").Value, _
                                        rs.Fields("fType").Value, _
                                        rs.Fields("fZoneNumber").Value, _
                                        rs.Fields("ZoneName").Value, _
                                        rs.Fields("fBACnet").Value, _
                                        deviceCode, EndThisDateTime))

                                End If
                            End If

                        End If

                        ' The same result is tested again to write the log line and add the PK to
                        ' the success or failure lists.
                        If bValidRequest Then


                            ' st describes the length the user asked for, from the stored hour and
                            ' minute fields, while getHoursMins below describes the minutes
                            ' actually sent.
                            Dim st As String = getTimeString(TimeDuration, MinuteDuration)

                            If rs.Fields("fType").Value = CURTAIL_OVERRIDE Then


                                sNotification = "[" & Date.Now.ToLongTimeString & "] CURTAILED Zone #" & rs.Fields("fZoneNumber").Value & " in " & getHoursMins(TotalMinutes) & " (" & rs.Fields("ZoneName").Value & ")."
                                AddTextToList(sNotification, False)

                            Else

                                sNotification = "[" & Date.Now.ToLongTimeString &
                                    "] ACTIVATED Zone #" & rs.Fields("fZoneNumber").Value &
                                    " - " & getHoursMins(TotalMinutes) & " (" & rs.Fields("ZoneName").Value & "). User requested " & st &
                                   " starting at " & rs.Fields("fStartTime").Value & " on " & rs.Fields("fStartDate").Value

                                AddTextToList(sNotification, False)

                            End If

                            ' Builds a list such as 'A', 'B' for the single UPDATE that marks
                            ' these rows executed.
                            If inCount = 0 Then
                                inSuccessfulPKs = "'" & SqlText(rs.Fields("fPK").Value) & "'"
                                inCount += 1
                            Else
                                inSuccessfulPKs = inSuccessfulPKs & ", '" & SqlText(rs.Fields("fPK").Value) & "'"
                                inCount += 1
                            End If
                        Else
                            'which retry
                            sNotification = "[" & Date.Now.ToLongTimeString & "] FAIL - RETRY Zone #" & rs.Fields("fZoneNumber").Value & " (" & rs.Fields("ZoneName").Value & ")  DUMP = " &
                                               rs.Fields("fOPCTagName").Value & " || " &
                                               rs.Fields("fDeviceAddress").Value & " || " &
                                               rs.Fields("fInstanceNumber").Value & " || " &
                                               rs.Fields("fTimeDuration").Value & " || " &
                                               rs.Fields("fObjectCode").Value & " || " &
                                               rs.Fields("fAttribute").Value & " || " &
                                               rs.Fields("fPK").Value

                            AddTextToList(sNotification, False)


                            Dim failTime As Date = Date.Now

                            EXECUTE_EVENT_TIME = "#" & failTime.ToString("T") & "#"
                            EXECUTE_EVENT_DATE = "#" & failTime.ToString("d") & "#"


                            Dim nextTry As Integer = 1
                            ' The new try count is the stored count plus one, or 1 when it is
                            ' null, and picks the slot so all rows reaching the same count are
                            ' updated together.
                            If Not IsDBNull(rs.Fields("fExecuteTryCount").Value) Then
                                nextTry = rs.Fields("fExecuteTryCount").Value + 1
                            End If

                            ' The query leaves out stored counts above MAX_RETRY_COUNT, so the new
                            ' count is at most 6 and fits the seven slots of inFailedPKs.
                            If nextTry < inFailedPKs.Length Then
                                If inFailedPKs(nextTry) = "" Then
                                    inFailedPKs(nextTry) = "'" & SqlText(rs.Fields("fPK").Value) & "'"
                                    ' Counts failures only so the batch update below can be
                                    ' skipped when there are none.
                                    idxCount += 1
                                Else
                                    inFailedPKs(nextTry) &= ", '" & SqlText(rs.Fields("fPK").Value) & "'"
                                    idxCount += 1
                                End If
                            End If

                        End If

                        rs.MoveNext()
                    End If
                End If

            End While

            ' UPDATES TO DB
            Dim updateTime As Date = Date.Now

            ' One timestamp for all batched updates of the activation stage; the same # literals
            ' are passed to RetryAll below.
            EXECUTE_EVENT_TIME = "#" & updateTime.ToString("T") & "#"
            EXECUTE_EVENT_DATE = "#" & updateTime.ToString("d") & "#"


            ' Moves the end of each curtailed request to when its curtailment's remaining time
            ' runs out. The date is written as MM/dd/yyyy because Jet reads # date literals month
            ' first.
            If iCurtailedRequestCount > 0 Then
                For i As Integer = 1 To iCurtailedRequestCount
                    If arrCurtailPKS(i) <> "UNK" Then

                        sSQL = "UPDATE tbl_Executed_Overrides SET " _
                            & " fEndTime = #" & arrCurtailEndTime(i).ToString("hh:mm:ss tt") & "#, fEndDate = #" & arrCurtailEndDate(i).ToString("MM/dd/yyyy") & "# " _
                            & "WHERE fPK = '" & SqlText(arrCurtailPKS(i)) & "'"

                        activeConn.Execute(sSQL)
                    Else
                        File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": unknown rCurtail PK " & vbCrLf)
                    End If

                Next
            End If

            If inCount > 0 Then
                If DEBUG_MODE_LINE_DETAIL Then
                    File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": SuccessfulPKs = " & inSuccessfulPKs & vbCrLf)
                End If

                ' Marks every successful row executed in one statement, which keeps them out of
                ' the send path on later passes.
                sSQL = "UPDATE tbl_Executed_Overrides SET fExecuted = 1, " _
                    & " fSchedulerExecuteTime = " & EXECUTE_EVENT_TIME & ", fSchedulerExecuteDate = " & EXECUTE_EVENT_DATE & " " _
                    & "WHERE fPK IN (" & inSuccessfulPKs & ")"

                activeConn.Execute(sSQL)

            End If

            If idxCount > 0 Then
                ' Starts at 1 because a new try count is never below 1, so slot 0 stays empty.
                For idxID As Integer = 1 To inFailedPKs.Length - 1

                    If inFailedPKs(idxID) <> "" Then

                        If DEBUG_MODE_LINE_DETAIL Then
                            File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": FailedPKs(" & idxID & ") = " & inFailedPKs(idxID) & vbCrLf)
                        End If

                        ' Sets the try count to the slot index: slot 2 holds rows whose stored
                        ' count was 1 and that failed again in this pass.
                        sSQL =
                            "UPDATE tbl_Executed_Overrides" &
                            " SET fExecuteTryCount = " & idxID &
                            ", fSchedulerExecuteTime = " & EXECUTE_EVENT_TIME &
                            ", fSchedulerExecuteDate = " & EXECUTE_EVENT_DATE &
                            " WHERE fPK IN (" & inFailedPKs(idxID) & ")"
                        activeConn.Execute(sSQL)

                    End If

                Next
            End If

            File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ":" & vbCrLf)

            ' Runs after the batched updates, with the same open connection and the
            ' activation-stage timestamp.
            RetryRequests.RetryAll(activeConn, EXECUTE_EVENT_TIME, EXECUTE_EVENT_DATE)

            ''''''''''''''''''''''''''''''''''
            ' DEACTIVATION LOGIC

            Try

                ' limiting the window of time for deactivation checks to be from -1 hour and 10 minutes from current datetime stamp
                timeString = DateAdd("n", -10, Date.Now).ToString("T")
                ' One hour before now; the two strings derived from it below follow the same
                ' midnight rule as in the activation stage.
                timeCurrent = DateAdd("h", -1, Date.Now)

                curTimeFromOldestEventSTartDateTime = timeCurrent.Date.ToString("d")

                If timeCurrent.Date < DateAdd("n", 1, Date.Now).Date Then
                    curTimeFromOldestEventStartDTAdjusted = "12:00:00 AM"
                Else
                    curTimeFromOldestEventStartDTAdjusted = timeCurrent.ToString("T")
                End If

                ' Yesterday's date, used for the second condition of the deactivation query.
                Dim filterTime As Date = DateAdd("d", -1, Date.Now())

                ' two conditionals: first
                '   if we are within the day
                '       then compare endTime is less then now
                ' second 
                '   if the request ended yesterday
                '       then compare endTime is at or after now
                sSQL = "SELECT DISTINCT fEndTime, fEndDate, fType, rCurtailedRequest, " _
                    & " fTimeDuration, fDurationMinutes, fStartDate, fStartTime, rRequestingUser, " _
                    & " fCallConfirmedTime, fCallConfirmedDate, fExecuteTryCount, tbl_Executed_Overrides.fPK as fPK, " _
                    & " fDeviceAddress, fBACnetDeviceCode, fInstanceNumber, fZoneNumber, fName, fDeactivateTryCount  " _
                    & " FROM tbl_Executed_Overrides INNER JOIN tbl_Zone ON tbl_Executed_Overrides.rZone = tbl_Zone.fPK  " _
                    & " WHERE fBACnet <> 0 AND fExecuted = 1 AND fDeactivatedTime IS NULL AND " _
                    & " (fDeactivateTryCount IS NULL or (fDeactivateTryCount < 50)) AND " _
                    & " ((fEndTime < #" & Date.Now.ToString("T") & "# AND fEndDate = #" & curDayString & "#) OR " _
                    & "(fEndDate = #" & filterTime.ToString("MM/dd/yyyy") & "# AND fEndTime >= #" & Date.Now.ToString("T") & "# ))"
                ' Zones with a running request found in the activation stage are left out, so an
                ' ended request does not switch off a zone that a later request still needs. Only
                ' rows with fBACnet set are selected; OPC zones get their duration in the
                ' activation write.
                If excludedZonePKList.Trim.Length > 0 Then
                    sSQL = sSQL & " AND rZone NOT IN (" & excludedZonePKList & ")"
                End If


                ' Slots start as empty strings so the = "" tests and &= appends below work.
                For idx As Integer = 0 To inFailedDeactivationPKs.Length - 1
                    inFailedDeactivationPKs(idx) = ""
                Next

                If DEBUG_MODE_LINE_DETAIL Then
                    File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": sSQL (deac bac all) =" & sSQL & vbCrLf)
                End If

                ' The activation recordset is closed before rs is reused; bConnectionOpened stays
                ' True so the Finally closes the new one.
                rs.Close()
                rs = activeConn.Execute(sSQL)
                bConnectionOpened = True

                Dim bIssue As Boolean = False
                If Not rs.EOF Then
                    rs.MoveFirst()

                    While rs.EOF = False


                        Dim deviceAddress As Long
                        ' The address is read as Long to match the device helpers; CLng fails on a
                        ' null address, and that exception ends the whole deactivation stage in
                        ' its catch.
                        deviceAddress = CLng(rs.Fields("fDeviceAddress").Value)

                        Dim failInvalidCount As Integer = 0
                        ' The stored deactivation try count, or 0 when null, is raised by one on
                        ' failure and picks the slot.
                        If Not IsDBNull(rs.Fields("fDeactivateTryCount").Value) Then failInvalidCount = CInt(rs.Fields("fDeactivateTryCount").Value)

                        ' Same device order as the activation stage, so each zone is switched off
                        ' by the counterpart of the write that switched it on.
                        If Utilities.isASIC1Device(rs.Fields("fBACnetDeviceCode").Value) Then
                            bValidRequest = deactivateASIC1BACnetDevice(deviceAddress)

                        ElseIf Utilities.isASIC3Device(rs.Fields("fBACnetDeviceCode").Value) Then
                            bValidRequest = deactivateASIC3BACnetDevice(deviceAddress, rs.Fields("fInstanceNumber").Value)

                        ElseIf Utilities.isBACiQDevice(rs.Fields("fBACnetDeviceCode").Value) Then
                            bValidRequest = deactivateBACiQDevice(deviceAddress)

                        ElseIf Utilities.isJACEDevice(rs.Fields("fBACnetDeviceCode").Value) Then
                            bValidRequest = deactivateJACEDevice(deviceAddress, rs.Fields("fInstanceNumber").Value)

                        Else
                            bValidRequest = deactivateBACnetDevice(deviceAddress, rs.Fields("fInstanceNumber").Value)

                        End If

                        If bValidRequest Then
                            ' OK - successful exit

                            sNotification = "[" & Date.Now.ToLongTimeString & "] DEACTIVATED Zone #" & rs.Fields("fZoneNumber").Value & " - (" & rs.Fields("fName").Value & ")"
                            ' The line goes to the log file.
                            AddTextToList(sNotification, False)

                            If strExecutedDeactivationPKs.Trim.Length = 0 Then
                                strExecutedDeactivationPKs = "'" & SqlText(rs.Fields("fPK").Value) & "'"
                            Else
                                strExecutedDeactivationPKs = strExecutedDeactivationPKs & ", '" & SqlText(rs.Fields("fPK").Value) & "'"
                            End If
                        Else
                            ' Set on any failure so the batched try-count updates below run only
                            ' when needed.
                            bIssue = True

                            'which retry
                            failInvalidCount += 1


                            sNotification = "[" & Date.Now.ToLongTimeString & "] Deactivation FAILED Zone #" & rs.Fields("fZoneNumber").Value & " - (" & rs.Fields("fName").Value & ")"
                            AddTextToList(sNotification, False)

                            ' When any deactivation fails, the timestamp later passed to
                            ' RetryAllDeactivations becomes the time of the last failure; when
                            ' none fails it stays the activation-stage time.
                            EXECUTE_EVENT_TIME = "#" & Date.Now.ToString("T") & "#"
                            EXECUTE_EVENT_DATE = "#" & Date.Now.ToString("d") & "#"

                            ' The query keeps stored counts below 50, so the new count is at most
                            ' 50 and fits inFailedDeactivationPKs: a stored 49 becomes 50 and
                            ' lands in the last slot.
                            If inFailedDeactivationPKs(failInvalidCount) = "" Then
                                inFailedDeactivationPKs(failInvalidCount) = "'" & SqlText(rs.Fields("fPK").Value) & "'"
                            Else
                                inFailedDeactivationPKs(failInvalidCount) &= ", '" & SqlText(rs.Fields("fPK").Value) & "'"
                            End If


                            ' hand the request to the retry list once it has failed too often
                            If Not IsDBNull(rs.Fields("fDeactivateTryCount").Value) Then
                                ' As in the activation stage, a null stored count never sends the
                                ' row to RetryDeactivations here; it only gets its count set to 1.
                                If CInt(rs.Fields("fDeactivateTryCount").Value) + 1 >= MAX_DEACTIVATE_TRY_COUNT Then

                                    RetryDeactivations.Add(New RetryDeactivation( _
                                        CStr(rs.Fields("fPK").Value), _
                                        CInt(rs.Fields("fDeviceAddress").Value), _
                                        CInt(rs.Fields("fInstanceNumber").Value), _
                                        CInt(rs.Fields("fBACnetDeviceCode").Value), _
                                        CInt(rs.Fields("fType").Value), _
                                        CInt(rs.Fields("fZoneNumber").Value), _
                                        CStr(rs.Fields("fName").Value)))

                                End If
                            End If

                        End If


                        rs.MoveNext()
                    End While


                End If

                ' Closed here before the next statements; the second Close in the Finally fails
                ' quietly inside its own Try.
                rs.Close()


                If strExecutedDeactivationPKs.Trim.Length > 0 Then

                    ' Setting fDeactivatedTime takes these rows out of the deactivation query on
                    ' later passes.
                    sSQL = "UPDATE tbl_Executed_Overrides SET " _
                        & " fDeactivatedTime = #" & Date.Now.ToString("MM/dd/yyyy hh:mm tt") & "# " _
                        & "WHERE fPK IN (" & strExecutedDeactivationPKs & ")"

                    activeConn.Execute(sSQL)

                    If DEBUG_MODE_LINE_DETAIL Then
                        File.AppendAllText(Me.LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": sSQL (deac bac inst) =" & sSQL & vbCrLf)
                    End If
                End If

                If bIssue Then

                    ' Each slot sets fDeactivateTryCount to its index; rows that reach 50 drop out
                    ' of the deactivation query for good.
                    For idxID As Integer = 1 To inFailedDeactivationPKs.Length - 1

                        If inFailedDeactivationPKs(idxID).Trim.Length > 0 Then

                            ' record the fails in the database so that  the code above does not check the failed records again and again
                            sSQL = "UPDATE tbl_Executed_Overrides SET " _
                                & " fDeactivateTryCount = " & idxID _
                                & " WHERE fPK IN (" & inFailedDeactivationPKs(idxID) & ")"

                            activeConn.Execute(sSQL)

                            If DEBUG_MODE_LINE_DETAIL Then
                                File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": sSQL (deac bac failed[" & idxID & "]) =" & sSQL & vbCrLf)
                            End If
                        End If
                    Next


                End If


                ' retry the deactivations that have failed too often
                RetryDeactivations.RetryAllDeactivations(activeConn, EXECUTE_EVENT_TIME, EXECUTE_EVENT_DATE)


                '----------------------------------------------
                ' QUEUE E-MAIL NOTIFICATIONS FOR THE REQUESTING USERS
                '----------------------------------------------
                If Notifications.Length > 1 Then
                    ' Each entry splits on ~ into seven parts in the order it was built: user PK,
                    ' zone name, zone number, start, end, type and action.
                    For ix As Integer = 1 To Notifications.Length - 1

                        ' The positions here match the order in which notificationEntry was built
                        ' during activation.
                        Dim notificationParts() As String = Notifications(ix).Split("~"c)
                        Dim RequestingUser_PK As String = notificationParts(0)
                        Dim Zone_Name As String = notificationParts(1)
                        Dim notifyZoneNumber As Integer = CInt(notificationParts(2))
                        Dim sStartTime As String = notificationParts(3)
                        Dim sEndTime As String = notificationParts(4)
                        Dim notificationType As Integer = CInt(notificationParts(5))
                        Dim sAction As String = notificationParts(6)
                        Dim RequestingUser_Name As String = ""
                        Dim RequestingUser_Email As String = ""
                        Dim rsUser As Recordset

                        'Get the user's name and email address
                        rsUser = activeConn.Execute("SELECT fFirstName, fLastName, fEmail FROM tbl_USER WHERE fPK = '" & SqlText(RequestingUser_PK) & "'")

                        ' A user with no row, or with a null e-mail, gets no notification; rsUser
                        ' is closed on every branch.
                        If Not rsUser.EOF Then

                            rsUser.MoveFirst()

                            RequestingUser_Name = rsUser.Fields(0).Value & " " & rsUser.Fields(1).Value

                            If Not IsDBNull(rsUser.Fields("fEmail").Value) Then

                                RequestingUser_Email = CStr(rsUser.Fields("fEmail").Value)

                                rsUser.Close()
                                ' One row per notification, with fSent set to 0 and a fresh key
                                ' from CreatePrimaryKey with prefix 92; text values go through
                                ' SqlText so quotes in names do not break the statement.
                                activeConn.Execute("INSERT INTO tbl_Notifications (fPK, fEmail, fUser, fStartTime, fEndTime, fZone, fAction, fType, fZoneNumber, fSent) " _
                                                   & " VALUES ('" & CreatePrimaryKey("92") & "','" & SqlText(RequestingUser_Email) & "','" & SqlText(RequestingUser_Name) & "',#" & sStartTime & "#,#" & sEndTime & "#,'" & SqlText(Zone_Name) & "','" _
                                                   & SqlText(sAction) & "'," & notificationType & "," & notifyZoneNumber & ",0)")

                            Else
                                rsUser.Close()
                            End If

                        Else
                            rsUser.Close()
                        End If

                    Next
                End If

            Catch ex As Exception
                ' Errors from the deactivation stage are caught here, so the activation results
                ' already written in this pass stay in the database.
                File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": Error in Deactivation Logic" & vbCrLf)
                File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": " & ex.ToString & vbCrLf)
            End Try

        Catch ex As Exception
            ' Any other error of the pass is only logged; the Finally still runs.
            File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": Error in TimerFireEvent" & vbCrLf)
            File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": " & ex.ToString & vbCrLf)
        Finally
            Try
                If bConnectionOpened = True Then
                    ' Wrapped in Try because rs may already be closed by the deactivation stage.
                    rs.Close()
                End If
            Catch
            End Try
            Try
                ' The connection is closed after every pass; the next pass opens it again through
                ' OpenDB_Connection.
                activeConn.Close()
            Catch ex7 As Exception

            End Try
            ' The flag is cleared before the timer is rearmed, so the next tick cannot find it
            ' still set.
            Me.skipProcessing = False
            Me.oTimer.Change(TIMER_INTERVAL, TIMER_INTERVAL)
            If DEBUG_MODE_TIMER_FIRE Then
                File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": EXIT " & vbCrLf)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when another user's executed request on the zone ends after the proposed end
    ''' time, that is the scheduled start plus newDuration minutes, on the same day or on a later
    ''' date. The inner join with tbl_User means requests whose user row is gone are not counted.
    ''' With a start at 14:00 and 90 minutes, the scan time is 15:30: a request ending at 16:00 that
    ''' day conflicts and one ending at 15:00 does not. Uses activeConn, which must be open.
    ''' </summary>
    Public Function ConflictOnThisZone(ByVal scheduledStartDateTime As Date, _
                                       ByVal newDuration As Integer, _
                                       ByVal sZonePK As String, _
                                       ByVal sUserPK As String) As Boolean

        Dim bConflict As Boolean = False

        Dim rs As Recordset
        Dim scanTime As Date
        Dim scanDate As DateTime


        ' The proposed end is split into a time for the fEndTime test and a date with no time part
        ' for the fEndDate tests.
        scanTime = DateAdd(DateInterval.Minute, newDuration, scheduledStartDateTime)
        scanDate = New Date(scanTime.Year, scanTime.Month, scanTime.Day)

        rs = activeConn.Execute("SELECT TEO.fPK, rTenant FROM tbl_Executed_Overrides TEO " _
                                & "INNER JOIN tbl_User TU on TEO.rRequestingUser = TU.fPK " _
                                & " WHERE rZone = '" & SqlText(sZonePK) & "' " _
                                & " AND rRequestingUser <> '" & SqlText(sUserPK) & "' " _
                                & " AND fExecuted = 1 AND ((fEndTime > #" & scanTime.ToString("T") & "# AND fEndDate = #" & scanDate.ToString("d") & "#)" _
                                & "                                    OR (fEndDate > #" & scanDate.ToString("d") & "#))")
        If DEBUG_MODE_CURTAILMENT Then
            File.AppendAllText(Me.LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": SELECT fPK FROM tbl_Executed_Overrides WHERE rZone = '" & sZonePK & "' " _
                               & " AND rRequestingUser <> '" & sUserPK & "' AND fExecuted = 1 AND ((fEndTime > #" & scanTime.ToString("T") & "# AND fEndDate = #" & scanDate.ToString("d") & "#)  " _
                               & "OR (fEndDate > #" & scanDate.ToString("d") & "#))")
        End If

        ' any such request is a conflict
        bConflict = Not rs.EOF

        If bConflict Then
            ' Moves to the first conflicting row only so its PK can be logged.
            rs.MoveFirst()
            If DEBUG_MODE_CURTAILMENT Then
                File.AppendAllText(Me.LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": " _
                         & "conflicted with " & rs.Fields("fPK").Value & vbCrLf)
            End If
        End If

        Return bConflict

    End Function

    ''' <summary>
    ''' Moves the request's end to now plus newMinutes and returns True whenever the UPDATE ran
    ''' without an exception, also when no row has that PK. The time is written as hh:mm tt, so
    ''' seconds are dropped; at 23:50 with 20 minutes the end becomes 12:10 AM on the next day's
    ''' date. Errors are logged and give False.
    ''' </summary>
    Public Function updateCurtailedRequest(ByVal theCurtailedRequestPK As String, _
                                           ByVal newMinutes As Integer) As Boolean

        Dim bUpdated As Boolean = False

        Try

            Dim EndTime As Date = Date.Now
            Dim EndDate As Date = Date.Now
            EndTime = DateAdd(DateInterval.Minute, newMinutes, EndTime)
            EndDate = DateAdd(DateInterval.Minute, newMinutes, EndDate)

            activeConn.Execute("UPDATE tbl_Executed_Overrides SET " _
                               & " fEndTime = #" & EndTime.ToString("hh:mm tt") & "#, fEndDate = #" & EndDate.ToString("MM/dd/yyyy") & "# " _
                               & "WHERE fPK = '" & SqlText(theCurtailedRequestPK) & "'")

            bUpdated = True

        Catch ex As Exception
            File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": " & ex.Message & vbCrLf)
            File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": " & ex.ToString & vbCrLf)
            File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": " & ex.StackTrace & vbCrLf)
        End Try

        Return bUpdated

    End Function

    ''' <summary>
    ''' Runs the external write tool in the BACnet tools folder and treats the write as done only
    ''' when its output contains Acknowledged!. The output is read to the end before WaitForExit, so
    ''' the tool cannot block on a full output pipe while this thread waits. Any exception is sent
    ''' to AddTextToList and the result stays False.
    ''' </summary>
    Public Shared Function deactivateBACnetDevice(ByVal devAddress As Long, ByVal devInstance As Integer) As Boolean
        Dim oProcess As New Process
        Dim bacTools As New DirectoryInfo("C:\ZALDETIA Controls\BACnetTools")
        Dim devWrite As Boolean

        Try
            oProcess.StartInfo.WorkingDirectory = bacTools.FullName
            oProcess.StartInfo.UseShellExecute = False
            oProcess.StartInfo.RedirectStandardOutput = True
            oProcess.StartInfo.CreateNoWindow = True
            ' Writes 0 minutes to the point that activateBACnetDevice sets.
            oProcess.StartInfo.Arguments = " " & devAddress & " 2 " & devInstance & " 85 1 -1 2 0"
            oProcess.StartInfo.FileName = "c:\ZALDETIA Controls\BACnetTools\bacwp.exe"
            oProcess.Start()

            Dim strOutput As String = oProcess.StandardOutput.ReadToEnd
            devWrite = strOutput.IndexOf("Acknowledged!") > -1

            If DEBUG_MODE_LINE_DETAIL Then
                File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ":  BACnet deactivate (" & devAddress & "): " & strOutput & vbCrLf)
            End If

            oProcess.WaitForExit()

        Catch ex As Exception
            AddTextToList("Error: " & ex.Message)
        End Try

        Return devWrite

    End Function

    ''' <summary>
    ''' Same tool call as the other device writes, but the instance field is fixed in the argument
    ''' string, so no instance number is taken, and the value written is
    ''' DEFAULT_ASIC1_SCHEDULE_STATE.
    ''' </summary>
    Public Shared Function deactivateASIC1BACnetDevice(ByVal devAddress As Long) As Boolean
        Dim oProcess As New Process
        Dim bacTools As New DirectoryInfo("C:\ZALDETIA Controls\BACnetTools")
        Dim devWrite As Boolean

        Try
            oProcess.StartInfo.WorkingDirectory = bacTools.FullName
            oProcess.StartInfo.UseShellExecute = False
            oProcess.StartInfo.RedirectStandardOutput = True
            oProcess.StartInfo.CreateNoWindow = True
            oProcess.StartInfo.Arguments = " " & devAddress & " 19 2 85 1 -1 2 " & DEFAULT_ASIC1_SCHEDULE_STATE
            oProcess.StartInfo.FileName = "c:\ZALDETIA Controls\BACnetTools\bacwp.exe"
            oProcess.Start()

            Dim strOutput As String = oProcess.StandardOutput.ReadToEnd
            devWrite = strOutput.IndexOf("Acknowledged!") > -1

            If DEBUG_MODE_LINE_DETAIL Then
                File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": " & " ASIC1 deactivate (" & devAddress & "): " & strOutput & vbCrLf)
            End If

            oProcess.WaitForExit()

        Catch ex As Exception
            AddTextToList("Error: " & ex.Message)
        End Try

        Return devWrite

    End Function

    ''' <summary>
    ''' Switches off by writing OVERRIDE_UNOCCUPIED through the same call that activateJACEDevice
    ''' uses for a duration.
    ''' </summary>
    Public Shared Function deactivateJACEDevice(ByVal devAddress As Long, ByVal devInstance As Integer) As Boolean
        Return updateJACEDevice(devAddress, devInstance, OVERRIDE_UNOCCUPIED)
    End Function

    Public Shared Function activateJACEDevice(ByVal devAddress As Long, ByVal devInstance As Integer, ByVal duration As Integer) As Boolean
        Return updateJACEDevice(devAddress, devInstance, duration)
    End Function

    ''' <summary>
    ''' Shared by activation and deactivation of this device kind; only the last argument differs.
    ''' Success again depends on Acknowledged! appearing in the tool's output.
    ''' </summary>
    Public Shared Function updateJACEDevice(ByVal devAddress As Long, ByVal devInstance As Integer, ByVal duration As Double) As Boolean
        Dim oProcess As New Process
        Dim bacTools As New DirectoryInfo("C:\ZALDETIA Controls\BACnetTools")
        Dim devWrite As Boolean

        Try
            oProcess.StartInfo.WorkingDirectory = bacTools.FullName
            oProcess.StartInfo.UseShellExecute = False
            oProcess.StartInfo.RedirectStandardOutput = True
            oProcess.StartInfo.CreateNoWindow = True
            oProcess.StartInfo.Arguments = " " & devAddress & " 2 " & devInstance & " 85 6 -1 4 " & duration
            oProcess.StartInfo.FileName = "c:\ZALDETIA Controls\BACnetTools\bacwp.exe"
            oProcess.Start()

            Dim strOutput As String = oProcess.StandardOutput.ReadToEnd
            devWrite = strOutput.IndexOf("Acknowledged!") > -1

            If DEBUG_MODE_LINE_DETAIL Then
                File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": " & " BACnet activate (" & devAddress & "): " & strOutput & vbCrLf)
            End If

            oProcess.WaitForExit()

        Catch ex As Exception
            AddTextToList("Error: " & ex.Message)
        End Try

        Return devWrite

    End Function


    ''' <summary>
    ''' Both BACiQ calls go through updateBACiQDeviceStatus and differ only in the value written.
    ''' </summary>
    Public Shared Function activateBACiQDevice(ByVal devAddress As Long) As Boolean
        Return updateBACiQDeviceStatus(devAddress, OVERRIDE_BACIQ_TO_OCCUPIED)

    End Function

    Public Shared Function deactivateBACiQDevice(ByVal devAddress As Long) As Boolean
        Return updateBACiQDeviceStatus(devAddress, OVERRIDE_UNOCCUPIED)
    End Function

    ''' <summary>
    ''' Writes duration to the given instance; deactivateASIC3BACnetDevice calls this with
    ''' OVERRIDE_UNOCCUPIED in place of a duration.
    ''' </summary>
    Public Shared Function updateASIC3BACnetDevice(ByVal devAddress As Long, ByVal devInstance As Integer, ByVal duration As Integer) As Boolean
        Dim oProcess As New Process
        Dim bacTools As New DirectoryInfo("C:\ZALDETIA Controls\BACnetTools")
        Dim devWrite As Boolean

        Try
            oProcess.StartInfo.WorkingDirectory = bacTools.FullName
            oProcess.StartInfo.UseShellExecute = False
            oProcess.StartInfo.RedirectStandardOutput = True
            oProcess.StartInfo.CreateNoWindow = True
            oProcess.StartInfo.Arguments = " " & devAddress & " 2 " & devInstance & " 85 1 -1 4 " & duration

            oProcess.StartInfo.FileName = "c:\ZALDETIA Controls\BACnetTools\bacwp.exe"
            oProcess.Start()

            Dim strOutput As String = oProcess.StandardOutput.ReadToEnd
            devWrite = strOutput.IndexOf("Acknowledged!") > -1

            If DEBUG_MODE_LINE_DETAIL Then
                File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ":  ASIC3 update (" & devAddress & "): " & strOutput & vbCrLf)
            End If

            oProcess.WaitForExit()

        Catch ex As Exception
            AddTextToList("Error: " & ex.Message)
        End Try

        Return devWrite
    End Function

    ''' <summary>
    ''' The same fixed point that deactivateASIC1BACnetDevice writes, here set to
    ''' OVERRIDE_ASIC1_TO_OCCUPIED; no duration is sent.
    ''' </summary>
    Public Shared Function activateASIC1BACnetDevice(ByVal devAddress As Long) As Boolean
        Dim oProcess As New Process
        Dim bacTools As New DirectoryInfo("C:\ZALDETIA Controls\BACnetTools")
        Dim devWrite As Boolean

        Try
            oProcess.StartInfo.WorkingDirectory = bacTools.FullName
            oProcess.StartInfo.UseShellExecute = False
            oProcess.StartInfo.RedirectStandardOutput = True
            oProcess.StartInfo.CreateNoWindow = True
            oProcess.StartInfo.Arguments = " " & devAddress & " 19 2 85 1 -1 2 " & OVERRIDE_ASIC1_TO_OCCUPIED
            oProcess.StartInfo.FileName = "c:\ZALDETIA Controls\BACnetTools\bacwp.exe"
            oProcess.Start()

            Dim strOutput As String = oProcess.StandardOutput.ReadToEnd

            devWrite = strOutput.IndexOf("Acknowledged!") > -1

            If DEBUG_MODE_LINE_DETAIL Then
                File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ":  ASIC1 activate (" & devAddress & "): " & strOutput & vbCrLf)
            End If

            oProcess.WaitForExit()

        Catch ex As Exception
            AddTextToList("Error: " & ex.Message)
        End Try

        Return devWrite

    End Function


    ''' <summary>
    ''' Writes writeValue to the device through the tool; only the label in the debug log depends on
    ''' whether writeValue is 0.
    ''' </summary>
    Public Shared Function updateBACiQDeviceStatus(ByVal devAddress As Long, ByVal writeValue As Integer) As Boolean

        Dim oProcess As New Process
        Dim bacTools As New DirectoryInfo("C:\ZALDETIA Controls\BACnetTools")
        Dim devWrite As Boolean

        Try
            oProcess.StartInfo.WorkingDirectory = bacTools.FullName
            oProcess.StartInfo.UseShellExecute = False   ' directs it to the local bacwp directory
            oProcess.StartInfo.RedirectStandardOutput = True
            oProcess.StartInfo.CreateNoWindow = True
            oProcess.StartInfo.Arguments = " " & devAddress & " 5 1 85 1 -1 9 " & writeValue
            oProcess.StartInfo.FileName = "c:\ZALDETIA Controls\BACnetTools\bacwp.exe"
            oProcess.Start()

            Dim strOutput As String = oProcess.StandardOutput.ReadToEnd
            devWrite = strOutput.IndexOf("Acknowledged!") > -1

            Dim actionString As String = If(writeValue = 0, "deactivate", "activate")

            If DEBUG_MODE_LINE_DETAIL Then
                File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ":  BACiQ " & actionString & " (" & devAddress & "): " & strOutput & vbCrLf)
            End If

            oProcess.WaitForExit()

        Catch ex As Exception
            AddTextToList("Error: " & ex.Message)
        End Try

        Return devWrite

    End Function


    ''' <summary>
    ''' Writes the duration in minutes to the point that deactivateBACnetDevice sets to 0.
    ''' </summary>
    Public Shared Function activateBACnetDevice(ByVal devAddress As Long, ByVal devInstance As Integer, ByVal duration As Integer) As Boolean
        Dim oProcess As New Process
        Dim bacTools As New DirectoryInfo("C:\ZALDETIA Controls\BACnetTools")
        Dim devWrite As Boolean

        Try

            oProcess.StartInfo.WorkingDirectory = bacTools.FullName
            oProcess.StartInfo.UseShellExecute = False
            oProcess.StartInfo.RedirectStandardOutput = True
            oProcess.StartInfo.CreateNoWindow = True
            oProcess.StartInfo.Arguments = " " & devAddress & " 2 " & devInstance & " 85 1 -1 2 " & duration
            oProcess.StartInfo.FileName = "c:\ZALDETIA Controls\BACnetTools\bacwp.exe"
            oProcess.Start()

            Dim strOutput As String = oProcess.StandardOutput.ReadToEnd
            devWrite = strOutput.IndexOf("Acknowledged!") > -1

            If DEBUG_MODE_LINE_DETAIL Then
                File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ":  BACnet activate (" & devAddress & "): " & strOutput & vbCrLf)
            End If

            oProcess.WaitForExit()

        Catch ex As Exception
            AddTextToList("Error: " & ex.Message)
        End Try

        Return devWrite


    End Function

    Public Shared Function deactivateASIC3BACnetDevice(ByVal devAddress As Long, ByVal devInstance As Integer) As Boolean
        ' Switching off is an ASIC3 update with OVERRIDE_UNOCCUPIED as the duration.
        Return updateASIC3BACnetDevice(devAddress, devInstance, OVERRIDE_UNOCCUPIED)
    End Function

    ''' <summary>
    ''' Switches one zone on for duration minutes, as RetryRequests.RetryAll does: BACnet zones
    ''' through bacwp, picked by device code, all others through the OPC server. AllowPassCheck is
    ''' taken and not used.
    ''' </summary>
    Public Shared Function ActivateDeviceZone(ByVal OPCtag As String, ByVal duration As Double, ByVal Address As Integer, ByVal InstanceNum As Integer, ByVal Type As Integer, ByVal ObjectCode As String, ByVal Attribute As String, ByVal IsBacnet As Boolean, ByVal BACnetDeviceCode As Integer, Optional ByVal AllowPassCheck As Integer = 0) As Boolean
        If Not IsBacnet Then
            Return SendOverrideRequest_to_ControlSystem(OPCtag, Address, InstanceNum, duration, ObjectCode, Attribute, Type)
        ElseIf Utilities.isASIC1Device(BACnetDeviceCode) Then
            Return activateASIC1BACnetDevice(Address)
        ElseIf Utilities.isBACiQDevice(BACnetDeviceCode) Then
            Return activateBACiQDevice(Address)
        ElseIf Utilities.isASIC3Device(BACnetDeviceCode) Then
            Return updateASIC3BACnetDevice(Address, InstanceNum, duration)
        End If
        Return activateBACnetDevice(Address, InstanceNum, duration)
    End Function

    ''' <summary>
    ''' Writes RequestedTime to one OPC item and returns True when the write succeeded and a read
    ''' back gives at least RequestedTime - 1, or, for non-curtailments, when the device already
    ''' held at least the request before writing. Each call adds a group named from
    ''' Unique_ClientHandle, adds one item, reads once, writes up to OPC_WRITE_RETRY_COUNT times,
    ''' verifies, and in Finally removes the item and all groups.
    ''' </summary>
    Public Shared Function SendOverrideRequest_to_ControlSystem(ByVal OPCDevice As String, ByVal OPCAddress As Integer, ByVal InstanceNum As Integer, ByVal RequestedTime As Integer, ByVal ObjectType As String, ByVal ObjectAttribute As String, ByVal requestType As Integer) As Boolean
        ' The device attribute is not read back before writing if the override is a curtailment
        ' Return value flag if send was a success
        'Errors match these Errors() = -1073479672 C0040008: The item ID does not conform to the server's syntax
        'Errors ()= -2146959355 80080005: CO_E_SERVER_EXEC_FAILURE

        Dim sendWorked As Boolean
        ' sendWorked_B records whether the write step succeeded; sendWorked is the value returned
        ' and is only set True by the early-exit read or the verify read.
        Dim sendWorked_B As Boolean = False

        Dim rawData
        Dim inFailCount As Integer = 0
        Dim LineNumber As Integer = 1

        Dim group1 As OPCAutomation.OPCGroup

        ' set this to True to force a new OPC server instance on every send
        Dim bForceNewOPCInstance As Boolean = False

        ' The name changes with every call because Unique_ClientHandle is advanced further down.
        Dim groupItemName As Object = "AfterHours" & CStr(Unique_ClientHandle)


        Try

            If DEBUG_MODE_OPC Or DEBUG_MODE_KEY_MILESTONES Then
                File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": Entering send_OPC subroutine" & vbCrLf)
            End If

            ' Without a server the send returns False; the Exit Try still runs the Finally, whose
            ' calls on a missing group fail inside their own Try blocks.
            If Not getOPCServer(Server, bForceNewOPCInstance) Then
                If DEBUG_MODE_OPC Then
                    File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": (Line=" & LineNumber & ") Could not connect to OPC Server" & vbCrLf)
                End If
                Exit Try
            End If

            Dim groups As OPCAutomation.OPCGroups
            groups = Server.OPCGroups


            If DEBUG_MODE_OPC Then
                File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": adding group """ & groupItemName & """ (Line=" & LineNumber & ") " & vbCrLf)
            End If

            LineNumber += 1

            group1 = groups.Add(groupItemName)

            If DEBUG_MODE_OPC Then
                File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": (Line=" & LineNumber & ") " & vbCrLf)
            End If

            LineNumber += 1

            ' The group is looked up again by name, which gives the same group as group1.
            groups.Item(groupItemName).UpdateRate = 1000

            If DEBUG_MODE_OPC Then
                File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": (Line=" & LineNumber & ") " & vbCrLf)
            End If

            LineNumber += 1

            groups.Item(groupItemName).IsActive = True

            If DEBUG_MODE_OPC Then
                File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": (Line=" & LineNumber & ") " & vbCrLf)
            End If

            LineNumber += 1

            groups.Item(groupItemName).IsSubscribed = group1.IsActive

            If DEBUG_MODE_OPC Then
                File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": (Line=" & LineNumber & ") " & vbCrLf)
            End If

            LineNumber += 1

            Dim Items As OPCAutomation.OPCItems = group1.OPCItems

            If DEBUG_MODE_OPC Then
                File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": (Line=" & LineNumber & ") " & vbCrLf)
            End If

            LineNumber += 1

            ItemIDs(1) = OPCDevice & ".@" & OPCAddress & "." & ObjectType & "." & ObjectAttribute & "#" & InstanceNum

            If DEBUG_MODE_OPC Then
                File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": (Line=" & LineNumber & ") " & vbCrLf)
            End If

            LineNumber += 1

            ' The request is copied into Values(1), which is the array passed to SyncWrite.
            Int32Values(1) = RequestedTime

            If DEBUG_MODE_OPC Then
                File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": (Line=" & LineNumber & ") " & vbCrLf)
            End If

            LineNumber += 1

            Values(1) = Int32Values(1)

            If DEBUG_MODE_OPC Then
                File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": (Line=" & LineNumber & ") " & vbCrLf)
            End If

            LineNumber += 1

            DataTypes(1) = 2

            If DEBUG_MODE_OPC Then
                File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": (Line=" & LineNumber & ") " & vbCrLf)
            End If

            LineNumber += 1

            ' The handle used for this item is taken before the counter advances.
            ClientHandles(1) = Unique_ClientHandle
            ' to avoid invalid handle error during Items.Remove(serverHandles)
            Unique_ClientHandle += 1
            If Unique_ClientHandle > MAX_INT32_VALUE Then Unique_ClientHandle = 1

            accessPaths(1) = ""

            If DEBUG_MODE_KEY_MILESTONES Then
                File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": About to send data in send_OPC" & vbCrLf)
            End If

            ' Adds the single item; serverHandles and Errors are filled for index 1, and Errors(1)
            ' = 0 below means the server accepted the item ID.
            Items.AddItems(1, ItemIDs, ClientHandles, serverHandles, Errors, DataTypes, accessPaths)

            Dim ErrCount As Int16
            Dim src As Short = 2
            Dim valueLocal As Array

            ErrCount = 0

            '---------------------------------------------------------------------------------------------------
            ' READ 
            '---------------------------------------------------------------------------------------------------

            If Errors(1) = 0 Then

                If DEBUG_MODE_KEY_MILESTONES Then
                    File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": Errors(1) is zero in send_OPC" & vbCrLf)
                End If

                ' Curtailments skip this read entirely. For other requests the loop body runs
                ' once, since every path through it leaves the loop or the Try.
                While ErrCount < OPC_READ_RETRY_COUNT And (requestType = CURTAIL_OVERRIDE) = False

                    group1.SyncRead(src, 1, serverHandles, valueLocal, Errors)
                    rawData = valueLocal(1)

                    ' A read that returns nothing counts as a failed send, with no write
                    ' attempted.
                    If IsNothing(rawData) Then
                        ErrCount += 1
                        If DEBUG_MODE_OPC Then
                            File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": SendOR: OPC read is *nothing*, request = " & RequestedTime & vbCrLf)
                        End If

                        printOPC_Error()
                        sendWorked = False
                        sendWorked_B = False

                        Exit Try

                    Else
                        If DEBUG_MODE_OPC Then
                            File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": SendOR: found value = " & rawData & ", request = " & RequestedTime & vbCrLf)
                        End If
                    End If

                    If DEBUG_MODE_OPC Then
                        File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": SendOR: source = " & src & ", tag = " & ItemIDs(1) & vbCrLf)
                    End If
                    If DEBUG_MODE_OPC Then
                        File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": SendOR: svh = " & serverHandles(1) & ", tag = " & ItemIDs(1) & vbCrLf)
                    End If

                    ' With a request of 30 and a device value of 45, nothing is written and True
                    ' is returned; with a device value of 10 the loop is left and the write
                    ' follows.
                    If rawData >= RequestedTime Then
                        ' the device already holds at least the requested time, nothing to write
                        sendWorked = True
                        sendWorked_B = True
                        Exit Try

                    Else
                        Exit While
                    End If

                End While

                ' Reaching here means the value read back is below the request (or it is a curtailment), so it is written now.
                If DEBUG_MODE_KEY_MILESTONES Then
                    File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": Between read and write events in send_OPC" & vbCrLf)
                End If


                '---------------------------------------------------------------------------------------------------
                ' WRITE 
                '---------------------------------------------------------------------------------------------------

                While sendWorked_B = False And inFailCount < OPC_WRITE_RETRY_COUNT

                    ' Writes Values(1) to the item; Errors(1) = 0 marks success and ends the loop.
                    group1.SyncWrite(1, serverHandles, Values, Errors)

                    If Errors(1) = 0 Then
                        sendWorked_B = True
                    Else

                        inFailCount += 1
                        ' these errors do not improve on a retry, so stop writing at once
                        ' -2147467259 80004005: E_FAIL
                        If Errors(1) = -2147467259 Or Errors(1) = -1073479672 Or Errors(1) = -2146959355 Then
                            ' These three codes end the retries at once by setting the count to
                            ' its limit.
                            inFailCount = OPC_WRITE_RETRY_COUNT
                        End If
                        ' The error is logged once, on the last failed attempt.
                        If inFailCount = OPC_WRITE_RETRY_COUNT Then
                            printOPC_Error()
                        End If
                    End If

                End While

            Else
                ' AddItems rejected the item, so nothing is read or written and the result stays
                ' False.
                printOPC_Error()
            End If

            If DEBUG_MODE_KEY_MILESTONES Then
                File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": About to verify in send_OPC" & vbCrLf)
            End If

            ' read the value back once to make sure the write really took effect

            src = 2
            ErrCount = 0
            ' Reads the value back once after a successful write. A value one below the request
            ' still counts: a request of 30 passes with a read of 29 and fails with 28. A read of
            ' nothing leaves the result False.
            While ErrCount < 1 And sendWorked_B = True

                Dim READOPCVerify As OPCAutomation.OPCItem
                READOPCVerify = group1.OPCItems.Item(1)
                READOPCVerify.Read(src, rawData)
                ErrCount += 1

                If Not IsNothing(rawData) Then
                    If rawData < RequestedTime - 1 Then
                        If DEBUG_MODE_OPC Then
                            File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": Write= FALSE (" & RequestedTime & "), read value = " & rawData & vbCrLf)
                        End If
                        sendWorked = False
                    Else
                        sendWorked = True
                        Exit While
                    End If
                End If

            End While

            If DEBUG_MODE_KEY_MILESTONES Then
                File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": All done in send_OPC" & vbCrLf)
            End If

        Catch ex As Exception
            sendWorked = False

            File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": sendOverride: catch EX as exception" & vbCrLf)
            ' Only this message rebuilds the shared server, forcing a new instance, so the next
            ' send starts with a fresh connection.
            If ex.Message.ToLower.Contains("rpc server is unavailable") Then
                ' reconnect to the OPC server
                Try
                    File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": attempting to reinitialize OPC Server" & vbCrLf)

                    Server = New OPCAutomation.OPCServer

                    If getOPCServer(Server, True) Then
                        File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": SUCCEEDED" & vbCrLf)
                    Else
                        File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": FAILED" & vbCrLf)
                    End If

                Catch

                End Try
            Else
                File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": *not RPC" & vbCrLf)
            End If

            File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": " & ex.Message & vbCrLf)
            File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": " & ex.ToString & vbCrLf)
            File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": " & ex.StackTrace & vbCrLf)

        Finally
            Try

                Try
                    ' Removes the items by their count from the group added in this call; each
                    ' removal sits in its own Try so a missing group does not stop the next one.
                    group1.OPCItems.Remove(group1.OPCItems.Count, serverHandles, Errors)

                Catch ex As Exception

                End Try

                Try
                    ' Removes every group of the shared server, so the uniquely named groups do
                    ' not pile up across calls.
                    Server.OPCGroups.RemoveAll()
                Catch ex3 As Exception
                End Try

            Catch ex As Exception
                File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": " & ex.Message & vbCrLf)
                File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": " & ex.ToString & vbCrLf)
                File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": " & ex.StackTrace & vbCrLf)

            End Try
        End Try


        Return sendWorked
    End Function

    ''' <summary>
    ''' Logs Errors(1) from the last OPC call, naming the three codes that the send treats as final,
    ''' then writes the item ID, handles, data type and access path for that item.
    ''' </summary>
    Public Shared Sub printOPC_Error()
        Dim errCode As Object = Errors(1)

        If errCode = -1073479672 Then
            File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": " & Date.Now.TimeOfDay.ToString & " OPC failure, error = OPC_E_INVALIDITEMID (C0040008): the item ID does not conform to the server's syntax." & vbCrLf)
        ElseIf errCode = -2146959355 Then
            File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": " & Date.Now.TimeOfDay.ToString & " OPC failure, error = CO_E_SERVER_EXEC_FAILURE (80080005)" & vbCrLf)
        ElseIf errCode = -2147467259 Then
            File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": " & Date.Now.TimeOfDay.ToString & " OPC failure, error = E_FAIL (80004005)" & vbCrLf)
        Else
            File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": " & Date.Now.TimeOfDay.ToString & " OPC failure, error =" & Errors(1) & vbCrLf)
        End If

        File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": " & ItemIDs(1).ToString & ", " & ClientHandles(1).ToString & ", " & serverHandles(1).ToString & ", " & Errors(1).ToString & ", " & DataTypes(1).ToString & ", " & accessPaths(1).ToString & vbCrLf)
    End Sub

    ''' <summary>
    ''' Appends one timestamped line to the day's log. rawText replaces filteredTxt when given, and
    ''' the text "." is passed to Write on file number 1 instead of the log. Errors while writing
    ''' are logged to the same file.
    ''' </summary>
    Public Shared Sub AddTextToList(ByRef filteredTxt As String, Optional ByVal bIsHeartbeatMessage As Boolean = False, Optional ByVal rawText As String = "")
        Try
            If rawText = "" Then rawText = filteredTxt

            If rawText = "." Then
                Write(1, ".")
            Else
                File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": " & rawText & vbCrLf)
            End If

        Catch ex As Exception
            File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": " & ex.Message & vbCrLf)
            File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": " & ex.ToString & vbCrLf)
            File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": " & ex.StackTrace & vbCrLf)
        End Try
    End Sub

    ''' <summary>
    ''' Builds text from hours and minutes: 2 and 15 give 2 hours, 15 minutes; 1 and 0 give 1 hour;
    ''' 0 and 45 give 45 minutes; 0 and 0 give an empty string.
    ''' </summary>
    Function getTimeString(ByRef xHours As Object, ByRef xMinutes As Object) As String
        Dim s As String

        s = ""
        If xHours > 0 Then
            If xHours > 1 Then
                s = xHours & " hours"
            Else
                s = xHours & " hour"
            End If

            If xMinutes > 0 Then
                s = s & ", " & xMinutes & " minutes"
            End If
        Else
            If xMinutes > 0 Then
                s = xMinutes & " minutes"
            End If
        End If

        getTimeString = s

    End Function


    ''' <summary>
    ''' Splits a minute count into hours and the rest: 135 gives 2 hours and 15 minutes. Zero is
    ''' handled first because getTimeString would return an empty string for it.
    ''' </summary>
    Function getHoursMins(ByVal aTimeValue As Long) As String
        Dim theMinutes As Integer
        Dim theHours As Integer

        If aTimeValue = 0 Then
            getHoursMins = "0 hours, 0 minutes"
        Else
            theHours = Math.Floor(aTimeValue / 60)
            theMinutes = aTimeValue - (theHours * 60)
            getHoursMins = getTimeString(theHours, theMinutes)
        End If
    End Function


    ''' <summary>
    ''' Opens activeConn only when it is closed, in share-deny-none mode so other programs can open
    ''' the same database file at the same time. Returns whether the connection is open afterwards,
    ''' so an already open connection gives True. Errors are logged and give False.
    ''' </summary>
    Public Function OpenDB_Connection() As Boolean

        ' attempts to open the connection to the DB and returns a status as to whether it was successful or not

        Dim bIsOpen As Boolean

        Try
            bIsOpen = False
            If activeConn.State = ADODB.ObjectStateEnum.adStateClosed Then
                activeConn.Mode = ADODB.ConnectModeEnum.adModeShareDenyNone
                DataSourceName = "C:\ZoneDial\DB\ZoneDial.mdb"
                activeConn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Me.DataSourceName & ";Jet OLEDB:Engine Type=5;")

                If DEBUG_MODE_DB Then
                    File.AppendAllText(Me.LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": DB open" & vbCrLf)
                End If

                bIsOpen = True
            Else
                If DEBUG_MODE_DB Then
                    File.AppendAllText(Me.LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": DB = " & activeConn.State & vbCrLf)
                End If
            End If

            ' The result comes from the connection state, not from the branch taken above.
            bIsOpen = (activeConn.State = ADODB.ObjectStateEnum.adStateOpen)

        Catch ex As Exception
            File.AppendAllText(Me.LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": " & ex.Message & vbCrLf)
            File.AppendAllText(Me.LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": " & ex.ToString & vbCrLf)
            File.AppendAllText(Me.LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": " & ex.StackTrace & vbCrLf)
            ' Log error, User may be in the DB as a lock
        End Try

        Return bIsOpen

    End Function

    ''' <summary>
    ''' Starts the LinkOPCsvc service when Utilities.findOtherInstanceByName returns 0, then reports
    ''' only whether thisServer is set; the connection itself is not tested. If starting the service
    ''' throws, the catch leaves the result False even when thisServer is set, which makes
    ''' getOPCServer build a new server.
    ''' </summary>
    Public Shared Function OPCServer_isAvailable(ByRef thisServer As OPCAutomation.OPCServer) As Boolean

        Dim bServerValid As Boolean
        Dim LinkProcID As Integer

        Try
            bServerValid = False

            LinkProcID = Utilities.findOtherInstanceByName("LinkOPC")
            ' If LinkOPC is not running, start its service so that a new instance is brought up
            Dim linkService As New ServiceProcess.ServiceController("LinkOPCsvc")
            If LinkProcID = 0 Then
                linkService.Start()
            End If

            bServerValid = Not (IsNothing(thisServer))

            If bServerValid Then
                If DEBUG_MODE_LINE_DETAIL Then
                    File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": server available !" & vbCrLf)
                End If
            End If


        Catch ex As Exception

            File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": " & ex.Message & vbCrLf)
            File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": " & ex.ToString & vbCrLf)
            File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": " & ex.StackTrace & vbCrLf)

        Finally
            If DEBUG_MODE_LINE_DETAIL Then
                File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": " & "server available = " & bServerValid & " LinkProcID = " & LinkProcID & vbCrLf)
            End If
        End Try

        OPCServer_isAvailable = bServerValid

    End Function

    ''' <summary>
    ''' Tries at most twice. A pass where the server is not available, or the first pass when
    ''' bForceNewInstance is True, creates and connects a new instance; a later pass that finds it
    ''' available returns True. With force set, pass 1 creates and pass 2 returns True; if pass 2
    ''' also has to create one, loopCount reaches 3 and the result is False although a server was
    ''' just connected. A connect that throws gives False.
    ''' </summary>
    Public Shared Function getOPCServer(ByRef thisServer As OPCAutomation.OPCServer, ByVal bForceNewInstance As Boolean) As Boolean

        Dim bServerValid As Boolean
        Dim loopCount As Int32 = 1

        Try

            bServerValid = False

            While loopCount < 3

                If Not OPCServer_isAvailable(thisServer) Or ((bForceNewInstance = True) And (loopCount = 1)) Then
                    loopCount += 1
                    thisServer = New OPCAutomation.OPCServer
                    thisServer.Connect("ZALDETIAControls.LinkOPC.1", "")

                    thisServer.OPCGroups.DefaultGroupUpdateRate = 1000

                Else

                    bServerValid = True

                    If DEBUG_MODE_LINE_DETAIL Then
                        File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": getOPCServer() OK" & vbCrLf)
                    End If

                    Exit While

                End If
            End While

        Catch ex As Exception

            File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": getOPCServer() -> " & ex.Message & vbCrLf)
            File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": getOPCServer() -> " & ex.ToString & vbCrLf)
            File.AppendAllText(LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": getOPCServer() -> " & ex.StackTrace & vbCrLf)
        End Try

        getOPCServer = bServerValid

    End Function

    ''' <summary>
    ''' True from 1:30:00 to 1:34:59 on Mondays, Wednesdays and Fridays only.
    ''' </summary>
    Public Function inMaintenanceWindow() As Boolean
        Dim bInMaintenanceWindow As Boolean = False

        ' maintenance runs at 1:30am

        Dim now As DateTime = DateTime.Now

        If now.Hour = 1 And now.Minute >= 30 And now.Minute < 35 _
        And (now.DayOfWeek = DayOfWeek.Monday Or now.DayOfWeek = DayOfWeek.Wednesday Or now.DayOfWeek = DayOfWeek.Friday) Then
            ' every Monday, Wednesday and Friday
            bInMaintenanceWindow = True
        End If

        Return bInMaintenanceWindow
    End Function

    ''' <summary>
    ''' Writes one row to tbl_Etherlink_Events linking the given IP address to the request, on the
    ''' connection passed in rather than activeConn. Only the second statement built is executed,
    ''' with the time as CStr(DateTime.Now). Errors are logged and not passed on.
    ''' </summary>
    Public Sub setupEtherlinkReset(ByVal thisDBConn As ADODB.Connection, ByVal thisZonePK As String, ByVal thisEtherlinkIPAddress As String, ByVal sRequestPK As String)
        ' this routine records an Etherlink reset event for the given IP address and override request

        Dim sSQL As String

        If DEBUG_MODE_KEY_MILESTONES Then
            File.AppendAllText(Me.LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": setup Reset(), URL = (" & thisEtherlinkIPAddress & ") " & vbCrLf)
        End If

        ' if you can't get the address, then don't try to reset anything - something's wrong.

        If Not IsDBNull(thisEtherlinkIPAddress) Then
            Try

                sSQL = "INSERT INTO tbl_Etherlink_Events (fPK, fIP_Address, fCreated, rOverride) " _
                        & " VALUES ('" & CreatePrimaryKey("25") & "','" & SqlText(thisEtherlinkIPAddress) & "',#" & Format(DateTime.Now, "MM/dd/yyyy hh:mm:ss t") & "#, '" & SqlText(sRequestPK) & "')"
                sSQL = "INSERT INTO tbl_Etherlink_Events (fPK, fIP_Address, fCreated, rOverride) " _
                        & " VALUES ('" & CreatePrimaryKey("25") & "','" & SqlText(thisEtherlinkIPAddress) & "',#" & CStr(DateTime.Now) & "#, '" & SqlText(sRequestPK) & "')"
                If DEBUG_MODE_KEY_MILESTONES Then
                    File.AppendAllText(Me.LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": about to insert (" & sSQL & ")" & vbCrLf)
                End If
                thisDBConn.Execute(sSQL)
                If DEBUG_MODE_KEY_MILESTONES Then
                    File.AppendAllText(Me.LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": done insert " & vbCrLf)
                End If


            Catch ex As Exception

                File.AppendAllText(Me.LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": setupEtherlinkReset() -> " & ex.Message & vbCrLf)
                File.AppendAllText(Me.LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": setupEtherlinkReset() -> " & ex.ToString & vbCrLf)
                File.AppendAllText(Me.LogFileName, Format(Now(), "hh:mm:sst").ToLower & ": setupEtherlinkReset() -> " & ex.StackTrace & vbCrLf)

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Builds the key from the table prefix, the hex of a random value between 0.12 and 65534.12,
    ''' and the hex of the milliseconds since 1970 multiplied by that value. Hex rounds its Double
    ''' argument to a whole number, so the random part gives at most four hex digits. The result is
    ''' padded with 0 or cut to exactly 20 characters.
    ''' </summary>
    Friend Function CreatePrimaryKey(ByVal sTablePrefix As String) As String
        ' Creates an 20 character hex primary key for the requested table.

        Dim intRandom As Double
        Dim intTimeStamp As Double
        Dim strKey As String

        ' create value from 1 to 65534
        intRandom = (65534 * Rnd()) + 0.123456789

        ' Get ms since 1970-1-1
        intTimeStamp = (Now.ToOADate - New Date(1970, 1, 1).ToOADate) * 24 * 60 * 60 * 1000


        ' Multiplying by the random value makes keys built in the same millisecond differ.
        intTimeStamp = intTimeStamp * intRandom

        ' create the string
        strKey = sTablePrefix & Hex(intRandom) & Hex(intTimeStamp)

        ' pad to proper length
        If Len(strKey) < 20 Then
            ' A short key is padded on the right with 0; a long one keeps its first 20 characters,
            ' so the prefix always survives.
            strKey = strKey.PadRight(20, "0"c)
        ElseIf Len(strKey) > 20 Then
            strKey = strKey.Substring(0, 20)
        End If

        Return strKey
    End Function

    ' doubles single quotes so that a value can be placed inside a quoted SQL literal
    Private Shared Function SqlText(ByVal value As Object) As String
        ' Nothing and DBNull both become an empty string, so a null key appears as '' in the SQL.
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        Return CStr(value).Replace("'", "''")
    End Function

    'UserService overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Disposes the designer container only when called from Dispose, not from a finalizer;
            ' the base class is disposed in every case.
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

        ' The one service instance is created here through the private constructor.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New IxlaNex}

        ' Blocks until the service stops; all work happens in the OnStart handlers and the timer
        ' callbacks.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
        '
        'UserService1
        '
        Me.ServiceName = "Service1"
    End Sub

End Class
