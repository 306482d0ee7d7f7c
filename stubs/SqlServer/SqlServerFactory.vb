' Sustituto de SQL Server (System.Data.SqlClient): proveedor ADO.NET que pasa el SQL del
' programa a un PostgreSQL local a través de Npgsql. Se registra en App.config con el
' nombre invariante "SqlServer.PostgreSQL" (clave ProveedorBD).
Imports System.Data.Common
Imports Npgsql

Namespace SqlServer

    ''' <summary>
    ''' Factoría del proveedor. Los parámetros son los de Npgsql (NpgsqlParameter).
    ''' </summary>
    Public NotInheritable Class SqlServerFactory
        Inherits DbProviderFactory

        Public Shared ReadOnly Instance As New SqlServerFactory

        Private Sub New()
        End Sub

        Public Overrides Function CreateConnection() As DbConnection
            Return New SqlServerConnection
        End Function

        Public Overrides Function CreateCommand() As DbCommand
            Return New SqlServerCommand
        End Function

        Public Overrides Function CreateParameter() As DbParameter
            Return New NpgsqlParameter
        End Function

        Public Overrides Function CreateDataAdapter() As DbDataAdapter
            Return New SqlServerDataAdapter
        End Function

    End Class

    ''' <summary>
    ''' Adaptador de datos: el DbDataAdapter de .NET sobre los comandos de este proveedor.
    ''' </summary>
    Public Class SqlServerDataAdapter
        Inherits DbDataAdapter
    End Class

End Namespace
