Imports MySqlConnector

'Pruebas de los trabajos de shared/JOBS.md contra el sitio levantado por ./samm.sh test
Public Class pruebas
    Const s_str_sitio As String = "http://127.0.0.1:8080"

    Shared Function f_obj_consultar(ByVal p_str_sql As String, ByVal ParamArray p_obj_valores() As Object) As Object
        Using t_cnn As New MySqlConnection("Server=127.0.0.1;Port=3307;User Id=samm;Password=samm;Database=samm")
            Dim t_cmd As New MySqlCommand(p_str_sql, t_cnn)
            For t_int_i As Integer = 0 To p_obj_valores.Length - 1
                t_cmd.Parameters.AddWithValue("@p" & t_int_i, p_obj_valores(t_int_i))
            Next
            t_cnn.Open()
            Return t_cmd.ExecuteScalar()
        End Using
    End Function

    Shared Function f_str_pedir(ByVal p_http As HttpClient, ByVal p_str_ruta As String) As String
        Return p_http.GetStringAsync(s_str_sitio & p_str_ruta).Result
    End Function

    Shared Function f_rsp_firmar(ByVal p_by_adjuntos() As Byte, ByVal p_int_objeto As Integer, ByVal p_str_usuario As String) As HttpResponseMessage
        Dim t_str_xml As String = "<soap:Envelope xmlns:soap='http://schemas.xmlsoap.org/soap/envelope/'><soap:Body><f_str_firmarObjeto xmlns='http://firmas.example/'>" &
            "<p_by_adjuntos>" & Convert.ToBase64String(p_by_adjuntos) & "</p_by_adjuntos><p_str_tabla>prueba</p_str_tabla><p_int_idObjeto>" & p_int_objeto &
            "</p_int_idObjeto><p_int_usuario>" & p_str_usuario & "</p_int_usuario></f_str_firmarObjeto></soap:Body></soap:Envelope>"
        Dim t_cnt As New StringContent(t_str_xml, Text.Encoding.UTF8, "text/xml")
        t_cnt.Headers.Add("SOAPAction", """http://firmas.example/f_str_firmarObjeto""")
        Return New HttpClient().PostAsync(s_str_sitio & "/firma.asmx", t_cnt).Result
    End Function

    <Fact>
    Sub firma_dosAdjuntos_dosFirmasGuardadas()
        Dim t_int_objeto As Integer = Environment.TickCount And &HFFFFFF
        Dim t_str_firmas = {New Byte() {1, 2, 3}, New Byte() {1, 2, 4}}.Select(
            Function(a) Text.RegularExpressions.Regex.Match(f_rsp_firmar(a, t_int_objeto, "7").Content.ReadAsStringAsync().Result,
                                                            "<f_str_firmarObjetoResult>(.+)</f_str_firmarObjetoResult>").Groups(1).Value).ToArray()
        Assert.NotEqual("", t_str_firmas(0))
        Assert.NotEqual(t_str_firmas(0), t_str_firmas(1))
        Assert.Equal(2L, f_obj_consultar("SELECT COUNT(*) FROM firma WHERE tabla = 'prueba' AND objeto = @p0 AND usuario = 7 AND fecha IS NOT NULL AND firma IN (@p1, @p2)",
                                         t_int_objeto, t_str_firmas(0), t_str_firmas(1)))
    End Sub

    <Fact>
    Sub firma_usuarioNoNumerico_fallaSinGuardar()
        Dim t_rsp As HttpResponseMessage = f_rsp_firmar({1}, -5, "x")
        Assert.Equal(Net.HttpStatusCode.InternalServerError, t_rsp.StatusCode)
        Assert.Contains("faultstring", t_rsp.Content.ReadAsStringAsync().Result)
        Assert.Equal(0L, f_obj_consultar("SELECT COUNT(*) FROM firma WHERE objeto = -5"))
    End Sub

    <Fact>
    Sub pagina_inicio_colorScriptsEstilosDecimales()
        Dim t_str_html As String = f_str_pedir(New HttpClient(), "/forms/ejemplo/ejemplo.aspx")
        Assert.Equal(5, Text.RegularExpressions.Regex.Matches(t_str_html, "background-color:#3366cc").Count)
        For Each t_str_archivo In {"js/interfaz/general.js", "js/interfaz/movertabla.js", "js/interfaz/formularios.js", "css/samm.css", "css/css.css"}
            Assert.Matches("../../" & t_str_archivo & "\?\d+\.\d+\.\d+\.\d+", t_str_html)
        Next
        Assert.Contains("1.500 ", t_str_html)
        Assert.Matches("1\.5000\D", t_str_html)
    End Sub

    <Fact>
    Sub pagina_sinColorModulo_y_decimalesNoNumericos()
        Assert.Equal(5, Text.RegularExpressions.Regex.Matches(f_str_pedir(New HttpClient(), "/stubs/ingreso.aspx?usuario=1"), "background-color:#aaaaaa").Count)
        f_obj_consultar("UPDATE gen_config SET valor = 'x' WHERE nombre = 'decimalesFloat'")
        Try
            Assert.Contains("1.50 ", f_str_pedir(New HttpClient(), "/forms/ejemplo/ejemplo.aspx"))
        Finally
            f_obj_consultar("UPDATE gen_config SET valor = '3' WHERE nombre = 'decimalesFloat'")
        End Try
    End Sub

    <Fact>
    Sub titulo_deRecursos_o_dePagina()
        Assert.Matches("<title>\s*Ejemplo-SAMM\s*</title>", f_str_pedir(New HttpClient(), "/forms/ejemplo/ejemplo.aspx"))
        Assert.Matches("<title>\s*Ingreso-SAMM\s*</title>", f_str_pedir(New HttpClient(), "/stubs/ingreso.aspx?usuario=1"))
    End Sub

    <Fact>
    Sub scripts_bloqueAlInicio_y_alFinal()
        Dim t_str_html As String = f_str_pedir(New HttpClient(), "/forms/ejemplo/ejemplo.aspx")
        Dim t_mt = Text.RegularExpressions.Regex.Match(t_str_html, "a_str_contenedor='\w*cph_general_'")
        Assert.True(t_mt.Success)
        Assert.InRange(t_str_html.IndexOf("var a_bln_fin=true;"), t_mt.Index, Integer.MaxValue)
    End Sub

    Shared Function f_http_ingresar(ByVal p_cck As Net.CookieContainer, ByVal p_int_usuario As Integer) As HttpClient
        Dim t_http As New HttpClient(New HttpClientHandler With {.CookieContainer = p_cck})
        f_str_pedir(t_http, "/stubs/ingreso.aspx?usuario=" & p_int_usuario)
        Return t_http
    End Function

    <Fact>
    Sub sesion_actividad_y_vencimiento()
        Dim t_http As HttpClient = f_http_ingresar(New Net.CookieContainer, 41)
        Dim t_int_id = f_obj_consultar("SELECT MAX(id) FROM seg_sesion WHERE usuario = 41")
        Assert.IsType(Of DBNull)(f_obj_consultar("SELECT actividad FROM seg_sesion WHERE id = @p0", t_int_id))
        f_str_pedir(t_http, "/forms/ejemplo/ejemplo.aspx")
        Assert.IsType(Of DateTime)(f_obj_consultar("SELECT actividad FROM seg_sesion WHERE id = @p0", t_int_id))

        f_obj_consultar("UPDATE gen_config SET valor = '-1' WHERE nombre = 'timeoutinactividad'")
        Try
            f_str_pedir(t_http, "/forms/ejemplo/ejemplo.aspx")
            Dim t_rsp = t_http.GetAsync(s_str_sitio & "/forms/ejemplo/ejemplo.aspx").Result
            Assert.Equal("/forms/publica/logout.aspx", t_rsp.RequestMessage.RequestUri.AbsolutePath)
        Finally
            f_obj_consultar("UPDATE gen_config SET valor = '20' WHERE nombre = 'timeoutinactividad'")
        End Try
    End Sub

    <Fact>
    Sub sesion_porTicket_y_sinIngresar()
        Dim t_cck As New Net.CookieContainer
        f_http_ingresar(t_cck, 42)
        Dim t_cck_ticket As New Net.CookieContainer
        For Each t_ck As Net.Cookie In t_cck.GetCookies(New Uri(s_str_sitio))
            If t_ck.Name <> "ASP.NET_SessionId" Then t_cck_ticket.Add(t_ck)
        Next
        f_obj_consultar("UPDATE seg_sesion SET actividad = NULL")

        f_str_pedir(New HttpClient(), "/forms/ejemplo/ejemplo.aspx")
        Assert.Equal(0L, f_obj_consultar("SELECT COUNT(*) FROM seg_sesion WHERE actividad IS NOT NULL"))

        f_str_pedir(New HttpClient(New HttpClientHandler With {.CookieContainer = t_cck_ticket}), "/forms/ejemplo/ejemplo.aspx")
        Assert.Equal(1L, f_obj_consultar("SELECT COUNT(*) FROM seg_sesion WHERE actividad IS NOT NULL AND usuario = 42"))
    End Sub
End Class
