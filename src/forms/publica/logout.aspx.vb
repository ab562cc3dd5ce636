''' <summary>
''' Ends the visit by abandoning the session state and removing the forms-authentication cookie.
''' </summary>
Public Class logout
    Inherits System.Web.UI.Page

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Session.Abandon()
        Security.FormsAuthentication.SignOut()
    End Sub
End Class
