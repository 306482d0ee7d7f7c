' Checks that the configured REST API answers, builds JSON requests with an optional bearer token,
' loads OAuth2 credentials from the database, requests tokens and drives automatic FACe
' submissions. APIOnline stores the normalised base address in pAPIURL, and ObtenerAhoraToken
' later uses it. CargaDatosOAuth2 fills pTokenParams and sets pOAuth2, and ObtenerAhoraToken sends
' pTokenParams as its JSON body. For that reason APIOnline and CargaDatosOAuth2 must both run
' before a token request. _APIFACe works through the shared pCn connection and hands each eligible
' row to Peticion_APIFACeAsync.
Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports System.Data
Imports System.Text
Imports System.Drawing.Printing
Imports System.Net
Imports System.Threading
Imports MimeKit
Imports MailKit.Net.Smtp
Imports System.Net.Mail
Imports System.Threading.Tasks
Imports MimeKit.Text
Imports MailKit
Imports MailKit.Net.Imap
Imports MailKit.Search
Imports MailKit.Security
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json.Linq
Imports System.Web.UI
Imports System.Web
Imports Newtonsoft.Json
Imports System.ComponentModel.DataAnnotations

Partial Public Class Procesos
    Private Function APIOnline(ct As CancellationToken) As Boolean
        Try
            pAPIURL = pCn.DameValorCampo("SELECT Valor FROM CEESI_Configuracion WHERE Parametro = 'API_URL'", "").ToString
            If Not pAPIURL.EndsWith("/") Then pAPIURL += "/"
            Dim request As HttpRequestMessage = GetRequestHeader(HttpMethod.Get, $"{pAPIURL}utils/Alive", "")
            Dim handler As New HttpClientHandler With {
                .ClientCertificateOptions = ClientCertificateOption.Manual
            }
            ' The callback is set through ServicePointManager, so it is process-wide and accepts a
            ' server certificate only when there are no policy errors.
            ServicePointManager.ServerCertificateValidationCallback = AddressOf AcceptValidCertificates
            Using client As New HttpClient(handler)
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
                ' Blocking on .Result wraps any failure inside the task in an AggregateException,
                ' so the first catch flattens those messages.
                Using response As HttpResponseMessage = client.SendAsync(request, ct).Result
                    Using content As HttpContent = response.Content
                        If Not response.IsSuccessStatusCode Then
                            Throw New Exception(response.StatusCode.ToString & ": " & response.ReasonPhrase & " " & response.ToString)
                        End If
                    End Using
                End Using
            End Using
            Return True
        Catch AE As AggregateException
            Throw New Exception($"APIOnline (AE):  API OFFLINE {ExcepcionesAgregadas(AE)}")
        Catch CE As OperationCanceledException
            Throw New Exception($"APIOnline (CE): API OFFLINE {CE.Message}")
        Catch ex As Exception
            Throw New Exception($"APIOnline (E):  API OFFLINE {ex.Message}")
        End Try
    End Function
    ''' <summary>
    ''' Only the direct InnerExceptions are read, not deeper nesting. An empty collection gives "".
    ''' Two inner messages "A" and "B" give "Errores: A. B. ".
    ''' </summary>
    Public Function ExcepcionesAgregadas(Excepcion As AggregateException) As String
        Dim Resul As String = ""

        Try
            For Each ex In Excepcion.InnerExceptions
                If Resul = "" Then Resul = "Errores: "
                Resul += ex.Message & ". "
            Next

            Return Resul
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Every request asks for a JSON reply. VB string comparison treats Nothing like "", so a null
    ''' or empty token leaves out the Authorization header.
    ''' </summary>
    Private Function GetRequestHeader(method As HttpMethod, url As String, Token As String) As HttpRequestMessage
        Try
            Dim Resul = New HttpRequestMessage(method, url)

            Resul.Headers.Add("Accept", "application/json")
            If Token <> "" Then Resul.Headers.Authorization = New AuthenticationHeaderValue("Bearer", Token)

            Return Resul
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function AcceptValidCertificates(sender As Object, certification As X509Certificate, chain As X509Chain, sslPolicyErrors As SslPolicyErrors) As Boolean
        Return sslPolicyErrors = SslPolicyErrors.None
    End Function
    ''' <summary>
    ''' Looks for a Graph or Google OAuth2 integration that has a non-empty ClientId and belongs
    ''' either to every company (-1) or to the configured one. Only the first returned row is used,
    ''' and no ORDER BY decides which one that is. Null columns become empty strings, and pOAuth2
    ''' records whether a row was found.
    ''' </summary>
    Public Sub CargaDatosOAuth2()
        Dim pError As String = ""
        Dim DtCred As DataTable = Nothing

        CreaConexionSiNecesario()

        DtCred = pCn.OpenDataTable("SELECT UsuarioAPI, PasswordAPI FROM ABH_Integraciones WHERE (IdAplicacion = 'ABHOAuth2Graph' OR IdAplicacion = 'ABHOAuth2Google') AND IsNull(ClientId, '') <> '' AND (IdEmpresa = -1 OR IdEmpresa = " & My.Settings.IdEmpresa.ToString & ")", pError)
        If DtCred.Rows.Count > 0 Then
            Dim dr = DtCred.Rows(0)

            Dim UsuarioAPI = If(dr.IsNull("UsuarioAPI"), String.Empty, dr("UsuarioAPI").ToString)
            Dim PasswordAPI = If(dr.IsNull("PasswordAPI"), String.Empty, dr("PasswordAPI").ToString)

            pTokenParams.username = UsuarioAPI
            pTokenParams.password = PasswordAPI
            pTokenParams.Equipo = Environment.MachineName
            pOAuth2 = True
        Else
            pOAuth2 = False
        End If
    End Sub

    ''' <summary>
    ''' Sends pTokenParams as JSON to pAPIURL plus the given controller action, with the current
    ''' pAPIToken as bearer, and returns the "response" member of the reply. If that member is
    ''' missing, the ToString call fails and the error surfaces as "ObtenerToken (E)".
    ''' </summary>
    Private Function ObtenerAhoraToken(MetodoHTTP As HttpMethod, AccionControlador As String) As String
        Try
            Dim request As HttpRequestMessage = GetRequestHeader(MetodoHTTP, pAPIURL & AccionControlador, pAPIToken)

            ' The check runs before anything is sent, so an empty API user fails with a
            ' configuration message instead of a server rejection.
            If String.IsNullOrEmpty(pTokenParams.username) Then
                Throw New Exception("Debe configurar un usuario API en la integración OAuth2 en Ahora ERP para poder enviar mediante OAuth2")
            End If

            request.Content = New StringContent(JsonConvert.SerializeObject(pTokenParams), System.Text.Encoding.UTF8, "application/json")

            Dim handler As New HttpClientHandler With {
                .ClientCertificateOptions = ClientCertificateOption.Manual
            }
            ServicePointManager.ServerCertificateValidationCallback = AddressOf AcceptValidCertificates
            Using client As New HttpClient(handler)
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
                Using response As HttpResponseMessage = client.SendAsync(request).Result
                    Using content As HttpContent = response.Content
                        ' The body is read before the status is checked, so the error text for a
                        ' failed request includes the server's reply.
                        Dim data = content.ReadAsStringAsync().Result

                        If Not response.IsSuccessStatusCode Then
                            Throw New Exception(response.StatusCode.ToString & ": " & response.ReasonPhrase & ". " & data)
                        End If

                        Dim jsonResponse = JObject.Parse(data)
                        Return jsonResponse.SelectToken("response").ToString
                    End Using
                End Using
            End Using
        Catch AE As AggregateException
            Throw New Exception($"ObtenerToken (AE): {ExcepcionesAgregadas(AE)}")
        Catch CE As OperationCanceledException
            Throw New Exception($"ObtenerToken (CE): {CE.Message}")
        Catch ex As Exception
            Throw New Exception($"ObtenerToken (E): {ex.Message}")
        End Try
    End Function
    ''' <summary>
    ''' Mail payload type. The Required attributes are data annotations and only take effect when a
    ''' validator inspects an instance.
    ''' </summary>
    Public Class MailParams
        <Required>
        Public Property IdEmpresa As Integer
        <Required>
        Public Property CorreoOrigen As String
        <Required>
        Public Property CorreoDestino As String
        <Required>
        Public Property CC As String
        <Required>
        Public Property CCO As String
        <Required>
        Public Property Asunto As String
        <Required>
        Public Property Mensaje As String
        <Required>
        Public Property Adjuntos As List(Of Registro)
        <Required>
        Public Property GuardarEnEnviados As Boolean
    End Class
    ''' <summary>
    ''' Makes sure the connection is open, then runs the unlock procedure. An unlock failure is
    ''' logged and processing continues. When an exception is caught, the function logs it and falls
    ''' through, so the Boolean result is False.
    ''' </summary>
    Public Async Function _APIFACe() As Task(Of Boolean)
        Try
            Dim ip() As SqlParameter
            Dim dtPendientes As DataTable
            Dim dr As DataRow

            If pCn Is Nothing Then pCn = New AhoraConexion(Server, BBDD, User, Password)
            If pCn.Estado() <> ConnectionState.Open Then
                If Not pCn.Conectar(_pError) Then
                    Gestiona_Error(1, "Impresion_Ahora._APIFACe", _pError, True, False, False, Nothing, "Error conectando con la base de datos", _pError)
                    Return False
                End If
            End If

            ReDim ip(0)
            If Not pCn.EjecutaStoredProcedure("pFACE_SRV_desbloquear", ip, _pError) Then
                Gestiona_Error(1, "Impresion_Ahora._APIFACe", "Error desbloqueando pendientes", True, False, False, Nothing, "Error gestionando petición a la API", _pError)
            End If
            dtPendientes = pCn.OpenDataTable("SELECT * FROM vFACe_Automaticos", _pError)
            ' The pending rows are read first and then those same rows are flagged Enviado = 1, so
            ' the loop works from the snapshot in dtPendientes. Rows skipped below for a blank
            ' email or a wrong type are flagged as well.
            If dtPendientes.Rows.Count > 0 Then pCn.ExecuteSql("UPDATE FP SET Enviado = 1 FROM FACe_Pendientes FP WHERE EXISTS (SELECT 1 FROM vFACe_Automaticos V WHERE V.IdDoc = FP.IdDoc) AND FP.IdDoc IN (" & String.Join(",", dtPendientes.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("IdDoc")))) & ")", Nothing)

            For Each dr In dtPendientes.Rows
                Dim TipoFactura As Integer = dr("Tipo_Factura")
                Dim TipoEnvio As Integer = dr("Tipo_Envio")
                Dim Email As String = dr("EMAIL").ToString.Replace(";", ",").Replace(" ", "")
                Email = Email.Trim(",".ToCharArray())
                ' Rows with no address were already flagged Enviado = 1 above, so they are logged
                ' here and not retried automatically.
                If IsBlank(Email) Then
                    Gestiona_Error(1, "Impresion_Ahora._APIFACe", "Error con el email de contacto: Se debe añadir un email", True, False, False, dr, "Error con el email de destino", "Se debe añadir un email")
                    Continue For
                End If
                ' Only invoice type 1 with send type 2 is submitted. A five-second pause separates
                ' consecutive submissions.
                If (TipoFactura = 1 AndAlso TipoEnvio = 2) Then
                    Peticion_APIFACeAsync(dr)
                    Await Task.Delay(5000)
                Else
                    Gestiona_Error(1, "Impresion_Ahora._APIFACe", "Error con el tipo de factura o el tipo de envío", True, False, False, dr, "Error con el tipo de factura o el tipo de envío", "Error FACe Automático")
                End If
            Next

            ' This second pass reads a different view and sends every row without the email or
            ' type checks, and without the Enviado update used for the first set.
            Dim dtGeneradas As DataTable = pCn.OpenDataTable("SELECT * FROM vFACe_Registrar_Facturas", _pError)

            For Each dr In dtGeneradas.Rows
                Peticion_APIFACeAsync(dr)
                Await Task.Delay(5000)
            Next

            Return True
        Catch ex As Exception
            Gestiona_Error("Impresion_Ahora._APIFACe", ex.Message, True, False, False, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Performs a client-credentials grant. The Basic header carries "clientId:clientSecret" passed
    ''' through EncodeStrToBase64, and the scope travels as form data. For login base "L" and tenant
    ''' "T", the post goes to "L/T/oauth2/token".
    ''' </summary>
    Public Async Function ObtenerToken(urlLogin As String, tenantId As String, clientId As String, clientSecret As String, scope As String) As Task(Of RespuestaLogin)
        Try
            Dim httpClient As New HttpClient()
            Dim requestBody As New Dictionary(Of String, String) From {
                {"grant_type", "client_credentials"},
                {"scope", scope}
            }

            httpClient.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Basic", EncodeStrToBase64($"{clientId}:{clientSecret}"))
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            If Not urlLogin.EndsWith("/") Then urlLogin += "/"

            Dim response As HttpResponseMessage = Await httpClient.PostAsync($"{urlLogin}{tenantId}/oauth2/token", New FormUrlEncodedContent(requestBody))

            Dim responseContent As String = Await response.Content.ReadAsStringAsync()
            ' The status code is not inspected, so the body is deserialized into RespuestaLogin
            ' whatever the server answered.
            Return JsonConvert.DeserializeObject(Of RespuestaLogin)(responseContent)
        Catch ex As Exception
            Throw
        End Try
    End Function
End Class
