' Each test drives the running site (tests/run starts it) through the start page and the Duo login page.
' The tests share the site's settings and stand-in, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class LoginTests

    Private Const AliceDevice = "DPFZRS9FB0D46QFTM891"
    Private Const BobDeniedDevice = "DPAQHD3XKJ8G1NSL7W63"

    ''' <summary>
    ''' A successful second factor ends on the start page, which shows the signed-in UserID.
    ''' </summary>
    Private Shared Sub AssertSignedIn(ByVal b As Browser, ByVal UserID As String)
        Assert.Equal(Browser.SiteUrl & "/", b.Url.ToString())
        Assert.Contains("Signed in as '" & UserID & "'.", b.Body)
    End Sub

    ''' <summary>
    ''' The restore runs in Finally, so a failed assertion does not leave the shared settings row
    ''' changed for later tests; Restore must state the usual value explicitly, since nothing reads
    ''' it back first.
    ''' </summary>
    Private Shared Sub WithSetting(ByVal Assignment As String, ByVal Restore As String, ByVal Action As Action)
        Browser.Sql("UPDATE SystemSettings SET " & Assignment)
        Try
            Action()
        Finally
            Browser.Sql("UPDATE SystemSettings SET " & Restore)
        End Try
    End Sub

    <Fact>
    Public Sub StartPageOpensTheDuoPageForAKnownUserOnly()
        Dim Anonymous As New Browser()
        ' With no UserID in the session, the Duo page sends the browser to the start page.
        Anonymous.Get("/logins/duo.aspx")
        Assert.Equal(Browser.SiteUrl & "/", Anonymous.Url.ToString())

        Anonymous.Post("LoginButton", New Dictionary(Of String, String) From {{"UserID", "nobody"}})
        Assert.Contains("The UserID 'nobody' is not known.", Anonymous.Body)

        Dim b = Browser.Login("alice")
        Assert.EndsWith("/logins/duo.aspx", b.Url.AbsolutePath)
        Assert.Matches("<title>\s*Secure Login\s*</title>", b.Body)
        Assert.Contains(">Second Factor Login</span>", b.Body)
        Assert.Contains("<input type=""text"" value=""alice"" name=""Username"" disabled=""disabled""", b.Body)
    End Sub

    <Fact>
    Public Sub PushAllowedSignsInAndIsAudited()
        ' Clearing the date first means the later check proves this sign-in wrote it.
        Browser.Sql("UPDATE UserAccounts SET LastLoginDate = NULL WHERE UserID = 'alice'")
        Dim b = Browser.Login("alice")
        b.Post("SendPushButton")
        b.Post("SendPushButton2")
        Assert.Equal("Status: Waiting for Push Notification to be Accepted", b.Status)
        b.Post("Timer2")
        Assert.Equal("Status: Waiting for Push Notification to be Accepted", b.Status)
        b.Post("Timer2")
        AssertSignedIn(b, "alice")
        Assert.NotEqual("", Browser.Sql("SELECT LastLoginDate FROM UserAccounts WHERE UserID = 'alice'"))
        ' sqlite3 prints columns joined by |; the doubled quote escapes a quote inside the SQL
        ' literal, and the newest matching audit row is taken.
        Assert.Equal("alice|127.0.0.1|Login Attempt Succeeded", Browser.Sql("SELECT UserID, IPAddress, Activity FROM Auditing WHERE Description LIKE 'Successful ''Duo Push Authentication''%' ORDER BY AuditID DESC LIMIT 1"))
    End Sub

    <Fact>
    Public Sub PushWithABlankEditableUsernameIsRefused()
        ' Making the username editable is what lets the posted blank Username reach the check.
        WithSetting("DuoUsernameReadOnly = 'False'", "DuoUsernameReadOnly = 'True'",
            Sub()
                Dim b = Browser.Login("alice")
                b.Post("SendPushButton", New Dictionary(Of String, String) From {{"Username", ""}})
                Assert.Equal("Status: Username cannot be blank.", b.Status)
            End Sub)
    End Sub

    <Fact>
    Public Sub UseDeviceSendsToTheChosenDevice()
        Dim b = Browser.Login("bob")
        b.Post("SendPushButton")
        b.Post("SendPushButton2")
        Assert.Equal("Status: Awaiting Device Selection", b.Status)
        Assert.Contains("function UseThisDevice(val, type)", b.Body)
        ' The site lists three push devices for Bob and asks for a choice instead of pushing; the
        ' quotes in each link are HTML-encoded as &#34;.
        Assert.Equal(3, Regex.Matches(b.Body, "onclick='UseThisDevice\(&#34;\w+&#34;, &#34;push&#34;\)'>Use Device").Count)

        b.Post("btnUseDevice", New Dictionary(Of String, String) From {{"hfDeviceIdPush", BobDeniedDevice}})
        b.Post("Timer2")
        b.Post("Timer2")
        Assert.Equal("Status: Dou Authentication Failed", b.Status)

        b = Browser.Login("bob")
        b.Post("SendSMSButton")
        Assert.Contains("UseThisDevice(&#34;" & BobDeniedDevice & "&#34;, &#34;sms&#34;)", b.Body)
        b.Post("btnUseDevice", New Dictionary(Of String, String) From {{"hfDeviceIdSms", BobDeniedDevice}})
        Assert.StartsWith("+1 555 0103 ", Browser.LastSms())
    End Sub

    <Fact>
    Public Sub SmsPasscodeSignsIn()
        Dim b = Browser.Login("alice")
        b.Post("SendSMSButton")
        Assert.Equal("Status: Waiting for SMS Code to be Accepted", b.Status)
        b.Post("btnLoginAfterPasscode", New Dictionary(Of String, String) From {{"txtPassCode", Browser.LastSms().Split(" "c).Last()}})
        AssertSignedIn(b, "alice")
    End Sub

    <Fact>
    Public Sub PhoneCallAllowedSignsInAndDeniedFails()
        Dim b = Browser.Login("alice")
        b.Post("SendPhoneCall")
        Assert.Equal("Status: Waiting for Phone Call to be Accepted", b.Status)
        ' Timer3 polls a phone call as Timer2 polls a push: waiting first, then the device's
        ' answer.
        b.Post("Timer3")
        b.Post("Timer3")
        AssertSignedIn(b, "alice")

        b = Browser.Login("bob")
        b.Post("SendPhoneCall")
        b.Post("btnUseDevice", New Dictionary(Of String, String) From {{"hfDeviceIdPhone", BobDeniedDevice}})
        b.Post("Timer3")
        b.Post("Timer3")
        Assert.Equal("Status: Connecting user's phone failed", b.Status)
    End Sub

    <Fact>
    Public Sub PasscodeLoginChecksThePasscode()
        Dim b = Browser.Login("alice")
        ' An empty passcode gives a browser alert instead of a status message.
        b.Post("btnLoginAfterPasscode")
        Assert.Contains("alert(""The login button is only used for Device or SMS Passcodes. Please specify your Passcode before proceeding."");", b.Body)

        Dim Mail = Path.Combine(Browser.Root, "src/App_Data/mail")
        ' Listing the mail folder before the attempt lets Single prove that this failure dropped
        ' exactly one new mail.
        Dim Before = Directory.GetFiles(Mail)
        b.Post("btnLoginAfterPasscode", New Dictionary(Of String, String) From {{"txtPassCode", "000000"}})
        Assert.Equal("Status: Passcode is incorrect", b.Status)
        Dim Sent = Directory.GetFiles(Mail).Except(Before).Single()
        Assert.Contains("To: alice@localhost", File.ReadAllText(Sent))
        Assert.Contains("Failed 'Duo Passcode Authentication' login for UserID 'alice'", File.ReadAllText(Sent))

        b.Post("btnLoginAfterPasscode", New Dictionary(Of String, String) From {{"txtPassCode", "246810"}})
        AssertSignedIn(b, "alice")
    End Sub

    <Fact>
    Public Sub UnknownDuoUserIsToldSo()
        Dim b = Browser.Login("carol")
        b.Post("SendPushButton")
        b.Post("SendPushButton2")
        Assert.Equal("Status: Duo Username Not Known", b.Status)
    End Sub

    <Fact>
    Public Sub FailuresUpToTheLimitLockTheAccountOut()
        Dim Limit = CInt(Browser.Sql("SELECT BruteForceAttempts FROM SystemSettings"))
        Dim b = Browser.Login("alice")
        ' With a limit of 3, two wrong passcodes show the incorrect status and the third sends the
        ' browser to the lockout page; each Login starts a fresh session whose count is reset to
        ' 0.
        For Attempt = 1 To Limit - 1
            b.Post("btnLoginAfterPasscode", New Dictionary(Of String, String) From {{"txtPassCode", "000000"}})
            Assert.Equal("Status: Passcode is incorrect", b.Status)
        Next
        b.Post("btnLoginAfterPasscode", New Dictionary(Of String, String) From {{"txtPassCode", "000000"}})
        Assert.Equal("/error/bruteforcelockout.aspx", b.Url.AbsolutePath)
        ' The lockout holds for this session on a fresh visit to the Duo page.
        b.Get("/logins/duo.aspx")
        Assert.Equal("/error/bruteforcelockout.aspx", b.Url.AbsolutePath)
    End Sub

    <Fact>
    Public Sub KeysTheServiceRefusesShowItsRefusal()
        WithSetting("DuoSecretKey = 'wrong'", "DuoSecretKey = 'Zh3cJuBw9skeGssNRn2SH9lDtZIu5swXU0Kuze0E'",
            Sub()
                Dim b = Browser.Login("alice")
                b.Post("SendSMSButton")
                Assert.Equal("Status: Invalid integration key or secret key", b.Status)
            End Sub)
    End Sub

    <Fact>
    Public Sub MaintenanceModeSendsToTheMaintenancePage()
        WithSetting("MaintenanceMode = 'True'", "MaintenanceMode = 'False'",
            Sub()
                Dim b = Browser.Login("alice")
                ' The redirect to the Duo page after login lands instead on the maintenance page.
                Assert.Equal("/error/maintenance.aspx", b.Url.AbsolutePath)
            End Sub)
    End Sub

End Class
