'Stand-in for the larger program's sign-in: opens a seg_sesion row for user N and issues the Forms ticket
Public Class ingreso
    Inherits System.Web.UI.Page

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim t_str_usuario As String = CInt(Request.QueryString("usuario"))
        Session("samm_sesion") = Session.SessionID
        Dim t_dtt As DataTable = capadatos.samm_datos.bd.f_dtt_consultar("INSERT INTO seg_sesion (sesion, usuario) VALUES (@p0, @p1); SELECT LAST_INSERT_ID()", Nothing, Session.SessionID, t_str_usuario)
        Dim t_tck As New Security.FormsAuthenticationTicket(1, t_str_usuario, Now, Now.AddHours(8), False, CStr(t_dtt.Rows(0)(0)))
        Response.Cookies.Add(New HttpCookie(Security.FormsAuthentication.FormsCookieName, Security.FormsAuthentication.Encrypt(t_tck)))
    End Sub
End Class
