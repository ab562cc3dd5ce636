' Sets up every content page that uses this master. During Init it applies a thread culture built
' from company parameters and adds the version-tagged stylesheets. On the first request only, it
' also colors the module band and registers the interface scripts. During Load it checks the
' session: an expired session redirects to logout with the current URL, and otherwise the session
' record and the inactivity close time kept in Session are refreshed. Helpers build the page title
' from a resource lookup keyed on the URL path, and register script blocks keyed by their first
' five characters.
Imports System.Web
Imports System.Web.UI
Imports samm_logica.cn_servidor
Imports samm_logica.cn_funcionesControl
Imports samm_logica.Aplicacion
Imports samm_logica.cn_web
Imports samm_web.web
Public Class MasterPage
    Inherits System.Web.UI.MasterPage
    ''' <summary>
    ''' The culture is set before anything else, so later formatting on this thread uses the
    ''' configured decimals and date patterns.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        s_inicializarCultura()
        f_str_sitioWeb = web.f_str_sitioWeb()

        ' Scripts and the module color are applied only on the first request; the stylesheet links
        ' and startup flag below are added on postbacks as well.
        If Not Me.IsPostBack Then
            s_colorModulo()

            ' Appending the application version as a query string makes browsers fetch a fresh
            ' copy whenever the version changes.
            System.Web.UI.ScriptManager.RegisterClientScriptInclude(Page, GetType(Page), _
                        "general", "../../js/interfaz/general.js?" & samm_logica.Aplicacion.f_str_version())


            System.Web.UI.ScriptManager.RegisterClientScriptInclude(Page, GetType(Page), _
             "tablaPop", "../../js/interfaz/movertabla.js?" & samm_logica.Aplicacion.f_str_version())

            System.Web.UI.ScriptManager.RegisterClientScriptInclude(Page, GetType(Page), _
                "forms", "../../js/interfaz/formularios.js?" & samm_logica.Aplicacion.f_str_version())
        End If

        'agregar hojas de estilo
        Page.Header.Controls.Add(New LiteralControl("<link href='../../css/samm.css?" & samm_logica.Aplicacion.f_str_version() & "' type='text/css' rel='Stylesheet' />"))
        Page.Header.Controls.Add(New LiteralControl("<link href='../../css/css.css?" & samm_logica.Aplicacion.f_str_version() & "' type='text/css' rel='Stylesheet' />"))

        ' Declares a global flag set to 0 at page startup, registered under an empty key.
        System.Web.UI.ScriptManager.RegisterStartupScript(Page, Page.GetType(), "", " var var_poner_bandera=0;", True)
    End Sub


    ''' <summary>
    ''' Uses the page's own Title when set. Otherwise it derives a resource key from the URL:
    ''' /app/forms/ventas/cliente.aspx loses its extension and splits into five parts, giving
    ''' "forms_cliente" (third-from-last and last), then falls back to "forms_ventas_cliente". The
    ''' general title label is appended after a dash.
    ''' </summary>
    Public Function f_str_titulo() As String
        If Page.Title = "" Then
            Dim t_res_tituloPagina As System.Resources.ResourceManager = New System.Resources.ResourceManager("Resources.res_tituloPagina", System.Reflection.Assembly.Load("App_GlobalResources"))
            Dim t_key As String = Request.Url.AbsolutePath.Split(".")(0)
            ' The path needs at least three '/'-separated parts, or the index is out of range.
            t_key = t_key.Split("/")(t_key.Split("/").Length - 3) & "_" & _
                    t_key.Split("/")(t_key.Split("/").Length - 1)
            t_key = t_res_tituloPagina.GetString(t_key)

            ' GetString returns Nothing for a missing key, and in VB Nothing = "" is True, so a
            ' missing key also triggers the longer key.
            If t_key = "" Then
                t_key = Request.Url.AbsolutePath.Split(".")(0)
                t_key = t_key.Split("/")(t_key.Split("/").Length - 3) & "_" & _
                    t_key.Split("/")(t_key.Split("/").Length - 2) & "_" & _
                    t_key.Split("/")(t_key.Split("/").Length - 1)
                t_key = t_res_tituloPagina.GetString(t_key)
            End If

            Return t_key & "-" & Resources.res_etiquetas.tituloPagina
        Else
            Return Page.Title & "-" & Resources.res_etiquetas.tituloPagina
        End If
    End Function

    ''' <summary>
    ''' The color is looked up by the app-relative path without its leading "~", with gray as the
    ''' default. Each of the five cells is colored only if this master contains it.
    ''' </summary>
    Sub s_colorModulo()
        'Cargar el color modulo correspondiente
        Dim t_str_color As String = capadatos.samm_datos.gui_funcionalidad.f_str_colorModulo(Me.Page.AppRelativeVirtualPath.Substring(1))

        If t_str_color = "" Then
            t_str_color = "#aaaaaa"
        End If

        If Me.FindControl("td_franjaModulo") IsNot Nothing Then
            CType(Me.FindControl("td_franjaModulo"), HtmlControls.HtmlTableCell).Style.Item("background-color") = t_str_color
        End If

        If Me.FindControl("td_fondoizq") IsNot Nothing Then
            CType(Me.FindControl("td_fondoizq"), HtmlControls.HtmlTableCell).Style.Item("background-color") = t_str_color
        End If

        If Me.FindControl("td_fondoder") IsNot Nothing Then
            CType(Me.FindControl("td_fondoder"), HtmlControls.HtmlTableCell).Style.Item("background-color") = t_str_color
        End If

        If Me.FindControl("td_fondocen") IsNot Nothing Then
            CType(Me.FindControl("td_fondocen"), HtmlControls.HtmlTableCell).Style.Item("background-color") = t_str_color
        End If

        If Me.FindControl("td_franjaancha") IsNot Nothing Then
            CType(Me.FindControl("td_franjaancha"), HtmlControls.HtmlTableCell).Style.Item("background-color") = t_str_color
        End If
    End Sub

    ''' <summary>
    ''' Publishes the content placeholder's client-id prefix, ending in an underscore, as the
    ''' JavaScript global a_str_contenedor so scripts can build ids of controls inside it.
    ''' </summary>
    Sub s_inicializaVarsJS()
        s_aplicarScript(Me, "a_str_contenedor='" & Me.FindControl("cph_general").ClientID & "_'")
    End Sub
    Public Sub s_inicializarCultura()
        ' aqui se setea la cultura de la pagina, de esta forma los campos float y datetime se muestran segun el formato del pais
        Dim t_cultura As New System.Globalization.CultureInfo(Threading.Thread.CurrentThread.CurrentUICulture.Name, True)
        Dim t_str_decimales As String = f_str_parametroGeneral("decimalesPrecios", "general", web.f_str_empresaActual())
        Dim t_str_decimalesFloat As String = f_str_parametroGeneral("decimalesFloat", "general", web.f_str_empresaActual())
        ' Decimal settings are applied only when the parameter is numeric; otherwise the culture's
        ' defaults stay.
        If IsNumeric(t_str_decimales) Then
            t_cultura.NumberFormat.CurrencyDecimalDigits = t_str_decimales
        End If
        If IsNumeric(t_str_decimalesFloat) Then
            t_cultura.NumberFormat.NumberDecimalDigits = t_str_decimalesFloat
        End If
        t_cultura.DateTimeFormat.FullDateTimePattern = "dd/MM/yyyy HH:mm"
        t_cultura.DateTimeFormat.LongDatePattern = "dd/MM/yyyy"
        t_cultura.DateTimeFormat.LongTimePattern = "HH:mm"

        Threading.Thread.CurrentThread.CurrentCulture = t_cultura
    End Sub

    ''' <summary>
    ''' The key is the first five characters of the trimmed script, so a later script with the same
    ''' start and sender type is ignored. A script shorter than five characters throws. The default
    ''' emits near the top of the form; p_bln_alFinal emits at the end, after the page elements.
    ''' </summary>
    Public Sub s_aplicarScript(ByVal sender As Object, ByVal p_str_script As String, Optional ByVal p_bln_alFinal As Boolean = False)
        If Not p_bln_alFinal Then
            System.Web.UI.ScriptManager.RegisterClientScriptBlock(sender, sender.GetType(), p_str_script.Trim.Substring(0, 5), p_str_script, True)
        Else
            System.Web.UI.ScriptManager.RegisterStartupScript(sender, sender.GetType, p_str_script.Trim.Substring(0, 5), p_str_script, True)
        End If
    End Sub
#Region "POPUP"
    ''' <summary>
    ''' These return empty or do nothing here, and are Overridable so a derived master can supply
    ''' real behavior.
    ''' </summary>
    Public Overridable Function s_clientHiddenPOPUP() As String
        Return ""
    End Function

    Public Overridable Function f_hdd_HiddenPOPUP() As String
        Return ""
    End Function

    Public Overridable Sub s_establecerHiddenPOPUP(ByVal p_str_value As String)

    End Sub
#End Region

    ''' <summary>
    ''' Runs on every Load, postbacks included.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        s_validarEstadoSesion()
    End Sub

    Sub s_validarEstadoSesion()
        If web.f_bln_sesionVencida(HttpContext.Current.Session("samm_sesion")) Then
            ' Redirect ends the current response.
            Response.Redirect("~/forms/publica/logout.aspx?m=1&url=" & Server.UrlEncode(Request.RawUrl))
        Else
            Me.s_mantenerSesion()
        End If
    End Sub
    ''' <summary>
    ''' Applies only to authenticated users. The session id comes from the seg_sesion row matching
    ''' the Session value, with quotes doubled for the SQL literal, or from the forms ticket's
    ''' UserData. If no row matches, it stays 0.
    ''' </summary>
    Sub s_mantenerSesion()
        If web.f_bol_usuarioEstaAutenticado() Then
            Dim t_int_sesion, t_intTiempoInactividad As Integer

            If HttpContext.Current.Session("samm_sesion") IsNot Nothing AndAlso _
                                            Not String.IsNullOrEmpty(HttpContext.Current.Session("samm_sesion")) Then
                Dim t_dtt_sesion As DataTable = capadatos.samm_datos.seg_sesion.f_dttseg_sesiones("sesion = '" & _
                                                   CStr(HttpContext.Current.Session("samm_sesion")).Replace("'", "''") & "'", _
                                                   "", "id", web.f_str_empresaActual())

                If t_dtt_sesion.Rows.Count > 0 Then
                    t_int_sesion = t_dtt_sesion.Rows(0)("id")
                End If
            Else
                t_int_sesion = CType(HttpContext.Current.User.Identity, System.Web.Security.FormsIdentity).Ticket.UserData
            End If

            'actualizar tiempo inactividad
            Dim t_sesion As New capadatos.samm_datos.seg_sesion(t_int_sesion, web.f_int_usuarioActual())
            t_sesion.f_strActualizar(Nothing)

            ' Assigning the parameter to an Integer converts it implicitly, and a non-numeric
            ' value throws.
            t_intTiempoInactividad = f_str_parametroGeneral(samm_logica.enu_config.timeoutinactividad.ToString(), _
                                                            "seguridad", web.f_str_empresaActual("gen_config"))

            ' For example, a 20-minute timeout at 10:00 stores 10:20.
            Session("samm_horaCierreSesion") = Now.AddMinutes(t_intTiempoInactividad)

        End If
    End Sub
End Class
