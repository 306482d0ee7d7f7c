Namespace Impresion_Ahora

    Public Module General

        Public Function IsBlank(ByVal aValue As Object) As Boolean
            If IsDBNull(aValue) OrElse IsNothing(aValue) OrElse (aValue.ToString() = "") Then
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Devuelve aDefecto cuando el valor es DBNull o Nothing.
        ''' </summary>
        Public Function IsNull(ByVal aValue As Object, ByVal aDefecto As Object) As Object
            If IsDBNull(aValue) OrElse IsNothing(aValue) Then
                Return aDefecto
            End If

            Return aValue
        End Function

        Public Class Enumerados

            ''' <summary>
            ''' Estados de FACe_Pendientes y FACe_Consultar_FacturasAPI (IdEstado). El código escribe 8
            ''' (Getting_Data) para un estado no final, que se vuelve a consultar, y 9 para uno final. Son
            ''' constantes enteras porque el código las pone en el SQL con String.Format.
            ''' </summary>
            Public NotInheritable Class Estado_B2B
                Public Const Pendiente As Integer = 0
                Public Const Yendo As Integer = 1
                Public Const Pendiente_Adjuntos As Integer = 2
                Public Const Consultando_Estado As Integer = 3
                Public Const Enviado As Integer = 4
                Public Const Obteniendo_Factura As Integer = 5
                Public Const [Error] As Integer = 6
                Public Const Cambiando_Estado As Integer = 7
                Public Const Getting_Data As Integer = 8
                Public Const Pase_Estado As Integer = 10
                Public Const Enviando_GestionDocumental As Integer = 11
                Public Const Error_Consulta As Integer = 12
            End Class

            ''' <summary>
            ''' Tipos de contenido de las peticiones a la API.
            ''' </summary>
            Public NotInheritable Class TipoEncabezado
                Public Const JSON As String = "application/json"
                Public Const Fichero As String = "application/zip"
            End Class

        End Class

    End Module

End Namespace
