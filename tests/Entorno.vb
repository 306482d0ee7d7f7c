Imports System.Data.Common
Imports System.Diagnostics
Imports System.Net.Sockets
Imports System.Threading

' Todas las pruebas comparten una base de datos: no se ejecutan en paralelo.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Entorno de las pruebas. La primera llamada crea de nuevo la base de datos de pruebas (variable
''' AHORA_BBDD, por defecto ahora_test) con db/crear.sh y pone My.Settings a ella; los valores SQL
''' van como parámetros @p0, @p1...
''' </summary>
Public Module Entorno

    Private ReadOnly pBloqueo As New Object
    Private pConexion As DbConnection
    Private pTablasLimpiar As String

    ''' <summary>
    ''' Carpeta raíz del proyecto (la que contiene db/).
    ''' </summary>
    Public ReadOnly Property Raiz As String
        Get
            Dim lDir As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
            Do Until File.Exists(Path.Combine(lDir.FullName, "db", "crear.sh"))
                lDir = lDir.Parent
            Loop
            Return lDir.FullName
        End Get
    End Property

    Public Sub Preparar()
        SyncLock pBloqueo
            If pConexion IsNot Nothing Then Return
            Dim lBBDD As String = If(Environment.GetEnvironmentVariable("AHORA_BBDD"), "ahora_test")
            Dim lInfo As New ProcessStartInfo("bash", "db/crear.sh " & lBBDD) With {.WorkingDirectory = Raiz, .UseShellExecute = False, .RedirectStandardError = True}
            Using lProceso As Process = Process.Start(lInfo)
                Dim lErrores As String = lProceso.StandardError.ReadToEnd()
                lProceso.WaitForExit()
                If lProceso.ExitCode <> 0 Then Throw New Exception("db/crear.sh " & lBBDD & ": " & lErrores)
            End Using
            With Global.My.MySettings.Default
                .Server = "localhost" : .BBDD = lBBDD : .User = "ahora" : .Password = "ahora"
                .IdEmpresa = 1 : .IdDelegacion = -1
            End With
            pConexion = SqlServer.SqlServerFactory.Instance.CreateConnection()
            pConexion.ConnectionString = Conexion().ConnectionString
            pConexion.Open()
            ' Las tablas que ya traen filas (catálogos de db/) no se vacían en Limpiar.
            Dim lTablas As New List(Of String)
            For Each lFila As DataRow In Consulta("SELECT tablename FROM pg_tables WHERE schemaname = 'public'").Rows
                If Not CBool(Valor("SELECT EXISTS (SELECT 1 FROM " & lFila(0).ToString & ")")) Then lTablas.Add(lFila(0).ToString)
            Next
            pTablasLimpiar = String.Join(", ", lTablas)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Conexión nueva, sin abrir, a la base de datos de pruebas.
    ''' </summary>
    Public Function Conexion() As AhoraConexion
        Preparar()
        With Global.My.MySettings.Default
            Return New AhoraConexion(.Server, .BBDD, .User, .Password)
        End With
    End Function

    ''' <summary>
    ''' Vacía las tablas de los trabajos (todas salvo los catálogos) y reinicia sus contadores.
    ''' </summary>
    Public Sub Limpiar()
        Preparar()
        Ejecutar("TRUNCATE " & pTablasLimpiar & " RESTART IDENTITY")
    End Sub

    Public Sub Ejecutar(ByVal aSql As String, ParamArray aValores() As Object)
        Using lComando As DbCommand = Comando(aSql, aValores)
            lComando.ExecuteNonQuery()
        End Using
    End Sub

    Public Function Valor(ByVal aSql As String, ParamArray aValores() As Object) As Object
        Using lComando As DbCommand = Comando(aSql, aValores)
            Return lComando.ExecuteScalar()
        End Using
    End Function

    Public Function Consulta(ByVal aSql As String, ParamArray aValores() As Object) As DataTable
        Using lComando As DbCommand = Comando(aSql, aValores), lLector As DbDataReader = lComando.ExecuteReader()
            Dim lTabla As New DataTable
            lTabla.Load(lLector)
            Return lTabla
        End Using
    End Function

    ''' <summary>
    ''' Da valor a un parámetro de CEESI_Configuracion.
    ''' </summary>
    Public Sub Parametro(ByVal aParametro As String, ByVal aValor As String)
        Ejecutar("INSERT INTO CEESI_Configuracion (Parametro, Valor) VALUES (@p0, @p1) ON CONFLICT (Parametro) DO UPDATE SET Valor = EXCLUDED.Valor", aParametro, aValor)
    End Sub

    Public Function PuertoLibre() As Integer
        Dim lEscucha As New TcpListener(Net.IPAddress.Loopback, 0)
        lEscucha.Start()
        Dim lPuerto As Integer = CType(lEscucha.LocalEndpoint, Net.IPEndPoint).Port
        lEscucha.Stop()
        Return lPuerto
    End Function

    ''' <summary>
    ''' Arranca un servidor (aiosmtpd, ApiServer) y espera a que escuche en su puerto.
    ''' </summary>
    Public Function Arranca(ByVal aPrograma As String, ByVal aArgumentos As String, ByVal aPuerto As Integer) As Process
        Dim lProceso As Process = Process.Start(New ProcessStartInfo(aPrograma, aArgumentos) With {.UseShellExecute = False})
        For i As Integer = 1 To 100
            Try
                Using lCliente As New TcpClient("127.0.0.1", aPuerto)
                    Return lProceso
                End Using
            Catch ex As SocketException
                Thread.Sleep(200)
            End Try
        Next
        Throw New Exception(aPrograma & " no escucha en el puerto " & aPuerto)
    End Function

    ''' <summary>
    ''' Entradas del registro de eventos (MONO_EVENTLOG_TYPE=local:carpeta) escritas desde aDesde.
    ''' </summary>
    Public Function Registro(ByVal aDesde As DateTime) As String
        Dim lCarpeta As String = Environment.GetEnvironmentVariable("MONO_EVENTLOG_TYPE").Substring("local:".Length)
        Return String.Join(vbLf, Directory.GetFiles(lCarpeta, "*.log", SearchOption.AllDirectories).
                           Where(Function(f) File.GetLastWriteTime(f) >= aDesde).Select(AddressOf File.ReadAllText))
    End Function

    Private Function Comando(ByVal aSql As String, ByVal aValores() As Object) As DbCommand
        Preparar()
        Dim lComando As DbCommand = pConexion.CreateCommand()
        lComando.CommandText = aSql
        For i As Integer = 0 To aValores.Length - 1
            Dim lParam As DbParameter = lComando.CreateParameter()
            lParam.ParameterName = "@p" & i
            lParam.Value = If(aValores(i), DBNull.Value)
            lComando.Parameters.Add(lParam)
        Next
        Return lComando
    End Function

End Module
