''' <summary>
''' Holds one record's data: three integer identifiers, two file-name strings, object and
''' description text, and a public Boolean field rather than a property.
''' </summary>
Public Class Registro
    Public Property IdDoc As Integer

    Public Property IdDocObjeto As Integer

    Public Property IdDocumento As Integer

    Public Property FicheroDocumento As String

    Public Property FicheroEmail As String

    Public Property Objeto As String

    Public Property Descrip As String

    Public EsAdjunto As Boolean

End Class
