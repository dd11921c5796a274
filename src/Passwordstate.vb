Imports System.Configuration
Imports System.Net.Configuration
Imports System.Net.Mail
Imports Mono.Data.Sqlite

Namespace Passwordstate

    ''' <summary>
    ''' Gives the Duo keys and API host back as a table for the caller to read, instead of loading
    ''' them into the session as the Common loaders do.
    ''' </summary>
    Public Class SystemSetting

        Public Shared Function QueryDuoSettings() As DataTable
            Return Query("SELECT DuoIntegrationKey, DuoSecretKey, DuoAPIHostName FROM SystemSettings")
        End Function

    End Class

    Public Module Common

        ' Runs one statement against the site's database; each value goes in as the parameter @p0, @p1, ...
        Friend Function Query(ByVal SQL As String, ByVal ParamArray Values() As Object) As DataTable
            ' Each call opens its own connection from the connection string named Database, and
            ' the Using block closes it and the command even when the statement throws, so no
            ' connection outlives the call.
            Using Connection As New SqliteConnection(ConfigurationManager.ConnectionStrings("Database").ConnectionString), Command As New SqliteCommand(SQL, Connection)
                ' Parameter names follow argument positions, so in UserAccountExists the single
                ' value binds @p0; with no values the loop is skipped and the SQL must hold no
                ' placeholders.
                For i As Integer = 0 To Values.Length - 1
                    Command.Parameters.AddWithValue("@p" & i, Values(i))
                Next
                Connection.Open()
                Dim dt As New DataTable
                ' Load copies every row into the table before the connection closes, so the result
                ' stays usable after Using ends; INSERT and UPDATE give an empty table, which
                ' their callers ignore.
                dt.Load(Command.ExecuteReader())
                Return dt
            End Using
        End Function

        ' Copies each column of the first row into the session, under the column's name.
        Private Sub LoadIntoSession(ByVal dt As DataTable)
            ' An empty result leaves the session as it was, so a key from an earlier load keeps
            ' its old value rather than being cleared.
            If dt.Rows.Count > 0 Then
                For Each dc As DataColumn In dt.Columns
                    ' Only the first row is read, and a NULL column is stored as DBNull.
                    HttpContext.Current.Session(dc.ColumnName) = dt.Rows(0)(dc)
                Next
            End If
        End Sub

        Public Sub QuerySystemSettings()
            LoadIntoSession(Query("SELECT BuildNo, PageTitle, DialogTitle, DialogLogoFileName, AuthenticateUsingOption, BruteForceAttempts, DuoUsernameReadOnly FROM SystemSettings"))
        End Sub

        Public Function UserAccountExists(ByVal UserID As String) As Boolean
            Return Query("SELECT UserID FROM UserAccounts WHERE UserID = @p0", UserID).Rows.Count > 0
        End Function

        Public Sub QueryDuoUserName(ByVal UserID As String)
            LoadIntoSession(Query("SELECT DuoUserName FROM UserAccounts WHERE UserID = @p0", UserID))
        End Sub

        Public Sub QueryADAuthenticationDetails(ByVal UserID As String, ByVal IsADAccount As Boolean, ByVal QueryAllPermissions As Boolean)
            LoadIntoSession(Query("SELECT UserID, DuoUserName, EmailAddress, LastLoginDate FROM UserAccounts WHERE UserID = @p0", UserID))
        End Sub

        Public Sub AddAuditing(ByVal Activity As String, ByVal Description As String, ByVal RecordID As Integer, ByVal ListID As Integer)
            ' AuditDate is stored as year-first 24-hour text in server local time, so ordering the
            ' text orders the times; UserID is whatever the session holds when the call is made.
            Query("INSERT INTO Auditing (AuditDate, UserID, IPAddress, Activity, Description, RecordID, ListID) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)",
                  DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"), HttpContext.Current.Session("UserID"), GetIPAddress(), Activity, Description, RecordID, ListID)
        End Sub

        Public Sub UpdateLastLoginDate(ByVal UserID As String)
            Query("UPDATE UserAccounts SET LastLoginDate = @p0 WHERE UserID = @p1", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"), UserID)
        End Sub

        ' Counts the failure in the session, audits it, and warns the account's e-mail address where it has one.
        Public Sub SendFailedLoginAttemptAlert(ByVal UserID As String, ByVal Description As String)
            Dim Session = HttpContext.Current.Session
            ' CInt of a missing session value gives 0, so the first failure in a session counts as
            ' 1; the start page resets this count to 0 on each login.
            Session("LoginFailureCount") = CInt(Session("LoginFailureCount")) + 1

            Dim Text As String = "Failed '" & Description & "' login for UserID '" & UserID & "' from the IP Address '" & GetIPAddress() & "'."
            AddAuditing("Login Attempt Failed", Text, 0, 0)

            Dim dt = Query("SELECT EmailAddress FROM UserAccounts WHERE UserID = @p0", UserID)
            ' No matching row, an empty address or a NULL column (DBNull converts to an empty
            ' string) all skip the mail, while the audit row above is still written.
            Dim EmailAddress As String = If(dt.Rows.Count > 0, dt.Rows(0)("EmailAddress").ToString(), "")
            If EmailAddress <> "" Then
                ' Mono's SmtpClient reads no delivery method from the configuration, so it is taken from there here
                Dim Settings As SmtpSection = ConfigurationManager.GetSection("system.net/mailSettings/smtp")
                Using Message As New MailMessage(Settings.From, EmailAddress, "Failed Login Attempt", Text)
                    Dim Client As New SmtpClient()
                    ' Only a pickup-directory configuration is copied across, with the configured
                    ' path mapped from a site path to a physical folder; any other delivery method
                    ' leaves the client on its defaults.
                    If Settings.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory Then
                        Client.DeliveryMethod = Settings.DeliveryMethod
                        Client.PickupDirectoryLocation = Hosting.HostingEnvironment.MapPath(Settings.SpecifiedPickupDirectory.PickupDirectoryLocation)
                    End If
                    Client.Send(Message)
                End Using
            End If
        End Sub

        Public Function GetIPAddress() As String
            Return HttpContext.Current.Request.UserHostAddress
        End Function

        Public Sub QuerySessionStatus(ByVal Path As String)
            If HttpContext.Current.Session("UserID") Is Nothing Then
                ' Passing True ends the response, so nothing after this call on the page runs for
                ' a session with no UserID.
                HttpContext.Current.Response.Redirect("/", True)
            End If
        End Sub

        Public Sub CheckMaintenanceModeStatus(ByVal Value As Boolean)
            ' Reads the first settings row, so an empty SystemSettings table throws here; only the
            ' exact text True turns maintenance mode on.
            If Query("SELECT MaintenanceMode FROM SystemSettings").Rows(0)("MaintenanceMode").ToString() = "True" Then
                HttpContext.Current.Response.Redirect("/error/maintenance.aspx", True)
            End If
        End Sub

        Public Function ReturnCSSStyling() As String
            Return "<style type=""text/css"">" &
                "body { font-family: Arial, sans-serif; font-size: 12px; color: #777777; margin: 0; } " &
                ".BaseColor { background-color: #2b5797; } " &
                "#centered { width: 560px; margin: 60px auto; border: 1px solid #2b5797; } " &
                ".titleHeader { padding-top: 5px; } " &
                ".title2 { font-size: 18px; color: #2b5797; text-align: right; } " &
                ".titleUnderline { border-bottom: 1px solid #2b5797; color: #2b5797; } " &
                ".stLink2 { color: #2b5797; text-decoration: underline; cursor: pointer; } " &
                ".stLink2_Disabled { color: #aaaaaa; text-decoration: none; } " &
                "</style>"
        End Function

    End Module

End Namespace
