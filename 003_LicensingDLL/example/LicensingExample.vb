Imports Licensing_DLL

''' <summary>
''' Example: the evaluation period, a token and a password round trip, and a licence check, which
''' refuses with its status: no licence key exists.
''' </summary>
Module LicensingExample

    Sub Main()
        Dim licensing As New ZoneDial_Licensing
        Dim status As String = ""
        For Each evaluationEnd As String In {Now.AddDays(30).ToString("MM/dd/yyyy"), "01/31/2020", ""}
            Console.WriteLine("Evaluation period '" & evaluationEnd & "': " & licensing.checkEvalPeriod(True, evaluationEnd, status) & " - " & status)
        Next

        Dim token As String = licensing.createToken("user=7;zone=101")
        Console.WriteLine("Token " & token & " reads back as " & licensing.getToken(token))
        Dim password As String = licensing.encryptPassword("s3cret")
        Console.WriteLine("Password " & password & " decrypts to " & licensing.decryptPassword(password))

        Dim runDLL As Boolean, mobileUI As Boolean, appOrService As String = ""
        Console.WriteLine("Scheduler licence valid: " & licensing.isLicenseValid(ZoneDial_Licensing.MODULE_SCHEDULER_INDEX, status, runDLL, appOrService, mobileUI) & " - " & status)
    End Sub

End Module
