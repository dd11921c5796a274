Imports Passwordstate

Public Class _default
    Inherits System.Web.UI.Page

    Protected WithEvents Head1 As System.Web.UI.HtmlControls.HtmlHead
    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents StatusLabel As System.Web.UI.WebControls.Label
    Protected WithEvents LoginPanel As System.Web.UI.WebControls.Panel
    Protected WithEvents UserID As System.Web.UI.WebControls.TextBox
    Protected WithEvents LoginButton As System.Web.UI.WebControls.Button

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Settings are reloaded on every request, postbacks included, so a change in the database
        ' shows on the next page.
        QuerySystemSettings()
        Page.Title = HttpUtility.HtmlEncode(Session("PageTitle"))

        ' Authenticated is set elsewhere; any value other than True keeps the login panel shown.
        If Session("Authenticated") = "True" Then
            StatusLabel.Text = "Signed in as '" & HttpUtility.HtmlEncode(Session("UserID")) & "'."
            LoginPanel.Visible = False
        End If

    End Sub

    Protected Sub LoginButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LoginButton.Click

        ' Only the UserID's presence in UserAccounts is checked here; the second factor is left to
        ' the Duo page.
        If UserAccountExists(UserID.Text) Then
            Session("UserID") = UserID.Text
            Session("LoginFailureCount") = 0
            ' Any query string on the start page is carried to the Duo page unchanged.
            If Request.QueryString.ToString() = "" Then
                Response.Redirect("/logins/duo.aspx")
            Else
                Response.Redirect("/logins/duo.aspx?" + Request.QueryString.ToString())
            End If
        Else
            StatusLabel.Text = "The UserID '" & HttpUtility.HtmlEncode(UserID.Text) & "' is not known."
        End If

    End Sub

End Class
