' Exposes a SOAP method that signs a stored object for the calling user. It refuses callers who
' are not authenticated or whose current id differs from the one passed. Otherwise it gets a
' signer for that user from the factory with code "01" and returns that signer's result string.
Imports System.Web.Services

<WebService(Description:="firma", Name:="samcore", Namespace:="http://firmas.example/")> _
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
Public Class firma
    Inherits System.Web.Services.WebService

    Private t_obj_firmas As samcore.IFirmas

    <WebMethod()> _
    Public Function f_str_firmarObjeto(ByVal p_by_adjuntos() As Byte, ByVal p_str_tabla As String, ByVal p_int_idObjeto As Integer,
                                       ByVal p_int_usuario As String) As String
        If Not web.f_bol_usuarioEstaAutenticado() OrElse web.f_int_usuarioActual() <> CInt(p_int_usuario) Then Throw New UnauthorizedAccessException()

        t_obj_firmas = samcore.FabricaFirmas.f_obj_obtenerFirma("01", CInt(p_int_usuario))

        Return t_obj_firmas.f_str_firmarObjeto(p_int_idObjeto, p_str_tabla, "", p_by_adjuntos, False, "", "")
    End Function
End Class
