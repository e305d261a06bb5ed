Imports System.IO
Imports Mono.Data.Sqlite
Imports RenreVio

''' <summary>
''' Example: queues an activation retry for a BACnet zone in the service's database, then runs
''' retry passes; the fourth resends it through bacwp and marks its row executed. Run it in a run
''' folder laid out by 001_DorreRa/layout.sh, with MONO_IOMAP=all (see README).
''' </summary>
Module RetryExample

    Sub Main()
        DorreRa.IxlaNex.LogFileName = "C:\ZoneDial\Logs\RetryExample.log"
        Dim start As Date = Now.AddMinutes(-1), finish As Date = Now.AddMinutes(30)
        Sql("INSERT OR REPLACE INTO tbl_Zone (fPK, fName, fZoneNumber, fBACnet, fBACnetDeviceCode, fDeviceAddress, fInstanceNumber) VALUES (@p0, @p1, @p2, 1, 4, @p3, 1)",
            "ZEXAMPLE", "Example zone", 901, 12001)
        Sql("INSERT OR REPLACE INTO tbl_Executed_Overrides (fPK, rZone, fStartDate, fStartTime, fEndDate, fEndTime, fDurationMinutes) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, 30)",
            "OEXAMPLE", "ZEXAMPLE", start.ToString("yyyy-MM-dd 00:00:00"), start.ToString("1899-12-30 HH:mm:ss"), finish.ToString("yyyy-MM-dd 00:00:00"), finish.ToString("1899-12-30 HH:mm:ss"))
        RetryRequests.Add(New RetryRequest("OEXAMPLE", "", 12001, 1, 30, "", "", 0, 901, "Example zone", True, 4, finish))

        Dim db As New ADODB.Connection
        db.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=C:\ZoneDial\DB\ZoneDial.mdb;")
        For pass As Integer = 1 To 4
            RetryRequests.RetryAllRequests(db, "#" & Now.ToString("T") & "#", "#" & Now.ToString("d") & "#")
            Console.WriteLine("pass " & pass & ": fExecuted = " & CStr(Sql("SELECT fExecuted FROM tbl_Executed_Overrides WHERE fPK = @p0", "OEXAMPLE")))
        Next
        db.Close()
        Console.Write(File.ReadAllText(DorreRa.IxlaNex.LogFileName))
    End Sub

    Private Function Sql(ByVal text As String, ParamArray values() As Object) As Object
        Using db As New SqliteConnection("Data Source=C:/ZoneDial/DB/ZoneDial.mdb;FailIfMissing=True"), command As New SqliteCommand(text, db)
            db.Open()
            For i As Integer = 0 To values.Length - 1
                command.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Return command.ExecuteScalar()
        End Using
    End Function

End Module
