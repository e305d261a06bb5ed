''' <summary>
''' Shared list of pending deactivations keyed by fPK, kept in insertion order with no empty slots.
''' Every method works on the same static array.
''' </summary>
Public Class RetryDeactivations
    Private Const RETRY_LIMIT As Int16 = 50
    Private Shared RetryDeacList() As RetryDeactivation

    Public Shared Sub Add(newRequest As RetryDeactivation)
        Dim newIndex As Int32 = 0
        If RetryDeacList Is Nothing Then
            ReDim RetryDeacList(newIndex)
        Else
            ' A key already in the list is ignored, so queuing the same override twice keeps the
            ' first entry with its tick and attempt counts.
            If FindIndex(newRequest.fPK) = -1 Then
                newIndex = RetryDeacList.Length
                ' The array grows by one slot per add, and ReDim Preserve copies the existing
                ' entries into the new array.
                ReDim Preserve RetryDeacList(newIndex)
            Else
                Return
            End If
        End If
        RetryDeacList(newIndex) = newRequest
    End Sub

    ''' <summary>
    ''' Returns the index of the first entry whose fPK equals PK, or -1 when the list is Nothing or
    ''' holds no match.
    ''' </summary>
    Public Shared Function FindIndex(ByVal PK As String) As Int32
        Dim MatchingIndex As Int32 = -1
        If Not RetryDeacList Is Nothing Then
            For i = 0 To RetryDeacList.Length - 1
                If RetryDeacList(i).fPK = PK Then Return i
            Next
        End If
        Return MatchingIndex
    End Function

    ''' <summary>
    ''' One retry pass: ticks every entry, resubmits the due ones, records successes in
    ''' tbl_Executed_Overrides, then drops entries that succeeded or ran out of attempts.
    ''' </summary>
    Public Shared Sub RetryAllDeactivations(ByRef activeConn As ADODB.Connection, ByVal _
        timeSQL As String, ByVal dateSQL As String)
        'Declarations:
        Dim i As Int16
        Dim TickResult As Int32
        'A count of the successful Primary Keys whose status we can set as being activated...
        Dim SuccessCount As Int32 = 0
        Dim SuccessfulPKs As String = ""
        Dim RemoveList As String = ""  'not used yet

        Try

            If Not RetryDeacList Is Nothing Then
                For i = 0 To RetryDeacList.Length - 1
                    ' Each entry has its own Try, so an error on one zone is logged and the pass
                    ' carries on with the rest.
                    Try
                        'If the Retry request is nothing, then we probably
                        'just removed one requiring the "for-loop" index to
                        'increment prior to the temporary cdCurRequest variable being
                        'set to it's new value.  It should, therefore, never start out
                        'as Nothing.  If it did, there must be a bug in the remove
                        'function...
                        If Not RetryDeacList(i) Is Nothing Then
                            Dim cdCurRequest As RetryDeactivation = RetryDeacList(i)
                            TickResult = cdCurRequest.Tick(cdCurRequest.fPK)
                            If TickResult = RetryDeactivation.SUBMIT Then
                                'Try to schedule (time-out) the zone again...
                                If Not cdCurRequest.Deactivated Then
                                    'We only really want to resubmit to deactivate the zone if it hasn't
                                    'already been deactivated yet,
                                    'We still want to flag it as being successfully executed below just
                                    'to TRY to avoid even attempting it if it was already deactivated from
                                    'a different executed Override...
                                    ZoneDial_Scheduler.AddTextToList(" RETRY DEACTIVATE Zone #" & CStr(cdCurRequest.ZoneNumber) & " (" & cdCurRequest.ZoneName & ").", False, "")
                                    ' The device type picks the deactivation call. The first
                                    ' matching test wins, and any type not listed falls through to
                                    ' the plain BACnet call.
                                    If Utilities.isASIC1Device(cdCurRequest.DeviceType) Then
                                        cdCurRequest.Deactivated = ZoneDial_Scheduler.deactivateASIC1BACnetDevice(cdCurRequest.Address)
                                    ElseIf Utilities.isBACiQDevice(cdCurRequest.DeviceType) Then
                                        cdCurRequest.Deactivated = ZoneDial_Scheduler.deactivateBACiQDevice(cdCurRequest.Address)
                                    ElseIf Utilities.isASIC3Device(cdCurRequest.DeviceType) Then
                                        cdCurRequest.Deactivated = ZoneDial_Scheduler.deactivateASIC3BACnetDevice(cdCurRequest.Address, cdCurRequest.InstanceNum)
                                    ElseIf Utilities.isJACEDevice(cdCurRequest.DeviceType) Then
                                        cdCurRequest.Deactivated = ZoneDial_Scheduler.deactivateJACEDevice(cdCurRequest.Address, cdCurRequest.InstanceNum)
                                    Else
                                        cdCurRequest.Deactivated = ZoneDial_Scheduler.deactivateBACnetDevice(cdCurRequest.Address, cdCurRequest.InstanceNum)
                                    End If
                                End If
                                'If it has already been deactivated successfully, or if we just
                                'attempted to deactivate but all was successful, then we MARK it for
                                'UPDATE so we don't waste Processor or WAN time resubmitting it yet again
                                If cdCurRequest.Deactivated Then
                                    If cdCurRequest.DeactivationType = ZoneDial_Scheduler.CURTAIL_OVERRIDE Then     'DeactivationType = 2 if this zone was deactivated for Curtailment.
                                        ZoneDial_Scheduler.AddTextToList(" CURTAILING Zone #" & CStr(cdCurRequest.ZoneNumber) & " (" & cdCurRequest.ZoneName & ").", False, "")
                                    Else
                                        ZoneDial_Scheduler.AddTextToList(" DEACTIVATED Zone #" & CStr(cdCurRequest.ZoneNumber) & " (" & cdCurRequest.ZoneName & ").", False, "")
                                    End If
                                    If SuccessCount = 0 Then
                                        ' Each key is quoted and embedded quotes are doubled for
                                        ' the IN list, e.g. keys 7 and ab'c give '7', 'ab''c'.
                                        SuccessfulPKs = "'" & Replace(cdCurRequest.fPK, "'", "''") & "'"
                                        SuccessCount += 1
                                    Else
                                        SuccessfulPKs &= ", '" & Replace(cdCurRequest.fPK, "'", "''") & "'"
                                        SuccessCount += 1
                                    End If
                                End If

                            ElseIf TickResult = RetryDeactivation.REMOVE Then
                                If RemoveList = "" Then
                                    RemoveList = "'" & cdCurRequest.fPK & "'"
                                Else
                                    RemoveList &= ", '" & cdCurRequest.fPK & "'"
                                End If
                            ElseIf TickResult = RetryDeactivation.WAIT Then
                                'Do nothing
                            End If
                            cdCurRequest = Nothing
                        End If
                    Catch ex As Exception
                        Dim logfile As String = ZoneDial_Scheduler.LogFileName
                        ' Uses a 12-hour clock with the AM/PM letter lowercased, so with an
                        ' English culture 3:04:05 PM is written as 03:04:05p.
                        System.IO.File.AppendAllText(logfile, Format(Now, "hh:mm:sst").ToLower & ": " & ex.Message & vbCrLf)
                        System.IO.File.AppendAllText(logfile, Format(Now, "hh:mm:sst").ToLower & ": " & ex.ToString & vbCrLf)
                        System.IO.File.AppendAllText(logfile, Format(Now, "hh:mm:sst").ToLower & ": " & ex.StackTrace & vbCrLf)
                    End Try
                Next
                If SuccessCount > 0 Then
                    If ZoneDial_Scheduler.DEBUG_MODE_RETRYLIST Then
                        System.IO.File.AppendAllText(ZoneDial_Scheduler.LogFileName, Format(Now, "hh:mm:sst").ToLower & ": SuccessfulPKs = " & SuccessfulPKs & vbCrLf)
                    End If
                    ' One UPDATE covers every success of this pass. timeSQL and dateSQL are pasted
                    ' in as they are, so they must already be SQL expressions. If it throws, the
                    ' removal below is skipped and those entries keep Deactivated set, so at their
                    ' next SUBMIT tick they are listed again without calling the device.
                    activeConn.Execute("UPDATE tbl_Executed_Overrides SET fExecuted = 1, " & " fSchedulerExecuteTime = " & timeSQL & ", fSchedulerExecuteDate = " & dateSQL & " WHERE fPK IN (" & SuccessfulPKs & ")")
                End If

                'Re-set the successful device deactivation retries so we don't go
                'back and resubmit them...
                For iIndex As Int16 = RetryDeacList.Length - 1 To 0 Step -1
                    Dim RetryReq As RetryDeactivation = RetryDeacList(iIndex)
                    If RetryReq.Deactivated Or RetryReq.Abandoned Then Remove(RetryReq.fPK)
                    RetryReq = Nothing
                Next
            End If

        Catch ex As Exception
            ZoneDial_Scheduler.AddTextToList(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Removes the entry with key PK by moving the later entries down one slot and dropping the
    ''' last, e.g. removing index 1 from A, B, C leaves A, C. With one entry left the list is
    ''' cleared without comparing keys.
    ''' </summary>
    Public Shared Sub Remove(ByVal PK As String)
        Dim i As Int16

        If Not RetryDeacList Is Nothing Then
            Dim newLength As Int32
            Dim MatchingIndex As Int32 = FindIndex(PK)
            If RetryDeacList.Length > 1 Then
                'Put all the items ahead of this one back one slot since we want to remove this one:
                For i = MatchingIndex To RetryDeacList.Length - 2
                    RetryDeacList(i) = RetryDeacList(i + 1)
                Next
                newLength = RetryDeacList.Length - 1
                ReDim Preserve RetryDeacList(newLength - 1)
            Else
                'If this was the last 1 then we can just set the array to nothing...
                RetryDeacList = Nothing
            End If
        End If
    End Sub

End Class
