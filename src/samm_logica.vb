' Application-wide helpers: the assembly version text, a shared site address property, and a
' lookup of a general setting by name and section in a company's gen_config table.
Namespace Global.samm_logica
    Public Module Aplicacion
        Public Function f_str_version() As String
            Return GetType(Aplicacion).Assembly.GetName().Version.ToString()
        End Function
    End Module

    Public Module cn_web
        Public Property f_str_sitioWeb As String
    End Module

    Public Module cn_servidor
        Public Function f_str_parametroGeneral(ByVal p_str_nombre As String, ByVal p_str_seccion As String, ByVal p_str_empresa As String) As String
            Dim t_dtt As DataTable = capadatos.samm_datos.bd.f_dtt_consultar("SELECT valor FROM gen_config WHERE nombre = @p0 AND seccion = @p1", p_str_empresa, p_str_nombre, p_str_seccion)
            ' A missing setting returns an empty string rather than an error, and only the first
            ' matching row is read.
            Return If(t_dtt.Rows.Count = 0, "", t_dtt.Rows(0)("valor"))
        End Function
    End Module

    Public Enum enu_config
        timeoutinactividad
    End Enum
End Namespace
