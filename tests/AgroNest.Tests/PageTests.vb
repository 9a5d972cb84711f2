Imports Xunit

' Login.aspx, ResetPassword.aspx and Main.aspx as a visitor who is not logged in sees them.
Public Class PageTests
    <Fact>
    Public Sub MainSendsVisitorToLogin()
        ' A visitor who is not logged in is expected to be redirected, so the final URL names
        ' Login.aspx.
        Dim b = New Browser().Get("Main.aspx")
        Assert.Contains("Login.aspx", b.Url)
    End Sub

    <Fact>
    Public Sub LoginFormsRefuseEmptyFields()
        Dim b = New Browser().Get("Login.aspx")
        ' Each form is posted with one required field left empty, and each is expected to answer
        ' in its own label.
        b.Post("Login.aspx", "btnLogin", "txtUsername", "", "txtPassword", "secret")
        Assert.Equal("Username and Password are required.", b.Text("lblLoginError"))

        b.Post("Login.aspx", "btnRegister", "txtNewFullName", "A", "txtNewUsername", "", "txtNewEmail", "a@b.c", "txtNewPassword", "x")
        Assert.Equal("All fields are required.", b.Text("lblRegisterError"))

        b.Post("Login.aspx", "btnReset", "txtForgotEmail", "")
        Assert.Equal("Please enter your email address.", b.Text("lblResetInfo"))
    End Sub

    <Fact>
    Public Sub ResetWithoutTokenShowsInvalidLink()
        ' Without a token, the page shows only the message and no password form.
        Dim b = New Browser().Get("ResetPassword.aspx")
        Assert.Equal("Invalid or expired password reset link.", b.Text("lblMessage"))
        Assert.DoesNotContain("txtNewPassword", b.Html)
    End Sub
End Class
