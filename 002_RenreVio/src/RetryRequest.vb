''' <summary>
''' Holds one zone activation waiting to be retried, with every argument needed to resend it to the
''' device. Tick counts passes and returns SUBMIT every RetryFrequency passes, WAIT in between, and
''' REMOVE with Abandoned set once RetryLimit attempts are spent. RetryRequests.RetryAllRequests
''' ticks each listed entry once per pass, sets Activated from the activation call, and removes
''' entries that are Activated or Abandoned.
''' </summary>
Public Class RetryRequest
    Public RetryFrequency As Int16 = 4
    Public RetryLimit As Int32 = 5
    Public Const SUBMIT = 1
    Public Const REMOVE = 0
    Public Const WAIT = 2

    Public fPK As String

    Private attempts As Int16
    Private ticks As Int16
    Private retryInterval
    Public OPCtag As String = ""

    Public Address As Int32
    Public InstanceNum As Int32
    Public Duration As Double
    Public ObjectCode As String
    Public Attribute As String
    Public Type As Int32
    Public ZoneNumber As Int32
    Public ZoneName As String
    Public IsBacnet As Boolean
    Public BACnetDeviceCode As Int32
    Public RequestEndTime As Date
    Public Activated As Boolean = False
    Public Abandoned As Boolean = False

    Public Sub New(ByVal PrimaryKey As String, ByVal _OPCtag As String, ByVal _Address As Int32, _
        ByVal _InstanceNum As Int32, ByVal _Duration As Double, _
        ByVal _ObjectCode As String, ByVal _Attribute As String, ByVal _Type As Int32, _
        ByVal _ZoneNumber As Int32, ByVal _ZoneName As String, ByVal _IsBacnet As Boolean, _
        ByVal _BacnetDevCode As Int32, ByVal _RequestEndTime As Date)
        fPK = PrimaryKey
        ' The interval is fixed from RetryFrequency at construction; later changes to
        ' RetryFrequency have no effect on this entry.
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
        ' Starting False means the first SUBMIT triggers a real activation attempt.
        Activated = False
    End Sub

    Function Tick(ByVal PrimaryKey As String) As Integer
        ticks += 1
        If ticks >= retryInterval Then
            attempts += 1
            ' With the defaults of 4 and 5, SUBMIT is returned on calls 4, 8, 12, 16 and 20. Call
            ' 24 makes attempts 6, which abandons the entry.
            If Not attempts > RetryLimit Then
                'Re-initialize any remaining ticks to zero so we start at zero again
                'on the next round of retries...
                ticks = 0
                Return SUBMIT
            Else
                Abandoned = True
                ' ticks stays at the interval here, so every later call returns REMOVE again.
                Return REMOVE
            End If
        End If
        Return WAIT
    End Function

End Class
