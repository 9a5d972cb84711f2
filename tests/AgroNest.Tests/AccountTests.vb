Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

' Register, log in, reset a forgotten password by mail, log out: Login.aspx, ResetPassword.aspx and Main.aspx.
Public Class AccountTests
    <Fact>
    Public Sub RegisterThenLogIn()
        Dim name As String = Nothing
        Dim b = Browser.LoggedIn(name)
        Assert.EndsWith("Main.aspx", b.Url)
        Assert.Contains("btnLogout", b.Get("Main.aspx").Html)

        Dim other = New Browser().Get("Login.aspx")
        ' A new username with the taken email is refused too, so the duplicate check covers the
        ' email and not only the username.
        other.Post("Login.aspx", "btnRegister", "txtNewFullName", "Someone", "txtNewUsername", "x" & name, "txtNewEmail", name & "@example.com", "txtNewPassword", "p")
        Assert.Equal("Username or Email already exists.", other.Text("lblRegisterError"))
        other.Post("Login.aspx", "btnLogin", "txtUsername", name, "txtPassword", "wrong")
        Assert.Equal("Invalid username or password.", other.Text("lblLoginError"))
    End Sub

    <Fact>
    Public Sub ResetPasswordThroughMailedLink()
        Dim name As String = Nothing
        Browser.LoggedIn(name)
        ' Asked for through another name of this machine, the link is still on the site's own address.
        Dim b = New Browser(Browser.BaseUrl.Replace("127.0.0.1", "localhost")).Get("Login.aspx")
        b.Post("Login.aspx", "btnReset", "txtForgotEmail", name & "@example.com")
        Dim link = MailedLink(name & "@example.com")
        Assert.StartsWith(Browser.BaseUrl & "ResetPassword.aspx?token=", link)

        b.Get(link)
        ' Passwords that differ are refused, and the form stays on the page for another try.
        b.Post(link, "btnUpdatePassword", "txtNewPassword", "a", "txtConfirmPassword", "b")
        Assert.Equal("Passwords do not match or are empty.", b.Text("lblMessage"))
        Assert.Contains("txtConfirmPassword", b.Html)
        b.Post(link, "btnUpdatePassword", "txtNewPassword", "new-pass", "txtConfirmPassword", "new-pass")
        Assert.Equal("Your password has been updated successfully!", b.Text("lblMessage"))
        ' After one successful update, the same link opened in a fresh browser must be invalid, so
        ' a token works only once.
        Assert.Equal("Invalid or expired password reset link.", New Browser().Get(link).Text("lblMessage"))

        Dim login = New Browser().Get("Login.aspx")
        ' The old password must stop working and the new one must log in.
        login.Post("Login.aspx", "btnLogin", "txtUsername", name, "txtPassword", "pass-" & name)
        Assert.Equal("Invalid username or password.", login.Text("lblLoginError"))
        login.Post("Login.aspx", "btnLogin", "txtUsername", name, "txtPassword", "new-pass")
        Assert.EndsWith("Main.aspx", login.Url)
    End Sub

    <Fact>
    Public Sub LogOutSendsBackToLogin()
        Dim b = Browser.LoggedIn().Get("Main.aspx")
        b.Post("Main.aspx", "$btnLogout")
        Assert.Contains("Login.aspx", b.Get("Main.aspx").Url)
    End Sub

    ' The whole reset link in the mail that the mail server keeps for this address.
    Private Shared Function MailedLink(address As String) As String
        ' The mail may not be written yet, so the folder is polled up to 50 times, 100 ms apart,
        ' for about five seconds in all. A folder that does not exist yet counts as empty.
        Dim folder = Path.Combine(Environment.GetEnvironmentVariable("AGRONEST_MAIL"), "new")
        For attempt = 1 To 50
            For Each file In If(Directory.Exists(folder), Directory.GetFiles(folder), {})
                Dim text = IO.File.ReadAllText(file)
                ' Any host is matched, so the caller can check which address the link carries. The
                ' token must be 36 hex digits and hyphens, the length of a hyphenated GUID.
                Dim m = Regex.Match(text, "http://[^/]+/ResetPassword\.aspx\?token=[0-9a-f-]{36}")
                If text.Contains(address) AndAlso m.Success Then Return m.Value
            Next
            Threading.Thread.Sleep(100)
        Next
        Throw New Exception("no reset mail for " & address)
    End Function
End Class
