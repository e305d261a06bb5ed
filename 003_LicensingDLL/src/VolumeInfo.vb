' Builds a drive's volume serial number as text by calling the Windows GetVolumeInformationA
' function through kernel32. The value comes back in the form XXXX-XXXX. When the call returns
' zero, the function returns 0000-0000 instead.
Imports System.Runtime.InteropServices

Module VolumeInfo
    ' Function declaration
    Private Declare Function GetVolumeSerialNumber _
                             Lib "kernel32.dll" _
                             Alias "GetVolumeInformationA" _
     (ByVal lpRootPathName As String, ByVal lpVolumeNameBuffer As String, _
    ByVal nVolumeNameSize As Long, _
      ByVal lpVolumeSerialNumber As Long, _
      ByVal lpMaximumComponentLength As Long, _
      ByVal lpFileSystemFlags As Long, ByVal lpFileSystemNameBuffer As String, _
      ByVal nFileSystemNameSize As Long) As Long

    Public Function VolumeSerialNumber(ByVal RootPath As String) As String
        Dim RootPathName As String
        Dim VolumeSerialNo As Long
        Dim Result As Long
        Dim VolumeName As String
        Dim MaxComponentLength As Long
        Dim FileSystemFlags As Long
        Dim FileSystemNameBuffer As String
        Dim NameBufferSize As Long
        Dim StrVolSerialNo As String
        ' The query always targets the C:\ root.
        RootPathName = "C:\"
        VolumeName = 0
        NameBufferSize = 0
        VolumeSerialNo = 0
        MaxComponentLength = 0
        FileSystemFlags = 0
        FileSystemNameBuffer = 0
        Result = GetVolumeSerialNumber(RootPathName, VolumeName, _
        NameBufferSize, _
        VolumeSerialNo, _
        MaxComponentLength, _
        FileSystemFlags, _
        FileSystemNameBuffer, _
        0)
        ' A nonzero return from the API call counts as success.
        If Result <> 0 Then
            StrVolSerialNo = Format(Hex(VolumeSerialNo), "00000000")
            ' Splits the eight-character hex text into two groups of four, so 1A2B3C4D becomes
            ' 1A2B-3C4D.
            VolumeSerialNumber = Left(StrVolSerialNo, 4) & "-" & Right(StrVolSerialNo, 4)
        Else
            ' A fixed placeholder in the same format is returned when the call fails.
            VolumeSerialNumber = "0000-0000"
        End If
    End Function
End Module
