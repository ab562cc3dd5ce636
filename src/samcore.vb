' FabricaFirmas builds a signer only for type "01", passing the user id in, and returns Nothing
' for any other type, so callers must check the result. The signer stores the Base64 digest in the
' firma table with the database's NOW() and returns the same text.
Namespace Global.samcore
    Public Interface IFirmas
        Function f_str_firmarObjeto(ByVal p_int_idObjeto As Integer, ByVal p_str_tabla As String, ByVal p_str_observacion As String, ByVal p_by_adjuntos() As Byte,
                                    ByVal p_bln_opcion As Boolean, ByVal p_str_opcion1 As String, ByVal p_str_opcion2 As String) As String
    End Interface

    Public Class FabricaFirmas
        Public Shared Function f_obj_obtenerFirma(ByVal p_str_tipo As String, ByVal p_int_usuario As Integer) As IFirmas
            Return If(p_str_tipo = "01", New firma_sha256 With {.s_int_usuario = p_int_usuario}, Nothing)
        End Function
    End Class

    'tipo "01": resumen SHA-256 de los adjuntos, la tabla, el objeto y el usuario
    Public Class firma_sha256
        Implements IFirmas
        Friend s_int_usuario As Integer

        Public Function f_str_firmarObjeto(ByVal p_int_idObjeto As Integer, ByVal p_str_tabla As String, ByVal p_str_observacion As String, ByVal p_by_adjuntos() As Byte,
                                           ByVal p_bln_opcion As Boolean, ByVal p_str_opcion1 As String, ByVal p_str_opcion2 As String) As String Implements IFirmas.f_str_firmarObjeto
            ' For table "prueba", object 9 and user 7, the UTF-8 bytes of "|prueba|9|7" are
            ' appended to the attachments. The observation and option arguments leave the digest
            ' unchanged.
            Dim t_str_firma As String = Convert.ToBase64String(Security.Cryptography.SHA256.Create().ComputeHash(
                p_by_adjuntos.Concat(Text.Encoding.UTF8.GetBytes("|" & p_str_tabla & "|" & p_int_idObjeto & "|" & s_int_usuario)).ToArray()))
            capadatos.samm_datos.bd.f_dtt_consultar("INSERT INTO firma (tabla, objeto, usuario, fecha, firma) VALUES (@p0, @p1, @p2, NOW(), @p3)", Nothing,
                                                   p_str_tabla, p_int_idObjeto, s_int_usuario, t_str_firma)
            Return t_str_firma
        End Function
    End Class
End Namespace
