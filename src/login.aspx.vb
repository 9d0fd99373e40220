''' <summary>
''' Forms sign-in against the users kept in web.config, then back to the page in ReturnUrl.
''' </summary>
Public Class login
    Inherits System.Web.UI.Page

    Protected WithEvents UserName_TextBox As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Password_TextBox As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Login_Button As Global.System.Web.UI.WebControls.Button
    Protected WithEvents Message_Label As Global.System.Web.UI.WebControls.Label

    Protected Sub Login_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Login_Button.Click
        If Not FormsAuthentication.Authenticate(UserName_TextBox.Text, Password_TextBox.Text) Then
            Message_Label.Text = "Unknown user name or password."
            Exit Sub
        End If
        FormsAuthentication.SetAuthCookie(UserName_TextBox.Text, False)
        ' The pages send their own absolute URL, not encoded, as ReturnUrl: all that follows
        ' "ReturnUrl=" in the query as sent is that URL, its own parameters included.
        Dim at As Integer = Request.RawUrl.IndexOf("ReturnUrl=", StringComparison.OrdinalIgnoreCase)
        Dim returnUrl As String = If(at < 0, "", Request.RawUrl.Substring(at + "ReturnUrl=".Length))
        If String.IsNullOrEmpty(returnUrl) Then returnUrl = FormsAuthentication.DefaultUrl
        Response.Redirect(returnUrl)
    End Sub

End Class
