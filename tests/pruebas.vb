''' <summary>
''' Drives the running site over HTTP and checks results through the mariadb command-line client,
''' whose trimmed output f_str_consultar returns. f_str_pedir fetches a page and keeps cookies in
''' the given container so a sign-in carries over, and f_str_firmar posts a SOAP signing call with a
''' one-byte attachment. The tests check that different attachments give different stored signatures
''' and that another user's id draws a fault. They also check that colours, asset versions, title
''' and number formats follow the data. Activity must be stamped only for ticket-bearing requests,
''' and a negative timeout must end the session. The tests write gen_config and seg_sesion rows and
''' reset them with fixed values.
''' </summary>
Public Class pruebas
    Const s_str_sitio As String = "http://127.0.0.1:8080"
    Const s_str_ejemplo As String = "/forms/ejemplo/ejemplo.aspx"

    Shared Function f_str_consultar(ByVal p_str_sql As String) As String
        Return Process.Start(New ProcessStartInfo("mariadb", "-h127.0.0.1 -P3307 -usamm -psamm -N samm -e """ & p_str_sql & """") With
                             {.UseShellExecute = False, .RedirectStandardOutput = True}).StandardOutput.ReadToEnd().Trim()
    End Function

    Shared Function f_str_pedir(ByVal p_str_ruta As String, Optional ByVal p_cck As Net.CookieContainer = Nothing) As String
        Return New HttpClient(New HttpClientHandler With {.CookieContainer = If(p_cck, New Net.CookieContainer)}).GetStringAsync(s_str_sitio & p_str_ruta).Result
    End Function

    Shared Function f_str_firmar(ByVal p_by_adjunto As Byte, ByVal p_str_usuario As String, ByVal p_cck As Net.CookieContainer) As String
        Dim t_cnt As New StringContent("<Envelope xmlns='http://schemas.xmlsoap.org/soap/envelope/'><Body><f_str_firmarObjeto xmlns='http://firmas.example/'><p_by_adjuntos>" &
            Convert.ToBase64String({p_by_adjunto}) & "</p_by_adjuntos><p_str_tabla>prueba</p_str_tabla><p_int_idObjeto>9</p_int_idObjeto><p_int_usuario>" &
            p_str_usuario & "</p_int_usuario></f_str_firmarObjeto></Body></Envelope>", Text.Encoding.UTF8, "text/xml")
        t_cnt.Headers.Add("SOAPAction", "http://firmas.example/f_str_firmarObjeto")
        Return New HttpClient(New HttpClientHandler With {.CookieContainer = p_cck}).PostAsync(s_str_sitio & "/firma.asmx", t_cnt).Result.Content.ReadAsStringAsync().Result
    End Function

    <Fact>
    Sub firma_otrosAdjuntos_otraFirma_guardadas_otroUsuario_falla()
        Dim t_cck As New Net.CookieContainer
        f_str_pedir("/stubs/ingreso.aspx?usuario=7", t_cck)
        Dim t_str_firmas = {1, 2}.Select(Function(b) Regex.Match(f_str_firmar(b, "7", t_cck), "Result>(.+?)<").Groups(1).Value).ToArray()
        Assert.NotEqual(t_str_firmas(0), t_str_firmas(1))
        Dim t_str_guardadas = f_str_consultar("SELECT firma FROM firma WHERE tabla = 'prueba' AND objeto = 9 AND usuario = 7 AND fecha > NOW() - INTERVAL 1 MINUTE")
        Assert.All(t_str_firmas, Sub(f) Assert.Contains(f, t_str_guardadas))
        Assert.Contains("faultstring", f_str_firmar(1, "8", t_cck))
    End Sub

    <Fact>
    Sub pagina_inicio_titulo_scripts()
        Dim t_str_html = f_str_pedir(s_str_ejemplo)
        Assert.Equal(5, Regex.Matches(t_str_html, "background-color:#3366cc").Count)
        Assert.Equal(5, Regex.Matches(t_str_html, "../../(js/interfaz/(general|movertabla|formularios).js|css/(samm|css).css)\?1\.0\.0\.0").Count)
        Assert.Matches("<title>\s*Ejemplo-SAMM\s*<[\s\S]*a_str_contenedor='\w*cph_general_'[\s\S]*>1\.500 \D*1\.5000<[\s\S]*var a_bln_fin=true;", t_str_html)
        t_str_html = f_str_pedir("/stubs/ingreso.aspx?usuario=1")
        Assert.Equal(5, Regex.Matches(t_str_html, "background-color:#aaaaaa").Count)
        Assert.Matches("<title>\s*Ingreso-SAMM\s*<", t_str_html)
        f_str_consultar("UPDATE gen_config SET valor = 'x' WHERE nombre = 'decimalesFloat'")
        t_str_html = f_str_pedir(s_str_ejemplo)
        f_str_consultar("UPDATE gen_config SET valor = '3' WHERE nombre = 'decimalesFloat'")
        Assert.Contains(">1.50 ", t_str_html)
    End Sub

    <Fact>
    Sub sesion_actividad_vencimiento_porTicket_sinIngresar()
        Dim t_cck, t_cck_ticket As New Net.CookieContainer
        f_str_pedir("/stubs/ingreso.aspx?usuario=42", t_cck_ticket)
        t_cck_ticket.SetCookies(New Uri(s_str_sitio), "ASP.NET_SessionId=otra")
        f_str_pedir("/stubs/ingreso.aspx?usuario=41", t_cck)
        f_str_pedir(s_str_ejemplo)
        Assert.Equal("0", f_str_consultar("SELECT COUNT(actividad) FROM seg_sesion WHERE usuario > 40"))
        f_str_pedir(s_str_ejemplo, t_cck)
        f_str_pedir(s_str_ejemplo, t_cck_ticket)
        Assert.Equal("2", f_str_consultar("SELECT COUNT(actividad) FROM seg_sesion WHERE usuario > 40"))
        f_str_consultar("UPDATE gen_config SET valor = '-1' WHERE nombre = 'timeoutinactividad'")
        f_str_pedir(s_str_ejemplo, t_cck)
        Dim t_str_html = f_str_pedir(s_str_ejemplo, t_cck)
        f_str_consultar("UPDATE gen_config SET valor = '20' WHERE nombre = 'timeoutinactividad'; DELETE FROM seg_sesion WHERE usuario > 40")
        Assert.Contains("Sesion finalizada", t_str_html)
    End Sub
End Class
