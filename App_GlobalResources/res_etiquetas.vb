''' <summary>
''' Reads the tituloPagina string from the Resources.res_etiquetas resources, creating a
''' ResourceManager on every access.
''' </summary>
Public Class res_etiquetas
    Public Shared ReadOnly Property tituloPagina As String
        Get
            Return New System.Resources.ResourceManager("Resources.res_etiquetas", GetType(res_etiquetas).Assembly).GetString("tituloPagina")
        End Get
    End Property
End Class
