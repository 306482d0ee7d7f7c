Imports System.Net
Imports System.Text

''' <summary>
''' Reglas del correo por la API del ERP (CargaDatosOAuth2, APIOnline, ObtenerAhoraToken,
''' EnviarMailAPI) contra el sustituto de la API.
''' </summary>
Public Class OAuth2Tests
    Implements IClassFixture(Of ServidoresApi)

    ''' <summary>
    ''' xUnit makes one fixture for the whole class, so the mails it holds accumulate across tests;
    ''' TokenRechazadoNoSeEnvia therefore compares counts before and after.
    ''' </summary>
    Private ReadOnly pApi As ServidoresApi

    Public Sub New(aApi As ServidoresApi)
        pApi = aApi
        Entorno.Limpiar()
        ' The integration row holds the fixture's own user and password, so the token request
        ' succeeds unless a test changes them.
        Entorno.Ejecutar("INSERT INTO ABH_Integraciones (IdAplicacion, ClientId, UsuarioAPI, PasswordAPI) VALUES ('ABHOAuth2Graph', 'graph', @p0, @p1)", ServidoresApi.USUARIO, ServidoresApi.CLAVE)
    End Sub

    ' Manda un correo por la API de aUrl y devuelve el error, si lo hay
    Private Function Envia(aUrl As String) As Exception
        ' API_URL is stored before CargaDatosOAuth2 runs, which loads the OAuth2 data for the
        ' client built below.
        Entorno.Parametro("API_URL", aUrl)
        Dim lProcesos As New Procesos With {.EsServicio = True}
        With Global.My.MySettings.Default
            lProcesos.Server = .Server : lProcesos.BBDD = .BBDD : lProcesos.User = .User : lProcesos.Password = .Password
        End With
        lProcesos.CargaDatosOAuth2()
        ' Record.Exception returns Nothing when sending succeeds. Callers then read .Message on
        ' it, so an unexpected success shows up as a NullReferenceException.
        Return Record.Exception(Sub() lProcesos.EnviarMailAPI(New Procesos.MailParams With {.CorreoDestino = "cliente@ejemplo.es", .Asunto = "Prueba", .Mensaje = "<p>Hola</p>"}))
    End Function

    <Fact>
    Public Sub CorreoPendienteSalePorLaApiConSuPdf()
        ' These are the parameters _MandaEmail reads: the API URL, the folder of listings holding
        ' Factura.rpt, and a new temporary folder for files.
        For Each lParametro As String() In {({"ENVIO_CORREO_AUTOMATICO", "ON"}), ({"SERVIDOR_CORREO", "127.0.0.1"}), ({"CUENTA_CORREO", "envios@ejemplo.es"}),
                                            ({"SMTP_TIPO_CORREO", "3"}), ({"DIRECTORIO_EFACTURA", Path.GetTempPath()}), ({"NUM_FAC_ENVIO", "10"}), ({"API_URL", pApi.Url}),
                                            ({"PATHLISTADOS", Path.Combine(Entorno.Raiz, "tests", "datos")}), ({"PATHFICHEROS", Path.Combine(Path.GetTempPath(), "oauth2_" & Guid.NewGuid().ToString("N"))})}
            Entorno.Parametro(lParametro(0), lParametro(1))
        Next
        Entorno.Ejecutar("INSERT INTO Delegaciones (IdDelegacion, IdEmpresa) VALUES (0, 1)")
        Entorno.Ejecutar("INSERT INTO CEESI_Listados (Listado, Fichero) VALUES ('Factura', 'Factura.rpt')")
        ' A single pending invoice mail for company 1, delegation 0, whose listing 'Factura' maps
        ' to Factura.rpt through CEESI_Listados.
        Entorno.Ejecutar("INSERT INTO Envios_Mail_Pendientes (IdEmpresa, IdDelegacion, Objeto, IdDocObjeto, Tipo_Factura, Tipo_Envio, IdClasificacion, Descrip, TextoCab, TextoPie, EMAIL, Listado, WHEREList) VALUES (1, 0, 'Factura', 1, 1, 0, 1, 'Factura', 'Su factura', 'Adjuntamos su factura.', 'cliente@ejemplo.es', 'Factura', '{Facturas.IdFactura} = 1')")
        Dim lProcesos As New Procesos With {.EsServicio = True}
        With Global.My.MySettings.Default
            lProcesos.Server = .Server : lProcesos.BBDD = .BBDD : lProcesos.User = .User : lProcesos.Password = .Password
        End With

        ' _MandaEmail is called without CreaConexionSiNecesario, so it must open its own
        ' connection. A successful send marks the row with Enviado = 1.
        Assert.True(lProcesos._MandaEmail())
        Assert.Equal(1, CInt(Entorno.Valor("SELECT Enviado FROM Envios_Mail_Pendientes")))
        Dim lCorreo As MimeKit.MimeMessage = MimeKit.MimeMessage.Load(pApi.Correos().Single)
        Assert.Equal({"envios@ejemplo.es", "cliente@ejemplo.es"}, {lCorreo.From.Mailboxes.Single.Address, lCorreo.To.Mailboxes.Single.Address})
        Assert.EndsWith(".pdf", lCorreo.Attachments.OfType(Of MimeKit.MimePart).Single.FileName)
    End Sub

    <Fact>
    Public Sub ApiApagadaNoSeEnvia()
        ' No listener is started on this free port, so the availability check fails with "API
        ' OFFLINE".
        Assert.Contains("API OFFLINE", Envia("http://127.0.0.1:" & Entorno.PuertoLibre() & "/").Message)
    End Sub

    <Fact>
    Public Sub TokenRechazadoNoSeEnvia()
        ' With the wrong password the token is refused and the fixture must not receive another
        ' mail.
        Entorno.Ejecutar("UPDATE ABH_Integraciones SET PasswordAPI = 'otra'")
        Dim lCorreos As Integer = pApi.Correos().Length

        Assert.Contains("Usuario o contraseña de la API incorrectos", Envia(pApi.Url).Message)
        Assert.Equal(lCorreos, pApi.Correos().Length)
    End Sub

    <Fact>
    Public Sub RespuestaDeTokenSinResponseEsError()
        Dim lUrl As String = "http://127.0.0.1:" & Entorno.PuertoLibre() & "/"
        Using lEscucha As New HttpListener
            lEscucha.Prefixes.Add(lUrl)
            lEscucha.Start()
            ' Una API que responde a Alive y al token con un JSON sin "response"
            Task.Run(Sub()
                         For i As Integer = 1 To 2
                             Dim lContexto As HttpListenerContext = lEscucha.GetContext()
                             Dim lCuerpo() As Byte = Encoding.UTF8.GetBytes("{""token"":""x""}")
                             lContexto.Response.OutputStream.Write(lCuerpo, 0, lCuerpo.Length)
                             lContexto.Response.Close()
                         Next
                     End Sub)

            Assert.StartsWith("ObtenerToken (E)", Envia(lUrl).Message)
        End Using
    End Sub

End Class
