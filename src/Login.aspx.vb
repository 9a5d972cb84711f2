Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Web.Security
Imports System.Web.Helpers
Imports System.Net.Mail
Imports System.Net
Imports System.Web
Imports System.Web.UI

''' <summary>
''' Code-behind for the sign-in, sign-up and password-reset handlers. Each handler opens its own
''' SqlConnection from ConString. A successful sign-in is passed to other pages through the Session
''' keys IsLoggedIn, UserID, Username and FullName and through the forms-authentication cookie.
''' </summary>
Public Class Login
    Inherits System.Web.UI.Page

    ' Declare the connection string variable at the class level
    Private ReadOnly ConString As String = ConfigurationManager.ConnectionStrings("DefaultConnection").ConnectionString

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The check runs only on the first GET, so a postback from a user who is already signed in
        ' is still handled rather than redirected. Session("IsLoggedIn") is set in btnLogin_Click.
        If Not IsPostBack Then
            ' If a user is already logged in, redirect them to the main dashboard
            If Session("IsLoggedIn") IsNot Nothing AndAlso CBool(Session("IsLoggedIn")) Then
                ' Response.Redirect(String) ends the response by default, so nothing after it runs
                ' for this request.
                Response.Redirect("Main.aspx")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Looks up one row by username and checks the entered password against its stored hash. On a
    ''' match it fills Session before handing control to FormsAuthentication.
    ''' </summary>
    Protected Sub btnLogin_Click(sender As Object, e As EventArgs)
        Dim username As String = txtUsername.Text.Trim()
        ' Both this handler and btnRegister_Click trim the password, so a value registered with
        ' surrounding spaces still verifies when it is typed the same way.
        Dim password As String = txtPassword.Text.Trim()
        Dim storedHash As String = ""

        ' An entry of only spaces counts as empty because of the Trim calls above, so no database
        ' work happens.
        If String.IsNullOrEmpty(username) Or String.IsNullOrEmpty(password) Then
            lblLoginError.Text = "Username and Password are required."
            Return
        End If

        Try
            Using con As New SqlConnection(ConString)
                Dim query As String = "SELECT UserID, FullName, PasswordHash FROM Users WHERE Username = @Username"
                Using cmd As New SqlCommand(query, con)
                    ' The username is passed as a parameter, so it never becomes part of the SQL
                    ' text.
                    cmd.Parameters.AddWithValue("@Username", username)
                    con.Open()

                    ' Use a DataReader to fetch the stored hash
                    Using reader As SqlDataReader = cmd.ExecuteReader()
                        ' Only the first row is read. The no-user message is the same text as the
                        ' wrong-password message, so the page does not reveal which part failed.
                        If reader.Read() Then
                            ' A NULL column becomes an empty string through DBNull's ToString. The
                            ' IsNullOrEmpty guard then treats it as a failed sign-in without
                            ' calling VerifyHashedPassword.
                            storedHash = reader("PasswordHash").ToString()

                            ' Hash the entered password and compare it with the stored hash
                            If Not String.IsNullOrEmpty(storedHash) AndAlso Crypto.VerifyHashedPassword(storedHash, password) Then
                                ' Password matches!
                                Session("IsLoggedIn") = True
                                ' The reader is still on the matched row, so UserID and FullName
                                ' come from the same user whose hash was verified.
                                Session("UserID") = Convert.ToInt32(reader("UserID"))
                                Session("Username") = username
                                ' Session values are written before the FormsAuthentication call
                                ' below. That call issues a non-persistent cookie because of its
                                ' False argument.
                                Session("FullName") = reader("FullName").ToString()

                                ' Redirect to the main page
                                FormsAuthentication.RedirectFromLoginPage(username, False)
                            Else
                                ' Hash does not match
                                lblLoginError.Text = "Invalid username or password."
                            End If
                        Else
                            ' No user found
                            lblLoginError.Text = "Invalid username or password."
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' Any exception from connecting, reading or verifying ends here with a generic
            ' message. The exception detail is neither shown nor kept.
            lblLoginError.Text = "An error occurred. Please try again."
        End Try
    End Sub

    ''' <summary>
    ''' Registration requires all four fields and rejects a username or email that already exists.
    ''' It then stores a Crypto.HashPassword result, and the check and the insert share one open
    ''' connection.
    ''' </summary>
    Protected Sub btnRegister_Click(sender As Object, e As EventArgs)
        Dim fullName As String = txtNewFullName.Text.Trim()
        Dim username As String = txtNewUsername.Text.Trim()
        Dim email As String = txtNewEmail.Text.Trim()
        Dim password As String = txtNewPassword.Text.Trim()

        ' The error and success labels are always set as a pair, so only one message shows at a
        ' time.
        If String.IsNullOrEmpty(fullName) Or String.IsNullOrEmpty(username) Or String.IsNullOrEmpty(email) Or String.IsNullOrEmpty(password) Then
            lblRegisterError.Text = "All fields are required."
            lblRegisterSuccess.Text = ""
            Return
        End If

        Try
            Using con As New SqlConnection(ConString)
                con.Open()

                ' 1. Check if username or email already exists
                Dim checkQuery = "SELECT COUNT(*) FROM Users WHERE Username = @Username OR Email = @Email"
                Using checkCmd As New SqlCommand(checkQuery, con)
                    checkCmd.Parameters.AddWithValue("@Username", username)
                    checkCmd.Parameters.AddWithValue("@Email", email)
                    ' COUNT(*) comes back as a boxed integer. A match on either column blocks
                    ' registration, for example a new username with an existing email. The Return
                    ' inside the Using blocks still disposes the command and the connection.
                    If CInt(checkCmd.ExecuteScalar()) > 0 Then
                        lblRegisterError.Text = "Username or Email already exists."
                        lblRegisterSuccess.Text = ""
                        Return
                    End If
                End Using

                ' 2. Hash the password
                Dim hashedPassword = Crypto.HashPassword(password)

                ' 3. Insert the new user
                Dim insertQuery = "INSERT INTO Users (FullName, Username, Email, PasswordHash) VALUES (@FullName, @Username, @Email, @PasswordHash)"
                ' The string from Crypto.HashPassword carries its own salt, so this one column is
                ' all that VerifyHashedPassword in btnLogin_Click needs.
                Using insertCmd As New SqlCommand(insertQuery, con)
                    insertCmd.Parameters.AddWithValue("@FullName", fullName)
                    insertCmd.Parameters.AddWithValue("@Username", username)
                    insertCmd.Parameters.AddWithValue("@Email", email)
                    insertCmd.Parameters.AddWithValue("@PasswordHash", hashedPassword)
                    ' Any error from the insert falls through to the Catch below.
                    insertCmd.ExecuteNonQuery()
                End Using

                lblRegisterSuccess.Text = "Registration successful! You can now log in."
                lblRegisterError.Text = ""
                ' The inputs are cleared only after the insert succeeds, so a failed attempt keeps
                ' what the user typed.
                txtNewFullName.Text = ""
                txtNewUsername.Text = ""
                txtNewEmail.Text = ""
                txtNewPassword.Text = ""
            End Using
        Catch ex As Exception
            lblRegisterError.Text = "An error occurred during registration."
            lblRegisterSuccess.Text = ""
        End Try
    End Sub

    ''' <summary>
    ''' Stores a new token with a one-hour expiry on the row that matches the email, and mails a
    ''' link only when a row changed. The same message is shown either way.
    ''' </summary>
    Protected Sub btnReset_Click(sender As Object, e As EventArgs)
        Dim email As String = txtForgotEmail.Text.Trim()
        If String.IsNullOrEmpty(email) Then
            lblResetInfo.Text = "Please enter your email address."
            Return
        End If

        Try
            ' Generate a secure token and expiry date
            Dim resetToken = Guid.NewGuid().ToString()
            ' The expiry is local server time plus one hour, so a request at 14:00 expires at
            ' 15:00. The mail text states the same one hour.
            Dim tokenExpiry = DateTime.Now.AddHours(1)

            Using con As New SqlConnection(ConString)
                ' Update the user with the reset token
                Dim updateQuery = "UPDATE Users SET PasswordResetToken = @Token, ResetTokenExpiry = @Expiry WHERE Email = @Email"
                Using cmd As New SqlCommand(updateQuery, con)
                    cmd.Parameters.AddWithValue("@Token", resetToken)
                    cmd.Parameters.AddWithValue("@Expiry", tokenExpiry)
                    cmd.Parameters.AddWithValue("@Email", email)
                    ' ExecuteNonQuery below returns the number of updated rows. Zero means no
                    ' account has this email; if several rows share the email, they all receive
                    ' the same token.
                    con.Open()
                    ' Only send email if a user with that email exists
                    If cmd.ExecuteNonQuery() > 0 Then
                        ' Send the reset email
                        SendResetEmail(email, resetToken)
                    End If
                End Using
            End Using

            ' Always show this message to prevent email enumeration attacks
            lblResetInfo.Text = "If your email is registered, you will receive a reset link shortly."

        Catch ex As Exception
            ' If SendResetEmail throws, the token is already saved, but the user sees this error
            ' instead of the info message.
            lblResetInfo.Text = "An error occurred. Please try again later."
        End Try
    End Sub

    ''' <summary>
    ''' Builds and sends the HTML reset mail, reading the SMTP settings from appSettings on every
    ''' call.
    ''' </summary>
    Private Sub SendResetEmail(toEmail As String, token As String)
        ' Load settings from Web.config
        Dim smtpHost = ConfigurationManager.AppSettings("SmtpHost")
        ' Integer.Parse and Boolean.Parse throw on a missing or malformed setting, and that
        ' exception reaches the Catch in btnReset_Click.
        Dim smtpPort = Integer.Parse(ConfigurationManager.AppSettings("SmtpPort"))
        Dim mailUser = ConfigurationManager.AppSettings("MailUser")
        Dim mailPass = ConfigurationManager.AppSettings("MailPass")
        Dim fromName = ConfigurationManager.AppSettings("MailFromName")
        Dim enableSsl = Boolean.Parse(ConfigurationManager.AppSettings("EnableSsl"))

        ' Construct the reset link on the site's address from Web.config, not on the request's Host header
        Dim appUrl = String.Format("{0}{1}", ConfigurationManager.AppSettings("SiteUrl"), Page.ResolveUrl("~/ResetPassword.aspx"))
        ' SiteUrl is joined directly to the app-relative path from ResolveUrl, which begins with a
        ' slash. A SiteUrl ending in a slash therefore yields a doubled slash, and the GUID token
        ' needs no URL encoding.
        Dim resetLink As String = String.Format("{0}?token={1}", appUrl, token)

        ' Build the email message
        Dim subject As String = "Password Reset Request for AgroNest"
        ' resetLink appears twice, once as the href and once as the visible link text.
        Dim body As String = $"<p>Hello,</p>" &
                         $"<p>We received a request to reset your password. Please click the link below to set a new password:</p>" &
                         $"<p><a href='{resetLink}'>{resetLink}</a></p>" &
                         $"<p>This link will expire in 1 hour.</p>" &
                         $"<p>If you did not request a password reset, please ignore this email.</p>" &
                         $"<p>Thanks,<br/>The AgroNest Team</p>"

        ' Send the email
        Using client As New SmtpClient(smtpHost, smtpPort)
            ' The MailUser account both authenticates to the SMTP server and serves as the From
            ' address of the message below.
            client.Credentials = New NetworkCredential(mailUser, mailPass)
            client.EnableSsl = enableSsl

            ' IsBodyHtml must be set, or the paragraph tags would appear as literal text in the
            ' mail.
            Using msg As New MailMessage(mailUser, toEmail, subject, body)
                msg.IsBodyHtml = True
                ' Send is synchronous, so the postback waits for the whole SMTP exchange to
                ' finish.
                client.Send(msg)
            End Using
        End Using
    End Sub

End Class
