''' <summary>
''' Shared list of pending zone activations keyed by fPK, in insertion order with no empty slots.
''' Both retry passes and Remove work on this one static array.
''' </summary>
Partial Public Class RetryRequests
    Private Const RETRY_LIMIT As Int16 = 5
    Private Shared RetryReqList() As RetryRequest

    Public Shared Sub Add(newRequest As RetryRequest)
        Dim newIndex As Int32 = 0
        If RetryReqList Is Nothing Then
            ReDim RetryReqList(newIndex)
        Else
            ' A key already queued is ignored, so the first request keeps its tick and attempt
            ' counts.
            If FindIndex(newRequest.fPK) = -1 Then
                newIndex = RetryReqList.Length
                ReDim Preserve RetryReqList(newIndex)
            Else
                Return
            End If
        End If
        RetryReqList(newIndex) = newRequest
    End Sub

    ''' <summary>
    ''' Returns the index of the first entry whose fPK equals PK, or -1 when the list is Nothing or
    ''' has no match.
    ''' </summary>
    Public Shared Function FindIndex(ByVal PK As String) As Int32
        Dim MatchingIndex As Int32 = -1
        If Not RetryReqList Is Nothing Then
            For i = 0 To RetryReqList.Length - 1
                If RetryReqList(i).fPK = PK Then Return i
            Next
        End If
        Return MatchingIndex
    End Function

    '*** Testing Trigger Logic
    Public Shared Sub RetryAllRequests(ByRef activeConn As ADODB.Connection, ByVal _
        timeSQL As String, ByVal dateSQL As String)
        Dim i As Int16
        Dim TickResult As Int32
        'A count of the Zones that should be flagged as Executed...
        Dim SuccessCount As Int32 = 0
        Dim SuccessfulPKs As String = ""
        Dim RemoveList As String = ""  'not used yet'.

        Try
            If Not RetryReqList Is Nothing Then
                For i = 0 To RetryReqList.Length - 1
                    ' Each entry has its own Try, so an error on one zone is logged and the pass
                    ' continues with the next.
                    Try
                        'If the Retry request is nothing, then we probably
                        'just removed one requiring the "for-loop" index to
                        'increment prior to the temporary cdCurRequest variable being
                        'set to it's new value.  It should, therefore, never start out
                        'as Nothing.  If it did, there must be a bug in the remove
                        'function...
                        If Not RetryReqList(i) Is Nothing Then
                            Dim cdCurRequest As RetryRequest = RetryReqList(i)
                            TickResult = cdCurRequest.Tick(cdCurRequest.fPK)
                            ' One activated before, whose UPDATE failed, is listed again.
                            If TickResult = RetryRequest.SUBMIT Or cdCurRequest.Activated Then
                                'Try to schedule (time-out) the zone again...
                                If Not cdCurRequest.Activated Then
                                    'We only really want to resubmit the zone for scheduling if it hasn't
                                    'already been scheduled yet,
                                    'We still want to flag it as being successfully executed below just
                                    'to TRY to avoid even attempting it if it was already deactivated from
                                    'a different executed Override...
                                    ZoneDial_Scheduler.AddTextToList(" RETRY ACTIVATE Zone #" & CStr(cdCurRequest.ZoneNumber) & " (" & cdCurRequest.ZoneName & ").")

                                    'Only for timed overrides will we pass a duration (> 0) and AllowPassCheck
                                    ' which determines if the Zone should be omitted , or presented to be played back. 
                                    cdCurRequest.Activated = ZoneDial_Scheduler.ActivateDeviceZone(cdCurRequest.OPCtag, 0, cdCurRequest.Address, cdCurRequest.InstanceNum, cdCurRequest.Type, cdCurRequest.ObjectCode, cdCurRequest.Attribute, cdCurRequest.IsBacnet, cdCurRequest.BACnetDeviceCode, 1)
                                End If
                                'If it has already been scheduled successfully, or if we just
                                'attempted to schedule but all was successful, then we MARK it for 
                                'UPDATE so we don't waste Processor or WAN time resubmitting it yet again
                                If cdCurRequest.Activated Then
                                    ZoneDial_Scheduler.AddTextToList(" ACTIVATED Zone #" & CStr(cdCurRequest.ZoneNumber) & " (" & cdCurRequest.ZoneName & ")." & " VIA RE-TRY LIST.")
                                    If SuccessCount = 0 Then
                                        ' Keys are quoted and joined with commas for the IN list,
                                        ' e.g. keys 7 and 9 give '7', '9'.
                                        SuccessfulPKs = "'" & cdCurRequest.fPK & "'"
                                        SuccessCount += 1
                                    Else
                                        SuccessfulPKs &= ", '" & cdCurRequest.fPK & "'"
                                        SuccessCount += 1
                                    End If
                                    ' Activated is False If Device or Zone may NOT have been Active previously.
                                ElseIf Not cdCurRequest.Abandoned Then
                                    ' If a Manuall operator had intervened, then we shouldn't try to play the schedule
                                    ' or a COV trigger or else it will Turn the zone ON anyway.
                                    ZoneDial_Scheduler.AddTextToList("DENIED: " & " (" & cdCurRequest.ZoneName & ")." & " VIA RE-TRY LIST.")
                                    ZoneDial_Scheduler.AddTextToList("WAS NOT ACTIVE ON RETRY")
                                    ZoneDial_Scheduler.AddTextToList("REMOVED Zone #" & CStr(cdCurRequest.ZoneNumber) & " (" & cdCurRequest.ZoneName & ")." & " FROM RETRY LIST.")
                                Else
                                    ' Abandoned!!!

                                End If
                            ElseIf TickResult = RetryRequest.REMOVE Then
                                If RemoveList = "" Then
                                    RemoveList = "'" & cdCurRequest.fPK & "'"
                                Else
                                    RemoveList &= ", '" & cdCurRequest.fPK & "'"
                                End If
                            ElseIf TickResult = RetryRequest.WAIT Then
                                'Do nothing
                            End If
                            cdCurRequest = Nothing
                        End If
                    Catch ex As Exception
                        ' The zone is named from RetryReqList(i) because cdCurRequest is declared
                        ' inside the Try block and cannot be seen here.
                        ZoneDial_Scheduler.AddTextToList(ex.StackTrace & " ERROR 999 RETRY list. " & "  Zone #" & CStr(RetryReqList(i).ZoneNumber) & " (" & RetryReqList(i).ZoneName & ").")

                        ' Only this class's function will still have the Failed Zone.
                        Dim logfile As String = ZoneDial_Scheduler.LogFileName
                        System.IO.File.AppendAllText(logfile, Format(Now, "hh:mm:sst").ToLower & ": " & ex.Message & vbCrLf)
                        System.IO.File.AppendAllText(logfile, Format(Now, "hh:mm:sst").ToLower & ": " & ex.ToString & vbCrLf)
                        System.IO.File.AppendAllText(logfile, Format(Now, "hh:mm:sst").ToLower & ": " & ex.StackTrace & vbCrLf)
                    End Try
                Next
                If SuccessCount > 0 Then
                    'IMPORTANT: We Update the Overrides table with FLAG that VIew AccessDB which 
                    'Overrides need to be run in Scheduler.
                    activeConn.Execute("UPDATE tbl_Executed_Overrides SET fExecuted = 1, " & " fSchedulerExecuteTime = " & timeSQL & ", fSchedulerExecuteDate = " & dateSQL & " WHERE fPK IN (" & SuccessfulPKs & ")")
                End If

                'Re-set the successful entries so we don't go
                'back and resubmit them...
                For iIndex As Int16 = RetryReqList.Length - 1 To 0 Step -1
                    Dim RetryReq As RetryRequest = RetryReqList(iIndex)
                    If RetryReq.Activated Or RetryReq.Abandoned Then Remove(RetryReq.fPK)
                Next
            End If

        Catch apperr As ApplicationException
            ' ApplicationException messages only go to AddTextToList. Any other exception is also
            ' written to the log file with its full text and stack trace.
            ZoneDial_Scheduler.AddTextToList(apperr.Message)
        Catch ex As Exception
            ZoneDial_Scheduler.AddTextToList(ex.Message)
            Dim logfile As String = ZoneDial_Scheduler.LogFileName

            ' Timestamps use a 12-hour clock with the AM/PM letter lowercased, e.g. 3:04:05 PM in
            ' an English culture becomes 03:04:05p.
            System.IO.File.AppendAllText(logfile, Format(Now, "hh:mm:sst").ToLower & ": " & ex.Message & vbCrLf)
            System.IO.File.AppendAllText(logfile, Format(Now, "hh:mm:sst").ToLower & ": " & ex.ToString & vbCrLf)
            System.IO.File.AppendAllText(logfile, Format(Now, "hh:mm:sst").ToLower & ": " & ex.StackTrace & vbCrLf)
        End Try

    End Sub


    '*** Original 1777 Byte Logic whose Count decrements Nicely every 2 seconds.
    Public Shared Sub RetryAllRequests_ORIGINAL(ByRef activeConn As ADODB.Connection, ByVal _
        timeSQL As String, ByVal dateSQL As String)
        ' Same pass as RetryAllRequests with two differences: the activation call has no final
        ' argument, and an exception on one entry is logged in one line before the pass moves on.
        Dim i As Int16
        Dim TickResult As Int32
        'A count of the successful Primary Keys whose status we can set as being activated...
        Dim SuccessCount As Int32 = 0

        Dim SuccessfulPKs As String = ""
        Dim RemoveList As String = "" 'Not used yet...

        Try
            If Not RetryReqList Is Nothing Then
                For i = 0 To RetryReqList.Length - 1
                    'The workaround here is to build a free-standing string in VB.NET that
                    'just has the successful PKs concatenated, and then creating the Set Inherit
                    'Status query as a string and running the "Execute" command on the
                    'main connection:
                    Try
                        'If the Retry request is nothing, then we probably
                        'just removed one requiring the "for-loop" index to
                        'increment prior to the temporary cdCurRequest variable being
                        'set to it's new value.  It should, therefore, never start out
                        'as Nothing.  If it did, there must be a bug in the remove
                        'function...
                        If Not RetryReqList(i) Is Nothing Then
                            Dim cdCurRequest As RetryRequest = RetryReqList(i)
                            TickResult = cdCurRequest.Tick(cdCurRequest.fPK)
                            ' One activated before, whose UPDATE failed, is listed again.
                            If TickResult = RetryRequest.SUBMIT Or cdCurRequest.Activated Then
                                'Try to schedule (time-out) the zone again...
                                If Not cdCurRequest.Activated Then
                                    'We only really want to resubmit the zone for scheduling if it hasn't 
                                    'already been scheduled yet,
                                    'We still want to flag it as being successfully executed below just
                                    'to TRY to avoid even attempting it if it was already deactivated from
                                    'a different executed Override...
                                    ZoneDial_Scheduler.AddTextToList("RETRY ACTIVATE Zone #" & CStr(cdCurRequest.ZoneNumber) & " (" & cdCurRequest.ZoneName & ").")

                                    ' Execute Zone Method
                                    cdCurRequest.Activated = ZoneDial_Scheduler.ActivateDeviceZone(cdCurRequest.OPCtag, 0, cdCurRequest.Address, cdCurRequest.InstanceNum, cdCurRequest.Type, cdCurRequest.ObjectCode, cdCurRequest.Attribute, cdCurRequest.IsBacnet, cdCurRequest.BACnetDeviceCode)

                                End If
                                'If it has already been scheduled successfully, or if we just
                                'attempted to schedule but all was successful, then we MARK it for 
                                'UPDATE so we don't waste Processor or WAN time resubmitting it yet again
                                If cdCurRequest.Activated Then
                                    ZoneDial_Scheduler.AddTextToList("ACTIVATED Zone #" & CStr(cdCurRequest.ZoneNumber) & " (" & cdCurRequest.ZoneName & ")." & " VIA RE-TRY LIST.")
                                    If SuccessCount = 0 Then
                                        SuccessfulPKs = "'" & cdCurRequest.fPK & "'"
                                        SuccessCount += 1
                                    Else
                                        SuccessfulPKs &= ", '" & cdCurRequest.fPK & "'"
                                        SuccessCount += 1
                                    End If

                                ElseIf Not cdCurRequest.Abandoned Then
                                    ' If a Manuall operator had intervened, then we shouldn't try to play the schedule
                                    ' or a COV trigger or else it will Turn the zone ON anyway.
                                    ZoneDial_Scheduler.AddTextToList("DENIED: " & " (" & cdCurRequest.ZoneName & ")." & " VIA RE-TRY LIST.")
                                    ZoneDial_Scheduler.AddTextToList("WAS NOT ACTIVE ON RETRY")
                                    ZoneDial_Scheduler.AddTextToList("REMOVED Zone #" & CStr(cdCurRequest.ZoneNumber) & " (" & cdCurRequest.ZoneName & ")." & " FROM RETRY LIST.")
                                Else
                                    ' Abandoned!!!

                                End If
                            ElseIf TickResult = RetryRequest.REMOVE Then
                                If RemoveList = "" Then
                                    RemoveList = "'" & cdCurRequest.fPK & "'"
                                Else
                                    RemoveList &= ", '" & cdCurRequest.fPK & "'"
                                End If
                            ElseIf TickResult = RetryRequest.WAIT Then
                                'Do nothing
                            End If
                            cdCurRequest = Nothing
                        End If
                    Catch ex As Exception
                        ZoneDial_Scheduler.AddTextToList(ex.ToString)
                    End Try
                Next
                If SuccessCount > 0 Then
                    'IMPORTANT: We Update the Overrides table with FLAG that VIew AccessDB which 
                    'Overrides need to be run in Scheduler.
                    activeConn.Execute("UPDATE tbl_Executed_Overrides SET fExecuted = 1, " & " fSchedulerExecuteTime = " & timeSQL & ", fSchedulerExecuteDate = " & dateSQL & " WHERE fPK IN (" & SuccessfulPKs & ")")
                End If

                'Re-set the successful entries so we don't go
                'back and resubmit them...
                For iIndex As Int16 = RetryReqList.Length - 1 To 0 Step -1
                    Dim RetryReq As RetryRequest = RetryReqList(iIndex)
                    If RetryReq.Activated Or RetryReq.Abandoned Then Remove(RetryReq.fPK)
                Next
            End If

        Catch apperr As ApplicationException
            ZoneDial_Scheduler.AddTextToList(apperr.Message)
        Catch ex As Exception
            ZoneDial_Scheduler.AddTextToList(ex.Message)
            Dim logfile As String = ZoneDial_Scheduler.LogFileName

            System.IO.File.AppendAllText(logfile, Format(Now, "hh:mm:sst").ToLower & ": " & ex.Message & vbCrLf)
            System.IO.File.AppendAllText(logfile, Format(Now, "hh:mm:sst").ToLower & ": " & ex.ToString & vbCrLf)
            System.IO.File.AppendAllText(logfile, Format(Now, "hh:mm:sst").ToLower & ": " & ex.StackTrace & vbCrLf)
        End Try

    End Sub

    ''' <summary>
    ''' Removes the entry with key PK by moving later entries down one slot and trimming the last,
    ''' e.g. removing index 1 from A, B, C leaves A, C. A one-entry list is cleared without
    ''' comparing keys.
    ''' </summary>
    Public Shared Sub Remove(ByVal PK As String)
        Dim i As Int32

        If Not RetryReqList Is Nothing Then
            Dim newLength As Int32
            Dim MatchingIndex As Int32 = FindIndex(PK)
            If RetryReqList.Length > 1 Then
                'Put all the items ahead of this one back one slot since we want to remove this one:
                For i = MatchingIndex To RetryReqList.Length - 2
                    RetryReqList(i) = RetryReqList(i + 1)
                Next
                newLength = RetryReqList.Length - 1
                ReDim Preserve RetryReqList(newLength - 1)
            Else
                'If this was the last 1 then we can just set the array to nothing...
                RetryReqList = Nothing
            End If
        End If
    End Sub

End Class
