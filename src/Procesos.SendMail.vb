' Builds MIME mail messages from address strings, an HTML body and a list of Registro attachments,
' sends them with MailKit's SMTP client or through EnviaCorreoClasicoPorOAuth2 when pOAuth2 is
' set, then saves a copy of the message through Save_Message2. Both functions follow the same
' path: normalize and split addresses, build the message and attachments, read the server as
' "host[:port]", fall back to the default port stored in Envios_SMTP_Tipos through pCn, connect
' according to the SMTP type, send, then save. Neither throws to the caller; each reports failure
' by returning False with the text in aError. SendMail adds address validation, renamed attachment
' copies that are deleted on failure, and a saved copy for every record, where SendMail2 saves
' only the first record's copy.
Imports MailKit
Imports MimeKit
Imports System.IO
Imports Newtonsoft.Json
Imports System.Net
Imports System.Net.Http

Partial Public Class Procesos

#Region "Intercambios entidades"

    ''' <summary>
    ''' Returns True once the message is sent and saved. Any exception, including a null address
    ''' string or a failing attachment, sets aError and returns False. When EsServicio is set, the
    ''' error is also logged under "Impresion_Ahora.SendTemplateMail2".
    ''' </summary>
    Public Function SendMail2(aPara As String, aCC As String, aCCO As String, aAsunto As String, aSaludo As String, aCorporativo As String, aPosTextoCorp As Boolean, aServidor As String, aMailFrom As String, aUsuario As String, aPwd As String,
                                         aTipoSMTP As Integer, ByRef aRegistros As List(Of Registro), ByRef aError As String) As Boolean
        Try
            Dim lPuerto As Integer
            Dim lServidor As String = ""
            Dim lCuerpo As String

            aPara = aPara.Replace(";", ",").Replace(" ", "")
            Dim lPara As String() = aPara.Split(New String() {",", ";"}, StringSplitOptions.RemoveEmptyEntries)
            aCC = aCC.Replace(";", ",").Replace(" ", "")
            Dim lCC As String() = aCC.Split(New String() {",", ";"}, StringSplitOptions.RemoveEmptyEntries)
            aCCO = aCCO.Replace(";", ",").Replace(" ", "")
            Dim lCCO As String() = aCCO.Split(New String() {",", ";"}, StringSplitOptions.RemoveEmptyEntries)

            Dim MailMessage = New MimeMessage()

            ' Addresses are not validated here, and each address is also used as its own display
            ' name.
            For Each lTo As String In lPara
                MailMessage.To.Add(New MailboxAddress(lTo, lTo))
            Next
            For Each lDirCc As String In lCC
                MailMessage.Cc.Add(New MailboxAddress(lDirCc, lDirCc))
            Next
            For Each lBcc As String In lCCO
                MailMessage.Bcc.Add(New MailboxAddress(lBcc, lBcc))
            Next
            MailMessage.From.Add(New MailboxAddress(aMailFrom, aMailFrom))

            MailMessage.Subject = aAsunto

            ' With aPosTextoCorp True, the corporate text goes before the greeting. For example,
            ' greeting "Hola" and corporate "Firma" give "FirmaHola". With it False, they give
            ' "HolaFirma". With no corporate text, the body is only the greeting.
            If aCorporativo.Length > 0 Then
                If aPosTextoCorp Then
                    lCuerpo = aCorporativo + aSaludo
                Else
                    lCuerpo = aSaludo + aCorporativo
                End If
            Else
                lCuerpo = aSaludo
            End If

            ' The HTML is the real body. The "." text part gives the message a minimal plain-text
            ' alternative.
            Dim bodyBuilder = New BodyBuilder With {
                        .HtmlBody = lCuerpo,
                        .TextBody = "."
                            }
            For Each lRegistro As Registro In aRegistros
                Try
                    ' Attachments.Add reads the file at FicheroDocumento, and the name the
                    ' recipient sees is then replaced by Descrip. The first attachment that fails
                    ' aborts the whole send before any connection is made.
                    Dim lAt As MimeEntity = bodyBuilder.Attachments.Add(lRegistro.FicheroDocumento)
                    If lAt IsNot Nothing Then lAt.ContentDisposition.FileName = lRegistro.Descrip
                Catch ex As Exception
                    aError = ex.Message
                    Return False
                End Try
            Next
            MailMessage.Body = bodyBuilder.ToMessageBody

            ' "smtp.host:587" gives server "smtp.host" and port 587. Without a colon, the port
            ' stays 0 for the lookup below. A non-numeric port makes Integer.Parse throw into the
            ' outer handler. Pieces after a second colon are ignored.
            Dim lSrv() As String = Split(aServidor, ":")
            If lSrv.GetLength(0) = 1 Then
                lServidor = lSrv(0)
            Else
                lServidor = lSrv(0)
                lPuerto = Integer.Parse(lSrv(1))
            End If

            ' The default port comes from the row of Envios_SMTP_Tipos whose IdTipo matches the
            ' SMTP type. A missing or non-numeric value throws into the outer handler. This lookup
            ' also runs when OAuth2 will be used.
            If lPuerto = 0 Then
                lPuerto = Integer.Parse(pCn.DameValorCampo("SELECT PuertoDefecto FROM Envios_SMTP_Tipos WHERE IdTipo = " & aTipoSMTP.ToString, "").ToString)
            End If

            If pOAuth2 Then
                EnviaCorreoClasicoPorOAuth2(MailMessage)
            Else
                Using SmtpService = New MailKit.Net.Smtp.SmtpClient
                    Dim lCred As New System.Net.NetworkCredential(aUsuario, aPwd)
                    ' Type 0 connects unencrypted and always authenticates. Type 1 uses STARTTLS
                    ' and always authenticates. Type 2 uses TLS from the start and authenticates
                    ' only if the server advertises AUTH. Type 3 connects unencrypted without
                    ' logging in. Any other value lets MailKit pick the security mode and
                    ' authenticates only if AUTH is offered.
                    Select Case aTipoSMTP
                        Case 0
                            SmtpService.Connect(lServidor, lPuerto, MailKit.Security.SecureSocketOptions.None)
                            SmtpService.Authenticate(lCred)
                        Case 1    'STARTTLS
                            SmtpService.Connect(lServidor, lPuerto, MailKit.Security.SecureSocketOptions.StartTls)
                            SmtpService.Authenticate(lCred)
                        Case 2    'TLS Implícito
                            SmtpService.Connect(lServidor, lPuerto, MailKit.Security.SecureSocketOptions.SslOnConnect)
                            If SmtpService.Capabilities.HasFlag(MailKit.Net.Smtp.SmtpCapabilities.Authentication) Then
                                SmtpService.Authenticate(lCred)
                            End If
                        Case 3    'Sin autenticación
                            SmtpService.Connect(lServidor, lPuerto, MailKit.Security.SecureSocketOptions.None)
                        Case Else
                            SmtpService.Connect(lServidor, lPuerto, MailKit.Security.SecureSocketOptions.Auto)
                            If SmtpService.Capabilities.HasFlag(MailKit.Net.Smtp.SmtpCapabilities.Authentication) Then
                                SmtpService.Authenticate(lCred)
                            End If
                    End Select

                    SmtpService.Send(MailMessage)
                    ' Disconnect(True) sends QUIT before the Using block disposes the client.
                    SmtpService.Disconnect(True)
                End Using
            End If

            Dim lCarpetaEmail As String = ""
            ' Only the first record's FicheroEmail is used. Its folder, given a trailing
            ' backslash, and its file name are passed separately to Save_Message2. Because saving
            ' comes after sending, a save failure returns False even though the mail has gone out.
            If aRegistros.Count > 0 AndAlso Not IsBlank(aRegistros(0).FicheroEmail) Then
                lCarpetaEmail = Path.GetDirectoryName(aRegistros(0).FicheroEmail)
                If Right(lCarpetaEmail, 1) <> "\" Then lCarpetaEmail = lCarpetaEmail & "\"
                Save_Message2(MailMessage, lCarpetaEmail, Path.GetFileName(aRegistros(0).FicheroEmail))
            End If

            Return True

        Catch ex As Exception
            aError = ex.Message
            If EsServicio Then Gestiona_Error("Impresion_Ahora.SendTemplateMail2", ex, True, False, False)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns True once the message is sent and the copies are saved. Otherwise it returns False
    ''' with aError set, deletes any attachment copies it made, and logs when EsServicio is set.
    ''' aConexion is adopted only when pCn is not already set. aTest changes only the name the error
    ''' is logged under.
    ''' </summary>
    Public Function SendMail(aMail As String, aCC As String, aCCO As String, aAsunto As String, aMsg As String, lServidor As String, aMailFrom As String, lUsuario As String, lPwd As String, lTipoSMTP As Integer,
                             ByRef aRegistros As List(Of Registro), ByRef aError As String, Optional aConexion As AhoraConexion = Nothing, Optional aTest As Boolean = False) As Boolean

        Dim lPuerto As Integer
        Dim lServ As String = ""
        Dim lCarpetaEmail As String = ""
        Dim lCC As String = ""
        Dim lCCO As String = ""

        Dim MailMessage As MimeMessage = Nothing
        Dim lListaFicherosTemporales As New List(Of String)

        If aConexion IsNot Nothing And pCn Is Nothing Then
            pCn = aConexion
        End If

        Try
            aMail = aMail.Replace(";", ",").Replace(" ", "")
            Dim lPara As String() = aMail.Split(New String() {",", ";"}, StringSplitOptions.RemoveEmptyEntries)

            MailMessage = New MimeMessage()

            For Each lTo As String In lPara
                ' Each address must pass IsValidEmailFormat. The first bad one throws, and its
                ' message, naming the address, reaches aError through the outer handler.
                If IsValidEmailFormat(lTo) Then
                    MailMessage.To.Add(New MailboxAddress(lTo, lTo))
                Else
                    Throw New Exception($"La dirección ""{lTo}"" del destinatario tiene un formato incorrecto. No es posible usarla para el envío.")
                End If
            Next

            ' Len of a null string is 0, so a null or empty copy list is skipped here, where
            ' SendMail2 would fail on it.
            If Len(aCC) > 0 Then
                lCC = aCC.Replace(";", ",").Replace(" ", "")
                Dim lListaCC As String() = lCC.Split(New String() {",", ";"}, StringSplitOptions.RemoveEmptyEntries)
                For Each lTo As String In lListaCC
                    If IsValidEmailFormat(lTo) Then
                        MailMessage.Cc.Add(New MailboxAddress(lTo, lTo))
                    Else
                        Throw New Exception($"La dirección ""{lTo}"" de la copia tiene un formato incorrecto. No es posible usarla para el envío.")
                    End If
                Next
            End If

            If Len(aCCO) > 0 Then
                lCCO = aCCO.Replace(";", ",").Replace(" ", "")
                Dim lListaCCO As String() = lCCO.Split(New String() {",", ";"}, StringSplitOptions.RemoveEmptyEntries)
                For Each lTo As String In lListaCCO
                    If IsValidEmailFormat(lTo) Then
                        MailMessage.Bcc.Add(New MailboxAddress(lTo, lTo))
                    Else
                        Throw New Exception($"La dirección ""{lTo}"" de la copia oculta tiene un formato incorrecto. No es posible usarla para el envío.")
                    End If
                Next
            End If

            ' The message needs at least one recipient in To, Cc or Bcc. An address string made
            ' only of separators, such as ";;", ends up here.
            If MailMessage.To.Count = 0 AndAlso MailMessage.Cc.Count = 0 AndAlso MailMessage.Bcc.Count = 0 Then
                Throw New Exception($"No se ha indicado ninguna dirección de correo válida. No es posible enviar el mensaje.")
            End If
            MailMessage.From.Add(New MailboxAddress(aMailFrom, aMailFrom))

            MailMessage.Subject = aAsunto

            Dim bodyBuilder = New BodyBuilder With {
                    .HtmlBody = aMsg,
                    .TextBody = "."
                            }

            Dim lRuta As String
            Dim lExt As String
            Dim lNum As Long

            ' With a blank Descrip, the document file is attached as it is. Otherwise Descrip is
            ' taken as a path: the document is copied there, or, if a file already exists there,
            ' to the first free numbered name. For example, with Descrip "C:\t\Factura.pdf"
            ' already present, the copy tries "C:\t\Factura_1.pdf", then "_2" and so on. Each copy
            ' path is recorded so it can be deleted on failure.
            If Not aRegistros Is Nothing AndAlso aRegistros.Count > 0 Then
                For Each lRegistro As Registro In aRegistros
                    Try
                        If IsBlank(lRegistro.Descrip) Then
                            lRuta = lRegistro.FicheroDocumento
                        Else
                            If Not My.Computer.FileSystem.FileExists(lRegistro.Descrip) Then
                                lRuta = lRegistro.Descrip
                            Else
                                lExt = System.IO.Path.GetExtension(lRegistro.FicheroDocumento)
                                ' This cuts as many characters from Descrip as the document's
                                ' extension has, so it assumes Descrip ends in an extension of
                                ' that same length.
                                lRuta = Left(lRegistro.Descrip, Len(lRegistro.Descrip) - Len(lExt))
                                lNum = 1
                                Do While My.Computer.FileSystem.FileExists(lRuta & "_" & lNum.ToString & lExt.ToString)
                                    lNum += 1
                                Loop

                                lRuta = lRuta & "_" & lNum.ToString & lExt.ToString
                            End If
                            lListaFicherosTemporales.Add(lRuta)

                            My.Computer.FileSystem.CopyFile(lRegistro.FicheroDocumento, lRuta, True)
                        End If

                        ' The file is read fully into memory so the FileStream is closed before
                        ' sending. The content type is always application/pdf, whatever the
                        ' extension.
                        Dim lMemoria = New MemoryStream()
                        Using file As New FileStream(lRuta, FileMode.Open, FileAccess.Read)
                            file.CopyTo(lMemoria)
                        End Using
                        lMemoria.Position = 0
                        Dim lAt As MimeEntity = bodyBuilder.Attachments.Add(System.IO.Path.GetFileName(lRuta), lMemoria, New ContentType("application", "pdf"))

                        ' The recipient sees the name from Descrip, without any numeric suffix
                        ' added above. With no Descrip, the document's own file name stays.
                        If lAt IsNot Nothing AndAlso Not IsBlank(lRegistro.Descrip) Then lAt.ContentDisposition.FileName = System.IO.Path.GetFileName(lRegistro.Descrip)
                    Catch ex As Exception
                        ' The "Añadir archivo adjunto" prefix tells an attachment failure apart
                        ' from a send failure in aError.
                        aError = "Añadir archivo adjunto: " & ex.Message
                        ' The copies already made are deleted here, since this return skips the
                        ' outer handler.
                        For Each lFichero As String In lListaFicherosTemporales
                            BorraFichero(lFichero)
                        Next
                        'Si no se ha podido generar 1 archivo, abortamos.
                        Return False
                    End Try
                Next
            End If

            MailMessage.Body = bodyBuilder.ToMessageBody

            Dim lSrv() As String = Split(lServidor, ":")
            If lSrv.GetLength(0) = 1 Then
                lServ = lSrv(0)
            Else
                lServ = lSrv(0)
                lPuerto = Integer.Parse(lSrv(1))
            End If

            If Not pOAuth2 Then
                Dim lCred As New System.Net.NetworkCredential(lUsuario, lPwd)

                ' Here the default port is looked up only for SMTP. The OAuth2 path never reads
                ' the port.
                If lPuerto = 0 Then
                    lPuerto = Integer.Parse(pCn.DameValorCampo("SELECT PuertoDefecto FROM Envios_SMTP_Tipos WHERE IdTipo = " & lTipoSMTP.ToString, "").ToString)
                End If

                Using SmtpService = New MailKit.Net.Smtp.SmtpClient
                    Select Case lTipoSMTP
                        Case 0
                            SmtpService.Connect(lServ, lPuerto, MailKit.Security.SecureSocketOptions.None)
                            ' Unlike in SendMail2, type 0 logs in only when a user name is given,
                            ' so an empty user connects without authentication.
                            If Not (String.IsNullOrEmpty(lUsuario)) Then
                                SmtpService.Authenticate(lCred)
                            End If
                        Case 1    'STARTTLS
                            SmtpService.Connect(lServ, lPuerto, MailKit.Security.SecureSocketOptions.StartTls)
                            SmtpService.Authenticate(lCred)
                        Case 2    'TLS Implícito
                            SmtpService.Connect(lServ, lPuerto, MailKit.Security.SecureSocketOptions.SslOnConnect)
                            If SmtpService.Capabilities.HasFlag(MailKit.Net.Smtp.SmtpCapabilities.Authentication) Then
                                SmtpService.Authenticate(lCred)
                            End If
                        Case 3    'Sin autenticación
                            SmtpService.Connect(lServ, lPuerto, MailKit.Security.SecureSocketOptions.None)
                        Case Else
                            SmtpService.Connect(lServ, lPuerto, MailKit.Security.SecureSocketOptions.Auto)
                            If SmtpService.Capabilities.HasFlag(MailKit.Net.Smtp.SmtpCapabilities.Authentication) Then
                                SmtpService.Authenticate(lCred)
                            End If
                    End Select

                    SmtpService.Send(MailMessage)
                    SmtpService.Disconnect(True)
                End Using
            Else
                EnviaCorreoClasicoPorOAuth2(MailMessage)
            End If

            ' Every record with a FicheroEmail gets its own saved copy of the same message, so two
            ' records naming different paths produce two files.
            If Not aRegistros Is Nothing Then
                For Each lRegistro As Registro In aRegistros
                    If Not IsBlank(lRegistro.FicheroEmail) Then
                        lCarpetaEmail = Path.GetDirectoryName(lRegistro.FicheroEmail)
                        If Right(lCarpetaEmail, 1) <> "\" Then lCarpetaEmail = lCarpetaEmail & "\"
                        Save_Message2(MailMessage, lCarpetaEmail, Path.GetFileName(lRegistro.FicheroEmail))
                    End If
                Next
            End If

            Return True

        Catch ex As Exception
            'Si en medio del envío de un mail ha habido algún error nos aseguramos de borrar los ficheros temporales que se hubieran podido crear.
            aError = ex.Message
            ' Attachment copies made before the failure are deleted. Documents attached directly
            ' from FicheroDocumento are not in this list.
            If lListaFicherosTemporales.Count > 0 Then
                For Each lFichero As String In lListaFicherosTemporales
                    BorraFichero(lFichero)
                Next
            End If

            ' Errors are logged only when running as a service. A test send is logged as
            ' "AsistenteEFactura" instead of "Impresion_Ahora.SendMail".
            If EsServicio Then
                Dim lProc As String = "Impresion_Ahora.SendMail"
                If aTest Then lProc = "AsistenteEFactura"
                Gestiona_Error(lProc, ex, True, False, False)
            End If

            ' The message is still Nothing if the failure came before it was created, for example
            ' on a null address string.
            If Not IsBlank(MailMessage) Then MailMessage.Dispose()
            Return False
        End Try
    End Function


#End Region

End Class
