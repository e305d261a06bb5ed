Imports System.IO

''' <summary>
''' RetryAll, the pass over the same list as RetryRequests.vb that calls the device functions itself.
''' </summary>
Partial Public Class RetryRequests

    '*******************************************************************
    '------RETRY ALL------
    Public Shared Sub RetryAll(ByRef activeConn As ADODB.Connection, ByVal timeSQL As String, ByVal dateSQL As String)
        Dim numSuccessful As Integer = 0
        Dim PKList As String = ""
        Dim PKList_Fail As String = ""

        Try
            If RetryReqList IsNot Nothing Then

                'ATTEMPT TO ACTIVATE OR Mark as Abandoned
                For Loop1 As Int16 = 0 To RetryReqList.Length - 1
                    Try

                        If RetryReqList(Loop1) IsNot Nothing Then
                            With RetryReqList(Loop1)

                                ' Only state 1 leads to an activation attempt. State 0 sends the
                                ' PK to the failure list below. One activated before, whose UPDATE
                                ' failed, is listed again.
                                Dim state As Integer = .Tick(.fPK)

                                'IF WE HAVE NOT TIMED OUT AND IT IS NOT ACTIVATED
                                If state = RetryRequest.SUBMIT Or .Activated Then

                                    'CHECK IF OVERRIDE HAS PASSED WHOLE WINDOW
                                    If Now > .RequestEndTime Then
                                        ' Abandoned makes the removal pass drop this entry, and
                                        ' state 0 routes its PK to the failure list.
                                        .Abandoned = True
                                        state = RetryRequest.REMOVE
                                    Else
                                        If Not .Activated And Not .Abandoned Then
                                            'ATTEMPT ACTIVATION
                                            If .IsBacnet = True Then 'BACNET

                                                ZoneDial_Scheduler.AddTextToList(" RETRY Zone #" & .ZoneNumber & " (" & .ZoneName & ").", False, "")

                                                ' Codes 1, 6 and 2 or 3 are checked in turn. Any
                                                ' other code, including DBNull, takes the generic
                                                ' BACnet path.
                                                If Utilities.isASIC1Device(.BACnetDeviceCode) Then
                                                    'DO THE NEW METHOD (via Simple Construct Bypass BACnet method - Slower, but more Cautious)
                                                    .Activated = ZoneDial_Scheduler.activateASIC1BACnetDevice(.Address)

                                                ElseIf Utilities.isBACiQDevice(.BACnetDeviceCode) Then
                                                    .Activated = ZoneDial_Scheduler.activateBACiQDevice(.Address)
                                                ElseIf Utilities.isASIC3Device(.BACnetDeviceCode) Then
                                                    ' Only the ASIC3 and generic BACnet calls receive
                                                    ' the instance number and duration.
                                                    .Activated = ZoneDial_Scheduler.updateASIC3BACnetDevice(.Address, .InstanceNum, .Duration)
                                                Else 'ASC2, FEC, etc
                                                    .Activated = ZoneDial_Scheduler.activateBACnetDevice(.Address, .InstanceNum, .Duration)
                                                End If

                                            Else 'ALL other Devices
                                                .Activated = ZoneDial_Scheduler.SendOverrideRequest_to_ControlSystem(.OPCtag, .Address, .InstanceNum, .Duration, .ObjectCode, .Attribute, .Type)
                                            End If
                                        End If

                                        'IF WE JUST ACTIVATED IT
                                        If .Activated Then
                                            ' Type 2 is logged as a curtailment and every other
                                            ' type as an activation.
                                            If .Type = ZoneDial_Scheduler.CURTAIL_OVERRIDE Then
                                                ZoneDial_Scheduler.AddTextToList(" CURTAILING Zone #" & .ZoneNumber & " (" & .ZoneName & ").", False, "")
                                            Else
                                                ZoneDial_Scheduler.AddTextToList(" ACTIVATED Zone #" & .ZoneNumber & " (" & .ZoneName & ").", False, "")
                                            End If

                                            'CAPTURE PK FOR DATABASE UPDATE
                                            If numSuccessful = 0 Then
                                                ' Doubling quotes keeps each PK a single SQL
                                                ' literal. For example, ab'c becomes 'ab''c', and
                                                ' two PKs give 'A1', 'B2' for the IN list.
                                                PKList = "'" & Replace(.fPK, "'", "''") & "'"
                                                numSuccessful += 1
                                            Else
                                                PKList &= ", '" & Replace(.fPK, "'", "''") & "'"
                                                numSuccessful += 1
                                            End If
                                        End If
                                    End If

                                End If

                                'CAPTURE PK FOR DATABASE UPDATE (IF WE TIMED OUT)
                                If state = RetryRequest.REMOVE Then
                                    If PKList_Fail = "" Then
                                        PKList_Fail = "'" & .fPK & "'"
                                    Else
                                        PKList_Fail &= ", '" & .fPK & "'"
                                    End If
                                End If

                            End With
                        End If
                    Catch ex As Exception
                        ' Catching per request keeps one failing device from stopping the retries
                        ' of the others. The time reads like 02:15:07p.
                        File.AppendAllText(ZoneDial_Scheduler.LogFileName, Format(Now, "hh:mm:sst").ToLower & ": " & ex.Message & vbCrLf)
                        File.AppendAllText(ZoneDial_Scheduler.LogFileName, Format(Now, "hh:mm:sst").ToLower & ": " & ex.ToString() & vbCrLf)
                        File.AppendAllText(ZoneDial_Scheduler.LogFileName, Format(Now, "hh:mm:sst").ToLower & ": " & ex.StackTrace & vbCrLf)
                    End Try
                Next

                'THEN UPDATE DB WITH EXECUTED STATE BIT
                If numSuccessful > 0 Then
                    ' The update runs only when something activated, so the IN list is never
                    ' empty.
                    If (ZoneDial_Scheduler.DEBUG_MODE_RETRYLIST = True) Then File.AppendAllText(ZoneDial_Scheduler.LogFileName, Format(Now, "hh:mm:sst").ToLower & ": SuccessfulPKs = " & PKList & vbCrLf)
                    ' timeSQL and dateSQL are pasted in as raw SQL, so the caller must pass them
                    ' as ready-formatted SQL expressions.
                    activeConn.Execute("UPDATE tbl_Executed_Overrides SET fExecuted = 1,  fSchedulerExecuteTime = " & timeSQL & ", fSchedulerExecuteDate = " & dateSQL & " WHERE fPK IN (" & PKList & ")")
                End If

                'REMOVE ACTIVATED OR ABANDONED REQUESTS FROM THE LIST
                For Loop1 As Int16 = RetryReqList.Length - 1 To 0 Step -1
                    With RetryReqList(Loop1)

                        If .Activated Or .Abandoned Then
                            Remove(.fPK)
                        End If

                    End With
                Next

            End If

        Catch ex As Exception
            ZoneDial_Scheduler.AddTextToList(ex.ToString)
        End Try
    End Sub

End Class
