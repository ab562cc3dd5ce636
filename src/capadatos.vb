Imports MySqlConnector

Namespace Global.capadatos.samm_datos
    Friend Module bd
        'la empresa es la base de datos; Nothing toma la empresa de web.config
        Function f_dtt_consultar(ByVal p_str_sql As String, ByVal p_str_empresa As String, ByVal ParamArray p_obj_valores() As Object) As DataTable
            Dim t_csb As New MySqlConnectionStringBuilder(ConfigurationManager.ConnectionStrings("samm").ConnectionString)
            t_csb.Database = If(p_str_empresa, ConfigurationManager.AppSettings("empresa"))
            Dim t_dtt As New DataTable
            Using t_cnn As New MySqlConnection(t_csb.ConnectionString)
                Dim t_cmd As New MySqlCommand(p_str_sql, t_cnn)
                For t_int_i As Integer = 0 To p_obj_valores.Length - 1
                    t_cmd.Parameters.AddWithValue("@p" & t_int_i, p_obj_valores(t_int_i))
                Next
                t_cnn.Open()
                t_dtt.Load(t_cmd.ExecuteReader())
            End Using
            Return t_dtt
        End Function
    End Module

    Public Class gui_funcionalidad
        Public Shared Function f_str_colorModulo(ByVal p_str_ruta As String) As String
            Dim t_dtt As DataTable = f_dtt_consultar("SELECT color FROM gui_funcionalidad WHERE ruta = @p0", Nothing, p_str_ruta)
            If t_dtt.Rows.Count = 0 Then Return ""
            Return CStr(t_dtt.Rows(0)("color"))
        End Function
    End Class

    Public Class seg_sesion
        Private s_int_id, s_int_usuario As Integer

        Public Sub New(ByVal p_int_id As Integer, ByVal p_int_usuario As Integer)
            s_int_id = p_int_id
            s_int_usuario = p_int_usuario
        End Sub

        Public Shared Function f_dttseg_sesiones(ByVal p_str_filtro As String, ByVal p_str_orden As String, ByVal p_str_columnas As String, ByVal p_str_empresa As String) As DataTable
            Dim t_str_sql As String = "SELECT " & p_str_columnas & " FROM seg_sesion"
            If p_str_filtro <> "" Then t_str_sql &= " WHERE " & p_str_filtro
            If p_str_orden <> "" Then t_str_sql &= " ORDER BY " & p_str_orden
            Return f_dtt_consultar(t_str_sql, p_str_empresa)
        End Function

        'registra la actividad de la sesion
        Public Function f_strActualizar(ByVal p_obj_transaccion As Object) As String
            f_dtt_consultar("UPDATE seg_sesion SET actividad = NOW() WHERE id = @p0 AND usuario = @p1", Nothing, s_int_id, s_int_usuario)
            Return ""
        End Function
    End Class
End Namespace
