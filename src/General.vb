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
            ''' (Getting_Data) para un estado no final, que se vuelve a consultar, y 9 para uno final.
            ''' </summary>
            Public Enum Estado_B2B
                Pendiente = 0
                Yendo = 1
                ULBL_Ab = 2
                Consultando_Estado = 3
                Enviado = 4
                Obteniendo_Factura = 5
                [Error] = 6
                Cambiando_Estado = 7
                Getting_Data = 8
                Pase_Estado = 10
                Enviando_GestionDocumental = 11
                Error_Consulta = 12
            End Enum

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
