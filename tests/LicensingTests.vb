Imports System.Globalization
Imports Licensing_DLL
Imports Xunit

Public Class LicensingTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own licensing object and
    ''' the flags one test sets do not reach another.
    ''' </summary>
    Private ReadOnly licensing As New ZoneDial_Licensing

    <Fact>
    Public Sub LicenceChecksRefuseWithTheirStatusWithoutALicence()
        Dim status As String = "", type As String = "", appOrService As String = "", runDLL As Boolean, mobile As Boolean

        Assert.False(licensing.isLicenseValid(ZoneDial_Licensing.MODULE_SCHEDULER_INDEX, status, runDLL, appOrService, mobile))
        ' No licence key exists where the tests run, so the full check refuses with a "could not
        ' find" status, and the one-argument overload gives the same status.
        Assert.StartsWith("( n/a) Error Could not find", status)
        Assert.False(licensing.isLicenseValid(status))
        Assert.StartsWith("( n/a) Error Could not find", status)

        ' With bReadLicenseFromPF off, checkLicense is given the text in sTextBoxContents. A text
        ' not in licence form is expected to be refused with the "not valid" status, which the
        ' one-argument check then repeats.
        licensing.bReadLicenseFromPF = False
        licensing.sTextBoxContents = "[not a licence]"
        Assert.False(licensing.checkLicense(True, ZoneDial_Licensing.MODULE_SCHEDULER_INDEX, status, type, runDLL, appOrService, mobile))
        Assert.Equal("License is not valid, please contact your service provider", status)
        Assert.False(licensing.isLicenseValid(status))
        Assert.Equal("License is not valid, please contact your service provider", status)
    End Sub

    <Fact>
    Public Sub EvaluationPeriodIsCheckedAgainstToday()
        Dim status As String = ""
        ' Dates are built as MM/dd/yyyy in the invariant culture: yesterday counts as expired, 30
        ' days ahead as a running evaluation, and an empty date as a full-time licence.
        Assert.False(licensing.checkEvalPeriod(True, Now.AddDays(-1).ToString("MM/dd/yyyy", CultureInfo.InvariantCulture), status))
        Assert.Equal("Evaluation period expired", status)
        Assert.True(licensing.checkEvalPeriod(True, Now.AddDays(30).ToString("MM/dd/yyyy", CultureInfo.InvariantCulture), status))
        Assert.Equal("Evaluation license OK", status)
        Assert.True(licensing.checkEvalPeriod(True, "", status))
        Assert.Equal("Full-time license in place", status)
    End Sub

    <Fact>
    Public Sub TokensAndPasswordsRoundTripAndAnythingElseDoesNot()
        Dim token As String = licensing.createToken("user=7;zone=101")
        Dim password As String = licensing.encryptPassword("s3cret")
        Assert.NotEqual("user=7;zone=101", token)
        Assert.Equal("user=7;zone=101", licensing.getToken(token))
        Assert.Equal("s3cret", licensing.decryptPassword(password))

        ' Changing the first character of a token must not yield the original text, and a token
        ' must not decrypt as a password. Input that is not Base64 yields "Invalid" rather than
        ' throwing.
        Assert.NotEqual("user=7;zone=101", licensing.getToken("A" & token.Substring(1)))
        Assert.NotEqual("user=7;zone=101", licensing.decryptPassword(token))
        Assert.Equal("Invalid", licensing.getToken("not base64!"))
    End Sub

End Class
