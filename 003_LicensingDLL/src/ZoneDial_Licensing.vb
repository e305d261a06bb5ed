Imports System.IO
Imports Microsoft.Win32
Imports Microsoft.VisualBasic
Imports System.Management


''' <summary>
''' Checks a license line against this machine and reports which product modules it unlocks. It also
''' holds three separate Triple DES ciphers: one for the license text, one for tokens and one for
''' passwords.
''' </summary>
Public Class ZoneDial_Licensing

    ''' <summary>
    ''' Key and IV build DES, which decrypts the license text in both license checks. Key2/IV2 build
    ''' DES2 for tokens, and Key3/IV3 build DES3 for passwords.
    ''' </summary>
    Private ReadOnly Key() As Byte
    Private ReadOnly IV() As Byte
    Private DES As Licensing_DLL.cTripleDES
    Private ReadOnly Key2() As Byte
    Private ReadOnly IV2() As Byte
    Private DES2 As Licensing_DLL.cTripleDES
    Private ReadOnly Key3() As Byte
    Private ReadOnly IV3() As Byte
    Private DES3 As Licensing_DLL.cTripleDES
    ''' <summary>
    ''' Set to the raw date text of the evaluation field only when LicenseStatus reaches "Eval OK";
    ''' otherwise it keeps its earlier value.
    ''' </summary>
    Public EvaluationDate As String = ""

    ''' <summary>
    ''' Values for the bVerbose argument of checkLicense and checkEvalPeriod.
    ''' </summary>
    Public Const SILENT_MODE As Boolean = False
    Public Const VERBOSE_MODE As Boolean = True

    ''' <summary>
    ''' Tags that Validate_Module looks for as plain substrings of the decrypted license text, so a
    ''' tag counts as present wherever it appears in that text.
    ''' </summary>
    Public Const MODULE_SCHEDULER As String = "mRuntime"
    Public Const MODULE_CONFIGURATOR As String = "mConfigure"
    Public Const MODULE_MOBILE_UI As String = "mMobile"
    Public Const MODULE_INVOICER As String = "mInvoice"
    Public Const MODULE_WEB As String = "mWeb"
    Public Const MODULE_MODEM As String = "mModem"
    Public Const MODULE_CUSTOM_DLL As String = "mCustomDLL"
    ''' <summary>
    ''' Values written to strLicenseType, chosen from whether the modem and web tags are present.
    ''' </summary>
    Public Const WEB_AND_PHONE As String = "Web+Phone"
    Public Const WEB_ONLY As String = "Web"
    Public Const PHONE_ONLY As String = "Phone"

    Public CustomerName As String = ""
    Public InstalledBy As String = ""

    ''' <summary>
    ''' Display names that Validate_Module hands back through sModuleName, used in the "does not
    ''' include access" message.
    ''' </summary>
    Public Const MODULE_SCHEDULER_NAME As String = "ZoneDial Runtime Engine"
    Public Const MODULE_CONFIGURATOR_NAME As String = "ZoneDial Configuration Interface"
    Public Const MODULE_INVOICER_NAME As String = "ZoneDial Invoice Generator"
    Public Const MODULE_WEB_NAME As String = "ZoneDial Web Interface"
    Public Const MODULE_MODEM_NAME As String = "ZoneDial Modem Interface"
    Public Const MODULE_CUSTOM_DLL_NAME As String = "ZoneDial Custom DLL Integration"
    Public Const MODULE_MOBILE_UI_NAME As String = "ZoneDial Mobile Interface"

    ''' <summary>
    ''' MODULE_RUNTIME_INDEX and MODULE_SCHEDULER_INDEX share the value 1, so both select the same
    ''' Select Case branch, the one that looks for the mRuntime tag.
    ''' </summary>
    Public Const MODULE_RUNTIME_INDEX As Int16 = 1
    Public Const MODULE_SCHEDULER_INDEX As Int16 = 1
    Public Const MODULE_CONFIGURATOR_INDEX As Int16 = 2
    Public Const MODULE_INVOICER_INDEX As Int16 = 3
    Public Const MODULE_WEB_UI_INDEX As Int16 = 4
    Public Const MODULE_MODEM_UI_INDEX As Int16 = 5
    Public Const MODULE_CUSTOM_DLL_INDEX As Int16 = 6
    Public Const MODULE_MOBILE_UI_INDEX As Int16 = 7

    ''' <summary>
    ''' Rewritten on each license check that gets past decryption: True when the text holds
    ''' ",eval,", False otherwise.
    ''' </summary>
    Public runningEvalLicense As Boolean = True


    Private Structure HardDrive
        Dim serialNumber As String
        Dim Model As String
        Dim Type As String
    End Structure

    ''' <summary>
    ''' Filled as ByRef outputs of GetVolumeSerialNumber during the license checks; only the
    ''' returned volume serial is compared with the license.
    ''' </summary>
    Private MotherBoardKey As String = ""
    Private WindowsKey As String = ""
    Private MACaddress As String = ""
    Private hdCollection() As HardDrive

    ''' <summary>
    ''' When True, the license checks read the first line of a fixed file path. When False, they
    ''' parse sTextBoxContents instead and no file is opened.
    ''' </summary>
    Public bReadLicenseFromPF As Boolean = True
    Public sTextBoxContents As String = ""

    Public Const RUN_APPLICATION As String = "APPLICATION"
    Public Const RUN_SERVICE As String = "SERVICE"

    ''' <summary>
    ''' Each key has 24 bytes and each IV 8 bytes, the sizes Triple DES uses; the string literals
    ''' are converted to Byte as the arrays are built.
    ''' </summary>
    Sub New()
        Key = New Byte() {"&H01", "&H02", "&H03", "&H04", "&H05", "&H06", "&H07", "&H08", "&H09", "&H0A", "&H0B", "&H0C", "&H0D", "&H0E", "&H0F", "&H10", "&H11", "&H12", "&H13", "&H14", "&H15", "&H16", "&H17", "&H18"}
        IV = New Byte() {"&H01", "&H02", "&H03", "&H04", "&H05", "&H06", "&H07", "&H08"}
        DES = New cTripleDES(Key, IV)

        Key2 = New Byte() {"&H21", "&H22", "&H23", "&H24", "&H25", "&H26", "&H27", "&H28", "&H29", "&H2A", "&H2B", "&H2C", "&H2D", "&H2E", "&H2F", "&H30", "&H31", "&H32", "&H33", "&H34", "&H35", "&H36", "&H37", "&H38"}
        IV2 = New Byte() {"&H21", "&H22", "&H23", "&H24", "&H25", "&H26", "&H27", "&H28"}
        DES2 = New cTripleDES(Key2, IV2)

        Key3 = New Byte() {"&H41", "&H42", "&H43", "&H44", "&H45", "&H46", "&H47", "&H48", "&H49", "&H4A", "&H4B", "&H4C", "&H4D", "&H4E", "&H4F", "&H50", "&H51", "&H52", "&H53", "&H54", "&H55", "&H56", "&H57", "&H58"}
        IV3 = New Byte() {"&H41", "&H42", "&H43", "&H44", "&H45", "&H46", "&H47", "&H48"}
        DES3 = New cTripleDES(Key3, IV3)
    End Sub


    ''' <summary>
    ''' Decrypts the license and matches its first field against the C: volume serial; for
    ''' evaluation licenses it also checks the expiry date and the requested module. It then fills
    ''' the ByRef outputs and returns a status text, where only "OK" and "Eval OK" count as success
    ''' for the callers below.
    ''' </summary>
    Friend Function LicenseStatus(ByVal iModule As Int16, ByRef strLicenseType As String, ByRef bRunCustomDLL As Boolean, ByRef sAPP_or_SRV As String, ByRef bRunMobileUI As Boolean) As String
        Dim modname As String = System.Reflection.Assembly.GetExecutingAssembly.Location
        modname = Path.GetDirectoryName(modname)
        Dim sLicenseStatus As String = "License.dat could not be found"
        Dim sVolumeSerial As String = "n/a"
        Dim sl As System.IO.StreamReader
        Try
            Dim sVolSer As String
            Dim sText As String
            If (bReadLicenseFromPF = True) Then
                ' Only the first line of the file is used, so the whole license must sit on one
                ' line.
                sl = New System.IO.StreamReader("c:\Zonedial\license.dat")
                sText = sl.ReadLine()
                sLicenseStatus = "License.dat read - " + sVolumeSerial
            Else
                sText = sTextBoxContents
            End If
            ' Drops the first and last character before decryption, and again after it, so the
            ' text is expected to be wrapped in one character on each side at both layers. A null
            ' or one-character input throws here and ends in the Catch.
            sText = sText.Substring(1, sText.Length - 2)
            sText = DES.Decrypt(sText)
            ' A decrypted text equal to "Invalid" ends the check without touching strLicenseType,
            ' bRunCustomDLL or the other ByRef outputs, which keep the caller's values.
            If sText = "Invalid" Then
                sLicenseStatus = "License is not valid, please contact your service provider"
            Else
                sText = sText.Substring(1, sText.Length - 2)
                ' The first comma-separated field must equal the C: volume serial returned here;
                ' the other three outputs only refresh the private machine fields.
                sVolumeSerial = GetVolumeSerialNumber(MotherBoardKey, WindowsKey, MACaddress)
                Dim iCommaPosition As Int32 = sText.IndexOf(",")
                sVolSer = sText.Substring(0, iCommaPosition)
                ' An evaluation license carries ",eval," and ends with a month/day/year date after
                ' its last comma.
                Dim iEvalLicensePosition As Int32 = sText.IndexOf(",eval,")
                If (iEvalLicensePosition > -1) Then
                    Dim iAfterComma As Int32 = sText.LastIndexOf(",")
                    Dim sDate As String = sText.Substring(iAfterComma + 1)
                    Dim sdateElems() As String = sDate.Split("/")
                    Dim dt As DateTime
                    If sdateElems.Length = 3 Then
                        ' Year comes from the third part, month from the first and day from the
                        ' second, so the text is read as month/day/year. A non-numeric or
                        ' out-of-range part throws and reaches the Catch.
                        dt = New DateTime(sdateElems(2), sdateElems(0), sdateElems(1))
                    Else
                        sLicenseStatus = "Invalid eval date format entered"
                    End If
                    ' Cuts the text at ",eval," so the module tags and customer fields are read
                    ' only from the part before the evaluation marker.
                    sText = sText.Substring(0, iEvalLicensePosition)
                    If (Not sVolSer = sVolumeSerial) Then
                        sLicenseStatus = "Evaluation license not valid for this volume"
                    Else
                        Dim dateToday As DateTime = DateTime.Now()
                        ' Today without its time part is compared with the expiry date, so the
                        ' check passes on the expiry day itself and fails from the next day on.
                        If (dateToday.ToShortDateString() > dt) Then
                            sLicenseStatus = "Not in valid evaluation period"
                        Else
                            Dim sDummy As String = ""
                            ' The requested module is checked only in this evaluation branch;
                            ' sDummy receives its display name for the failure message.
                            If (Validate_Module(iModule, sText, sDummy)) Then
                                sLicenseStatus = "Eval OK"
                                EvaluationDate = sDate
                            Else
                                sLicenseStatus = "The license does not include access to the " + sDummy
                            End If
                        End If
                    End If
                    runningEvalLicense = True
                Else
                    Me.runningEvalLicense = False
                    sLicenseStatus = "Production license"
                    ' For a production license the result here rests on the volume match alone.
                    If (Not sVolSer = sVolumeSerial) Then
                        sLicenseStatus = "License not valid for this volume"
                    Else
                        sLicenseStatus = "OK"
                    End If
                End If
                ' iCommaPosition still holds the first comma, and three more searches move it to
                ' the fourth, so counting from 0 the customer name is field 4 and the installer
                ' field 5. Example: "SER,a,b,c,Acme`Ltd,Jo,mRuntime" gives customer "Acme,Ltd" and
                ' installer "Jo", since a backquote stands for a comma.
                Dim j As Int32 = 0
                While j < 3
                    iCommaPosition = sText.IndexOf(",", iCommaPosition + 1)
                    j = j + 1
                End While
                ' If no comma follows a field, IndexOf gives -1 and Substring gets a negative
                ' length and throws. The Catch then reports an error status even after an earlier
                ' "OK".
                iEvalLicensePosition = sText.IndexOf(",", iCommaPosition + 1)
                Me.CustomerName = sText.Substring(iCommaPosition + 1, iEvalLicensePosition - iCommaPosition - 1)
                Me.CustomerName = CustomerName.Trim().Replace("`", ",")
                iCommaPosition = iEvalLicensePosition
                iEvalLicensePosition = sText.IndexOf(",", iCommaPosition + 1)
                Me.InstalledBy = sText.Substring(iCommaPosition + 1, iEvalLicensePosition - iCommaPosition - 1)
                Me.InstalledBy = InstalledBy.Trim().Replace("`", ",")


                Dim sDumDum As String = ""
                ' Modem plus web gives "Web+Phone", modem alone gives "Phone", web alone gives
                ' "Web", and neither gives an empty string.
                If (Validate_Module(Licensing_DLL.ZoneDial_Licensing.MODULE_MODEM_UI_INDEX, sText, sDumDum) = True) Then
                    If (Validate_Module(Licensing_DLL.ZoneDial_Licensing.MODULE_WEB_UI_INDEX, sText, sDumDum) = True) Then
                        strLicenseType = ZoneDial_Licensing.WEB_AND_PHONE
                    Else
                        strLicenseType = ZoneDial_Licensing.PHONE_ONLY
                    End If
                Else
                    If (Validate_Module(Licensing_DLL.ZoneDial_Licensing.MODULE_WEB_UI_INDEX, sText, sDumDum) = True) Then
                        strLicenseType = ZoneDial_Licensing.WEB_ONLY
                    Else
                        strLicenseType = ""
                    End If
                End If

                ' These flags come from the tags regardless of the status text already chosen
                ' above.
                bRunCustomDLL = Validate_Module(Licensing_DLL.ZoneDial_Licensing.MODULE_CUSTOM_DLL_INDEX, sText, sDumDum)
                bRunMobileUI = Validate_Module(Licensing_DLL.ZoneDial_Licensing.MODULE_MOBILE_UI_INDEX, sText, sDumDum)



                ' The marker must appear after position 0; when it is absent the result defaults
                ' to SERVICE.
                If (sText.IndexOf(",APPLICATION") > 0) Then
                    sAPP_or_SRV = RUN_APPLICATION
                Else
                    sAPP_or_SRV = RUN_SERVICE

                End If

            End If
        Catch ex As Exception
            ' The status names the volume serial, which is still "n/a" when the failure came
            ' before the serial was read.
            sLicenseStatus = "( " + sVolumeSerial + ") Error " + ex.Message
        Finally
            ' sl is Nothing when the text came from sTextBoxContents or the file could not be
            ' opened; the inner Try absorbs that exception so the status text is still returned.
            Try
                sl.Close()
            Catch ex As Exception
            End Try
        End Try

        Return sLicenseStatus

    End Function

    ''' <summary>
    ''' Follows the same decryption, serial and date steps as LicenseStatus but reads a different
    ''' file path. It never checks a module for evaluation licenses, always reports "Web" as the
    ''' license type, and requires the mRuntime tag.
    ''' </summary>
    Friend Function EventSchedulerLicenseCheck(ByRef strLicenseType As String, ByRef sAPP_or_SRV As String) As String
        Dim modname As String = System.Reflection.Assembly.GetExecutingAssembly.Location
        modname = Path.GetDirectoryName(modname)
        Dim sLicenseStatus As String = "License.dat could not be found"
        Dim sVolumeSerial As String = "n/a"

        Dim sl As System.IO.StreamReader
        Try
            Dim sVolSer As String
            Dim sText As String
            If (bReadLicenseFromPF = True) Then
                sl = New System.IO.StreamReader("c:\\Room Activation Scheduler\\license.dat")
                sText = sl.ReadLine()
                sLicenseStatus = "License.dat read - " + sVolumeSerial
            Else
                sText = sTextBoxContents
            End If
            sText = sText.Substring(1, sText.Length - 2)

            sText = DES.Decrypt(sText)
            If sText = "Invalid" Then
                sLicenseStatus = "License is not valid, please contact your service provider"
            Else
                sText = sText.Substring(1, sText.Length - 2)

                sVolumeSerial = GetVolumeSerialNumber(MotherBoardKey, WindowsKey, MACaddress)
                Dim iCommaPosition As Int32 = sText.IndexOf(",")
                sVolSer = sText.Substring(0, iCommaPosition)

                Dim iEvalLicensePosition As Int32 = sText.IndexOf(",eval,")
                If (iEvalLicensePosition > -1) Then

                    Dim iAfterComma As Int32 = sText.LastIndexOf(",")
                    Dim sDate As String = sText.Substring(iAfterComma + 1)
                    Dim sdateElems() As String = sDate.Split("/")
                    Dim dt As DateTime
                    If sdateElems.Length = 3 Then
                        dt = New DateTime(sdateElems(2), sdateElems(0), sdateElems(1))
                    Else
                        sLicenseStatus = "Invalid eval date format entered"
                    End If


                    sText = sText.Substring(0, iEvalLicensePosition)


                    If (Not sVolSer = sVolumeSerial) Then
                        sLicenseStatus = "Evaluation license not valid for this volume"
                    Else


                        Dim dateToday As DateTime = DateTime.Now()
                        ' As in LicenseStatus, the expiry day itself still passes.
                        If (dateToday.ToShortDateString() > dt) Then
                            sLicenseStatus = "Not in valid evaluation period"
                        Else
                            sLicenseStatus = "Eval OK"
                        End If
                    End If
                    runningEvalLicense = True
                Else
                    Me.runningEvalLicense = False
                    sLicenseStatus = "Production license"
                    If (Not sVolSer = sVolumeSerial) Then
                        sLicenseStatus = "License not valid for this volume"
                    Else
                        sLicenseStatus = "OK"
                    End If


                End If

                Dim j As Int32 = 0
                While j < 3
                    iCommaPosition = sText.IndexOf(",", iCommaPosition + 1)
                    j = j + 1
                End While
                iEvalLicensePosition = sText.IndexOf(",", iCommaPosition + 1)
                Me.CustomerName = sText.Substring(iCommaPosition + 1, iEvalLicensePosition - iCommaPosition - 1)
                Me.CustomerName = CustomerName.Trim().Replace("`", ",")
                iCommaPosition = iEvalLicensePosition
                iEvalLicensePosition = sText.IndexOf(",", iCommaPosition + 1)
                Me.InstalledBy = sText.Substring(iCommaPosition + 1, iEvalLicensePosition - iCommaPosition - 1)
                Me.InstalledBy = InstalledBy.Trim().Replace("`", ",")

                Dim sDumDum As String = ""

                ' The type is fixed here rather than derived from the modem and web tags.
                strLicenseType = ZoneDial_Licensing.WEB_ONLY

                ' Runs after the volume and date checks and overwrites any status they set, so a
                ' missing runtime tag is reported in place of, for example, a volume mismatch.
                If (Validate_Module(Licensing_DLL.ZoneDial_Licensing.MODULE_RUNTIME_INDEX, sText, sDumDum) = False) Then
                    sLicenseStatus = "License invalid - base module not active"
                End If


                If (sText.IndexOf(",APPLICATION") > 0) Then
                    sAPP_or_SRV = RUN_APPLICATION
                Else
                    sAPP_or_SRV = RUN_SERVICE

                End If



            End If

        Catch ex As Exception
            sLicenseStatus = "( " + sVolumeSerial + ") Error " + ex.Message
        Finally
            Try
                sl.Close()

            Catch ex As Exception
            End Try

        End Try

        Return sLicenseStatus


    End Function

    ''' <summary>
    ''' Returns whether the tag for iModule appears anywhere in licenseInfo and passes back that
    ''' module's display name. An index with no matching Case returns False and leaves sModuleName
    ''' unchanged.
    ''' </summary>
    Private Function Validate_Module(ByVal iModule As Int16, ByVal licenseInfo As String, ByRef sModuleName As String) As Boolean

        Try
            Validate_Module = False
            Select Case iModule

                Case Licensing_DLL.ZoneDial_Licensing.MODULE_CUSTOM_DLL_INDEX
                    Validate_Module = (licenseInfo.IndexOf(Licensing_DLL.ZoneDial_Licensing.MODULE_CUSTOM_DLL) >= 0)
                    sModuleName = MODULE_CUSTOM_DLL_NAME

                Case Licensing_DLL.ZoneDial_Licensing.MODULE_MODEM_UI_INDEX
                    Validate_Module = (licenseInfo.IndexOf(Licensing_DLL.ZoneDial_Licensing.MODULE_MODEM) >= 0)
                    sModuleName = MODULE_MODEM_NAME

                Case Licensing_DLL.ZoneDial_Licensing.MODULE_WEB_UI_INDEX
                    Validate_Module = (licenseInfo.IndexOf(Licensing_DLL.ZoneDial_Licensing.MODULE_WEB) >= 0)
                    sModuleName = MODULE_WEB_NAME

                Case Licensing_DLL.ZoneDial_Licensing.MODULE_RUNTIME_INDEX
                    Validate_Module = (licenseInfo.IndexOf(Licensing_DLL.ZoneDial_Licensing.MODULE_SCHEDULER) >= 0)
                    sModuleName = MODULE_SCHEDULER_NAME


                Case Licensing_DLL.ZoneDial_Licensing.MODULE_CONFIGURATOR_INDEX
                    Validate_Module = (licenseInfo.IndexOf(Licensing_DLL.ZoneDial_Licensing.MODULE_CONFIGURATOR) >= 0)
                    sModuleName = MODULE_CONFIGURATOR_NAME

                Case Licensing_DLL.ZoneDial_Licensing.MODULE_MOBILE_UI_INDEX
                    Validate_Module = (licenseInfo.IndexOf(Licensing_DLL.ZoneDial_Licensing.MODULE_MOBILE_UI) >= 0)
                    sModuleName = MODULE_MOBILE_UI_NAME


                Case Licensing_DLL.ZoneDial_Licensing.MODULE_INVOICER_INDEX
                    Validate_Module = (licenseInfo.IndexOf(Licensing_DLL.ZoneDial_Licensing.MODULE_INVOICER) >= 0)
                    sModuleName = MODULE_INVOICER_NAME

            End Select
        Catch ex As Exception
            MsgBox("Unknown error in licensing module." + vbCrLf + ex.Message.ToString() + vbCrLf + ex.InnerException.ToString() + vbCrLf + ex.StackTrace.ToString())
        End Try

    End Function

    ''' <summary>
    ''' Queries WMI for the C: volume serial, which it returns. It also fills the three ByRef
    ''' outputs with the baseboard serial, the operating system serial and the first IP-enabled
    ''' adapter's MAC address without colons.
    ''' </summary>
    Public Function GetVolumeSerialNumber(ByRef MboardKey As String, ByRef WindowsKey As String, ByRef sMACaddress As String) As String
        Dim Serial As String = "0"
        Dim findDriveString As String = "SELECT * FROM Win32_LogicalDisk WHERE Name = 'C:'"
        Dim moReturn As ManagementObject
        Dim moSearch As ManagementObjectSearcher
        Dim moCollection As ManagementObjectCollection

        ' These placeholders remain in any output whose WMI query yields no rows, just as the
        ' returned serial stays "0" when no C: disk is found.
        MboardKey = "1"
        WindowsKey = "2"
        sMACaddress = "3"

        moSearch = New ManagementObjectSearcher(findDriveString)

        For Each moReturn In moSearch.Get()
            Serial = moReturn("VolumeSerialNumber")
            Exit For
        Next

        Dim BOARDmosearcher As New System.Management.ManagementObjectSearcher("SELECT SerialNumber from Win32_BaseBoard")
        ' There is no Exit For here, so with several boards the last row wins, unlike the disk and
        ' adapter loops, which keep the first.
        For Each queryObj As ManagementObject In BOARDmosearcher.Get

            MboardKey = queryObj("SerialNumber")
        Next

        Dim moWindowsSearch As ManagementObjectSearcher = New ManagementObjectSearcher("SELECT * from Win32_OperatingSystem ")

        Dim moWindowsReturn As ManagementObject
        For Each moWindowsReturn In moWindowsSearch.Get
            WindowsKey = moWindowsReturn("SerialNumber").ToString
        Next
        Dim sMACval As String = ""
        Dim Win32_NetworkAdapterConfigurationCaption As String = "SELECT * FROM Win32_NetworkAdapterConfiguration WHERE IPEnabled = True"

        Dim macSearch As ManagementObjectSearcher = New ManagementObjectSearcher(Win32_NetworkAdapterConfigurationCaption)
        moCollection = macSearch.Get()


        For Each moReturn In moCollection
            sMACval = moReturn("MacAddress").ToString.Replace(":", "")
            sMACaddress = sMACval
            Exit For
        Next

        ' With no IP-enabled adapter the MAC output becomes "101" instead of the placeholder "3".
        If sMACval = "" Then
            sMACaddress = "101"
        End If
        Return Serial
    End Function

    'checkLicense (as called from Zonedial classes.  Performs edit of license, public interface.
    Public Function checkLicense(ByVal bVerbose As Boolean, ByVal iModule As Int16, ByRef strStatus As String, ByRef strType As String, ByRef bRunDLL As Boolean, ByRef sAPP_or_SERVICE As String, ByRef bShowMobileUI As Boolean) As Boolean
        ' Maps the status from LicenseStatus onto a Boolean. "OK" and "Eval OK" succeed and, only
        ' in verbose mode, replace strStatus with a friendly text; every other status is copied
        ' into strStatus whether verbose or not. An exception leaves the result False.
        Dim bCheck As Boolean
        Try
            bCheck = False
            Dim s As String = LicenseStatus(iModule, strType, bRunDLL, sAPP_or_SERVICE, bShowMobileUI)
            If s = "OK" Then
                bCheck = True
                If bVerbose Then
                    strStatus = "Full-time license includes this module"
                End If
            ElseIf s = "Eval OK" Then
                bCheck = True
                If bVerbose Then
                    strStatus = "Evaluation license valid for today"
                End If

            Else
                strStatus = s
            End If
        Catch ex As Exception

        End Try

        Return bCheck
    End Function

    ''' <summary>
    ''' Takes sDate as month/day/year, and an empty date means a full-time license. bCheck is set
    ''' True only inside the verbose branches, so with bVerbose False the function returns False
    ''' even for a valid period.
    ''' </summary>
    Public Function checkEvalPeriod(ByVal bVerbose As Boolean, ByVal sDate As String, ByRef strStatus As String) As Boolean
        Dim bCheck As Boolean
        Try
            bCheck = False
            If sDate <> "" Then
                Dim dateElems() As String = sDate.Split("/")

                ' If sDate has fewer than three parts the indexing throws, and the Catch returns
                ' False with strStatus untouched.
                Dim dt As New DateTime(dateElems(2), dateElems(0), dateElems(1))
                ' Only a date before today expires the period; the expiry day itself is still
                ' valid.
                If dt < DateTime.Now().ToShortDateString() Then
                    strStatus = "Evaluation period expired"
                ElseIf bVerbose Then
                    strStatus = "Evaluation license OK"
                    bCheck = True
                End If
            ElseIf bVerbose Then
                strStatus = "Full-time license in place"
                bCheck = True
            End If
        Catch ex As Exception

        End Try

        Return bCheck
    End Function

    ''' <summary>
    ''' Module check that treats the same two statuses as success as checkLicense, but sets no
    ''' verbose texts; the license type is discarded.
    ''' </summary>
    Public Function isLicenseValid(ByVal iModule As Int16, ByRef strStatus As String, ByRef bRunCustomDLL As Boolean, ByRef sAPP_or_SERVICE As String, ByRef bShowMobileUI As Boolean) As Boolean
        Dim bCheck As Boolean
        Dim strType As String = ""
        Try
            strStatus = ""
            bCheck = False
            Dim s As String = LicenseStatus(iModule, strType, bRunCustomDLL, sAPP_or_SERVICE, bShowMobileUI)
            If s = "OK" OrElse s = "Eval OK" Then
                bCheck = True
            Else
                strStatus = s
            End If

        Catch ex As Exception

        End Try

        Return bCheck

    End Function


    ''' <summary>
    ''' Scheduler check through EventSchedulerLicenseCheck. On failure strStatus carries its status
    ''' text; on success it is empty.
    ''' </summary>
    Public Function isLicenseValid(ByRef strStatus As String) As Boolean
        Dim bCheck As Boolean
        Dim strType As String = ""
        Dim sAPP_or_SRV = ""

        Try
            strStatus = ""
            bCheck = False
            Dim s As String = EventSchedulerLicenseCheck(strType, sAPP_or_SRV)
            If s = "OK" OrElse s = "Eval OK" Then
                bCheck = True
            Else
                strStatus = s
            End If

        Catch ex As Exception

        End Try

        Return bCheck

    End Function

    ''' <summary>
    ''' Tokens use DES2, whose key pair is separate from the license and password ciphers; getToken
    ''' is the matching decrypt with the same cipher.
    ''' </summary>
    Public Function createToken(ByVal sString As String) As String
        Return DES2.Encrypt(sString)
    End Function

    ''' <summary>
    ''' Any decryption error yields an empty string, so callers cannot tell a bad token from a token
    ''' that decrypts to empty text.
    ''' </summary>
    Public Function getToken(ByVal sToken As String) As String
        getToken = ""
        Try

            getToken = DES2.Decrypt(sToken)
        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Passwords use DES3; decryptPassword decrypts with the same cipher and likewise returns an
    ''' empty string when decryption throws.
    ''' </summary>
    Public Function encryptPassword(ByVal sString As String) As String
        Return DES3.Encrypt(sString)
    End Function

    Public Function decryptPassword(ByVal sToken As String) As String
        decryptPassword = ""
        Try

            decryptPassword = DES3.Decrypt(sToken)
        Catch ex As Exception

        End Try

    End Function

End Class
