Imports System.Diagnostics
Imports System.IO.Compression
Imports System.Net.Http
Imports System.Threading

''' <summary>
''' Servidor SMTP (aiosmtpd de Debian, buzón Maildir) y sustituto de las API (stubs/ApiServer) en
''' puertos libres, para las pruebas de FACe y de OAuth2.
''' </summary>
Public Class ServidoresApi
    Implements IDisposable

    ''' <summary>
    ''' These credentials are given to ApiServer at startup, and Integracion stores the same client
    ''' and secret in ABH_Integraciones, so the token request succeeds unless a test changes them.
    ''' </summary>
    Public Const CLIENTE As String = "cliente-b2b", SECRETO As String = "secreto-b2b"
    Public Const USUARIO As String = "usuario-api", CLAVE As String = "clave-api", CUENTA As String = "cuenta@ejemplo.es"
    Public ReadOnly Url As String
    ''' <summary>
    ''' The folder holds the Maildir mailbox and is handed to ApiServer; the ZIP files that the stub
    ''' receives are later found here.
    ''' </summary>
    Public ReadOnly Carpeta As String = Path.Combine(Path.GetTempPath(), "api_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly pProcesos As New List(Of Process)

    Public Sub New()
        Dim lSmtp As Integer = Entorno.PuertoLibre(), lApi As Integer = Entorno.PuertoLibre()
        ' The path of the built stub, relative to the project root.
        Dim lServidor As String = Path.Combine(Entorno.Raiz, "stubs", "ApiServer", "bin", "Debug", "net48", "ApiServer.exe")
        Directory.CreateDirectory(Carpeta)
        ' The fixed interpreter path is used when it exists; otherwise python3 is resolved from
        ' PATH.
        pProcesos.Add(Entorno.Arranca(If(File.Exists("/usr/bin/python3"), "/usr/bin/python3", "python3"), $"-m aiosmtpd -n -l 127.0.0.1:{lSmtp} -c aiosmtpd.handlers.Mailbox ""{Path.Combine(Carpeta, "buzon")}""", lSmtp))
        ' The stub gets its port, both credential pairs, the SMTP address and account, and the
        ' shared folder, and it is reached over HTTP at Url.
        pProcesos.Add(Entorno.Arranca("mono", $"""{lServidor}"" {lApi} {CLIENTE} {SECRETO} {USUARIO} {CLAVE} 127.0.0.1:{lSmtp} {CUENTA} ""{Carpeta}""", lApi))
        ' The trailing slash lets tests append relative paths such as "otra/" or "sustituto/…".
        Url = $"http://127.0.0.1:{lApi}/"
    End Sub

    ''' <summary>Correos que han llegado al servidor SMTP.</summary>
    Public Function Correos() As String()
        Dim lNuevos As String = Path.Combine(Carpeta, "buzon", "new")
        ' These are file paths, not parsed messages; an empty array means nothing has arrived yet.
        Return If(Directory.Exists(lNuevos), Directory.GetFiles(lNuevos), New String() {})
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each lProceso As Process In pProcesos
            ' Both processes are stopped; Carpeta and its contents remain on disk.
            lProceso.Kill()
        Next
    End Sub

End Class

''' <summary>
''' Ciclo de facturación B2B (Procesos._APIFACe) contra el sustituto de la plataforma.
''' </summary>
Public Class FACeTests
    Implements IClassFixture(Of ServidoresApi)

    ''' <summary>
    ''' This counter is shared by all instances, and Interlocked.Increment hands the first test
    ''' 1001, the next 1002, and so on.
    ''' </summary>
    Private Shared pUltimaFactura As Integer = 1000
    Private ReadOnly pApi As ServidoresApi
    ''' <summary>
    ''' Each test has its own PATHFICHEROS folder.
    ''' </summary>
    Private ReadOnly pFicheros As String = Path.Combine(Path.GetTempPath(), "face_" & Guid.NewGuid().ToString("N"))
    ' Cada prueba con su número de factura: la plataforma guarda las de todas
    Private ReadOnly pFactura As Integer = Interlocked.Increment(pUltimaFactura)

    Public Sub New(aApi As ServidoresApi)
        pApi = aApi
        ' Every test starts from a clean database, while the stub servers and the invoices they
        ' store persist for the whole class.
        Entorno.Limpiar()
        Entorno.Parametro("PATHFICHEROS", pFicheros)
        Entorno.Parametro("PATHLISTADOS", Path.Combine(Entorno.Raiz, "tests", "datos"))
        Entorno.Ejecutar("INSERT INTO CEESI_Listados (Listado, Fichero) VALUES ('Factura', 'Factura.rpt')")
        Entorno.Ejecutar("INSERT INTO Empresas (IdEmpresa, Nombre, NIF) VALUES (1, 'Empresa', 'B00000000')")
        ' BaseImponible 100 is the amount the platform must later match; pFactura keeps the
        ' invoice number unique across tests.
        Entorno.Ejecutar("INSERT INTO Facturas_Cli_Cab (IdFactura, IdEmpresa, Serie, IdCliente, Cliente, NIFCliente, BaseImponible) VALUES (@p0, 1, 'A', 'C1', 'Cliente', 'B11111111', 100)", pFactura)
        Integracion(pApi.Url, ServidoresApi.SECRETO)
    End Sub

    Private Sub Integracion(aEntorno As String, aSecreto As String)
        ' The login endpoint is always the stub root, and the environment endpoint is a parameter,
        ' so a test can point it at a wrong path.
        Entorno.Ejecutar("INSERT INTO ABH_Integraciones (IdAplicacion, ClientId, ClientSecret, Scope, TenantId, EndPointLogin, EndPointEntorno) VALUES ('ABHEinvoicing', @p0, @p1, 'einvoicing', 'inquilino', @p2, @p3)",
                         ServidoresApi.CLIENTE, aSecreto, pApi.Url, aEntorno)
    End Sub

    Private Sub Pendiente(aEstado As Integer, Optional aAdjuntar As Integer = 0)
        ' @p0 fills both attachment flags, and the filter text is stored as the report condition.
        Entorno.Ejecutar("INSERT INTO FACe_Pendientes (IdEmpresa, IdDocObjeto, EMAIL, Listado, Where_Listado, B2BAdjuntarFactura, B2BAdjuntarGesDocu, IdEstado) VALUES (1, 1, 'cliente@ejemplo.es', 'Factura', '{Facturas.IdFactura} = 1', @p0, @p0, @p1)", aAdjuntar, aEstado)
    End Sub

    ' Una llamada de _APIFACe como la de cada ciclo del servicio; devuelve el estado de la factura
    Private Async Function Ciclo() As Task(Of Integer)
        Dim lProcesos As New Procesos With {.EsServicio = True}
        With Global.My.MySettings.Default
            lProcesos.Server = .Server : lProcesos.BBDD = .BBDD : lProcesos.User = .User : lProcesos.Password = .Password
        End With
        ' _APIFACe must report success even when the invoice ends up in an error state; the result
        ' is the IdEstado of the single FACe_Pendientes row.
        Assert.True(Await lProcesos._APIFACe())
        Return CInt(Entorno.Valor("SELECT IdEstado FROM FACe_Pendientes"))
    End Function

    Private Function Errores() As String
        ' With no error rows, string_agg yields NULL, which comes back as DBNull and turns into an
        ' empty string.
        Return Entorno.Valor("SELECT string_agg(IdError || ': ' || Descrip, ' | ' ORDER BY Id) FROM FACe_Pendientes_Errores").ToString
    End Function

    <Fact>
    Public Async Function FacturaConPdfYDocumentoHastaEstadoFinal() As Task
        Directory.CreateDirectory(Path.Combine(pFicheros, "00", "00", "00", "00"))
        File.WriteAllText(Path.Combine(pFicheros, "00", "00", "00", "00", "1_Albaran.pdf"), "albarán")
        ' The document is registered as an annex of IdDocObjeto 1, and its file is placed in the
        ' four "00" folder under PATHFICHEROS.
        Entorno.Ejecutar("INSERT INTO Documentos_CEESI (Objeto, IdDocObjeto, Nombre, Documento, Anexo) VALUES ('Factura', 1, 'Albarán', '1_Albaran.pdf', 1)")
        ' State 0 with both flags set, so the flow passes through the pending-attachments state.
        Pendiente(0, 1)

        Assert.Equal(2, Await Ciclo())  ' Pendiente_Adjuntos: creada en la plataforma, falta adjuntar
        Assert.Equal(4, Await Ciclo())  ' Enviado: con el ZIP del PDF y del documento
        ' Single also fails if more than one ZIP exists in the shared folder.
        Dim lZip As String = Directory.GetFiles(pApi.Carpeta, "*.zip").Single
        Using lArchivo As ZipArchive = ZipFile.OpenRead(lZip)
            ' The ZIP is expected to contain the generated report first and then the annex.
            Assert.Equal({"2_Fichero API.pdf", "1_Albaran.pdf"}, lArchivo.Entries.Select(Function(e) e.Name))
        End Using
        Assert.Equal(10, Await Ciclo())  ' Pase_Estado: importe comprobado; la consulta lee "sent"
        ' The stub reports "sent", which the query table records as IdEstado 8.
        Assert.Equal(8, CInt(Entorno.Valor("SELECT IdEstado FROM FACe_Consultar_FacturasAPI")))

        Using lCliente As New HttpClient
            ' The stub's own endpoint changes the invoice state; .Result blocks, and
            ' EnsureSuccessStatusCode throws on a non-2xx reply.
            lCliente.PostAsync(pApi.Url & "sustituto/EstadoFactura?idFactura=A-" & pFactura & "&estado=accepted&registro=REG-7", New StringContent("")).Result.EnsureSuccessStatusCode()
        End Using
        ' This cycle's return value is ignored; only the refreshed query row is checked.
        Await Ciclo()
        Dim lConsulta As DataRow = Entorno.Consulta("SELECT * FROM FACe_Consultar_FacturasAPI").Rows(0)
        ' The row must now hold IdEstado 9 with the new state, the registry reference and the "A-"
        ' number given to the stub.
        Assert.Equal({"9", "accepted", "REG-7", "A-" & pFactura}, {lConsulta("IdEstado").ToString, lConsulta("State"), lConsulta("ToNetId"), lConsulta("NumberAPI")})
    End Function

    <Fact>
    Public Async Function UrlNoEncontradaVuelveAPendiente() As Task
        Entorno.Ejecutar("DELETE FROM ABH_Integraciones")
        ' Delete and reinsert so that the environment endpoint points at a path the stub does not
        ' serve, which gives a 404.
        Integracion(pApi.Url & "otra/", ServidoresApi.SECRETO)
        Pendiente(0)

        Assert.Equal(0, Await Ciclo())
        Assert.Contains("Error 404 - url no encontrada", Errores())
    End Function

    <Fact>
    Public Async Function ImporteDistintoEsError() As Task
        Pendiente(0)
        Assert.Equal(4, Await Ciclo())  ' sin adjuntos pasa directamente a Enviado
        Entorno.Ejecutar("UPDATE Facturas_Cli_Cab SET BaseImponible = 200")

        ' 121 and 242 are 1.21 times the bases of 100 and 200, so the amount the platform holds no
        ' longer matches the ERP after the update.
        Assert.Equal(6, Await Ciclo())
        Assert.Contains("El importe en la API (121) es distinto al importe en el ERP (242)", Errores())
    End Function

    <Fact>
    Public Async Function TokenRechazadoEsError() As Task
        ' A wrong secret makes the stub refuse the token, and the invoice goes to state 6.
        Entorno.Ejecutar("UPDATE ABH_Integraciones SET ClientSecret = 'otro'")
        Pendiente(0)

        Assert.Equal(6, Await Ciclo())
        Assert.Contains("Error obteniendo el token de autorización", Errores())
    End Function

    <Fact>
    Public Async Function ErrorDeFacturaQueLaPlataformaNoTieneVuelveAPendiente() As Task
        ' The row starts in error state 6; since the platform has no invoice for it, the cycle
        ' returns it to 0.
        Pendiente(6)

        Assert.Equal(0, Await Ciclo())
    End Function

End Class
