''' <summary>
''' BACnet device codes as stored in tbl_Zone.fBACnetDeviceCode. Any other code is driven as a
''' generic BACnet device.
''' </summary>
Public Enum BACnetDeviceTypeEnums
    ASIC1 = 1
    ASIC3 = 2
    ASIC3vent = 3
    BACiQ = 6
    JACE = 7
End Enum
