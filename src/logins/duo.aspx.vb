Imports System.Web
Imports System.Web.UI
Imports Telerik.Web.UI
Imports System.Drawing
Imports Duo
Imports System.Text
Imports Passwordstate

''' <summary>
''' Code-behind for the Duo second-factor login page for local accounts. It offers Duo push, SMS and
''' phone call factors, plus typed passcodes. Each factor first calls Duo preauth and then auth.
''' Push and phone results are then polled through auth_status on timer ticks. Session holds the Duo
''' keys, the Duo user name and the failure counters shared with the rest of the login flow, and the
''' txid textbox carries the Duo transaction id from one postback to the next.
''' </summary>
Public Class logins_duo
    Inherits System.Web.UI.Page

    Protected WithEvents litHead As System.Web.UI.WebControls.Literal
    Protected WithEvents RadCodeBlock1 As Telerik.Web.UI.RadCodeBlock
    Protected WithEvents Head1 As System.Web.UI.HtmlControls.HtmlHead
    Protected WithEvents RadScriptManager1 As Telerik.Web.UI.RadScriptManager
    ''' <summary>
    ''' Timer1 drives the countdown in Timer1_Tick that resets the status label and re-enables the
    ''' buttons. Timer2 polls push status through AuthenticateDuoPush, and Timer3 polls phone call
    ''' status through AuthenticateDuoPhoneCall.
    ''' </summary>
    Protected WithEvents Timer1 As System.Web.UI.Timer
    Protected WithEvents Timer2 As System.Web.UI.Timer
    Protected WithEvents Timer3 As System.Web.UI.Timer
    Protected WithEvents RadAjaxManager1 As Telerik.Web.UI.RadAjaxManager
    Protected WithEvents DialogTitleLabel As System.Web.UI.WebControls.Label
    Protected WithEvents Logo As System.Web.UI.HtmlControls.HtmlImage
    Protected WithEvents LoginLabel As System.Web.UI.WebControls.Label
    Protected WithEvents Username As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtPassCode As System.Web.UI.WebControls.TextBox
    Protected WithEvents btnLoginAfterPasscode As System.Web.UI.WebControls.LinkButton
    Protected WithEvents SendPushButton As System.Web.UI.WebControls.LinkButton
    Protected WithEvents SendSMSButton As System.Web.UI.WebControls.LinkButton
    Protected WithEvents SendPhoneCall As System.Web.UI.WebControls.LinkButton
    Protected WithEvents devicesList As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents StatusLabel As System.Web.UI.WebControls.Label
    Protected WithEvents DuoIntegrationKey As System.Web.UI.WebControls.TextBox
    Protected WithEvents DuoSecretKey As System.Web.UI.WebControls.TextBox
    Protected WithEvents DuoAPIHostName As System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Holds the txid returned by the Duo auth call, so a later timer postback can ask auth_status
    ''' about the same transaction; an empty value means no push or call has been started yet.
    ''' </summary>
    Protected WithEvents txid As System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' The startup script registered in SendPushButton_Click calls a client function named
    ''' SendPushButton2_Click. The push itself is sent by this button's server handler, on a request
    ''' after the "Sending Push Notification..." status has been shown.
    ''' </summary>
    Protected WithEvents SendPushButton2 As System.Web.UI.WebControls.LinkButton
    ''' <summary>
    ''' The device table links call a client UseThisDevice function with a device id and a factor
    ''' name. btnUseDevice_Click then reads these three hidden fields and acts only when exactly one
    ''' of them is non-empty.
    ''' </summary>
    Protected WithEvents btnUseDevice As System.Web.UI.WebControls.Button
    Protected WithEvents hfDeviceIdSms As System.Web.UI.WebControls.HiddenField
    Protected WithEvents hfDeviceIdPhone As System.Web.UI.WebControls.HiddenField
    Protected WithEvents hfDeviceIdPush As System.Web.UI.WebControls.HiddenField
    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm

    ''' <summary>
    ''' Kept in ViewState so the tick count survives the timer postbacks. Before the first
    ''' assignment, the Nothing read back converts to 0 for an Integer.
    ''' </summary>
    Public Property Counter As Integer
        Get
            Return ViewState("Counter")
        End Get
        Set(ByVal value As Integer)
            ViewState("Counter") = value
        End Set
    End Property

    ''' <summary>
    ''' All setup runs only on the first GET; timer ticks and button clicks are postbacks and skip
    ''' it. Any redirect below ends the request, so the steps after it only run for a session that
    ''' passed every earlier check.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If Page.IsPostBack = False Then

            ' Session.Timeout is in minutes, so 1440 keeps the session for 24 hours of inactivity.
            Session.Timeout = 1440
            litHead.Text = Environment.NewLine & ReturnCSSStyling()
            CheckMaintenanceModeStatus(False)

            ' A missing or empty BuildNo compares equal to "", which means the session was never
            ' set up by the earlier login steps, so the user is sent back to the site root.
            If Session("BuildNo") = "" Then
                Response.Redirect("/")
            End If

            ' Only the exact string "False" redirects; a missing value does not.
            If Session("InitialADAuthOkay") = "False" Then
                Response.Redirect("/")
            End If

            ' Title and dialog text come from Session and are HTML-encoded before being shown.
            Page.Title = HttpUtility.HtmlEncode(Session("PageTitle"))
            DialogTitleLabel.Text = HttpUtility.HtmlEncode(Session("DialogTitle"))

            ' The logo src is only replaced when a file name is configured; otherwise the markup's
            ' image stays.
            If Session("DialogLogoFileName").ToString() <> "" Then
                Logo.Attributes("src") = "/images/logos/" + Session("DialogLogoFileName").ToString()
            End If

            ' Redirects to the page matching the configured authentication option, so the rest of
            ' this method runs only for option "14" or an option with no case.
            CheckCorrectAuthenticationPage()

            'lets check to see if account is locked out.
            If Session("LoginFailureCount") = Session("BruteForceAttempts") Then
                HttpContext.Current.Response.Redirect("/error/bruteforcelockout.aspx", True)
            End If

            LoginLabel.Text = "Please specify your Duo Account details below, and click on the appropriate authentication button."

            ' Loads the Duo integration key, secret key and API host into Session. Every DuoApi
            ' call on this page reads them from there.
            QueryDuoSettings()

            ' Get Duo User name
            QueryDuoUserName(Session("UserID"))
            ' Shows the Duo user name placed in Session by the QueryDuoUserName call just above.
            Username.Text = Session("DuoUserName")

            ' In read-only mode every Duo request sends Session("DuoUserName") rather than the
            ' textbox value, so the box is shown for display only.
            If Session("DuoUsernameReadOnly") = "True" Then
                Username.Enabled = False
            End If

            ' Starts the cursor in the passcode box when the user ID is filled in automatically,
            ' otherwise in the user name box.
            If Session("AutoPopManualUserID") = True Then
                txtPassCode.Focus()
            Else
                Username.Focus()
            End If

        End If

    End Sub

    ''' <summary>
    ''' Acts on the device the user picked from the table. The factor is chosen by which single
    ''' hidden field holds a device id. For example, Sms="X1" with the other two empty calls
    ''' CallSmsCode("X1"); two non-empty fields, or none, do nothing.
    ''' </summary>
    Protected Sub btnUseDevice_Click(sender As Object, e As EventArgs) Handles btnUseDevice.Click

        If hfDeviceIdSms.Value <> "" AndAlso hfDeviceIdPhone.Value = "" AndAlso hfDeviceIdPush.Value = "" Then
            'send sms
            CallSmsCode(hfDeviceIdSms.Value)
        End If
        If hfDeviceIdPhone.Value <> "" AndAlso hfDeviceIdSms.Value = "" AndAlso hfDeviceIdPush.Value = "" Then
            'send phone
            CallPhoneCode(hfDeviceIdPhone.Value)
        End If
        If hfDeviceIdPhone.Value = "" AndAlso hfDeviceIdSms.Value = "" AndAlso hfDeviceIdPush.Value <> "" Then
            'send push
            CallPushCode(hfDeviceIdPush.Value)
        End If


    End Sub


    ''' <summary>
    ''' Copies the Duo settings from the returned rows into Session. With several rows the last one
    ''' wins; with zero rows the Session values stay as they were. The table is disposed once the
    ''' values are copied.
    ''' </summary>
    Sub QueryDuoSettings()

        Dim dt = SystemSetting.QueryDuoSettings()

        For Each dr As DataRow In dt.Rows

            Session("DuoIntegrationKey") = dr("DuoIntegrationKey")
            Session("DuoSecretKey") = dr("DuoSecretKey")
            Session("DuoAPIHostName") = dr("DuoAPIHostName")

        Next

        dt.Dispose()

    End Sub


    ''' <summary>
    ''' Sends the user to the login page for the configured option and passes on the current query
    ''' string. Option "14" returns and keeps the user here. A missing or unlisted option falls
    ''' through the Select and also stays.
    ''' </summary>
    Sub CheckCorrectAuthenticationPage()

        Dim authOption As String = Session("AuthenticateUsingOption")

        Select Case authOption

            Case "1"  ' Active Directory
                ' For example, a query string "a=1" gives "/logins/loginad.aspx?a=1"; an empty one
                ' gives a URL ending in "?". Redirect with True ends the response, so the Exit
                ' Select after it is not reached.
                HttpContext.Current.Response.Redirect("/logins/loginad.aspx?" + HttpContext.Current.Request.QueryString.ToString(), True)
                Exit Select

            Case "2"  ' Google Authenticator (Active Directory)
                HttpContext.Current.Response.Redirect("/logins/googlead.aspx?" + HttpContext.Current.Request.QueryString.ToString(), True)
                Exit Select

            Case "3"  ' RSA Secur ID (Active Directory)
                HttpContext.Current.Response.Redirect("/logins/securidad.aspx?" + HttpContext.Current.Request.QueryString.ToString(), True)
                Exit Select

            Case "4"  ' Scramble (Active Directory)
                HttpContext.Current.Response.Redirect("/logins/scramblead.aspx?" + HttpContext.Current.Request.QueryString.ToString(), True)
                Exit Select

            Case "5"  ' Google Authenticator (Local Accounts)
                HttpContext.Current.Response.Redirect("/logins/google.aspx?" + HttpContext.Current.Request.QueryString.ToString(), True)
                Exit Select

            Case "6"  ' RSA Secur ID (Local Accounts)
                HttpContext.Current.Response.Redirect("/logins/securid.aspx?" + HttpContext.Current.Request.QueryString.ToString(), True)
                Exit Select

            Case "7"  ' Scramble (Local Accounts)
                HttpContext.Current.Response.Redirect("/logins/scramble.aspx?" + HttpContext.Current.Request.QueryString.ToString(), True)
                Exit Select

            Case "8"  ' SQL Password Auth (Local Accounts)
                HttpContext.Current.Response.Redirect("/logins/password.aspx?" + HttpContext.Current.Request.QueryString.ToString(), True)
                Exit Select

            Case "9"  ' Temporary AD pincode
                HttpContext.Current.Response.Redirect("/logins/temppincodead.aspx?" + HttpContext.Current.Request.QueryString.ToString(), True)
                Exit Select

            Case "10"  ' Temporary Local pincode
                HttpContext.Current.Response.Redirect("/logins/temppincode.aspx?" + HttpContext.Current.Request.QueryString.ToString(), True)
                Exit Select

            Case "11"  ' AuthAnvil (Active Directory)
                HttpContext.Current.Response.Redirect("/logins/authanvilad.aspx?" + HttpContext.Current.Request.QueryString.ToString(), True)
                Exit Select

            Case "12"  ' AuthAnvil (Local Account)
                HttpContext.Current.Response.Redirect("/logins/authanvil.aspx?" + HttpContext.Current.Request.QueryString.ToString(), True)
                Exit Select

            Case "13"  ' Duo (Active Directory)
                HttpContext.Current.Response.Redirect("/logins/duoad.aspx?" + HttpContext.Current.Request.QueryString.ToString(), True)
                Exit Select

            Case "14"  ' Duo (Local Account)
                ' "14" is this page's own option, so the method returns without redirecting.
                Return

            Case "15"  ' SafeNet (Active Directory)
                HttpContext.Current.Response.Redirect("/logins/safenetad.aspx?" + HttpContext.Current.Request.QueryString.ToString(), True)
                Exit Select

            Case "16"  ' SafeNet  (Local Accounts)
                HttpContext.Current.Response.Redirect("/logins/safenet.aspx?" + HttpContext.Current.Request.QueryString.ToString(), True)
                Exit Select

            Case "17"  ' OTP Auth (Active Directory)
                HttpContext.Current.Response.Redirect("/logins/otpad.aspx?" + HttpContext.Current.Request.QueryString.ToString(), True)
                Exit Select

            Case "18"  ' OTP Auth  (Local Accounts)
                HttpContext.Current.Response.Redirect("/logins/otp.aspx?" + HttpContext.Current.Request.QueryString.ToString(), True)
                Exit Select

            Case "19" 'QR Authentication 
                ' "19" is sent to the default page rather than to a page under /logins.
                HttpContext.Current.Response.Redirect("/default.aspx?" + HttpContext.Current.Request.QueryString.ToString(), True)
                Exit Select

            Case "20"  ' Radius Auth (Active Directory)
                HttpContext.Current.Response.Redirect("/logins/radiusad.aspx?" + HttpContext.Current.Request.QueryString.ToString(), True)
                Exit Select

            Case "21"  ' Radius Auth  (Local Accounts)
                HttpContext.Current.Response.Redirect("/logins/radius.aspx?" + HttpContext.Current.Request.QueryString.ToString(), True)
                Exit Select
        End Select

    End Sub


    ''' <summary>
    ''' Always disables the three send buttons and the user name box, so a factor cannot be started
    ''' twice while one is in progress. For "push" and "phone" it also disables passcode entry,
    ''' since those factors need no typed code. For "sms" and "passcode" the passcode box and login
    ''' button stay usable, so the user can type the code that arrives.
    ''' </summary>
    Sub DisableControls(ByVal AuthType As String)

        'disable buttons, to prevent duplicate processing occurring from user clicking multiple times
        SendPushButton.Enabled = False
        ' Removing OnClientClick drops any client script as well, so a disabled link can run no
        ' script.
        SendPushButton.OnClientClick = Nothing
        SendPushButton.CssClass = "stLink2_Disabled"

        SendSMSButton.Enabled = False
        SendSMSButton.OnClientClick = Nothing
        SendSMSButton.CssClass = "stLink2_Disabled"

        SendPhoneCall.Enabled = False
        SendPhoneCall.OnClientClick = Nothing
        SendPhoneCall.CssClass = "stLink2_Disabled"

        Username.Enabled = False


        ' Plain string comparison: any other AuthType value leaves passcode entry as it was.
        If AuthType = "push" Or AuthType = "phone" Then

            txtPassCode.Enabled = False
            btnLoginAfterPasscode.Enabled = False
            btnLoginAfterPasscode.OnClientClick = Nothing
            btnLoginAfterPasscode.CssClass = "stLink2_Disabled"

        End If

    End Sub

    ''' <summary>
    ''' Reverses DisableControls. It is called from Timer1_Tick after the countdown, and on a deny
    ''' result from push or phone polling. It blanks the OnClick attributes and restores the
    ''' "stLink2" class.
    ''' </summary>
    Sub EnableControls()

        SendPushButton.Enabled = True
        SendPushButton.Attributes.Item("OnClick") = ""
        SendPushButton.CssClass = "stLink2"

        SendSMSButton.Enabled = True
        SendSMSButton.Attributes.Item("OnClick") = ""
        SendSMSButton.CssClass = "stLink2"

        SendPhoneCall.Enabled = True
        SendPhoneCall.Attributes.Item("OnClick") = ""
        SendPhoneCall.CssClass = "stLink2"

        btnLoginAfterPasscode.Enabled = True
        btnLoginAfterPasscode.Attributes.Item("OnClick") = ""
        btnLoginAfterPasscode.CssClass = "stLink2"

        ' The user name box is re-enabled only when DuoUsernameReadOnly is exactly "False", so
        ' read-only mode keeps it locked.
        If Session("DuoUsernameReadOnly") = "False" Then
            Username.Enabled = True
        End If
        txtPassCode.Enabled = True

    End Sub

    ''' <summary>
    ''' The first step of a push login. It validates the user name, shows a status and disables the
    ''' buttons, then registers a script that triggers the second step (SendPushButton2_Click),
    ''' which talks to Duo. Splitting the work this way lets the "Sending Push Notification..."
    ''' status show before the slow Duo calls run.
    ''' </summary>
    Protected Sub SendPushButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SendPushButton.Click

        'lets check to make sure that we didn't get here via an Anonymous login, or via a hardcoded URL
        If Session("ADAnonymousEnabled") <> True Then
            QuerySessionStatus(Page.Request.Url.AbsolutePath)
            litHead.Text = Environment.NewLine & ReturnCSSStyling()
        End If

        StatusLabel.Text = "Status: Awaiting Login"
        StatusLabel.ForeColor = Color.FromArgb(119, 119, 119)
        ' Stops any countdown in progress and zeroes Counter, so a later countdown starts again
        ' from tick 1 of 6.
        Timer1.Enabled = False
        Counter = 0

        ' A blank user name sends no request. The red message stays until Timer1_Tick resets it on
        ' the sixth tick.
        If Username.Text = "" Then
            StatusLabel.Text = "Status: Username cannot be blank."
            StatusLabel.ForeColor = Color.Red
            Timer1.Enabled = True
        Else

            StatusLabel.Text = "Status: Sending Push Notification..."
            StatusLabel.ForeColor = Color.Red

            'disable buttons, to prevent duplicate processing occurring from user clicking multiple times
            DisableControls("push")
            ' Timer1 runs from here. If no later step turns it off, the status and buttons are
            ' reset after six ticks.
            Timer1.Enabled = True

            ' The key "MyJavaScript" identifies the script block, and True wraps the call in
            ' script tags.
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "MyJavaScript", "SendPushButton2_Click();", True)

        End If

    End Sub

    ''' <summary>
    ''' The second step of the push flow. Controls are disabled again because this is a new request,
    ''' and then the Duo push is sent.
    ''' </summary>
    Protected Sub SendPushButton2_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SendPushButton2.Click

        DisableControls("push")
        SendDuoPush()

    End Sub


    ''' <summary>
    ''' Runs Duo preauth for the user and client IP, then one of three outcomes follows. More than
    ''' one device renders a table and waits for the user to pick. Otherwise it sends a push to the
    ''' "auto" device, keeps the txid and starts Timer2 polling. A preauth result other than "auth",
    ''' or any exception, is counted as a failed login.
    ''' </summary>
    Sub SendDuoPush()
        Dim IKey As String = Session("DuoIntegrationKey")
        Dim SKey As String = Session("DuoSecretKey")
        Dim HOSTNAME As String = Session("DuoAPIHostName")

        Try
            Dim obj_DuoAPI As New DuoApi(IKey, SKey, HOSTNAME)

            'call pre auth to check for devices.
            Dim paramList As New Dictionary(Of String, String)
            If Session("DuoUsernameReadOnly") = "True" Then
                paramList("username") = Session("DuoUserName")
            Else
                paramList("username") = Username.Text
            End If


            Dim ip = GetIPAddress()
            paramList("ipaddr") = ip

            ' Preauth tells whether the user may authenticate and lists their devices. Only a
            ' result of "auth" goes on to send anything; any other value takes the failure branch
            ' below.
            Dim jsonRet = obj_DuoAPI.JSONApiCall(Of Dictionary(Of String, Object))("POST", "/auth/v2/preauth", paramList)
            If jsonRet.ContainsKey("result") Then

                If jsonRet("result").ToString.ToLower = "auth" Then

                    ' With async "1", the auth call returns a txid straight away instead of
                    ' waiting for the user's answer, so AuthenticateDuoPush can poll for the
                    ' result.
                    paramList("factor") = "push"
                    paramList("async") = "1"
                    ' "auto" is used only when there are zero or one devices, because more than
                    ' one device goes to the selection table instead.
                    paramList("device") = "auto"

                    Dim dObjects As New ArrayList

                    ' Finds the "devices" entry in the preauth reply. If it is missing, dObjects
                    ' stays an empty list, its Count is 0, and the auto branch below runs.
                    For Each DuoObj As KeyValuePair(Of String, Object) In jsonRet
                        If DuoObj.Key = "devices" Then
                            dObjects = DirectCast(DuoObj.Value, ArrayList)
                        End If
                    Next

                    ' For example, two devices give a two-row table and no auth call. One device,
                    ' or none, sends the push straight away with device "auto".
                    If dObjects.Count > 1 Then

                        Dim sb As New StringBuilder
                        sb.AppendFormat("<table id='tableDevices' runat='server'>")
                        Dim DeviceName As String = ""

                        For iDev As Integer = 0 To dObjects.Count - 1

                            ' Each row is labelled with the device's phone number when it has one,
                            ' or with its name otherwise. The entries are read late-bound by key.
                            If dObjects(iDev)("number") <> "" Then
                                DeviceName = dObjects(iDev)("number")
                            Else
                                DeviceName = dObjects(iDev)("name")
                            End If

                            ' Each link passes the device id and "push" to the client
                            ' UseThisDevice function, which leads to btnUseDevice_Click. &#34;
                            ' encodes a double quote inside the single-quoted onclick attribute.
                            sb.AppendFormat("<tr><td>{0}</td><td style='height: 23px;'>{1}</td><td><a class='stLink2' style='cursor: pointer;' onclick='UseThisDevice(&#34;" + dObjects(iDev)("device") + "&#34;, &#34;push&#34;)'>Use Device</a></td></tr>", "<strong>Device</strong>", DeviceName)

                        Next
                        sb.AppendFormat("</table>")
                        devicesList.InnerHtml = sb.ToString()

                        StatusLabel.Text = "Status: Awaiting Device Selection"
                        'disable buttons, to prevent duplicate processing occurring from user clicking multiple times
                        DisableControls("push")
                        ' Timer1 is stopped so the countdown does not clear "Awaiting Device
                        ' Selection" while the user chooses.
                        Timer1.Enabled = False

                    Else


                        ' paramList still holds the username and ipaddr sent to preauth, plus the
                        ' factor, async and device values added above.
                        Dim Result = obj_DuoAPI.JSONApiCall(Of Dictionary(Of String, Object))("POST", "/auth/v2/auth", paramList)

                        ' Without a txid nothing here changes the page, and Timer2 is not started.
                        If Result.ContainsKey("txid") Then
                            txid.Text = Result("txid").ToString
                            'disable buttons, to prevent duplicate processing occurring from user clicking multiple times
                            DisableControls("push")
                            StatusLabel.Text = "Status: Waiting for Push Notification to be Accepted"
                            StatusLabel.ForeColor = Color.Red
                            ' Each Timer2 tick calls AuthenticateDuoPush, which checks this txid
                            ' until Duo returns allow or deny.
                            Timer2.Enabled = True
                        End If

                    End If

                Else
                    ' A user Duo would not let authenticate is treated as a failed login. The
                    ' authenticated flag and cached home page records are cleared, an alert is
                    ' sent, and the lockout threshold is checked.
                    Session("Authenticated") = ""
                    Session("HomePage_Records") = Nothing
                    StatusLabel.Text = "Status: Duo Username Not Known"
                    StatusLabel.ForeColor = Color.Red

                    'send email warning in certain conditions
                    SendFailedLoginAttemptAlert(Session("UserID"), "Duo Push Authentication")

                    'lets check to see if account is locked out.
                    If Session("LoginFailureCount") = Session("BruteForceAttempts") Then
                        HttpContext.Current.Response.Redirect("/error/bruteforcelockout.aspx", True)
                    End If

                    ' Starts the six-tick countdown that clears the message and re-enables the
                    ' controls.
                    Timer1.Enabled = True
                End If

            End If

        Catch error1 As Exception

            ' Duo errors arrive as exception messages; the "no capable device" text gets a
            ' friendlier status, and any other message is shown as it is.
            If error1.Message.Contains("no capable device") Then
                StatusLabel.Text = "Status: No Device Found for User."
                StatusLabel.ForeColor = Color.Red
            Else
                StatusLabel.Text = "Status: " & error1.Message
                StatusLabel.ForeColor = Color.Red
            End If

            ' Any exception, including a Duo error, goes through the same failure steps as an
            ' unknown user.
            Session("Authenticated") = ""
            Session("HomePage_Records") = Nothing

            'send email warning in certain conditions
            SendFailedLoginAttemptAlert(Session("UserID"), "Duo Push Authentication")

            'lets check to see if account is locked out.
            If Session("LoginFailureCount") = Session("BruteForceAttempts") Then
                HttpContext.Current.Response.Redirect("/error/bruteforcelockout.aspx", True)
            End If

            Timer1.Enabled = True

        End Try

    End Sub

    ''' <summary>
    ''' Returns the id of the first device whose "name" matches DeviceName, ignoring case. Within
    ''' each entry it keeps the latest "device" value, so a match is found only when the "device"
    ''' key comes before "name". For example, {device:"D1", name:"Phone"} with "PHONE" returns "D1".
    ''' When nothing matches it returns "".
    ''' </summary>
    Function GetDeviceID(ByVal Devices As ArrayList, ByVal DeviceName As String) As String

        Dim FoundDeviceID As String = ""
        Dim DeviceID As String = ""

        For Each DuoObj As Object In Devices
            For Each KVP As KeyValuePair(Of String, Object) In DuoObj
                If KVP.Key = "device" Then
                    DeviceID = KVP.Value.ToString
                End If

                ' The FoundDeviceID = "" test keeps the first match; later entries with the same
                ' name are ignored.
                If KVP.Key = "name" AndAlso FoundDeviceID = "" Then
                    If KVP.Value.ToString.ToLower = DeviceName.ToLower Then
                        FoundDeviceID = DeviceID
                    End If
                End If
            Next
            ' Reset between entries, so a name in the next entry cannot pick up the id from the
            ' previous one.
            DeviceID = ""
        Next

        Return FoundDeviceID

    End Function


    ''' <summary>
    ''' Called on each Timer2 tick. It asks Duo auth_status about the stored txid and acts on the
    ''' result. On "waiting" Timer2 keeps polling. On "deny" polling stops and the failure steps
    ''' run. On "allow" the session is marked authenticated, the user's permissions are loaded and
    ''' the browser is redirected. Any other result leaves everything as it is for the next tick.
    ''' </summary>
    Sub AuthenticateDuoPush()

        Dim IKey As String = Session("DuoIntegrationKey")
        Dim SKey As String = Session("DuoSecretKey")
        Dim HOSTNAME As String = Session("DuoAPIHostName")

        Dim obj_DuoAPI As New DuoApi(IKey, SKey, HOSTNAME)

        ' Check Authentication Status
        Dim paramList As New Dictionary(Of String, String)
        ' The parameter list is built before the blank check, but it is only sent when a txid
        ' exists.
        paramList("txid") = txid.Text

        ' A tick before the push has returned a txid only shows a message and starts the reset
        ' countdown.
        If txid.Text = "" Then
            StatusLabel.Text = "Status: Push Notification Not Sent Yet"
            StatusLabel.ForeColor = Color.Red
            Timer1.Enabled = True
            Return
        Else
            Dim Result = obj_DuoAPI.JSONApiCall(Of Dictionary(Of String, Object))("GET", "/auth/v2/auth_status", paramList)

            If Result.ContainsKey("result") Then
                Select Case Result("result").ToString.ToLower
                    Case "waiting"
                        StatusLabel.Text = "Status: Waiting for Push Notification to be Accepted"
                        StatusLabel.ForeColor = Color.Red
                        ' Timer1 is switched off so the countdown does not overwrite the waiting
                        ' message while Timer2 keeps polling.
                        Timer1.Enabled = False

                    Case "deny"
                        Session("Authenticated") = ""
                        Session("HomePage_Records") = Nothing 'clear records from Session, so they can be refreshed with unauthenticated user permissions
                        StatusLabel.Text = "Status: Dou Authentication Failed"
                        StatusLabel.ForeColor = Color.Red
                        Timer1.Enabled = True
                        ' Stopping Timer2 ends the polling. EnableControls then lets the user try
                        ' another factor at once, while Timer1 resets the label six ticks later.
                        Timer2.Enabled = False
                        EnableControls()

                        'send email warning in certain conditions
                        SendFailedLoginAttemptAlert(Session("UserID"), "Duo Push Authentication")

                        'lets check to see if account is locked out.
                        If Session("LoginFailureCount") = Session("BruteForceAttempts") Then
                            HttpContext.Current.Response.Redirect("/error/bruteforcelockout.aspx", True)
                        End If

                    Case "allow"
                        ' Success resets the failure count, so earlier failed attempts no longer
                        ' count toward the lockout threshold.
                        Session("Authenticated") = "True"
                        Session("LoginFailureCount") = 0
                        Timer2.Enabled = False

                        QueryADAuthenticationDetails(Session("UserID"), False, True) ' this function will query ALL permission levels, for Active Directory Users
                        QuerySystemSettings()

                        ' The audit entry records the user ID and the client IP of this request.
                        AddAuditing("Login Attempt Succeeded", "Successful 'Duo Push Authentication' login for UserID '" & Session("UserID") & "' from the IP Address '" & GetIPAddress() & "'.", 0, 0)

                        UpdateLastLoginDate(Session("UserID"))

                        ' The Duo keys are removed from Session once they are no longer needed. A
                        ' later first load of this page loads them again through QueryDuoSettings.
                        Session.Remove("DuoIntegrationKey")
                        Session.Remove("DuoSecretKey")
                        Session.Remove("DuoAPIHostName")

                        ' The query string is kept when going on to default.aspx; with none, the
                        ' user goes to the site root.
                        If Request.QueryString.ToString() = "" Then
                            Response.Redirect("/")
                        Else
                            Response.Redirect("/default.aspx?" + Request.QueryString.ToString())
                        End If

                End Select
            End If

        End If

    End Sub


    ''' <summary>
    ''' Counts Timer1 ticks. Ticks 1 to 5 only increment Counter. On tick 6 the status returns to
    ''' "Awaiting Login", the timer stops, Counter goes back to 0 and the buttons are re-enabled.
    ''' This is how the controls come back after a failure or a blank user name.
    ''' </summary>
    Protected Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        Counter = Counter + 1

        If Counter = 6 Then ' we need this to prevent the label from blanking when the page does a full postback (if we do this during AJAX calls, then the label does not go blank)
            StatusLabel.Text = "Status: Awaiting Login"
            StatusLabel.ForeColor = Color.FromArgb(119, 119, 119)
            Timer1.Enabled = False
            Counter = 0
            EnableControls()

        End If

    End Sub

    ''' <summary>
    ''' Each tick checks the push status once; the polling stops only when AuthenticateDuoPush turns
    ''' Timer2 off.
    ''' </summary>
    Protected Sub Timer2_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer2.Tick

        AuthenticateDuoPush()

    End Sub

    ''' <summary>
    ''' Sends a push to the device the user picked from the table. Preauth is called again first,
    ''' and only an "auth" result sends the push. It then keeps the txid and starts Timer2, like the
    ''' auto path in SendDuoPush.
    ''' </summary>
    Sub CallPushCode(ByVal Device As String)

        Dim IKey As String = Session("DuoIntegrationKey")
        Dim SKey As String = Session("DuoSecretKey")
        Dim HOSTNAME As String = Session("DuoAPIHostName")

        Dim obj_DuoAPI As New DuoApi(IKey, SKey, HOSTNAME)

        'call pre auth to check for devices.
        Dim paramList As New Dictionary(Of String, String)
        If Session("DuoUsernameReadOnly") = "True" Then
            paramList("username") = Session("DuoUserName")
        Else
            paramList("username") = Username.Text
        End If


        Dim ip = GetIPAddress()
        paramList("ipaddr") = ip

        Dim jsonRet = obj_DuoAPI.JSONApiCall(Of Dictionary(Of String, Object))("POST", "/auth/v2/preauth", paramList)

        If jsonRet.ContainsKey("result") Then

            If jsonRet("result").ToString.ToLower = "auth" Then

                paramList("factor") = "push"
                paramList("async") = "1"
                paramList("device") = Device

                Dim Result As Dictionary(Of String, Object)

                ' An empty device id sends no auth request and leaves the page unchanged.
                If Device <> "" Then

                    Result = obj_DuoAPI.JSONApiCall(Of Dictionary(Of String, Object))("POST", "/auth/v2/auth", paramList)

                    If Result.ContainsKey("txid") Then

                        txid.Text = Result("txid").ToString

                        'disable buttons, to prevent duplicate processing occurring from user clicking multiple times
                        DisableControls("push")
                        StatusLabel.Text = "Status: Waiting for Push Notification to be Accepted"
                        StatusLabel.ForeColor = Color.Red
                        Timer2.Enabled = True
                    End If
                End If

            Else
                ' A non-"auth" preauth result goes through the same failure steps as in
                ' SendDuoPush.
                Session("Authenticated") = ""
                Session("HomePage_Records") = Nothing
                StatusLabel.Text = "Status: Duo Username Not Known"
                StatusLabel.ForeColor = Color.Red

                'send email warning in certain conditions
                SendFailedLoginAttemptAlert(Session("UserID"), "Duo Push Authentication")

                'lets check to see if account is locked out.
                If Session("LoginFailureCount") = Session("BruteForceAttempts") Then
                    HttpContext.Current.Response.Redirect("/error/bruteforcelockout.aspx", True)
                End If
                Timer1.Enabled = True
            End If

        End If


    End Sub

    ''' <summary>
    ''' The description set here names this login in the audit entry and the failure alerts written
    ''' later by btnLoginAfterPasscode_Click. It stays in Session for the rest of the session.
    ''' </summary>
    Protected Sub SendSMSButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SendSMSButton.Click
        Session("PasscodeAuthDescription") = "Manual AD and Duo SMS Authentication"
        DisableControls("sms")
        SendDuoSMS()
    End Sub

    ''' <summary>
    ''' Sends an SMS passcode. Only devices with a phone number are considered; more than one such
    ''' device renders a selection table. Otherwise Duo sends to the "auto" device. No timer is
    ''' started: the user types the received code and submits it with btnLoginAfterPasscode.
    ''' Failures and exceptions follow the same steps as in the push flow.
    ''' </summary>
    Sub SendDuoSMS()
        ' Clears any device table left from an earlier factor before new results are shown.
        devicesList.InnerHtml = ""

        Try
            Dim IKey As String = Session("DuoIntegrationKey")
            Dim SKey As String = Session("DuoSecretKey")
            Dim HOSTNAME As String = Session("DuoAPIHostName")

            Dim obj_DuoAPI As New DuoApi(IKey, SKey, HOSTNAME)

            'call pre auth to check for devices.
            Dim paramList As New Dictionary(Of String, String)
            If Session("DuoUsernameReadOnly") = "True" Then
                paramList("username") = Session("DuoUserName")
            Else
                paramList("username") = Username.Text
            End If

            Dim ip = GetIPAddress()
            paramList("ipaddr") = ip

            Dim jsonRet = obj_DuoAPI.JSONApiCall(Of Dictionary(Of String, Object))("POST", "/auth/v2/preauth", paramList)
            If jsonRet.ContainsKey("result") Then

                If jsonRet("result").ToString.ToLower = "auth" Then

                    ' With factor "sms", Duo sends passcodes by text message. The code is then
                    ' checked by btnLoginAfterPasscode_Click, not by polling.
                    paramList("factor") = "sms"
                    paramList("async") = "1"
                    paramList("device") = "auto"

                    Dim dObjects As New ArrayList

                    For Each DuoObj As KeyValuePair(Of String, Object) In jsonRet
                        If DuoObj.Key = "devices" Then
                            dObjects = DirectCast(DuoObj.Value, ArrayList)
                        End If
                    Next


                    ' Only entries with a phone number can receive SMS. For example, a phone plus
                    ' a device without a number gives newArr.Count 1, which takes the auto path
                    ' and sends no table.
                    Dim newArr As New ArrayList
                    For i As Integer = 0 To dObjects.Count - 1
                        If dObjects(i)("number") <> "" Then
                            newArr.Add(dObjects(i))
                        End If
                    Next

                    If newArr.Count > 1 Then

                        Dim sb As New StringBuilder
                        sb.AppendFormat("<table id='tableDevices' runat='server'>")
                        Dim DeviceName As String = ""

                        For iDev As Integer = 0 To newArr.Count - 1

                            ' Every entry in newArr has a number, so the label here is always the
                            ' number.
                            If newArr(iDev)("number") <> "" Then
                                DeviceName = newArr(iDev)("number")
                            Else
                                DeviceName = newArr(iDev)("name")
                            End If

                            sb.AppendFormat("<tr><td>{0}</td><td style='height: 23px;'>{1}</td><td><a class='stLink2' style='cursor: pointer;' onclick='UseThisDevice(&#34;" + newArr(iDev)("device") + "&#34;, &#34;sms&#34;)'>Use Device</a></td></tr>", "<strong>Device</strong>", DeviceName)

                        Next
                        sb.AppendFormat("</table>")
                        devicesList.InnerHtml = sb.ToString()

                        StatusLabel.ForeColor = Color.Red
                        StatusLabel.Text = "Status: Awaiting Device Selection"
                        'disable buttons, to prevent duplicate processing occurring from user clicking multiple times
                        DisableControls("sms")
                        ' The countdown is stopped so the selection prompt stays on screen while
                        ' the user chooses.
                        Timer1.Enabled = False

                    Else
                        Dim Result = obj_DuoAPI.JSONApiCall(Of Dictionary(Of String, Object))("POST", "/auth/v2/auth", paramList)

                        If Result.ContainsKey("txid") Then
                            txid.Text = Result("txid").ToString

                            'disable buttons, to prevent duplicate processing occurring from user clicking multiple times
                            DisableControls("sms")
                            StatusLabel.Text = "Status: Waiting for SMS Code to be Accepted"
                            StatusLabel.ForeColor = Color.Red
                            ' The cursor moves to the passcode box, where the SMS code will be
                            ' typed.
                            txtPassCode.Focus()


                        End If

                    End If

                Else
                    Session("Authenticated") = ""
                    Session("HomePage_Records") = Nothing
                    StatusLabel.Text = "Status: Duo Username Not Known"
                    StatusLabel.ForeColor = Color.Red

                    'send email warning in certain conditions
                    SendFailedLoginAttemptAlert(Session("UserID"), "Duo SMS Authentication")

                    'lets check to see if account is locked out.
                    If Session("LoginFailureCount") = Session("BruteForceAttempts") Then
                        HttpContext.Current.Response.Redirect("/error/bruteforcelockout.aspx", True)
                    End If

                    Timer1.Enabled = True
                End If

            End If

        Catch error1 As Exception

            If error1.Message.Contains("no capable device") Then
                StatusLabel.Text = "Status: No Device Found for User."
                StatusLabel.ForeColor = Color.Red
            Else
                StatusLabel.Text = "Status: " & error1.Message
                StatusLabel.ForeColor = Color.Red
            End If

            Session("Authenticated") = ""
            Session("HomePage_Records") = Nothing

            'send email warning in certain conditions
            SendFailedLoginAttemptAlert(Session("UserID"), "Duo SMS Authentication")

            'lets check to see if account is locked out.
            If Session("LoginFailureCount") = Session("BruteForceAttempts") Then
                HttpContext.Current.Response.Redirect("/error/bruteforcelockout.aspx", True)
            End If

            Timer1.Enabled = True

            Return

        End Try

    End Sub

    ''' <summary>
    ''' Sends SMS passcodes to the device picked from the table after a fresh preauth check. On
    ''' success it only stores the txid and moves focus to the passcode box; the status label and
    ''' controls stay as they were.
    ''' </summary>
    Sub CallSmsCode(ByVal Device As String)

        Dim IKey As String = Session("DuoIntegrationKey")
        Dim SKey As String = Session("DuoSecretKey")
        Dim HOSTNAME As String = Session("DuoAPIHostName")

        Dim obj_DuoAPI As New DuoApi(IKey, SKey, HOSTNAME)

        'call pre auth to check for devices.
        Dim paramList As New Dictionary(Of String, String)
        If Session("DuoUsernameReadOnly") = "True" Then
            paramList("username") = Session("DuoUserName")
        Else
            paramList("username") = Username.Text
        End If


        Dim ip = GetIPAddress()
        paramList("ipaddr") = ip

        Dim jsonRet = obj_DuoAPI.JSONApiCall(Of Dictionary(Of String, Object))("POST", "/auth/v2/preauth", paramList)

        If jsonRet.ContainsKey("result") Then

            If jsonRet("result").ToString.ToLower = "auth" Then

                paramList("device") = Device
                paramList("factor") = "sms"
                paramList("async") = "1"

                Dim Result As Dictionary(Of String, Object)

                ' An empty device id skips the auth request.
                If Device <> "" Then

                    Result = obj_DuoAPI.JSONApiCall(Of Dictionary(Of String, Object))("POST", "/auth/v2/auth", paramList)

                    If Result.ContainsKey("txid") Then

                        txid.Text = Result("txid").ToString
                        txtPassCode.Focus()


                    End If
                End If
            Else
                Session("Authenticated") = ""
                Session("HomePage_Records") = Nothing
                StatusLabel.Text = "Status: Duo Username Not Known"
                StatusLabel.ForeColor = Color.Red

                'send email warning in certain conditions
                SendFailedLoginAttemptAlert(Session("UserID"), "Duo SMS Authentication")

                'lets check to see if account is locked out.
                If Session("LoginFailureCount") = Session("BruteForceAttempts") Then
                    HttpContext.Current.Response.Redirect("/error/bruteforcelockout.aspx", True)
                End If
                Timer1.Enabled = True
            End If
        End If

    End Sub

    ''' <summary>
    ''' Checks a typed Duo passcode. It runs preauth, then auth with factor "passcode", then reads
    ''' auth_status once for the returned txid. Only "allow" logs the user in. Any other status,
    ''' including "waiting", is treated as an incorrect passcode. An empty passcode only shows an
    ''' alert and contacts Duo not at all.
    ''' </summary>
    Protected Sub btnLoginAfterPasscode_Click(sender As Object, e As EventArgs) Handles btnLoginAfterPasscode.Click
        If txtPassCode.Text = "" Then
            RadAjaxManager1.Alert("The login button is only used for Device or SMS Passcodes. Please specify your Passcode before proceeding.")
        Else

            Dim IKey As String = Session("DuoIntegrationKey")
            Dim SKey As String = Session("DuoSecretKey")
            Dim HOSTNAME As String = Session("DuoAPIHostName")

            ' A missing description compares equal to "". In that case the generic label is used,
            ' and an earlier SMS request keeps its own label.
            If Session("PasscodeAuthDescription") = "" Then
                Session("PasscodeAuthDescription") = "Duo Passcode Authentication"
            End If

            Dim obj_DuoAPI As New DuoApi(IKey, SKey, HOSTNAME)

            'call pre auth to check for devices.
            Dim paramList As New Dictionary(Of String, String)

            If Session("DuoUsernameReadOnly") = "True" Then
                paramList("username") = Session("DuoUserName")
            Else
                paramList("username") = Username.Text
            End If


            Dim ip = GetIPAddress()
            paramList("ipaddr") = ip

            Dim jsonRet = obj_DuoAPI.JSONApiCall(Of Dictionary(Of String, Object))("POST", "/auth/v2/preauth", paramList)

            If jsonRet.ContainsKey("result") Then

                If jsonRet("result").ToString.ToLower = "auth" Then

                    paramList("factor") = "passcode"
                    ' async "1" makes auth return a txid. The single auth_status call that follows
                    ' returns the verdict, and there is no polling.
                    paramList("async") = "1"
                    paramList("passcode") = txtPassCode.Text

                    Dim Result As Dictionary(Of String, Object)

                    Result = obj_DuoAPI.JSONApiCall(Of Dictionary(Of String, Object))("POST", "/auth/v2/auth", paramList)

                    If Result.ContainsKey("txid") Then

                        Dim paramList2 As New Dictionary(Of String, String)
                        paramList2("txid") = Result("txid").ToString
                        ' The client IP is sent with the status request as well.
                        paramList2("ipaddr") = ip

                        Dim status = obj_DuoAPI.JSONApiCall(Of Dictionary(Of String, Object))("GET", "/auth/v2/auth_status", paramList2)

                        If status.ContainsKey("result") Then

                            Dim VarResult = status("result").ToString.ToLower

                            If VarResult = "allow" Then

                                Session("Authenticated") = "True"
                                Session("LoginFailureCount") = 0
                                ' Timer2 is stopped in case a push poll from an earlier attempt is
                                ' still running.
                                Timer2.Enabled = False
                                QueryADAuthenticationDetails(Session("UserID"), False, True) ' this function will query ALL permission levels, for Active Directory Users
                                QuerySystemSettings()

                                AddAuditing("Login Attempt Succeeded", "Successful '" & Session("PasscodeAuthDescription") & "' login for UserID '" & Session("UserID") & "' from the IP Address '" & GetIPAddress() & "'.", 0, 0)

                                UpdateLastLoginDate(Session("UserID"))

                                Session.Remove("DuoIntegrationKey")
                                Session.Remove("DuoSecretKey")
                                Session.Remove("DuoAPIHostName")

                                If Request.QueryString.ToString() = "" Then
                                    Response.Redirect("/")
                                Else
                                    Response.Redirect("/default.aspx?" + Request.QueryString.ToString())
                                End If

                            Else
                                Session("Authenticated") = ""
                                Session("HomePage_Records") = Nothing
                                ' "passcode" disables the send buttons and user name box but keeps
                                ' passcode entry usable for another try. Timer1 restores the rest
                                ' after six ticks.
                                DisableControls("passcode")
                                StatusLabel.Text = "Status: Passcode is incorrect"
                                StatusLabel.ForeColor = Color.Red

                                'send email warning in certain conditions
                                SendFailedLoginAttemptAlert(Session("UserID"), Session("PasscodeAuthDescription"))

                                'lets check to see if account is locked out.
                                If Session("LoginFailureCount") = Session("BruteForceAttempts") Then
                                    HttpContext.Current.Response.Redirect("/error/bruteforcelockout.aspx", True)
                                End If
                                Timer1.Enabled = True
                            End If

                        End If

                    End If

                Else
                    ' A non-"auth" preauth result counts as a failed passcode login, and its alert
                    ' and audit text use the stored description.
                    Session("Authenticated") = ""
                    Session("HomePage_Records") = Nothing
                    DisableControls("passcode")
                    StatusLabel.Text = "Status: Duo Username Not Known"
                    StatusLabel.ForeColor = Color.Red

                    'send email warning in certain conditions
                    SendFailedLoginAttemptAlert(Session("UserID"), Session("PasscodeAuthDescription"))

                    'lets check to see if account is locked out.
                    If Session("LoginFailureCount") = Session("BruteForceAttempts") Then
                        HttpContext.Current.Response.Redirect("/error/bruteforcelockout.aspx", True)
                    End If

                    Timer1.Enabled = True

                End If

            End If

        End If

    End Sub


#Region "Phone Call Authentication"

    ''' <summary>
    ''' The buttons are disabled before the Duo calls, so a second click cannot start another call.
    ''' </summary>
    Protected Sub SendPhoneCall_Click(sender As Object, e As EventArgs) Handles SendPhoneCall.Click
        DisableControls("phone")
        DuoPhoneCall()
    End Sub

    ''' <summary>
    ''' Starts a Duo phone call login, following the same steps as SendDuoSMS. Only devices with
    ''' numbers are listed, and more than one gives a selection table. Otherwise it calls the "auto"
    ''' device, stores the txid and starts Timer3 polling.
    ''' </summary>
    Sub DuoPhoneCall()
        devicesList.InnerHtml = ""

        Try
            Dim IKey As String = Session("DuoIntegrationKey")
            Dim SKey As String = Session("DuoSecretKey")
            Dim HOSTNAME As String = Session("DuoAPIHostName")

            Dim obj_DuoAPI As New DuoApi(IKey, SKey, HOSTNAME)

            'call pre auth to check for devices.
            Dim paramList As New Dictionary(Of String, String)
            If Session("DuoUsernameReadOnly") = "True" Then
                paramList("username") = Session("DuoUserName")
            Else
                paramList("username") = Username.Text
            End If

            Dim ip = GetIPAddress()
            paramList("ipaddr") = ip

            Dim jsonRet = obj_DuoAPI.JSONApiCall(Of Dictionary(Of String, Object))("POST", "/auth/v2/preauth", paramList)
            If jsonRet.ContainsKey("result") Then

                If jsonRet("result").ToString.ToLower = "auth" Then

                    paramList("factor") = "phone"
                    paramList("async") = "1"
                    paramList("device") = "auto"

                    Dim dObjects As New ArrayList

                    For Each DuoObj As KeyValuePair(Of String, Object) In jsonRet
                        If DuoObj.Key = "devices" Then
                            dObjects = DirectCast(DuoObj.Value, ArrayList)
                        End If
                    Next

                    ' Only devices with a phone number can take a call. Exactly one such device,
                    ' or none, skips the table and uses "auto".
                    Dim newArr As New ArrayList
                    For i As Integer = 0 To dObjects.Count - 1
                        If dObjects(i)("number") <> "" Then
                            newArr.Add(dObjects(i))
                        End If
                    Next

                    If newArr.Count > 1 Then

                        Dim sb As New StringBuilder
                        sb.AppendFormat("<table id='tableDevices' runat='server'>")
                        Dim DeviceName As String = ""

                        For iDev As Integer = 0 To newArr.Count - 1

                            If newArr(iDev)("number") <> "" Then
                                DeviceName = newArr(iDev)("number")
                            Else
                                DeviceName = newArr(iDev)("name")
                            End If

                            sb.AppendFormat("<tr><td>{0}</td><td style='height: 23px;'>{1}</td><td><a class='stLink2' style='cursor: pointer;' onclick='UseThisDevice(&#34;" + newArr(iDev)("device") + "&#34;, &#34;phone&#34;)'>Use Device</a></td></tr>", "<strong>Device</strong>", DeviceName)

                        Next
                        sb.AppendFormat("</table>")
                        devicesList.InnerHtml = sb.ToString()

                        StatusLabel.Text = "Status: Awaiting Device Selection"
                        'disable buttons, to prevent duplicate processing occurring from user clicking multiple times
                        DisableControls("phone")
                        ' The countdown is stopped so the selection prompt stays on screen.
                        Timer1.Enabled = False

                    Else

                        Dim Result = obj_DuoAPI.JSONApiCall(Of Dictionary(Of String, Object))("POST", "/auth/v2/auth", paramList)

                        If Result.ContainsKey("txid") Then
                            txid.Text = Result("txid").ToString
                            'disable buttons, to prevent duplicate processing occurring from user clicking multiple times
                            DisableControls("phone")
                            StatusLabel.Text = "Status: Waiting for Phone Call to be Accepted"
                            StatusLabel.ForeColor = Color.Red
                            ' Each Timer3 tick calls AuthenticateDuoPhoneCall until Duo answers
                            ' allow or deny.
                            Timer3.Enabled = True
                        End If

                    End If

                Else
                    Session("Authenticated") = ""
                    Session("HomePage_Records") = Nothing
                    StatusLabel.Text = "Status: Duo Username Not Known"
                    StatusLabel.ForeColor = Color.Red

                    'send email warning in certain conditions
                    SendFailedLoginAttemptAlert(Session("UserID"), "Duo Phone Call Authentication")

                    'lets check to see if account is locked out.
                    If Session("LoginFailureCount") = Session("BruteForceAttempts") Then
                        HttpContext.Current.Response.Redirect("/error/bruteforcelockout.aspx", True)
                    End If

                    Timer1.Enabled = True
                End If

            End If

        Catch error1 As Exception

            If error1.Message.Contains("no capable device") Then
                StatusLabel.Text = "Status: No Device Found for User."
                StatusLabel.ForeColor = Color.Red
            Else
                StatusLabel.Text = "Status: " & error1.Message
                StatusLabel.ForeColor = Color.Red
            End If

            ' Exceptions and Duo errors count as a failed phone call login, with an alert and a
            ' lockout check.
            Session("Authenticated") = ""
            Session("HomePage_Records") = Nothing

            'send email warning in certain conditions
            SendFailedLoginAttemptAlert(Session("UserID"), "Duo Phone Call Authentication")

            'lets check to see if account is locked out.
            If Session("LoginFailureCount") = Session("BruteForceAttempts") Then
                HttpContext.Current.Response.Redirect("/error/bruteforcelockout.aspx", True)
            End If

            Timer1.Enabled = True

            Return
        End Try

    End Sub

    ''' <summary>
    ''' Each tick checks the phone call status once; polling stops only when
    ''' AuthenticateDuoPhoneCall turns Timer3 off.
    ''' </summary>
    Protected Sub Timer3_Tick(sender As Object, e As EventArgs) Handles Timer3.Tick
        AuthenticateDuoPhoneCall()
    End Sub

    ''' <summary>
    ''' Polls auth_status for the stored txid in the same way as AuthenticateDuoPush, but stops
    ''' Timer3 rather than Timer2. "waiting" keeps polling, "deny" runs the failure steps and
    ''' re-enables the controls, and "allow" finishes the login and redirects.
    ''' </summary>
    Sub AuthenticateDuoPhoneCall()

        Dim IKey As String = Session("DuoIntegrationKey")
        Dim SKey As String = Session("DuoSecretKey")
        Dim HOSTNAME As String = Session("DuoAPIHostName")

        Dim obj_DuoAPI As New DuoApi(IKey, SKey, HOSTNAME)

        ' Check Authentication Status
        Dim paramList As New Dictionary(Of String, String)
        paramList("txid") = txid.Text


        ' Before the call has returned a txid, a tick only shows a message and starts the reset
        ' countdown.
        If txid.Text = "" Then
            StatusLabel.Text = "Status: Phone call not connected yet"
            StatusLabel.ForeColor = Color.Red
            Timer1.Enabled = True
            Return
        Else
            Dim Result = obj_DuoAPI.JSONApiCall(Of Dictionary(Of String, Object))("GET", "/auth/v2/auth_status", paramList)

            If Result.ContainsKey("result") Then

                Select Case Result("result").ToString.ToLower
                    Case "waiting"
                        StatusLabel.Text = "Status: Currently calling the user’s phone"
                        StatusLabel.ForeColor = Color.Red
                        ' Timer1 is off so the countdown does not overwrite the calling message
                        ' between polls.
                        Timer1.Enabled = False

                    Case "deny"
                        Session("Authenticated") = ""
                        Session("HomePage_Records") = Nothing 'clear records from Session, so they can be refreshed with unauthenticated user permissions
                        StatusLabel.Text = "Status: Connecting user's phone failed"
                        StatusLabel.ForeColor = Color.Red
                        Timer1.Enabled = True
                        ' Polling stops here, and the controls are re-enabled so the user can pick
                        ' another factor.
                        Timer3.Enabled = False
                        EnableControls()

                        'send email warning in certain conditions
                        SendFailedLoginAttemptAlert(Session("UserID"), "Duo Phone Call Authentication")

                        'lets check to see if account is locked out.
                        If Session("LoginFailureCount") = Session("BruteForceAttempts") Then
                            HttpContext.Current.Response.Redirect("/error/bruteforcelockout.aspx", True)
                        End If

                    Case "allow"
                        Session("Authenticated") = "True"
                        ' Success resets the failure count, so earlier failures no longer count
                        ' toward lockout.
                        Session("LoginFailureCount") = 0
                        Timer3.Enabled = False

                        QueryADAuthenticationDetails(Session("UserID"), False, True) ' this function will query ALL permission levels, for Active Directory Users
                        QuerySystemSettings()

                        AddAuditing("Login Attempt Succeeded", "Successful Duo Phone Call authentication for UserID '" & Session("UserID") & "' from the IP Address '" & GetIPAddress() & "'.", 0, 0)

                        UpdateLastLoginDate(Session("UserID"))

                        ' The Duo keys leave Session after success, as in the push flow.
                        Session.Remove("DuoIntegrationKey")
                        Session.Remove("DuoSecretKey")
                        Session.Remove("DuoAPIHostName")

                        ' The query string is kept when going on to default.aspx; with none, the
                        ' user goes to the site root.
                        If Request.QueryString.ToString() = "" Then
                            Response.Redirect("/")
                        Else
                            Response.Redirect("/default.aspx?" + Request.QueryString.ToString())
                        End If

                End Select
            End If

        End If

    End Sub

    ''' <summary>
    ''' Calls the phone number picked from the table after a fresh preauth check, then stores the
    ''' txid and starts Timer3 polling. An empty device id makes no call.
    ''' </summary>
    Sub CallPhoneCode(ByVal Device As String)

        Dim IKey As String = Session("DuoIntegrationKey")
        Dim SKey As String = Session("DuoSecretKey")
        Dim HOSTNAME As String = Session("DuoAPIHostName")

        Dim obj_DuoAPI As New DuoApi(IKey, SKey, HOSTNAME)

        'call pre auth to check for devices.
        Dim paramList As New Dictionary(Of String, String)
        If Session("DuoUsernameReadOnly") = "True" Then
            paramList("username") = Session("DuoUserName")
        Else
            paramList("username") = Username.Text
        End If

        Dim ip = GetIPAddress()
        paramList("ipaddr") = ip

        Dim jsonRet = obj_DuoAPI.JSONApiCall(Of Dictionary(Of String, Object))("POST", "/auth/v2/preauth", paramList)
        If jsonRet.ContainsKey("result") Then


            If jsonRet("result").ToString.ToLower = "auth" Then

                paramList("factor") = "phone"
                paramList("async") = "1"
                paramList("device") = Device

                Dim Result As Dictionary(Of String, Object)

                If Device <> "" Then

                    Result = obj_DuoAPI.JSONApiCall(Of Dictionary(Of String, Object))("POST", "/auth/v2/auth", paramList)

                    If Result.ContainsKey("txid") Then

                        txid.Text = Result("txid").ToString

                        'disable buttons, to prevent duplicate processing occurring from user clicking multiple times
                        DisableControls("phone")
                        StatusLabel.Text = "Status: Waiting for Phone Call to be Accepted"
                        StatusLabel.ForeColor = Color.Red
                        Timer3.Enabled = True
                    End If
                End If

            Else
                ' A non-"auth" preauth result counts as a failed phone call login and starts the
                ' reset countdown.
                Session("Authenticated") = ""
                Session("HomePage_Records") = Nothing
                StatusLabel.Text = "Status: Duo Username Not Known"
                StatusLabel.ForeColor = Color.Red

                'send email warning in certain conditions
                SendFailedLoginAttemptAlert(Session("UserID"), "Duo Phone Call Authentication")

                'lets check to see if account is locked out.
                If Session("LoginFailureCount") = Session("BruteForceAttempts") Then
                    HttpContext.Current.Response.Redirect("/error/bruteforcelockout.aspx", True)
                End If

                Timer1.Enabled = True
            End If

        End If

    End Sub

#End Region

End Class
