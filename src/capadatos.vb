' Runs MySQL statements for the data classes and returns DataTables. Every query goes through
' f_dtt_consultar, which picks the company database and binds positional values. gui_funcionalidad
' reads a module colour by route, and seg_sesion lists session rows or stamps a session's
' activity.
Imports MySqlConnector

Namespace Global.capadatos.samm_datos
    Friend Module bd
        'Nothing: la empresa de web.config
        Function f_dtt_consultar(ByVal p_str_sql As String, ByVal p_str_empresa As String, ByVal ParamArray p_obj_valores() As Object) As DataTable
            Dim t_dtt As New DataTable
            Using t_cnn As New MySqlConnection(ConfigurationManager.ConnectionStrings("samm").ConnectionString & ";Database=" & If(p_str_empresa, samm_web.web.f_str_empresaActual()))
                Dim t_cmd As New MySqlCommand(p_str_sql, t_cnn)
                ' Values bind by position, so ("a", 5) becomes @p0 = "a" and @p1 = 5, and the SQL
                ' must use exactly these names.
                t_cmd.Parameters.AddRange(p_obj_valores.Select(Function(v, i) New MySqlParameter("@p" & i, v)).ToArray())
                t_cnn.Open()
                t_dtt.Load(t_cmd.ExecuteReader())
            End Using
            Return t_dtt
        End Function
    End Module

    Public Class gui_funcionalidad
        Public Shared Function f_str_colorModulo(ByVal p_str_ruta As String) As String
            Dim t_dtt As DataTable = f_dtt_consultar("SELECT color FROM gui_funcionalidad WHERE ruta = @p0", Nothing, p_str_ruta)
            ' An unknown route yields an empty string; otherwise the first row's colour is
            ' returned.
            Return If(t_dtt.Rows.Count = 0, "", t_dtt.Rows(0)("color"))
        End Function
    End Class

    Public Class seg_sesion
        Private s_int_id, s_int_usuario As Integer

        Public Sub New(ByVal p_int_id As Integer, ByVal p_int_usuario As Integer)
            s_int_id = p_int_id
            s_int_usuario = p_int_usuario
        End Sub

        Public Shared Function f_dttseg_sesiones(ByVal p_str_filtro As String, ByVal p_str_orden As String, ByVal p_str_columnas As String, ByVal p_str_empresa As String) As DataTable
            ' Columns, filter and order go in as text, and an empty filter or order drops its
            ' clause, so ("", "id", "*") gives SELECT * FROM seg_sesion ORDER BY id.
            Return f_dtt_consultar("SELECT " & p_str_columnas & " FROM seg_sesion" & If(p_str_filtro = "", "", " WHERE " & p_str_filtro) &
                                   If(p_str_orden = "", "", " ORDER BY " & p_str_orden), p_str_empresa)
        End Function

        Public Function f_strActualizar(ByVal p_obj_transaccion As Object) As String
            ' Touches only the row whose id and user both match this instance.
            f_dtt_consultar("UPDATE seg_sesion SET actividad = NOW() WHERE id = @p0 AND usuario = @p1", Nothing, s_int_id, s_int_usuario)
            Return ""
        End Function
    End Class
End Namespace
