' Uses the site as a browser does: GET a page, post its form back with its fields and the control that fired,
' keeping the session cookie. Also reads what the site writes beside it: the database, the SMS outbox and the mail.
Public Class Browser

    Public Shared ReadOnly SiteUrl As String = If(Environment.GetEnvironmentVariable("SITE_URL"), "http://127.0.0.1:8181")
    Public Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../.."))

    Private ReadOnly Client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer()})
    Public Url As Uri
    Public Body As String

    Public Function [Get](ByVal PagePath As String) As String
        Return Send(New HttpRequestMessage(HttpMethod.Get, SiteUrl & PagePath))
    End Function

    ' Posts the form back: its hidden and text fields, then Fields over them; Target is the control that fired.
    Public Function Post(ByVal Target As String, Optional ByVal Fields As Dictionary(Of String, String) = Nothing) As String
        Dim Form As New Dictionary(Of String, String)
        For Each Input As Match In Regex.Matches(Body, "<input[^>]*type=""(?:hidden|text)""[^>]*>")
            Dim Name = Regex.Match(Input.Value, "name=""([^""]*)""").Groups(1).Value
            Form(Name) = WebUtility.HtmlDecode(Regex.Match(Input.Value, "value=""([^""]*)""").Groups(1).Value)
        Next
        If Regex.IsMatch(Body, "<input[^>]*type=""submit""[^>]*name=""" & Target & """") Then
            Form(Target) = "Send"
            Form("__EVENTTARGET") = ""
        Else
            Form("__EVENTTARGET") = Target
        End If
        If Fields IsNot Nothing Then
            For Each Field In Fields
                Form(Field.Key) = Field.Value
            Next
        End If
        Dim Action = WebUtility.HtmlDecode(Regex.Match(Body, "<form[^>]*action=""([^""]*)""").Groups(1).Value)
        Return Send(New HttpRequestMessage(HttpMethod.Post, New Uri(Url, Action)) With {.Content = New FormUrlEncodedContent(Form)})
    End Function

    Private Function Send(ByVal Request As HttpRequestMessage) As String
        Dim Response = Client.Send(Request)
        Url = Response.RequestMessage.RequestUri
        Body = Response.Content.ReadAsStringAsync().Result
        Assert.True(Response.IsSuccessStatusCode, Body)
        Return Body
    End Function

    Public ReadOnly Property Status As String
        Get
            Return Regex.Match(Body, "id=""StatusLabel""[^>]*>([^<]*)<").Groups(1).Value
        End Get
    End Property

    ' Starts a login at "/" for the UserID, as the start page does.
    Public Shared Function Login(ByVal UserID As String) As Browser
        Dim b As New Browser()
        b.Get("/")
        b.Post("LoginButton", New Dictionary(Of String, String) From {{"UserID", UserID}})
        Return b
    End Function

    Public Shared Function Sql(ByVal Statement As String) As String
        Dim Process = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("sqlite3", {Path.Combine(Root, "src/App_Data/site.db"), Statement}) With {.RedirectStandardOutput = True})
        Dim Output = Process.StandardOutput.ReadToEnd()
        Process.WaitForExit()
        Return Output.Trim()
    End Function

    ' The last SMS in the Duo stand-in's outbox: the number, then the passcode.
    Public Shared Function LastSms() As String
        Return File.ReadAllLines(Path.Combine(Root, "stubs/Duo/sms-outbox.txt")).Last()
    End Function

End Class
