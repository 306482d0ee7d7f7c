' Sustituto de DevExpress DataAccess (DevExpress.DataAccess.Sql y .ConnectionParameters): el origen de datos
' SQL de los informes XtraReports. Sólo los miembros que llaman src/DevExpressAux.vb, src/SrvImprimir.vb y
' src/Procesos*.vb. Las consultas se ejecutan por el proveedor ADO.NET configurado (appSettings "ProveedorBD").
Imports System.Configuration
Imports System.Data.Common
Imports DevExpress.DataAccess.ConnectionParameters

Namespace DevExpress.DataAccess.ConnectionParameters

    Public MustInherit Class DataConnectionParametersBase
    End Class

    Public Class CustomStringConnectionParameters
        Inherits DataConnectionParametersBase
        Public Property ConnectionString As String

        Public Sub New(aCadenaConexion As String)
            ConnectionString = aCadenaConexion
        End Sub
    End Class

End Namespace

Namespace DevExpress.DataAccess.Sql

    Public MustInherit Class SqlQuery
        Public Property Name As String
        Friend MustOverride Function DameSql() As String
    End Class

    Public Class CustomSqlQuery
        Inherits SqlQuery
        Public Property Sql As String

        Friend Overrides Function DameSql() As String
            Return Sql
        End Function
    End Class

    ''' <summary>Consulta de una tabla (o vista), con un filtro opcional.</summary>
    Public Class SelectQuery
        Inherits SqlQuery
        Friend Property Tabla As String
        Public Property FilterString As String = ""

        ''' <summary>El SELECT de su tabla; con esquema, la tabla debe estar en él.</summary>
        Public Function GetSql(aEsquema As DBSchema) As String
            If aEsquema IsNot Nothing AndAlso Not aEsquema.pTablas.Contains(Tabla, StringComparer.OrdinalIgnoreCase) Then
                Throw New InvalidOperationException("La tabla " & Tabla & " de la consulta " & Name & " no existe en la base de datos")
            End If
            Dim lSql As String = "SELECT * FROM " & Tabla
            If Not String.IsNullOrEmpty(FilterString) Then lSql &= " WHERE (" & FilterString & ")"
            Return lSql
        End Function

        Friend Overrides Function DameSql() As String
            Return GetSql(Nothing)
        End Function
    End Class

    Public Class SqlQueryCollection
        Inherits ObjectModel.Collection(Of SqlQuery)

        Public Function ContainsName(aNombre As String) As Boolean
            Return Me.Any(Function(q) String.Equals(q.Name, aNombre, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    ''' <summary>Las tablas y vistas de la base de datos.</summary>
    Public Class DBSchema
        Friend ReadOnly pTablas As New List(Of String)
    End Class

    Public Class ConnectionOptions
        Public Property DbCommandTimeout As Integer = 30
    End Class

    Public Class SqlDataConnection
        Private pCadena As String = ""
        Private pEsquema As DBSchema

        Public Property ConnectionString As String
            Get
                Return pCadena
            End Get
            Set(value As String)
                If value <> pCadena Then pEsquema = Nothing
                pCadena = value
            End Set
        End Property

        ''' <summary>Comprueba que la conexión se abre (cada consulta abre la suya del pool).</summary>
        Public Sub Open()
            ' The connection is opened and closed at once, so nothing stays open afterwards,
            ' unlike DevExpress, where Open leaves the connection open until Close is called.
            Using lCn = Abre()
            End Using
        End Sub

        Public Function GetDBSchema() As DBSchema
            If pEsquema Is Nothing Then
                Dim lEsquema As New DBSchema
                For Each lFila In Consulta("SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES", 30)
                    lEsquema.pTablas.Add(lFila(1))
                Next
                pEsquema = lEsquema
            End If
            Return pEsquema
        End Function

        Friend Sub OlvidaEsquema()
            pEsquema = Nothing
        End Sub

        Private Function Abre() As DbConnection
            Dim lFactoria As DbProviderFactory = DbProviderFactories.GetFactory(ConfigurationManager.AppSettings("ProveedorBD"))
            Dim lCn As DbConnection = lFactoria.CreateConnection()
            lCn.ConnectionString = pCadena
            lCn.Open()
            Return lCn
        End Function

        ''' <summary>Filas de la consulta; cada fila, pares nombre/valor (columna i*2, valor i*2+1).</summary>
        Friend Function Consulta(aSql As String, aTiempoEspera As Integer) As List(Of String())
            Dim lFilas As New List(Of String())
            Using lCn = Abre(), lCmd = lCn.CreateCommand()
                lCmd.CommandText = aSql
                lCmd.CommandTimeout = aTiempoEspera
                Using lLector = lCmd.ExecuteReader()
                    While lLector.Read()
                        Dim lFila(lLector.FieldCount * 2 - 1) As String
                        For i As Integer = 0 To lLector.FieldCount - 1
                            lFila(i * 2) = lLector.GetName(i)
                            lFila(i * 2 + 1) = Convert.ToString(lLector.GetValue(i))
                        Next
                        lFilas.Add(lFila)
                    End While
                End Using
            End Using
            Return lFilas
        End Function
    End Class

    Public Class SqlDataSource
        Public Property Name As String
        Public Property ConnectionName As String
        Public ReadOnly Property Queries As New SqlQueryCollection
        Public ReadOnly Property Connection As New SqlDataConnection
        Public ReadOnly Property ConnectionOptions As New ConnectionOptions
        ' Resultado del último Fill, por nombre de consulta
        Friend ReadOnly pResultados As New Dictionary(Of String, List(Of String()))(StringComparer.OrdinalIgnoreCase)

        Friend Sub New()
        End Sub

        Public Sub New(aParametros As DataConnectionParametersBase)
            ' Only CustomStringConnectionParameters are accepted here: any other parameters type
            ' fails this cast with an InvalidCastException, whereas DevExpress accepts every
            ' DataConnectionParametersBase subclass.
            Connection.ConnectionString = CType(aParametros, CustomStringConnectionParameters).ConnectionString
        End Sub

        ''' <summary>Ejecuta todas sus consultas y guarda sus filas.</summary>
        Public Sub Fill()
            pResultados.Clear()
            For Each lConsulta In Queries
                pResultados(lConsulta.Name) = Connection.Consulta(lConsulta.DameSql(), ConnectionOptions.DbCommandTimeout)
            Next
        End Sub

        Public Sub RebuildResultSchema()
            ' This only drops the cached table list so that the next GetDBSchema queries again. No
            ' query runs and no result schema is built, unlike DevExpress, which rebuilds the
            ' result schema from the queries.
            Connection.OlvidaEsquema()
        End Sub
    End Class

End Namespace
