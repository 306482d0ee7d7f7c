Imports System.Configuration
Imports System.Data.Common
Imports System.Data.SqlClient

''' <summary>
''' Conexión con la base de datos del ERP. El proveedor ADO.NET sale del parámetro ProveedorBD de
''' App.config (System.Data.SqlClient en una instalación real). Cada método abre la conexión si
''' está cerrada y la deja como estaba, y un bloqueo la reparte entre los hilos que la comparten.
''' </summary>
Public Class AhoraConexion

    Private ReadOnly pServidor, pBBDD, pUsuario, pPassword As String
    Private ReadOnly pFactoria As DbProviderFactory
    Private ReadOnly pConexion As DbConnection
    Private ReadOnly pBloqueo As New Object

    Public Sub New(ByVal aServidor As String, ByVal aBBDD As String, ByVal aUsuario As String, ByVal aPassword As String)
        pServidor = aServidor
        pBBDD = aBBDD
        pUsuario = aUsuario
        pPassword = aPassword
        pFactoria = DbProviderFactories.GetFactory(ConfigurationManager.AppSettings("ProveedorBD"))
        pConexion = pFactoria.CreateConnection()
        pConexion.ConnectionString = ConnectionString
    End Sub

    Public ReadOnly Property ConnectionString As String
        Get
            Return "Data Source=" & pServidor & ";Initial Catalog=" & pBBDD & ";User ID=" & pUsuario & ";Password=" & pPassword
        End Get
    End Property

    Public ReadOnly Property BasedeDatos As String
        Get
            Return pBBDD
        End Get
    End Property

    ''' <summary>
    ''' La empresa con la que trabaja el servicio (My.Settings.IdEmpresa).
    ''' </summary>
    Public ReadOnly Property IdEmpresa As Integer
        Get
            Return My.Settings.IdEmpresa
        End Get
    End Property

    Public Function Conectar(ByRef aError As String) As Boolean
        SyncLock pBloqueo
            Try
                If pConexion.State <> ConnectionState.Open Then
                    pConexion.Close()
                    pConexion.Open()
                End If
                Return True
            Catch ex As Exception
                aError = ex.Message
                Return False
            End Try
        End SyncLock
    End Function

    Public Sub Desconectar(ByRef aError As String)
        SyncLock pBloqueo
            Try
                pConexion.Close()
            Catch ex As Exception
                aError = ex.Message
            End Try
        End SyncLock
    End Sub

    Public Function Estado() As ConnectionState
        Return pConexion.State
    End Function

    ''' <summary>
    ''' Valor del parámetro en CEESI_Configuracion, o "" si no existe o es NULL.
    ''' </summary>
    Public Function DameValorParametro(ByVal aParametro As String) As String
        Using lComando As DbCommand = CreaComando("SELECT Valor FROM CEESI_Configuracion WHERE Parametro = @Parametro")
            Dim lParam As DbParameter = lComando.CreateParameter()
            lParam.ParameterName = "@Parametro"
            lParam.Value = aParametro
            lComando.Parameters.Add(lParam)
            Return DamePrimerValor(lComando, "").ToString
        End Using
    End Function

    ''' <summary>
    ''' Columna aCampo (la primera si aCampo es "") de la primera fila; "" si no hay fila o es NULL.
    ''' Un error de la consulta se lanza al llamador.
    ''' </summary>
    Public Function DameValorCampo(ByVal aSql As String, ByVal aCampo As String) As Object
        Using lComando As DbCommand = CreaComando(aSql)
            Return DamePrimerValor(lComando, aCampo)
        End Using
    End Function

    ''' <summary>
    ''' Devuelve Nothing, con el mensaje en aError, si la consulta falla.
    ''' </summary>
    Public Function OpenDataTable(ByVal aSql As String, ByRef aError As String) As DataTable
        Try
            Using lComando As DbCommand = CreaComando(aSql), lAdaptador As DbDataAdapter = pFactoria.CreateDataAdapter()
                Dim lTabla As New DataTable
                lAdaptador.SelectCommand = lComando
                SyncLock pBloqueo
                    lAdaptador.Fill(lTabla)
                End SyncLock
                Return lTabla
            End Using
        Catch ex As Exception
            aError = ex.Message
            Return Nothing
        End Try
    End Function

    Public Function ExecuteSql(ByVal aSql As String, Optional ByRef aError As String = "") As Boolean
        Try
            Using lComando As DbCommand = CreaComando(aSql)
                Ejecuta(lComando)
            End Using
            Return True
        Catch ex As Exception
            aError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Ejecuta el procedimiento con los parámetros no vacíos de aParametros (los huecos Nothing se
    ''' saltan) y deja los valores de salida en esos mismos SqlParameter.
    ''' </summary>
    Public Function EjecutaStoredProcedure(ByVal aNombre As String, ByVal aParametros() As SqlParameter, ByRef aError As String) As Boolean
        Try
            Dim lPares As New List(Of KeyValuePair(Of SqlParameter, DbParameter))
            Using lComando As DbCommand = CreaComando(aNombre)
                lComando.CommandType = CommandType.StoredProcedure
                For Each lOrigen As SqlParameter In If(aParametros, New SqlParameter() {})
                    If lOrigen Is Nothing Then Continue For
                    Dim lParam As DbParameter = lComando.CreateParameter()
                    lParam.ParameterName = lOrigen.ParameterName
                    lParam.Direction = lOrigen.Direction
                    If lOrigen.Value Is Nothing OrElse IsDBNull(lOrigen.Value) Then
                        lParam.DbType = lOrigen.DbType
                        lParam.Value = DBNull.Value
                    Else
                        lParam.Value = lOrigen.Value
                    End If
                    lComando.Parameters.Add(lParam)
                    lPares.Add(New KeyValuePair(Of SqlParameter, DbParameter)(lOrigen, lParam))
                Next
                Ejecuta(lComando)
            End Using
            For Each lPar In lPares
                If lPar.Key.Direction <> ParameterDirection.Input Then lPar.Key.Value = lPar.Value.Value
            Next
            Return True
        Catch ex As Exception
            aError = ex.Message
            Return False
        End Try
    End Function

    Private Function CreaComando(ByVal aSql As String) As DbCommand
        Dim lComando As DbCommand = pConexion.CreateCommand()
        lComando.CommandText = aSql
        Return lComando
    End Function

    Private Sub Ejecuta(ByVal aComando As DbCommand)
        SyncLock pBloqueo
            Dim lAbierta As Boolean = AbreSiCerrada()
            Try
                aComando.ExecuteNonQuery()
            Finally
                If lAbierta Then pConexion.Close()
            End Try
        End SyncLock
    End Sub

    Private Function DamePrimerValor(ByVal aComando As DbCommand, ByVal aCampo As String) As Object
        SyncLock pBloqueo
            Dim lAbierta As Boolean = AbreSiCerrada()
            Try
                Using lLector As DbDataReader = aComando.ExecuteReader()
                    If Not lLector.Read() Then Return ""
                    Dim lValor As Object = If(aCampo = "", lLector.GetValue(0), lLector(aCampo))
                    Return If(IsDBNull(lValor), "", lValor)
                End Using
            Finally
                If lAbierta Then pConexion.Close()
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Abre la conexión si no lo está; devuelve True si la ha abierto esta llamada.
    ''' </summary>
    Private Function AbreSiCerrada() As Boolean
        If pConexion.State = ConnectionState.Open Then Return False
        pConexion.Close()
        pConexion.Open()
        Return True
    End Function

End Class
