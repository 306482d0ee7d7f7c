''' <summary>
''' Cuerpo de la petición de token a la API de correo.
''' </summary>
Public Class TokenParams
    Public Property username As String
    Public Property password As String
    Public Property Equipo As String
End Class

''' <summary>
''' Respuesta OAuth2 del token de la API de facturación B2B.
''' </summary>
Public Class RespuestaLogin
    Public Property access_token As String
    Public Property expires_in As Integer
    Public Property fecha_caducidad As Date
End Class

''' <summary>
''' Respuesta de GetInformationInvoice.
''' </summary>
Public Class DatosFacturaAPI
    Public Property Invoices As New List(Of FacturaAPI)

    Public Class FacturaAPI
        Public Property Id As String
        Public Property Number As String
        Public Property Total As Double
        Public Property State As String
        Public Property NumeroRegistro As String
        Public Property FechaActualizacionEstado As String
    End Class
End Class

Public Class DatosAPI
End Class
