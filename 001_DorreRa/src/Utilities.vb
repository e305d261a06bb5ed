Option Explicit On

Imports System.Runtime.InteropServices
Imports vb = Microsoft.VisualBasic
Imports System.Net.Mail

''' <summary>
''' Shared constants and device-type tests used by the retry classes. The device tests take Object
''' so that a DBNull value read straight from a recordset field can be passed in.
''' </summary>
Public Module Utilities

    Dim proc As Process
    Dim processes As Process()

    Public Const NOT_FOUND As Integer = -1
    Public Const DEFAULT_ASIC1_SCHEDULE_STATE As Integer = 5
    Public Const OVERRIDE_UNOCCUPIED As Integer = 0
    Public Const OVERRIDE_ASIC1_TO_OCCUPIED As Integer = 2
    Public Const OVERRIDE_ASIC3_TO_OCCUPIED As Double = 1
    Public Const OVERRIDE_BACIQ_TO_OCCUPIED As Integer = 1
    ''' <summary>
    ''' RetryRequest and RetryDeactivation keep their own limits of 5 and 50 in fields, so changing
    ''' these constants does not change them.
    ''' </summary>
    Public Const MAX_RETRY_COUNT As Int16 = 5
    Public Const MAX_DEACTIVATE_TRY_COUNT As Int16 = 50
    Public Const DB_BOOLEAN_FALSE As Integer = 0

    ''' <summary>
    ''' Blocks the calling thread for dwDelay milliseconds.
    ''' </summary>
    Public Declare Sub Sleep Lib "kernel32" Alias "Sleep" (ByVal dwDelay As Integer)

    ''' <summary>
    ''' Returns the Id of the first process found with the given name, or 0 when none is running.
    ''' The current process is included in the results, so a nonzero result alone does not show that
    ''' another instance exists.
    ''' </summary>
    Friend Function findOtherInstanceByName(ByVal processName As String) As Integer
        Dim result As Integer = 0

        processes = Process.GetProcessesByName(processName)

        ' Only the first match is read, because the loop exits after one iteration.
        For Each proc In processes
            result = proc.Id
            Exit For
        Next

        Return result
    End Function

    ''' <summary>
    ''' DBNull means no device type is recorded and counts as no match. CLng throws for a value that
    ''' is not numeric.
    ''' </summary>
    Public Function isASIC1Device(ByVal iCode As Object) As Boolean
        If IsDBNull(iCode) Then
            Return False
        End If

        Return (CLng(iCode) = BACnetDeviceTypeEnums.ASIC1)
    End Function

    Public Function isASIC3Device(ByVal iCode As Object) As Boolean
        If IsDBNull(iCode) Then
            Return False
        End If
        ' Implicit conversion from Object to Long throws InvalidCastException for a value that is
        ' not numeric.
        Dim temp As Long = iCode
        ' Both the ASIC3 and the ASIC3vent codes count as ASIC3 devices.
        Return ((temp = BACnetDeviceTypeEnums.ASIC3) Or (temp = BACnetDeviceTypeEnums.ASIC3vent))
    End Function

    Public Function isBACiQDevice(ByVal iCode As Object) As Boolean
        If IsDBNull(iCode) Then
            Return False
        End If

        Return (CLng(iCode) = BACnetDeviceTypeEnums.BACiQ)
    End Function


    Public Function isJACEDevice(ByVal iCode As Object) As Boolean
        If IsDBNull(iCode) Then
            Return False
        End If
        Return (CLng(iCode) = BACnetDeviceTypeEnums.JACE)
    End Function


End Module
''' <summary>
''' Supporting class for executing device overrides that failed to submit on the first attempt.
''' </summary>
Public Class RetryRequests

    Const RETRY_LIMIT As Int16 = 5

    ''' <summary>
    ''' Nothing means the list is empty. Add and Remove resize the array by one element each time,
    ''' and removing the last element sets it back to Nothing.
    ''' </summary>
    Private Shared RetryList As RetryRequest()

    '''Add a new RetryRequest instance to the RetryList array if it is not already present
    ''' <summary>
    ''' Appends a new RetryRequest instance to the RetryList that holds all RetryRequests (does not add duplicates)
    ''' </summary>
    ''' <param name="newRequest"></param>
    ''' <remarks></remarks>
    Public Shared Sub Add(ByVal newRequest As RetryRequest)

        ' The first request creates a one-element array. Otherwise index becomes the old length,
        ' which is the new last slot. For example, with 3 items, ReDim Preserve RetryList(3) gives
        ' 4 slots and the request goes into slot 3.
        Dim index As Integer = 0
        If RetryList Is Nothing Then
            ReDim RetryList(index)
        Else
            ' Duplicates are judged by fPK alone. A later request with the same key is dropped,
            ' and the queued one keeps its tick count and settings.
            If (FindIndex(newRequest.fPK) <> -1) Then
                Exit Sub
            End If

            index = RetryList.Length
            ReDim Preserve RetryList(index)
        End If

        RetryList(index) = newRequest
    End Sub

    ''' <summary>
    ''' Searches RetryList for RetryRequests by retry request's PK (Primary Key)
    ''' </summary>
    ''' <param name="PK"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function FindIndex(ByVal PK As String) As Integer
        ' Returns -1 when the list is Nothing or when no entry has a matching fPK.
        Dim index As Integer = -1
        If RetryList Is Nothing Then Return index

        For i As Integer = 0 To RetryList.Length - 1
            ' Every element must be non-Nothing, because a Nothing slot raises
            ' NullReferenceException here.
            If (RetryList(i).fPK = PK) Then
                Return i
            End If
        Next

        Return index
    End Function

    '''Iterates through the retry list and attempts to resubmit failed overrides
    ''' <summary>
    ''' Iterates through the retry list attempts to resubmit failed overrides
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub RetryAll(ByRef activeConn As ADODB.Connection, _
                               ByVal timeSQL As String, _
                               ByVal dateSQL As String)
        ' One call is one tick for every queued request. With RetryFrequency 4, a request is
        ' resubmitted on every fourth call, up to RetryLimit times.
        Dim SuccessfulCount As Integer = 0
        ' Comma-separated quoted keys for the SQL IN clause, for example 'A1', 'B''2'.
        Dim SuccessfulPKs As String = ""
        Dim FailedPKs As String = ""

        ' Any exception outside the per-item handler, including one from the UPDATE, is logged and
        ' ends this call without reaching the caller.
        Try
            If Not RetryList Is Nothing Then

                'Count backwards, to avoid Out of bounds problems when removing items from the retry list
                Dim i As Int16
                ' i is Int16, so the loop assumes fewer than 32,768 entries. Going from the end
                ' means the shift done by Remove only moves items that were already visited.
                For i = RetryList.Length - 1 To 0 Step -1
                    Try

                        'Skip entry that is NULL
                        If (RetryList(i) Is Nothing) Then
                            GoTo NextLoopIteration
                        End If

                        With RetryList(i)
                            ' Tick runs once per pass whether or not the item is due. It returns 1
                            ' to submit, 0 when the retry limit is reached, and 2 to wait. An item
                            ' already activated is listed again on every pass until the UPDATE
                            ' below has marked its row.
                            Dim status As Integer = .Tick(.fPK)
                            If (status = RetryRequest.SUBMIT Or .Activated) Then
                                'Check to see if override request is too old
                                If Now > .RequestEndTime Then
                                    .Abandoned = True
                                    status = RetryRequest.REMOVE
                                Else
                                    'Not a stale dated override.  Process it
                                    Dim textMsg As String

                                    If Not .Activated And Not .Abandoned Then
                                        ' ASIC1 and BACiQ calls take only the address. ASIC3 and
                                        ' other BACnet devices also take the instance number and
                                        ' duration. Any BACnetDeviceCode not matched goes to the
                                        ' generic BACnet call.
                                        If .IsBacnet Then
                                            textMsg = " RETRY Zone #" & .ZoneNumber & " (" & .ZoneName & ")."
                                            IxlaNex.AddTextToList(textMsg, False, "")

                                            If (Utilities.isASIC1Device(.BACnetDeviceCode)) Then
                                                .Activated = IxlaNex.activateASIC1BACnetDevice(.Address)
                                            ElseIf (Utilities.isBACiQDevice(.BACnetDeviceCode)) Then
                                                .Activated = IxlaNex.activateBACiQDevice(.Address)
                                            ElseIf (Utilities.isASIC3Device(.BACnetDeviceCode)) Then
                                                .Activated = IxlaNex.updateASIC3BACnetDevice(.Address, .InstanceNum, .Duration)
                                            Else 'send override for any other bacnet device type 
                                                .Activated = IxlaNex.activateBACnetDevice(.Address, .InstanceNum, .Duration)
                                            End If

                                        Else 'OPC Device

                                            ' Requests that are not BACnet go through OPC, using
                                            ' the tag and the object fields.
                                            .Activated = IxlaNex.SendOverrideRequest_to_ControlSystem(.OPCtag, .Address, .InstanceNum, .Duration, .ObjectCode, .Attribute, .Type)
                                        End If
                                    End If

                                    ' An activated item leaves the list only after the UPDATE
                                    ' below has marked its row. If that fails, the item stays
                                    ' and its key is sent again on the next pass.
                                    If (.Activated) Then
                                        ' Type 2 only changes the log wording to CURTAILING.
                                        If .Type = IxlaNex.CURTAIL_OVERRIDE Then
                                            textMsg = " CURTAILING Zone #" & .ZoneNumber & " (" & .ZoneName & ")."
                                            IxlaNex.AddTextToList(textMsg, False, "")
                                        Else
                                            textMsg = " ACTIVATED Zone #" & .ZoneNumber & " (" & .ZoneName & ")."
                                            IxlaNex.AddTextToList(textMsg, False, "")
                                        End If

                                        If (SuccessfulCount = 0) Then
                                            ' Single quotes inside a key are doubled so that each
                                            ' key stays one SQL string literal.
                                            SuccessfulPKs = "'" & Replace(.fPK, "'", "''") & "'"
                                            SuccessfulCount += 1 'We have a successful submission, so record it.
                                        Else
                                            SuccessfulPKs &= ", '" & Replace(.fPK, "'", "''") & "'"
                                            SuccessfulCount += 1 'We have a successful submission, so record it.
                                        End If
                                    End If

                                End If
                            End If

                            ' Status 0 covers both reaching the retry limit and expiry.
                            If status = RetryRequest.REMOVE Then
                                If (FailedPKs = "") Then
                                    FailedPKs = "'" & .fPK & "'"
                                Else
                                    FailedPKs &= ", '" & .fPK & "'"
                                End If
                            End If
                        End With
                    Catch ex As Exception
                        ' A failure on one item is logged and the loop moves on. The item stays
                        ' queued and ticks again on the next call. "hh:mm:sst" gives 12-hour time
                        ' with a one-letter AM/PM mark, lowercased, for example 02:05:09p.
                        System.IO.File.AppendAllText(IxlaNex.LogFileName, Format(Now, "hh:mm:sst").ToLower & ": " & ex.Message & vbCrLf)
                        System.IO.File.AppendAllText(IxlaNex.LogFileName, Format(Now, "hh:mm:sst").ToLower & ": " & ex.ToString() & vbCrLf)
                        System.IO.File.AppendAllText(IxlaNex.LogFileName, Format(Now, "hh:mm:sst").ToLower & ": " & ex.StackTrace & vbCrLf)
                    End Try
' The label sits before Next, so GoTo skips the rest of the body but still steps i.
NextLoopIteration:
                Next

                ' One UPDATE marks all successful rows at once. It is skipped when nothing
                ' succeeded, so the IN list is never empty.
                If SuccessfulCount > 0 Then
                    If IxlaNex.DEBUG_MODE_RETRYLIST = True Then
                        System.IO.File.AppendAllText(IxlaNex.LogFileName, Format(Now, "hh:mm:sst").ToLower & ": " & "SuccessfulPKs = " & SuccessfulPKs & vbCrLf)
                    End If

                    ' timeSQL and dateSQL are inserted verbatim, so the caller must pass them
                    ' already formatted as SQL expressions.
                    activeConn.Execute("UPDATE tbl_Executed_Overrides SET fExecuted = 1, " &
                                          " fSchedulerExecuteTime = " & timeSQL &
                                          ", fSchedulerExecuteDate = " & dateSQL &
                                          " WHERE fPK IN (" & SuccessfulPKs & ")")
                End If

                'Iterate through the requests and remove those that had abandonment set
                'to true between the last RetryAll execution and this one.
                For i = RetryList.Length - 1 To 0 Step -1
                    ' Tick and the expiry check above set Abandoned during this same pass, so such
                    ' items leave the list now rather than on the next call, as do activated ones.
                    With RetryList(i)
                        If .Activated Or .Abandoned Then
                            Remove(.fPK)
                        End If
                    End With
                Next

            End If
        Catch ex As Exception
            IxlaNex.AddTextToList(ex.ToString(), False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Removes a retry request item from the list with a matching  PK
    ''' </summary>
    ''' <param name="pk"></param>
    ''' <remarks></remarks>
    Public Shared Sub Remove(ByVal PK As String)
        ' Shifts every later element down one slot and shrinks the array by one. Removing the only
        ' element sets the list to Nothing, and an unknown PK changes nothing.
        Dim index As Integer
        If RetryList Is Nothing Then Exit Sub

        index = FindIndex(PK)
        If (index <> -1) Then
            If (RetryList.Length > 1) Then
                ' For example, with length 4 and index 1, items 2 and 3 move to slots 1 and 2.
                ' ReDim Preserve to upper bound 2 then keeps three items.
                Dim uBound As Int16 = RetryList.Length - 2
                For i As Int16 = index To uBound
                    RetryList(i) = RetryList(i + 1)
                Next
                Dim lastIndex = RetryList.Length - 2
                ReDim Preserve RetryList(lastIndex)
            Else
                RetryList = Nothing
            End If

        End If

    End Sub
End Class
''' <summary>
''' One queued override. Tick counts calls and decides when it is resubmitted or dropped.
''' </summary>
Public Class RetryRequest

    Public Const SUBMIT As Integer = 1
    Public Const REMOVE As Integer = 0
    Public Const WAIT As Integer = 2

    Public fPK As String
    Private attempts As Int16
    Private ticks As Int16
    ''' <summary>
    ''' Untyped, so it is an Object. It is copied once from RetryFrequency in the constructor, so
    ''' changing RetryFrequency afterwards has no effect.
    ''' </summary>
    Private retryInterval
    Public RetryFrequency As Int16 = 4  'in ticks
    ''' <summary>
    ''' With an interval of 4 and a limit of 5, submissions fall on ticks 4, 8, 12, 16 and 20, and
    ''' tick 24 returns REMOVE.
    ''' </summary>
    Public RetryLimit As Int32 = 5  'when to stop trying and remove the item

    Public OPCtag As String = ""
    Public Address As Int32
    Public InstanceNum As Integer
    Public Duration As Double
    Public ObjectCode As String
    Public Attribute As String
    Public Type As Int32
    Public ZoneNumber As Int32
    Public ZoneName As String

    Public IsBacnet As Boolean
    Public BACnetDeviceCode As Int32 'applies if Bacnet Request is True

    ''' <summary>
    ''' Compared with Now, so it is taken as local time.
    ''' </summary>
    Public RequestEndTime As DateTime

    Public Activated As Boolean = False
    Public Abandoned As Boolean = False

    Public Sub New(ByVal PrimaryKey As String,
                    ByVal _OPCtag As String,
                    ByVal _Address As Int32,
                    ByVal _InstanceNum As Integer,
                    ByVal _Duration As Double,
                    ByVal _ObjectCode As String,
                    ByVal _Attribute As String,
                    ByVal _Type As Int32,
                    ByVal _ZoneNumber As Int32,
                    ByVal _ZoneName As String,
                    ByVal _IsBacnet As Boolean,
                    ByVal _BacnetDevCode As Int32,
                    ByVal _RequestEndTime As DateTime)

        Me.fPK = PrimaryKey

        'set how long to wait till start retrying 
        retryInterval = RetryFrequency

        ticks = 0
        attempts = 0

        OPCtag = _OPCtag
        Address = _Address
        InstanceNum = _InstanceNum
        Duration = _Duration
        ObjectCode = _ObjectCode
        Attribute = _Attribute
        Type = _Type
        ZoneName = _ZoneName
        ZoneNumber = _ZoneNumber

        IsBacnet = _IsBacnet
        BACnetDeviceCode = _BacnetDevCode

        RequestEndTime = _RequestEndTime

        Activated = False
    End Sub

    Public Function Tick(ByVal PrimaryKey As String) As Integer
        Dim result As Integer

        ticks += 1
        If ticks >= retryInterval Then
            attempts += 1
            If (attempts <= RetryLimit) Then
                ' ticks resets only on SUBMIT. Once the limit is passed, every later Tick returns
                ' REMOVE.
                ticks = 0  'start counting again for the next time
                result = SUBMIT
            Else
                'we have reached a RETRY LIMIT so remove this request from the list
                Abandoned = True
                result = REMOVE
            End If
        Else
            result = WAIT
        End If

        Return result
    End Function
End Class
''' <summary>
''' Holds deactivations that failed, retried on the same tick scheme as overrides.
''' </summary>
Public Class RetryDeactivations

    Const RETRY_LIMIT As Int16 = 50

    Private Shared RetryDeacList As RetryDeactivation()

    '''Add a new RetryRequest instance to the RetryList array if it is not already present
    ''' <summary>
    ''' Appends a new RetryRequest instance to the RetryList that holds all RetryRequests (does not add duplicates)
    ''' </summary>
    ''' <param name="newRequest"></param>
    ''' <remarks></remarks>
    Public Shared Sub Add(ByVal newRequest As RetryDeactivation)

        Dim index As Integer = 0
        If RetryDeacList Is Nothing Then
            ReDim RetryDeacList(index)
        Else
            If (FindIndex(newRequest.fPK) <> -1) Then
                Exit Sub
            End If

            index = RetryDeacList.Length
            ReDim Preserve RetryDeacList(index)
        End If

        RetryDeacList(index) = newRequest
    End Sub

    ''' <summary>
    ''' Searches RetryList for RetryRequests by retry request's PK (Primary Key)
    ''' </summary>
    ''' <param name="PK"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function FindIndex(ByVal PK As String) As Integer
        Dim index As Integer = -1
        If RetryDeacList Is Nothing Then Return index

        For i As Integer = 0 To RetryDeacList.Length - 1
            If (RetryDeacList(i).fPK = PK) Then
                Return i
            End If
        Next

        Return index
    End Function

    '''Iterates through the retry list and attempts to resubmit failed overrides
    ''' <summary>
    ''' Iterates through the retry list and attempts to resubmit failed overrides
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub RetryAllDeactivations(ByRef activeConn As ADODB.Connection,
                                            ByVal timeSQL As String,
                                            ByVal dateSQL As String)
        Dim SuccessfulCount As Integer = 0
        Dim SuccessfulPKs As String = ""
        Dim FailedPKs As String = ""

        Try
            If Not RetryDeacList Is Nothing Then

                Dim i As Int16
                ' A forward loop works here because nothing is removed until the second pass
                ' below.
                For i = 0 To RetryDeacList.Length - 1
                    Try

                        'Skip entry that is NULL
                        If (RetryDeacList(i) Is Nothing) Then
                            GoTo NextLoopIteration
                        End If
                        With RetryDeacList(i)
                            Dim status As Integer = .Tick(.fPK)
                            ' Deactivations have no end time, so only RetryLimit stops them.
                            If (status = RetryDeactivation.SUBMIT) Then
                                Dim textMsg As String

                                If Not .Deactivated Then
                                    textMsg = " RETRY DEACTIVATE Zone #" & .ZoneNumber & " (" & .ZoneName & ")."
                                    IxlaNex.AddTextToList(textMsg, False, "")

                                    ' JACE devices have their own call. Any other DeviceType goes
                                    ' to the generic BACnet deactivation, and there is no OPC
                                    ' path.
                                    If (Utilities.isASIC1Device(.DeviceType)) Then
                                        .Deactivated = IxlaNex.deactivateASIC1BACnetDevice(.Address)
                                    ElseIf (Utilities.isBACiQDevice(.DeviceType)) Then
                                        .Deactivated = IxlaNex.deactivateBACiQDevice(.Address)
                                    ElseIf (Utilities.isASIC3Device(.DeviceType)) Then
                                        .Deactivated = IxlaNex.deactivateASIC3BACnetDevice(.Address, .InstanceNum)
                                    ElseIf (Utilities.isJACEDevice(.DeviceType)) Then
                                        .Deactivated = IxlaNex.deactivateJACEDevice(.Address, .InstanceNum)

                                    Else 'send override for any other bacnet device type 
                                        .Deactivated = IxlaNex.deactivateBACnetDevice(.Address, .InstanceNum)
                                    End If

                                End If

                                If (.Deactivated) Then

                                    ' DeactivationType 2 only changes the log wording.
                                    If .DeactivationType = IxlaNex.CURTAIL_OVERRIDE Then
                                        textMsg = " CURTAILING Zone #" & .ZoneNumber & " (" & .ZoneName & ")."
                                        IxlaNex.AddTextToList(textMsg, False, "")
                                    Else
                                        textMsg = " DEACTIVATED Zone #" & .ZoneNumber & " (" & .ZoneName & ")."
                                        IxlaNex.AddTextToList(textMsg, False, "")
                                    End If

                                    If (SuccessfulCount = 0) Then
                                        SuccessfulPKs = "'" & Replace(.fPK, "'", "''") & "'"
                                        SuccessfulCount += 1 'We have a successful submission, so record it.
                                    Else
                                        SuccessfulPKs &= ", '" & Replace(.fPK, "'", "''") & "'"
                                        SuccessfulCount += 1 'We have a successful submission, so record it.
                                    End If
                                End If

                            End If

                            ' Here status 0 comes only from reaching the retry limit.
                            If status = RetryDeactivation.REMOVE Then
                                If (FailedPKs = "") Then
                                    FailedPKs = "'" & .fPK & "'"
                                Else
                                    FailedPKs &= ", '" & .fPK & "'"
                                End If
                            End If
                        End With
                    Catch ex As Exception
                        System.IO.File.AppendAllText(IxlaNex.LogFileName, Format(Now, "hh:mm:sst").ToLower & ": " & ex.Message & vbCrLf)
                        System.IO.File.AppendAllText(IxlaNex.LogFileName, Format(Now, "hh:mm:sst").ToLower & ": " & ex.ToString() & vbCrLf)
                        System.IO.File.AppendAllText(IxlaNex.LogFileName, Format(Now, "hh:mm:sst").ToLower & ": " & ex.StackTrace & vbCrLf)
                    End Try
NextLoopIteration:
                Next

                If SuccessfulCount > 0 Then
                    If IxlaNex.DEBUG_MODE_RETRYLIST = True Then
                        System.IO.File.AppendAllText(IxlaNex.LogFileName, Format(Now, "hh:mm:sst").ToLower & ": " & "SuccessfulPKs = " & SuccessfulPKs & vbCrLf)
                    End If

                    ' Deactivation keys are marked in the same tbl_Executed_Overrides table as
                    ' overrides.
                    activeConn.Execute("UPDATE tbl_Executed_Overrides SET fExecuted = 1, " &
                                          " fSchedulerExecuteTime = " & timeSQL &
                                          ", fSchedulerExecuteDate = " & dateSQL &
                                          " WHERE fPK IN (" & SuccessfulPKs & ")")
                End If

                'Iterate through the requests and remove those that had abandonment set
                'to true between the last RetryAll execution and this one.
                For i = RetryDeacList.Length - 1 To 0 Step -1
                    ' Deactivated items leave the list only here, after the UPDATE has run.
                    With RetryDeacList(i)
                        If .Deactivated Or .Abandoned Then
                            Remove(.fPK)
                        End If
                    End With
                Next

            End If
        Catch ex As Exception
            IxlaNex.AddTextToList(ex.ToString(), False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Removes a retry request item from the list with a matching  PK
    ''' </summary>
    ''' <param name="pk"></param>
    ''' <remarks></remarks>
    Public Shared Sub Remove(ByVal PK As String)
        ' For a PK in the list, shifts later elements down and shrinks the array by one. The last
        ' element sets the list to Nothing.
        Dim index As Integer
        If RetryDeacList Is Nothing Then Exit Sub

        index = FindIndex(PK)
        If (RetryDeacList.Length > 1) Then
            Dim uBound As Int16 = RetryDeacList.Length - 2
            For i As Int16 = index To uBound
                RetryDeacList(i) = RetryDeacList(i + 1)
            Next
            Dim lastIndex = RetryDeacList.Length - 2
            ReDim Preserve RetryDeacList(lastIndex)
        Else
            RetryDeacList = Nothing
        End If

    End Sub
End Class
''' <summary>
''' One queued deactivation. Its Tick behaves like RetryRequest.Tick.
''' </summary>
Public Class RetryDeactivation

    Public Const SUBMIT As Integer = 1
    Public Const REMOVE As Integer = 0
    Public Const WAIT As Integer = 2

    Public fPK As String
    Private attempts As Int16
    Private ticks As Int16
    ''' <summary>
    ''' Untyped Object, copied once from RetryFrequency when the object is built.
    ''' </summary>
    Private retryInterval
    Public RetryFrequency As Int16 = 4  'in ticks
    ''' <summary>
    ''' With an interval of 4, the last of 50 submissions is on tick 200, and tick 204 returns
    ''' REMOVE.
    ''' </summary>
    Public RetryLimit As Int32 = 50  'when to stop trying and remove the item


    Public OPCtag As String = ""
    Public Address As Int32
    Public InstanceNum As Integer
    Public Duration As Double
    Public ObjectCode As String
    Public Attribute As String
    Public DeviceType As Int32
    Public ZoneNumber As Int32
    Public ZoneName As String
    Public DeactivationType As Int32

    Public Deactivated As Boolean = False
    Public Abandoned As Boolean = False

    Public Sub New(ByVal PrimaryKey As String,
                    ByVal _Address As Int32,
                    ByVal _InstanceNum As Integer,
                    ByVal _DevTypeIndex As Int32,
                    ByVal _DeactivationType As Int32,
                    ByVal _ZoneNumber As Int32,
                    ByVal _ZoneName As String)

        Me.fPK = PrimaryKey

        'set how long to wait till start retrying 
        retryInterval = RetryFrequency

        ticks = 0
        attempts = 0

        Address = _Address
        InstanceNum = _InstanceNum

        DeviceType = _DevTypeIndex
        DeactivationType = _DeactivationType

        ZoneName = _ZoneName
        ZoneNumber = _ZoneNumber

        Deactivated = False
    End Sub

    Public Function Tick(ByVal PrimaryKey As String) As Integer
        Dim result As Integer

        ticks += 1
        If ticks >= retryInterval Then
            attempts += 1
            If (attempts <= RetryLimit) Then
                ticks = 0  'start counting again for the next time
                result = SUBMIT
            Else
                'we have reached a RETRY LIMIT so remove this request from the list
                Abandoned = True
                result = REMOVE
            End If
        Else
            result = WAIT
        End If

        Return result
    End Function
End Class
