Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports Mono.Data.Sqlite
Imports DorreRa
Imports Xunit

' The tests share the current folder and the service's shared state, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A run folder laid out by 001_DorreRa/layout.sh and made the current folder, with LinkOPC
''' running, a user U1 with an e-mail address, and helpers to put rows into its database.
''' </summary>
Public Class RunFolder
    Implements IDisposable

    ''' <summary>
    ''' Found once per test process by climbing up from the test binaries' folder; layout.sh and
    ''' start.sh are addressed from it, and Dispose makes it the current folder again.
    ''' </summary>
    Public Shared ReadOnly Top As String = FindTop(AppDomain.CurrentDomain.BaseDirectory)
    ''' <summary>
    ''' A new folder under the system temp folder for each instance, named from a GUID in N format
    ''' (32 hex digits, no dashes), so each test works in a folder of its own.
    ''' </summary>
    Public ReadOnly Path As String = IO.Path.Combine(IO.Path.GetTempPath(), "zd-" & Guid.NewGuid().ToString("N"))
    Private linkOPC As Process

    Public Sub New(Optional ByVal withLinkOPC As Boolean = True)
        ' The layout has to exist before anything else, since the database that Sql opens lives
        ' inside it; Run throws if the script exits nonzero, so a failed layout stops the test
        ' here.
        Run("bash", Quote(Top & "/001_DorreRa/layout.sh") & " " & Quote(Path))
        ' Made current so that relative paths used in this process resolve inside the run folder.
        Environment.CurrentDirectory = Path
        IxlaNex.LogFileName = "C:\ZoneDial\Logs\Scheduler_Log_test.log"
        ' U1 is the default requesting user of AddOverride, so every request added without a user
        ' points at this row.
        Sql("INSERT INTO tbl_USER (fPK, fFirstName, fLastName, fEmail) VALUES (@p0, @p1, @p2, @p3)", "U1", "Ada", "Lovelace", "ada@example.com")
        If withLinkOPC Then StartLinkOPC()
    End Sub

    Public Sub StartLinkOPC()
        ' Kept so that StopLinkOPC and Dispose can end this process; the binary is the one the
        ' layout put in the run folder.
        linkOPC = Process.Start(Path & "/LinkOPC", "infinity")
    End Sub

    Public Sub StopLinkOPC()
        ' Killing and then waiting for exit makes sure the process is gone before the folder is
        ' removed or a new one is started; clearing the field tells Dispose there is nothing left
        ' to stop.
        linkOPC.Kill()
        linkOPC.WaitForExit()
        linkOPC = Nothing
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If linkOPC IsNot Nothing Then StopLinkOPC()
        ' Leaves the run folder before deleting it, so this process does not sit in a folder that
        ' no longer exists.
        Environment.CurrentDirectory = Top
        Run("rm", "-rf " & Quote(Path))
    End Sub

    ''' <summary>A service as Sub Main makes it, its timer idle: the test runs each pass.</summary>
    Public Shared Function NewService() As IxlaNex
        ' Passing True lets Activator call a non-public parameterless constructor.
        Dim service As IxlaNex = CType(Activator.CreateInstance(GetType(IxlaNex), True), IxlaNex)
        ' Infinite due time and infinite period mean this timer never fires, so passes happen only
        ' when a test calls TimerFireEvent.
        Dim idleTimer As New Timer(AddressOf Idle, Nothing, Timeout.Infinite, Timeout.Infinite)
        ' Stored by reflection in the private oTimer field, so the service holds a timer object
        ' that has no scheduled callbacks.
        GetType(IxlaNex).GetField("oTimer", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(service, idleTimer)
        Return service
    End Function

    Private Shared Sub Idle(ByVal state As Object)
    End Sub

    Public Function Sql(ByVal text As String, ParamArray values() As Object) As Object
        ' A new connection for each call, on the database file inside the run folder, so each
        ' statement is committed on its own and visible to the service straight away.
        Using db As New SqliteConnection("Data Source=" & Path & "/C:/ZoneDial/DB/ZoneDial.mdb"), command As New SqliteCommand(text, db)
            db.Open()
            ' Binds the values by position as @p0, @p1 and so on; a statement may use one name
            ' more than once, as AddBACnetZone does.
            For i As Integer = 0 To values.Length - 1
                command.Parameters.AddWithValue("@p" & i, values(i))
            Next
            ' Returns the first column of the first row, so the same helper serves inserts, counts
            ' and single-field reads.
            Return command.ExecuteScalar()
        End Using
    End Function

    Public Sub AddBACnetZone(ByVal pk As String, ByVal number As Integer, ByVal deviceCode As Integer)
        ' The number doubles as the device address; for example pk Z1, number 101 and device code
        ' 4 give fPK and fName Z1, fZoneNumber and fDeviceAddress 101, and instance 1.
        Sql("INSERT INTO tbl_Zone (fPK, fName, fZoneNumber, fBACnet, fBACnetDeviceCode, fDeviceAddress, fInstanceNumber) VALUES (@p0, @p0, @p1, 1, @p2, @p1, 1)", pk, number, deviceCode)
    End Sub

    Public Sub AddOPCZone(ByVal pk As String, ByVal number As Integer, ByVal tag As String)
        ' As for BACnet zones, the number is also the device address; the object code and the
        ' attribute are fixed at AV and PV.
        Sql("INSERT INTO tbl_Zone (fPK, fName, fZoneNumber, fBACnet, fOPCTagName, fDeviceAddress, fInstanceNumber, fObjectCode, fAttribute) VALUES (@p0, @p0, @p1, 0, @p2, @p1, 1, @p3, @p4)", pk, number, tag, "AV", "PV")
    End Sub

    ''' <summary>An override request of fDurationMinutes from start to finish, stored as Jet keeps dates and times.</summary>
    Public Sub AddOverride(ByVal pk As String, ByVal zone As String, ByVal start As Date, ByVal finish As Date, Optional ByVal type As Integer = 0, Optional ByVal curtailed As String = Nothing, Optional ByVal user As String = "U1")
        ' The date goes in at midnight and the time of day on a fixed base day; fDurationMinutes
        ' is the rounded span, so a start one minute ago and a finish in 30 minutes store 31.
        Sql("INSERT INTO tbl_Executed_Overrides (fPK, rZone, rRequestingUser, rCurtailedRequest, fType, fStartDate, fStartTime, fEndDate, fEndTime, fTimeDuration, fDurationMinutes) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, 0, @p9)",
            pk, zone, user, curtailed, type, start.ToString("yyyy-MM-dd 00:00:00"), start.ToString("1899-12-30 HH:mm:ss"), finish.ToString("yyyy-MM-dd 00:00:00"), finish.ToString("1899-12-30 HH:mm:ss"), CInt((finish - start).TotalMinutes))
    End Sub

    Public Function Field(ByVal pk As String, ByVal column As String) As Object
        ' The column name goes into the statement text rather than being bound, so it must be a
        ' plain column name of tbl_Executed_Overrides.
        Return Sql("SELECT " & column & " FROM tbl_Executed_Overrides WHERE fPK = @p0", pk)
    End Function

    Public Function Log() As String
        ' Joins the text of every file in the log folder, in the order GetFiles returns them, so a
        ' test can search all log output at once.
        Return String.Concat(Directory.GetFiles(Path & "/C:/ZoneDial/Logs").Select(AddressOf File.ReadAllText))
    End Function

    ''' <summary>The value the OPC server holds for an item, read as an OPC client reads it.</summary>
    Public Shared Function OPCValue(ByVal itemID As String) As Object
        Dim server As New OPCAutomation.OPCServer
        server.Connect("ZALDETIAControls.LinkOPC.1")
        Dim items As OPCAutomation.OPCItems = server.OPCGroups.Add("check").OPCItems
        Dim serverHandles As Array = Nothing, errors As Array = Nothing, value As Object = Nothing
        ' OPC Automation arrays are 1-based, so element 0 of both arrays is filler and the one
        ' item is itemID with client handle 1.
        items.AddItems(1, New String() {"", itemID}, New Integer() {0, 1}, serverHandles, errors)
        ' Source 2 asks the server for a device read rather than a cached value.
        items.Item(1).Read(2, value)
        Return value
    End Function

    Public Shared Sub WaitFor(ByVal condition As Func(Of Boolean), ByVal seconds As Integer)
        ' Tests the condition every 250 ms. The condition is tried before the deadline, so it
        ' still passes if it is true at the last check, and an exception from the condition ends
        ' the wait.
        Dim deadline As Date = Now.AddSeconds(seconds)
        While Not condition()
            If Now > deadline Then Throw New TimeoutException("not reached in " & seconds & " s")
            Thread.Sleep(250)
        End While
    End Sub

    Public Shared Function Run(ByVal program As String, ByVal arguments As String, Optional ByVal folder As String = "") As String
        ' Only standard output is redirected; an empty folder runs the program in the current
        ' folder.
        Dim info As New ProcessStartInfo(program, arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = folder}
        Using started As Process = Process.Start(info)
            ' Reading all output before waiting for exit keeps a child with a lot of output from
            ' blocking on a full pipe.
            Dim output As String = started.StandardOutput.ReadToEnd()
            started.WaitForExit()
            If started.ExitCode <> 0 Then Throw New InvalidOperationException(program & " " & arguments & " exited " & started.ExitCode & ": " & output)
            Return output
        End Using
    End Function

    Public Shared Function Quote(ByVal text As String) As String
        ' Wraps the text in double quotes so that a path with spaces stays one argument on the
        ' command line.
        Return """" & text & """"
    End Function

    Private Shared Function FindTop(ByVal folder As String) As String
        ' Climbs parent folders until one holds Backend.slnx.
        While Not File.Exists(IO.Path.Combine(folder, "Backend.slnx"))
            ' The trailing slash is trimmed first because GetDirectoryName of a path ending in a
            ' slash returns that same folder.
            folder = IO.Path.GetDirectoryName(folder.TrimEnd("/"c))
        End While
        Return folder
    End Function
End Class
