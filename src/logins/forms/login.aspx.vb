''' <summary>
''' Handles the username and password form: the typed password is hashed with SHA-256 and
''' Base64-encoded, then matched against the Password attribute of a User with the same UserName. A
''' match stores the user's ID and a first-factor flag in the session and redirects to the token
''' page; otherwise only the status text changes.
''' </summary>
Public Class logins_forms_login
    Inherits System.Web.UI.Page

    Protected WithEvents UserName As System.Web.UI.WebControls.TextBox
    Protected WithEvents Password As System.Web.UI.WebControls.TextBox
    Protected WithEvents LoginButton As System.Web.UI.WebControls.Button
    Protected WithEvents StatusLabel As System.Web.UI.WebControls.Label

    Protected Sub LoginButton_Click(sender As Object, e As System.EventArgs) Handles LoginButton.Click

        Dim hash As String = Convert.ToBase64String(System.Security.Cryptography.SHA256.Create().ComputeHash(Text.Encoding.UTF8.GetBytes(Password.Text)))
        Dim user As XElement = Passwordstate.Common.QueryData().Root.<User>.FirstOrDefault(Function(u) u.@UserName = UserName.Text AndAlso u.@Password = hash)

        If user Is Nothing Then
            StatusLabel.Text = "Status: Incorrect Username or Password"
        Else
            Session("UserID") = user.@UserID
            Session("InitialFormsAuthOkay") = True
            Response.Redirect("/logins/forms/authanvil.aspx")
        End If

    End Sub

End Class
