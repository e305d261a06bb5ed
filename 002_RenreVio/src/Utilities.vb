''' <summary>
''' Gathers shared helpers: a kernel32 Sleep import, constants for override values and retry limits,
''' a lookup of a running process by name, and checks that classify a BACnet device code. Each
''' device check returns False for DBNull and otherwise converts the code to Long before comparing
''' it with BACnetDeviceTypeEnums members.
''' </summary>
Public Module Utilities
#Region "Sleep function"
    Public Declare Sub Sleep Lib "kernel32.dll" (ByVal dwDelay As Integer)
#End Region

#Region "Constants"

    Public Const NOT_FOUND As Integer = -1
    Public Const DEFAULT_ASIC1_SCHEDULE_STATE As Integer = 5

    Public Const OVERRIDE_UNOCCUPIED = 0
    Public Const OVERRIDE_ASIC1_TO_OCCUPIED = 2
    Public Const OVERRIDE_ASIC3_TO_OCCUPIED As Double = 1
    Public Const OVERRIDE_BACIQ_TO_OCCUPIED = 1

    Public Const MAX_RETRY_COUNT As Int16 = 5
    Public Const MAX_DEACTIVATE_TRY_COUNT As Int16 = 50


    'Constants for Acccess DB use as actual opposite
    Public Const DB_BOOLEAN_FALSE As Integer = 0

#End Region

#Region "Variables"

    Private proc As Process
    Private processes() As Process

#End Region

#Region "Procecess"

    ''' <summary>
    ''' Returns the Id of the first process found with that name, or 0 when none is running; the
    ''' array and loop variable are module fields shared across calls.
    ''' </summary>
    Friend Function findOtherInstanceByName(ByVal processName As String) As Integer
        Dim processID As Integer = 0
        processes = Process.GetProcessesByName(processName)
        For Each proc In processes
            processID = proc.Id
            Exit For
        Next
        Return processID
    End Function
#End Region

#Region "Device Codes"

    Public Function isASIC1Device(ByVal iCode As Object) As Boolean

        If IsDBNull(iCode) Then Return False

        ' A value that cannot convert to Long throws here instead of returning False.
        Dim deviceType As Long = iCode
        Return deviceType = BACnetDeviceTypeEnums.ASIC1

    End Function

    Public Function isASIC3Device(ByVal iCode As Object) As Boolean

        If IsDBNull(iCode) Then Return False

        Dim deviceType As Long = iCode
        ' Both the ASIC3 and ASIC3vent codes count as ASIC3.
        Return deviceType = BACnetDeviceTypeEnums.ASIC3 Or deviceType = BACnetDeviceTypeEnums.ASIC3vent

    End Function

    Public Function isJACEDevice(ByVal iCode As Object) As Boolean

        If IsDBNull(iCode) Then Return False

        Dim deviceType As Long = iCode
        Return deviceType = BACnetDeviceTypeEnums.JACE

    End Function

    Public Function isBACiQDevice(ByVal iCode As Object) As Boolean

        If IsDBNull(iCode) Then Return False

        Dim deviceType As Long = iCode
        Return deviceType = BACnetDeviceTypeEnums.BACiQ

    End Function

#End Region

End Module
