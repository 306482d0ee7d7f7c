' Sustituto de SQL Server (System.Data.SqlClient): comando que traduce el T-SQL del programa
' (TraductorTSql) y lo ejecuta en PostgreSQL con Npgsql. Los procedimientos almacenados son
' funciones de PostgreSQL: se llaman con SELECT * FROM proc(nombre => @nombre, ...) y la
' primera fila del resultado rellena los parámetros de salida por nombre.
Imports System.Data.Common
Imports Npgsql

Namespace SqlServer

    Public Class SqlServerCommand
        Inherits DbCommand

        Private ReadOnly pInterno As New NpgsqlCommand
        Private pConexion As SqlServerConnection
        Private pTexto As String = ""
        Private pTipo As CommandType = CommandType.Text

        Public Overrides Property CommandText As String
            Get
                Return pTexto
            End Get
            Set(value As String)
                pTexto = If(value, "")
            End Set
        End Property

        Public Overrides Property CommandType As CommandType
            Get
                Return pTipo
            End Get
            Set(value As CommandType)
                pTipo = value
            End Set
        End Property

        Public Overrides Property CommandTimeout As Integer
            Get
                Return pInterno.CommandTimeout
            End Get
            Set(value As Integer)
                pInterno.CommandTimeout = value
            End Set
        End Property

        Public Overrides Property DesignTimeVisible As Boolean

        Public Overrides Property UpdatedRowSource As UpdateRowSource

        Protected Overrides Property DbConnection As DbConnection
            Get
                Return pConexion
            End Get
            Set(value As DbConnection)
                pConexion = CType(value, SqlServerConnection)
                pInterno.Connection = If(pConexion Is Nothing, Nothing, pConexion.Interna)
            End Set
        End Property

        Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
            Get
                Return pInterno.Parameters
            End Get
        End Property

        Protected Overrides Property DbTransaction As DbTransaction
            Get
                Return pInterno.Transaction
            End Get
            Set(value As DbTransaction)
                pInterno.Transaction = CType(value, NpgsqlTransaction)
            End Set
        End Property

        Public Overrides Sub Cancel()
            pInterno.Cancel()
        End Sub

        ''' <summary>
        ''' Prepare does nothing in this stub, whereas SqlCommand.Prepare creates a prepared version
        ''' of the command on the server.
        ''' </summary>
        Public Overrides Sub Prepare()
        End Sub

        Protected Overrides Function CreateDbParameter() As DbParameter
            Return New NpgsqlParameter
        End Function

        Public Overrides Function ExecuteNonQuery() As Integer
            PreparaTexto()
            If pTipo <> CommandType.StoredProcedure Then Return pInterno.ExecuteNonQuery()

            Using lLector As DbDataReader = pInterno.ExecuteReader()
                RellenaSalidas(lLector)
            End Using
            Return -1
        End Function

        ''' <summary>
        ''' Only ExecuteNonQuery calls RellenaSalidas, so a stored procedure run through
        ''' ExecuteScalar or a reader leaves its output parameters unset here. SqlCommand fills them
        ''' in those cases too.
        ''' </summary>
        Public Overrides Function ExecuteScalar() As Object
            PreparaTexto()
            Return pInterno.ExecuteScalar()
        End Function

        Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
            PreparaTexto()
            Return pInterno.ExecuteReader(behavior)
        End Function

        ''' <summary>
        ''' Deja en el comando de Npgsql el SQL de PostgreSQL que corresponde al texto y tipo dados.
        ''' </summary>
        Private Sub PreparaTexto()
            If pTipo = CommandType.StoredProcedure Then
                Dim lArgumentos As New List(Of String)
                For Each lParam As NpgsqlParameter In pInterno.Parameters
                    If lParam.Direction = ParameterDirection.Input OrElse lParam.Direction = ParameterDirection.InputOutput Then
                        lArgumentos.Add(NombreSinArroba(lParam) & " => @" & NombreSinArroba(lParam))
                    End If
                Next
                pInterno.CommandText = "SELECT * FROM " & pTexto & "(" & String.Join(", ", lArgumentos) & ")"
            Else
                pInterno.CommandText = TraductorTSql.Traducir(pTexto)
            End If
        End Sub

        ''' <summary>
        ''' Los parámetros de salida toman el valor de la columna de igual nombre (sin @, sin
        ''' distinguir mayúsculas) de la primera fila; sin fila quedan a DBNull.
        ''' </summary>
        Private Sub RellenaSalidas(ByVal aLector As DbDataReader)
            Dim lHayFila As Boolean = aLector.Read()
            For Each lParam As NpgsqlParameter In pInterno.Parameters
                If lParam.Direction = ParameterDirection.Input Then Continue For
                lParam.Value = DBNull.Value
                If Not lHayFila Then Continue For
                For i As Integer = 0 To aLector.FieldCount - 1
                    If String.Equals(aLector.GetName(i), NombreSinArroba(lParam), StringComparison.OrdinalIgnoreCase) Then
                        lParam.Value = aLector.GetValue(i)
                        Exit For
                    End If
                Next
            Next
        End Sub

        Private Shared Function NombreSinArroba(ByVal aParam As NpgsqlParameter) As String
            Return aParam.ParameterName.TrimStart("@"c)
        End Function

    End Class

End Namespace
