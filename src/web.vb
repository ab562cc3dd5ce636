' Reads request-scoped facts from the current HTTP context: site root, configured company, session
' expiry, authentication state and the numeric user id.
Namespace web
    Public Module web_funciones
        Public Function f_str_sitioWeb() As String
            Return HttpContext.Current.Request.Url.GetLeftPart(UriPartial.Authority) & HttpContext.Current.Request.ApplicationPath
        End Function

        Public Function f_str_empresaActual(Optional ByVal p_str_tabla As String = "") As String
            Return ConfigurationManager.AppSettings("empresa")
        End Function

        Public Function f_bln_sesionVencida(ByVal p_obj_sesion As Object) As Boolean
            ' True only when a session object is passed and the stored closing time has passed;
            ' with no closing time stored, Date.MaxValue keeps it False.
            Return p_obj_sesion IsNot Nothing AndAlso Now > If(HttpContext.Current.Session("samm_horaCierreSesion"), Date.MaxValue)
        End Function

        Public Function f_bol_usuarioEstaAutenticado() As Boolean
            Return HttpContext.Current.Request.IsAuthenticated
        End Function

        Public Function f_int_usuarioActual() As Integer
            ' The authenticated name must be a number, or CInt throws.
            Return CInt(HttpContext.Current.User.Identity.Name)
        End Function
    End Module
End Namespace
