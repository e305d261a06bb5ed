''' <summary>
''' Holds one zone deactivation waiting to be retried, with the device address, instance, device
''' type and zone details needed to resend it. Each call to Tick counts one pass, and the entry is
''' due for another attempt every RetryFrequency passes until RetryLimit attempts are used up. After
''' that, Abandoned is set and REMOVE is returned.
''' </summary>
Public Class RetryDeactivation
    Public RetryFrequency As Int16 = 4
    Public RetryLimit As Int32 = 50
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
    Public DeviceType As Int32
    Public ZoneNumber As Int32
    Public ZoneName As String
    Public DeactivationType As Int32
    Public Deactivated As Boolean = False
    Public Abandoned As Boolean = False

    Public Sub New(ByVal PrimaryKey As String, ByVal _Address As Int32, _
        ByVal _InstanceNum As Int32, _DevTypeIndex As Int32, _DeactivationType As Int32, _
        ByVal _ZoneNumber As Int32, ByVal _ZoneName As String)
        fPK = PrimaryKey
        ' The interval is copied from RetryFrequency only here, so changing RetryFrequency after
        ' construction does not change the spacing of retries.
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

    Function Tick(ByVal PrimaryKey As String) As Integer
        ticks += 1
        If ticks >= retryInterval Then
            attempts += 1
            ' With the defaults of 4 and 50, SUBMIT is returned on calls 4, 8, … 200. On call 204,
            ' attempts becomes 51, so the entry is abandoned.
            If Not attempts > RetryLimit Then
                'Re-initialize any remaining ticks to zero so we start at zero again
                'on the next round of retries...
                ticks = 0
                Return SUBMIT
            Else
                Abandoned = True
                ' ticks is not reset on this path, so every later call also returns REMOVE.
                Return REMOVE
            End If
        End If
        Return WAIT
    End Function

End Class
