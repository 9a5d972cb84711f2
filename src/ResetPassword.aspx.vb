' Lets a user set a new password from a link whose query string carries a reset token. On first
' load the token is looked up in Users, and a missing, unknown or expired token swaps the form for
' an error message. On submit the new password is hashed and saved by one UPDATE that also clears
' the token and expiry, matching only a still-valid token. ShowMessage gives all feedback by
' hiding the form panel and showing the message panel.
Imports System.Data.SqlClient
Imports System.Web.Helpers
Imports System.Configuration

Public Class ResetPassword
    Inherits System.Web.UI.Page

    Private ReadOnly ConString As String = ConfigurationManager.ConnectionStrings("DefaultConnection").ConnectionString

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            Dim token = Request.QueryString("token")

            ' OrElse skips the database lookup when the token is null or empty.
            If String.IsNullOrEmpty(token) OrElse Not IsTokenValid(token) Then
                ShowMessage("Invalid or expired password reset link.", True)
            End If
        End If
    End Sub

    Private Function IsTokenValid(token As String) As Boolean
        Using conn As New SqlConnection(ConString)
            Dim sql As String = "SELECT COUNT(*) FROM Users WHERE PasswordResetToken = @Token AND ResetTokenExpiry > GETDATE()"
            Using cmd As New SqlCommand(sql, conn)
                cmd.Parameters.AddWithValue("@Token", token)
                conn.Open()
                ' COUNT(*) always returns one row, so any match above zero means the token exists
                ' and has not expired.
                Return CInt(cmd.ExecuteScalar()) > 0
            End Using
        End Using
    End Function

    Private Sub ShowMessage(message As String, isError As Boolean)
        pnlReset.Visible = False
        pnlMessage.Visible = True
        lblMessage.Text = message
        lblMessage.CssClass = If(isError, "h5 text-danger", "h5 text-success")
    End Sub

    Protected Sub btnUpdatePassword_Click(sender As Object, e As EventArgs)
        Dim token = Request.QueryString("token")

        If String.IsNullOrEmpty(txtNewPassword.Text) OrElse txtNewPassword.Text <> txtConfirmPassword.Text Then
            ShowMessage("Passwords do not match or are empty.", True)
            ' ShowMessage hides the form, so it is shown again to let the user retry.
            pnlReset.Visible = True
            Return
        End If

        Try
            Using conn As New SqlConnection(ConString)
                Dim hashedPassword = Crypto.HashPassword(txtNewPassword.Text)
                ' Clearing the token in the same statement makes the link single-use, because a
                ' second submit matches no row.
                Dim sql As String = "UPDATE Users SET PasswordHash = @Password, PasswordResetToken = NULL, ResetTokenExpiry = NULL WHERE PasswordResetToken = @Token AND ResetTokenExpiry > GETDATE()"

                Using cmd As New SqlCommand(sql, conn)
                    cmd.Parameters.AddWithValue("@Password", hashedPassword)
                    cmd.Parameters.AddWithValue("@Token", token)

                    conn.Open()
                    ' Zero affected rows means no user still holds this token with a future
                    ' expiry.
                    If cmd.ExecuteNonQuery() > 0 Then
                        ShowMessage("Your password has been updated successfully!", False)
                    Else
                        ShowMessage("Could not update password. The link may have expired.", True)
                    End If
                End Using
            End Using
        Catch ex As Exception
            ' Any hashing, connection or query failure ends here with the same generic message.
            ShowMessage("An error occurred. Please try again.", True)
        End Try
    End Sub
End Class
