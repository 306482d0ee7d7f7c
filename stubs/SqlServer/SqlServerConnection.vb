' Sustituto de SQL Server (System.Data.SqlClient): conexión que traduce la cadena de conexión
' de SQL Server (Data Source, Initial Catalog, User ID, Password) a la de Npgsql y abre una
' conexión a PostgreSQL.
Imports System.Data.Common
Imports Npgsql

Namespace SqlServer

    Public Class SqlServerConnection
        Inherits DbConnection

        Private ReadOnly pInterna As New NpgsqlConnection
        Private pCadena As String = ""

        ''' <summary>
        ''' La conexión de Npgsql que hace el trabajo.
        ''' </summary>
        Friend ReadOnly Property Interna As NpgsqlConnection
            Get
                Return pInterna
            End Get
        End Property

        Public Overrides Property ConnectionString As String
            Get
                Return pCadena
            End Get
            Set(value As String)
                pCadena = If(value, "")
                pInterna.ConnectionString = TraduceCadena(pCadena)
            End Set
        End Property

        ''' <summary>
        ''' Traduce las claves de SQL Server a las de Npgsql. "servidor,puerto" da el puerto;
        ''' Provider y el resto de claves de SQL Server se ignoran.
        ''' </summary>
        Private Shared Function TraduceCadena(ByVal aCadena As String) As String
            Dim lOrigen As New DbConnectionStringBuilder With {.ConnectionString = aCadena}
            Dim lDestino As New NpgsqlConnectionStringBuilder
            For Each lClave As String In lOrigen.Keys
                Dim lValor As String = CStr(lOrigen(lClave))
                ' Any other key is dropped without error. A supported SqlConnection key such as
                ' Integrated Security has no effect, and an unknown key passes unnoticed, where
                ' SqlConnection would reject it with ArgumentException.
                Select Case lClave.ToLowerInvariant
                    Case "data source", "server", "address", "host"
                        Dim lPartes() As String = lValor.Split(","c)
                        lDestino.Host = lPartes(0).Trim
                        If lPartes.Length > 1 Then lDestino.Port = Integer.Parse(lPartes(1).Trim)
                    Case "initial catalog", "database"
                        lDestino.Database = lValor
                    Case "user id", "uid", "user", "username"
                        lDestino.Username = lValor
                    Case "password", "pwd"
                        lDestino.Password = lValor
                End Select
            Next
            Return lDestino.ConnectionString
        End Function

        Public Overrides ReadOnly Property Database As String
            Get
                Return pInterna.Database
            End Get
        End Property

        ''' <summary>
        ''' Only the host comes back, so a Data Source of "server,port" reads as "server".
        ''' SqlConnection.DataSource returns the Data Source text as it was written.
        ''' </summary>
        Public Overrides ReadOnly Property DataSource As String
            Get
                Return pInterna.Host
            End Get
        End Property

        Public Overrides ReadOnly Property ServerVersion As String
            Get
                Return pInterna.ServerVersion
            End Get
        End Property

        Public Overrides ReadOnly Property State As ConnectionState
            Get
                Return pInterna.State
            End Get
        End Property

        Protected Overrides ReadOnly Property DbProviderFactory As DbProviderFactory
            Get
                Return SqlServerFactory.Instance
            End Get
        End Property

        Public Overrides Sub Open()
            pInterna.Open()
        End Sub

        Public Overrides Sub Close()
            pInterna.Close()
        End Sub

        Public Overrides Sub ChangeDatabase(databaseName As String)
            pInterna.ChangeDatabase(databaseName)
        End Sub

        Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
            Return pInterna.BeginTransaction(isolationLevel)
        End Function

        Protected Overrides Function CreateDbCommand() As DbCommand
            Return New SqlServerCommand With {.Connection = Me}
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then pInterna.Dispose()
            MyBase.Dispose(disposing)
        End Sub

    End Class

End Namespace
