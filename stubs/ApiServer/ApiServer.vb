' Sustituto de las dos API HTTP que usa el servicio y que aquí no se pueden tener:
'  - la API de correo del ERP (API_URL): utils/Alive, token, token/refresh y mail/EnviaEMailOAuth2,
'    que manda el correo al servidor SMTP indicado (con MailKit);
'  - la plataforma de facturación electrónica B2B (EndPointLogin/EndPointEntorno):
'    <tenant>/oauth2/token y <tenant>/api/v1/Einvoicing/CreateInvoice, GetInformationInvoice y
'    AttachmentFiletoInvoice.
' Además, POST sustituto/EstadoFactura?idFactura=<Number>&estado=<State>[&registro=<NumeroRegistro>]
' cambia el estado de una factura guardada, como lo haría la plataforma (para pruebas).
' Un HttpListener en 127.0.0.1 que atiende las peticiones de una en una. Uso:
'   mono ApiServer.exe PUERTO CLIENT_ID CLIENT_SECRET USUARIO_API PASSWORD_API SMTP_HOST:PUERTO CUENTA_CORREO CARPETA
' CLIENT_ID/CLIENT_SECRET: credenciales B2B; USUARIO_API/PASSWORD_API: las del token de correo;
' CUENTA_CORREO: remitente y destinatario de un correo que no los indica; CARPETA: donde se guardan
' las facturas recibidas (<Id>.json) y sus adjuntos (<Id>_<fichero>).
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports MailKit.Net.Smtp
Imports MailKit.Security
Imports MimeKit
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Main reads the eight arguments and then serves requests forever, and Atiende routes each one by
''' method and path. Each token endpoint adds a GUID to its own in-memory dictionary with an expiry
''' one hour ahead. Every later call checks the bearer token against that dictionary, and a mail
''' refresh removes the old token. Invoices live only in pFacturas, so the other actions see only
''' invoices created since this process started. GetInformationInvoice and EstadoFactura match them
''' by Number, while AttachmentFiletoInvoice needs the GUID Id returned by CreateInvoice. An
''' exception in Atiende is answered as a 500 carrying its message.
''' </summary>
Public Module ApiServer

    Private Const VALIDEZ_TOKEN As Integer = 3600

    Private pClientId, pClientSecret, pUsuario, pPassword, pSmtpServidor, pCuenta, pCarpeta As String
    Private pSmtpPuerto As Integer
    Private ReadOnly pTokensCorreo As New Dictionary(Of String, Date)
    Private ReadOnly pTokensB2B As New Dictionary(Of String, Date)
    Private ReadOnly pFacturas As New List(Of Factura)

    ''' <summary>
    ''' Factura guardada en la plataforma, tal como la devuelve GetInformationInvoice.
    ''' </summary>
    Public Class Factura
        Public Property Id As String
        Public Property Number As String
        Public Property Total As Decimal
        Public Property State As String
        Public Property NumeroRegistro As String
        Public Property FechaActualizacionEstado As String
    End Class

    Public Sub Main(ByVal aArgumentos() As String)
        If aArgumentos.Length < 8 Then
            Console.Error.WriteLine("Uso: ApiServer.exe PUERTO CLIENT_ID CLIENT_SECRET USUARIO_API PASSWORD_API SMTP_HOST:PUERTO CUENTA_CORREO CARPETA")
            Environment.Exit(2)
        End If
        pClientId = aArgumentos(1)
        pClientSecret = aArgumentos(2)
        pUsuario = aArgumentos(3)
        pPassword = aArgumentos(4)
        pSmtpServidor = aArgumentos(5).Split(":"c)(0)
        pSmtpPuerto = CInt(aArgumentos(5).Split(":"c)(1))
        pCuenta = aArgumentos(6)
        pCarpeta = aArgumentos(7)
        Directory.CreateDirectory(pCarpeta)

        Dim lEscucha As New HttpListener
        lEscucha.Prefixes.Add("http://127.0.0.1:" & aArgumentos(0) & "/")
        lEscucha.Start()
        Console.WriteLine("ApiServer escuchando en http://127.0.0.1:" & aArgumentos(0) & "/")

        Do
            Dim lContexto As HttpListenerContext = lEscucha.GetContext()
            Try
                Atiende(lContexto)
            Catch ex As Exception
                ' La respuesta puede estar ya cerrada (p. ej. un POST sin longitud).
                Try
                    Responde(lContexto, 500, ex.Message)
                Catch
                End Try
            End Try
        Loop
    End Sub

    Private Sub Atiende(ByVal aContexto As HttpListenerContext)
        Dim lPeticion As HttpListenerRequest = aContexto.Request
        Dim lRuta As String = lPeticion.Url.AbsolutePath
        Dim lMetodo As String = lPeticion.HttpMethod
        Dim lAccion As Match = Regex.Match(lRuta, "^/[^/]+/api/v1/Einvoicing/(\w+)$")

        If lMetodo = "GET" AndAlso lRuta = "/utils/Alive" Then
            Responde(aContexto, 200, "true")
        ElseIf lMetodo = "PUT" AndAlso lRuta = "/token" Then
            Dim lDatos As JObject = JObject.Parse(LeeCuerpo(lPeticion))
            If CStr(lDatos("username")) = pUsuario AndAlso CStr(lDatos("password")) = pPassword Then
                RespondeTokenCorreo(aContexto)
            Else
                Responde(aContexto, 401, "Usuario o contraseña de la API incorrectos")
            End If
        ElseIf lMetodo = "POST" AndAlso lRuta = "/token/refresh" Then
            Dim lToken As String = TokenPortador(lPeticion)
            If TokenValido(pTokensCorreo, lToken) Then
                pTokensCorreo.Remove(lToken)
                RespondeTokenCorreo(aContexto)
            Else
                Responde(aContexto, 401, "Token no válido")
            End If
        ElseIf lMetodo = "POST" AndAlso lRuta = "/mail/EnviaEMailOAuth2" Then
            If Not TokenValido(pTokensCorreo, TokenPortador(lPeticion)) Then
                Responde(aContexto, 401, "Token no válido")
            Else
                EnviaCorreo(JObject.Parse(LeeCuerpo(lPeticion)))
                Responde(aContexto, 200, "{""response"":""Enviado""}")
            End If
        ElseIf lMetodo = "POST" AndAlso Regex.IsMatch(lRuta, "^/[^/]+/oauth2/token$") Then
            RespondeTokenB2B(aContexto)
        ElseIf lAccion.Success Then
            If Not TokenValido(pTokensB2B, TokenPortador(lPeticion)) Then
                Responde(aContexto, 401, "Token no válido")
            Else
                AtiendeEinvoicing(aContexto, lMetodo & " " & lAccion.Groups(1).Value)
            End If
        ElseIf lMetodo = "POST" AndAlso lRuta = "/sustituto/EstadoFactura" Then
            Dim lFacturas = pFacturas.Where(Function(f) f.Number = lPeticion.QueryString("idFactura")).ToList
            For Each lFactura In lFacturas
                lFactura.State = lPeticion.QueryString("estado")
                If lPeticion.QueryString("registro") IsNot Nothing Then lFactura.NumeroRegistro = lPeticion.QueryString("registro")
                lFactura.FechaActualizacionEstado = Date.Now.ToString("yyyy-MM-dd HH:mm:ss")
            Next
            Responde(aContexto, If(lFacturas.Count > 0, 200, 404), JsonConvert.SerializeObject(lFacturas))
        Else
            Responde(aContexto, 404, "No encontrado: " & lMetodo & " " & lRuta)
        End If
    End Sub

    ''' <summary>
    ''' Acciones de la plataforma B2B, ya con un token válido.
    ''' </summary>
    Private Sub AtiendeEinvoicing(ByVal aContexto As HttpListenerContext, ByVal aAccion As String)
        Dim lPeticion As HttpListenerRequest = aContexto.Request

        Select Case aAccion
            Case "POST CreateInvoice"
                Dim lJson As String = LeeCuerpo(lPeticion)
                Dim lDatos As JObject = JObject.Parse(lJson)
                If lDatos("Number") Is Nothing OrElse lDatos("Total") Is Nothing Then
                    Responde(aContexto, 400, "La factura debe llevar Number y Total")
                    Return
                End If
                Dim lFactura As New Factura With {
                    .Id = Guid.NewGuid().ToString("N"),
                    .Number = CStr(lDatos("Number")),
                    .Total = CDec(lDatos("Total")),
                    .State = "sent",
                    .FechaActualizacionEstado = Date.Now.ToString("yyyy-MM-dd HH:mm:ss")}
                pFacturas.Add(lFactura)
                File.WriteAllText(Path.Combine(pCarpeta, lFactura.Id & ".json"), lJson)
                Responde(aContexto, 201, JsonConvert.SerializeObject(lFactura))

            Case "GET GetInformationInvoice"
                Dim lFacturas = pFacturas.Where(Function(f) f.Number = lPeticion.QueryString("idFactura")).ToList
                Responde(aContexto, 200, JsonConvert.SerializeObject(New With {.Invoices = lFacturas}))

            Case "POST AttachmentFiletoInvoice"
                Dim lFactura As Factura = pFacturas.FirstOrDefault(Function(f) f.Id = lPeticion.QueryString("idFacturaAPI"))
                If lFactura Is Nothing Then
                    Responde(aContexto, 404, "No existe la factura " & lPeticion.QueryString("idFacturaAPI"))
                    Return
                End If
                ' El cuerpo multipart/form-data se lee con MimeKit; el fichero va en el campo "fichero".
                Dim lCuerpo As MimeEntity = MimeEntity.Load(ContentType.Parse(lPeticion.ContentType), lPeticion.InputStream)
                Dim lParte As MimePart = TryCast(lCuerpo, Multipart)?.OfType(Of MimePart).FirstOrDefault(Function(p) p.ContentDisposition?.Parameters("name") = "fichero")
                If lParte Is Nothing Then
                    Responde(aContexto, 400, "Falta el campo fichero")
                    Return
                End If
                Dim lNombre As String = If(lParte.FileName, "fichero")
                lNombre = lNombre.Substring(lNombre.LastIndexOfAny({"\"c, "/"c}) + 1)
                Using lSalida As FileStream = File.Create(Path.Combine(pCarpeta, lFactura.Id & "_" & lNombre))
                    lParte.Content.DecodeTo(lSalida)
                End Using
                Responde(aContexto, 200, JsonConvert.SerializeObject(lFactura))

            Case Else
                Responde(aContexto, 404, "Acción desconocida: " & aAccion)
        End Select
    End Sub

    ''' <summary>
    ''' Token OAuth2 de credenciales de cliente (Basic clientId:clientSecret). Sin las credenciales
    ''' con que se arrancó responde 401 sin cuerpo.
    ''' </summary>
    Private Sub RespondeTokenB2B(ByVal aContexto As HttpListenerContext)
        Dim lCabecera As String = If(aContexto.Request.Headers("Authorization"), "")
        Dim lCredenciales As String = ""
        If lCabecera.StartsWith("Basic ") Then lCredenciales = Encoding.UTF8.GetString(Convert.FromBase64String(lCabecera.Substring(6).Trim))
        If lCredenciales <> pClientId & ":" & pClientSecret Then
            Responde(aContexto, 401, "")
            Return
        End If
        Dim lToken As String = NuevoToken(pTokensB2B)
        Responde(aContexto, 200, JsonConvert.SerializeObject(New With {.access_token = lToken, .token_type = "Bearer", .expires_in = VALIDEZ_TOKEN}))
    End Sub

    Private Sub RespondeTokenCorreo(ByVal aContexto As HttpListenerContext)
        Responde(aContexto, 200, JsonConvert.SerializeObject(New With {.response = NuevoToken(pTokensCorreo)}))
    End Sub

    ''' <summary>
    ''' Manda por SMTP el correo de MailParams; sin remitente o sin destinatario usa la cuenta con que
    ''' se arrancó. Los adjuntos llegan en Base64 en FicheroDocumento, con su nombre en Descrip.
    ''' </summary>
    Private Sub EnviaCorreo(ByVal aDatos As JObject)
        Dim lMensaje As New MimeMessage
        Dim lCuerpo As New BodyBuilder With {.HtmlBody = CStr(aDatos("Mensaje"))}

        AñadeDirecciones(lMensaje.From, If(String.IsNullOrEmpty(CStr(aDatos("CorreoOrigen"))), pCuenta, CStr(aDatos("CorreoOrigen"))))
        AñadeDirecciones(lMensaje.To, If(String.IsNullOrEmpty(CStr(aDatos("CorreoDestino"))), pCuenta, CStr(aDatos("CorreoDestino"))))
        AñadeDirecciones(lMensaje.Cc, CStr(aDatos("CC")))
        AñadeDirecciones(lMensaje.Bcc, CStr(aDatos("CCO")))
        lMensaje.Subject = If(CStr(aDatos("Asunto")), "")

        If aDatos("Adjuntos")?.Type = JTokenType.Array Then
            For Each lAdjunto As JToken In aDatos("Adjuntos")
                Dim lNombre As String = CStr(lAdjunto("Descrip"))
                lCuerpo.Attachments.Add(If(String.IsNullOrEmpty(lNombre), "adjunto", lNombre), Convert.FromBase64String(CStr(lAdjunto("FicheroDocumento"))))
            Next
        End If
        lMensaje.Body = lCuerpo.ToMessageBody()

        Using lSmtp As New SmtpClient
            lSmtp.Connect(pSmtpServidor, pSmtpPuerto, SecureSocketOptions.None)
            lSmtp.Send(lMensaje)
            lSmtp.Disconnect(True)
        End Using
    End Sub

    Private Sub AñadeDirecciones(ByVal aLista As InternetAddressList, ByVal aDirecciones As String)
        For Each lDireccion As String In If(aDirecciones, "").Split({";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
            aLista.Add(MailboxAddress.Parse(lDireccion.Trim))
        Next
    End Sub

    Private Function NuevoToken(ByVal aTokens As Dictionary(Of String, Date)) As String
        Dim lToken As String = Guid.NewGuid().ToString("N")
        aTokens(lToken) = Date.Now.AddSeconds(VALIDEZ_TOKEN)
        Return lToken
    End Function

    Private Function TokenValido(ByVal aTokens As Dictionary(Of String, Date), ByVal aToken As String) As Boolean
        Return aToken.Length > 0 AndAlso aTokens.ContainsKey(aToken) AndAlso aTokens(aToken) > Date.Now
    End Function

    Private Function TokenPortador(ByVal aPeticion As HttpListenerRequest) As String
        Dim lCabecera As String = If(aPeticion.Headers("Authorization"), "")
        Return If(lCabecera.StartsWith("Bearer "), lCabecera.Substring(7).Trim, "")
    End Function

    Private Function LeeCuerpo(ByVal aPeticion As HttpListenerRequest) As String
        Using lLector As New StreamReader(aPeticion.InputStream, Encoding.UTF8)
            Return lLector.ReadToEnd()
        End Using
    End Function

    Private Sub Responde(ByVal aContexto As HttpListenerContext, ByVal aCodigo As Integer, ByVal aTexto As String)
        Dim lBytes() As Byte = Encoding.UTF8.GetBytes(aTexto)
        aContexto.Response.StatusCode = aCodigo
        aContexto.Response.ContentType = "application/json; charset=utf-8"
        aContexto.Response.ContentLength64 = lBytes.Length
        aContexto.Response.OutputStream.Write(lBytes, 0, lBytes.Length)
        aContexto.Response.OutputStream.Close()
    End Sub

End Module
