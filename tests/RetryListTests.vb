Imports RenreVio
Imports Xunit

''' <summary>
''' xUnit creates this class once per test, so each test opens its own connection to the run
''' folder's database. Dispose closes the connection before disposing the folder.
''' </summary>
Public Class RetryListTests
    Implements IDisposable

    Private ReadOnly run As New RunFolder()
    Private ReadOnly db As New ADODB.Connection

    Public Sub New()
        db.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=C:\ZoneDial\DB\ZoneDial.mdb;")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        db.Close()
        run.Dispose()
    End Sub

    ''' <summary>
    ''' Builds a BACnet request with device code 4, which none of the ASIC1, ASIC3, BACiQ or JACE
    ''' checks match. The zone number fills both of its integer slots, and the request ends 30
    ''' minutes from now, so no pass here abandons it by time.
    ''' </summary>
    Private Shared Function Request(ByVal pk As String, Optional ByVal zone As Integer = 0) As RetryRequest
        Return New RetryRequest(pk, "", zone, 1, 30, "", "", 0, zone, "Z" & zone, True, 4, Now.AddMinutes(30))
    End Function

    <Fact>
    Public Sub QueuedActivationIsResentOnTheFourthPassThroughBacwpAndMarkedExecuted()
        run.AddBACnetZone("Z301", 301, 4)
        run.AddOverride("RA", "Z301", Now.AddMinutes(-1), Now.AddMinutes(30))
        RetryRequests.Add(Request("RA", 301))

        ' Tick yields SUBMIT only on every fourth call, so the first three passes only wait and
        ' the row stays unexecuted. The fourth pass resends the request and runs the UPDATE.
        For pass As Integer = 1 To 3
            RetryRequests.RetryAllRequests(db, "#10:00:00 AM#", "#12/15/2026#")
        Next
        Assert.Equal(0L, run.Field("RA", "fExecuted"))
        RetryRequests.RetryAllRequests(db, "#10:00:00 AM#", "#12/15/2026#")

        Assert.Equal(1L, run.Field("RA", "fExecuted"))
        ' The ADODB stub turns the time literal #10:00:00 AM# into 1899-12-30 10:00:00, the day
        ' Jet uses for a time alone, so the field reads back with that date.
        Assert.Equal(New Date(1899, 12, 30, 10, 0, 0), run.Field("RA", "fSchedulerExecuteTime"))
        Assert.Equal(-1, RetryRequests.FindIndex("RA"))
        Assert.Contains("ACTIVATED Zone #301 (Z301). VIA RE-TRY LIST.", run.Log())
    End Sub

    <Fact>
    Public Sub SchedulerRetryActivationStaysQueuedUntilItsRowIsMarkedExecuted()
        run.AddBACnetZone("Z303", 303, 4)
        run.AddOverride("RU", "Z303", Now.AddMinutes(-1), Now.AddMinutes(30))
        ' This test drives the DorreRa list and its RetryAll pass rather than the RenreVio list.
        DorreRa.RetryRequests.Add(New DorreRa.RetryRequest("RU", "", 303, 1, 30, "", "", 0, 303, "Z303", True, 4, Now.AddMinutes(30)))

        ' the fourth pass resends it, and its UPDATE fails on a dropped connection
        Dim dropped As New ADODB.Connection
        ' The dropped connection is never opened, so the UPDATE on the fourth pass fails. The test
        ' expects the request to stay first in the list and its row to stay unexecuted. It also
        ' expects the next pass, on the open connection, to list the request again and mark the
        ' row.
        For pass As Integer = 1 To 4
            DorreRa.RetryRequests.RetryAll(dropped, "#10:00:00 AM#", "#12/15/2026#")
        Next
        Assert.Equal(0, DorreRa.RetryRequests.FindIndex("RU"))
        Assert.Equal(0L, run.Field("RU", "fExecuted"))
        ' the next pass marks it
        DorreRa.RetryRequests.RetryAll(db, "#10:00:00 AM#", "#12/15/2026#")

        Assert.Equal(1L, run.Field("RU", "fExecuted"))
        Assert.Equal(-1, DorreRa.RetryRequests.FindIndex("RU"))
    End Sub

    <Fact>
    Public Sub TickSubmitsEveryFourthCallFiveTimesThenRemoves()
        Dim queued As RetryRequest = Request("T")
        For calls As Integer = 1 To 24
            ' Worked cases: on calls 4, 8, 12, 16 and 20, Mod 4 is 0 and the call count is at most
            ' 20, so Tick submits five times. On call 24 the count is past 20, so Tick removes the
            ' request, and every other call waits.
            Dim expected As Integer = If(calls Mod 4 <> 0, RetryRequest.WAIT, If(calls <= 20, RetryRequest.SUBMIT, RetryRequest.REMOVE))
            Assert.Equal(expected, queued.Tick("T"))
        Next
        Assert.True(queued.Abandoned)
    End Sub

    <Fact>
    Public Sub AddIgnoresAQueuedKeyAndRemoveTakesOutFirstMiddleLastAndOnlyEntries()
        ' The second "A" is ignored because A is already queued. Removing B (the middle entry)
        ' shifts C from index 2 to 1, then C is removed as the last entry and A as the only one.
        For Each key As String In {"A", "B", "C", "A"}
            RetryRequests.Add(Request(key))
        Next
        RetryRequests.Remove("B")
        Assert.Equal({0, 1, -1}, {RetryRequests.FindIndex("A"), RetryRequests.FindIndex("C"), RetryRequests.FindIndex("B")})
        RetryRequests.Remove("C")
        Assert.Equal({0, -1}, {RetryRequests.FindIndex("A"), RetryRequests.FindIndex("C")})
        RetryRequests.Remove("A")
        Assert.Equal(-1, RetryRequests.FindIndex("A"))

        For Each key As String In {"D", "E"}
            ' The deactivation list is checked the same way: D is removed as the first entry,
            ' which moves E to index 0, and then E is removed as the only entry.
            RetryDeactivations.Add(New RetryDeactivation(key, 0, 1, 4, 0, 0, key))
        Next
        RetryDeactivations.Remove("D")
        Assert.Equal({0, -1}, {RetryDeactivations.FindIndex("E"), RetryDeactivations.FindIndex("D")})
        RetryDeactivations.Remove("E")
        Assert.Equal(-1, RetryDeactivations.FindIndex("E"))
    End Sub

    <Fact>
    Public Sub QueuedDeactivationIsResentOnTheFourthPassAndMarked()
        ' Device code 7 marks the zone as JACE, and the override ended two minutes ago. The row
        ' must stay unexecuted before each pass until the fourth pass resends the deactivation.
        run.AddBACnetZone("Z302", 302, 7)
        run.AddOverride("RD", "Z302", Now.AddMinutes(-20), Now.AddMinutes(-2))
        RetryDeactivations.Add(New RetryDeactivation("RD", 302, 1, 7, 0, 302, "Z302"))

        For pass As Integer = 1 To 4
            Assert.Equal(0L, run.Field("RD", "fExecuted"))
            RetryDeactivations.RetryAllDeactivations(db, "#10:00:00 AM#", "#12/15/2026#")
        Next

        Assert.Equal(1L, run.Field("RD", "fExecuted"))
        Assert.Equal(-1, RetryDeactivations.FindIndex("RD"))
        Assert.Contains("DEACTIVATED Zone #302 (Z302).", run.Log())
    End Sub

    <Fact>
    Public Sub DeviceCodesPickTheirDeviceType()
        ' Codes 2 and 3 both count as ASIC3, while 4 and DBNull match no type. The RenreVio and
        ' DorreRa Utilities must agree on every code.
        For Each code As Object In {1, 2, 3, 6, 7, 4, DBNull.Value}
            Dim expected() As Boolean = {code.Equals(1), code.Equals(2) OrElse code.Equals(3), code.Equals(6), code.Equals(7)}
            Assert.Equal(expected, {Utilities.isASIC1Device(code), Utilities.isASIC3Device(code), Utilities.isBACiQDevice(code), Utilities.isJACEDevice(code)})
            Assert.Equal(expected, {DorreRa.Utilities.isASIC1Device(code), DorreRa.Utilities.isASIC3Device(code), DorreRa.Utilities.isBACiQDevice(code), DorreRa.Utilities.isJACEDevice(code)})
        Next
    End Sub

End Class
