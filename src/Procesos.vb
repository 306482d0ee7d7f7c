' Validates and sends queued document emails, driven by one pending-send DataRow per call.
' ValidarEnvioMail runs the send's checks without side effects. EnviarMail then takes one of two
' paths. It can generate a document record, print the report to PDF and, for send type 1, sign it.
' Otherwise it looks up or creates an .eml through the database. The main file and the annex files
' become Registro entries built by EstandarArchivosAdjuntos or SenseiArchivosAdjuntos, and
' SendMail2 sends them. All of this reads state already set on the instance: pCn, PathListados,
' the mail account fields and pOAuth2.
Imports System.Data.SqlClient

Partial Public Class Procesos

#Region "Declaraciones"

    Private FXMLDocument As SBXMLCore.TElXMLDOMDocument = Nothing
    ''' <summary>
    ''' Declared WithEvents so that handlers elsewhere in the class can subscribe to the validator's
    ''' events through Handles clauses.
    ''' </summary>
    Friend WithEvents CertificateValidator As SBCertValidator.TElX509CertificateValidator

    Private Document As SBPDF.TElPDFDocument
    Private PublicKeyHandler As SBPDFSecurity.TElPDFPublicKeySecurityHandler
    Private CertStorage As SBCustomCertStorage.TElMemoryCertStorage
    Private SystemStore As SBWinCertStorage.TElWinCertStorage
    Private Cert As SBX509.TElX509Certificate
    Private HTTPClient As SBHTTPSClient.TElHTTPSClient
    Private TSPClient As SBTSPClient.TElFileTSPClient
    Private Shared pLog As String = "Procesos eFactura"
    Private FCertificate As SBX509.TElX509Certificate
    Private WinCertStorage As SBWinCertStorage.TElWinCertStorage

    ''' <summary>
    ''' Shared, so a single lock object exists for every Procesos instance in the process.
    ''' </summary>
    Private Shared ReadOnly pBloqueo As New Object

    ''' <summary>
    ''' Connection settings kept as public fields so the caller can fill them in before use; four
    ''' strings share one declaration.
    ''' </summary>
    Public BBDD, Server, User, Password As String
    Public EsServicio As Boolean
    Public DBSchemaCacheado As DevExpress.DataAccess.Sql.DBSchema

    ''' <summary>
    ''' Sender settings for the default company account; when Envio_Cuenta_Empleado is set,
    ''' EnviarMail may replace them per employee.
    ''' </summary>
    Private Servidor_Correo As String
    Private Cuenta_Correo As String
    Private Usuario_Correo As String
    Private Contraseña_Correo As String
    Private Agrupacion_Correo As String
    Private Envio_Cuenta_Empleado As Boolean
    Private TipoSMTP As Integer
    Private Mail_Incidencias As String

    Private Num_Fac_Envio As Integer

    Private http_Timestamp As String
    Private Doc_Politica_firma As String

    Private DirectorioeFactura As String
    Private PathListados As String

    'Informes
    Private pCrApp As CRAXDDRT.Application
    ''' <summary>
    ''' Filled by ImprimirGenerarPDF and Firma_Documento through ByRef, then passed on to
    ''' Gestiona_Error as the detail text.
    ''' </summary>
    Private _pError As String = ""
    ''' <summary>
    ''' Database connection used by every query in this part; it must be open before any of these
    ''' methods run.
    ''' </summary>
    Private pCn As AhoraConexion
    ''' <summary>
    ''' Instance field cleared before each PDF print in EnviarMail, so a value left from an earlier
    ''' send does not carry over.
    ''' </summary>
    Private pReportSql As String
    Private pWhereInforme As String
    Private pReportsAsignadosDataSource As New List(Of DevExpress.XtraReports.UI.XtraReport)

    'API
    Private pCnAPI As AhoraConexion
    ''' <summary>
    ''' Parameter name used for the file when calling the API.
    ''' </summary>
    Public Const API_NOMBRE_PARAMETRO_FICHERO As String = "fichero"
    Private pUrlAPIFACe, pAPIURL, pAPIToken As String
    Private pDatosAPI As DatosAPI
    Private pOAuth2 As Boolean
    Private pTokenParams As New TokenParams
    ''' <summary>
    ''' Shared fields, so every instance in the process sees the same cached token and expiry.
    ''' </summary>
    Private Shared pAccessToken As String
    Private Shared pTokenExpiration As DateTime

    'TOKEN ABH_Einvoicing
    Private pTokenABH_Einvoicing As RespuestaLogin

#End Region

#Region "Mandar Email, sin oauth2 app secret"
    ''' <summary>
    ''' Returns False at the first rule that fails, in this order: row present, email, attached
    ''' document, corporate text, detailed texts, report, print condition, report file. The message
    ''' reaches aMsgError only when aVerbose is True. Queries go through pCn but write nothing.
    ''' </summary>
    Public Function ValidarEnvioMail(ByVal aEnvio As DataRow, ByVal aVerbose As Boolean, ByRef aMsgError As String) As Boolean
        Dim lSql As String
        Dim lMsgError As String
        Dim lNoGenerarDocumento As Boolean
        Dim lTextoCorporativoObligatorio As Boolean
        Dim lIncluirTextosDetallados As Boolean
        Dim lTextoCorporativo As String, lTextoEntrada As String, lTextoAsunto As String, lTextoMensaje As String, lTextoFirma As String
        Dim lIdDocumento As Integer
        Dim lListadoIndicado As String
        Dim lCondicionListado As String
        Dim lEmail As String
        Dim lFicheroPrint As String
        Dim lTieneDocumento As Integer

        ' Count of annex rows; the WHERE clause is appended below only when 'No generar documento'
        ' is set.
        lSql = "SELECT COUNT(1) FROM vEnvios_Mail_Pendientes_Anexos "

        Try

            If IsNothing(aEnvio) Then
                lMsgError = "No existe el envío."
                If aVerbose Then aMsgError = lMsgError
                Return False
            End If

            ' Direct casts from the row; a DBNull in any of these flags or ids throws, which ends
            ' in the generic catch message.
            lNoGenerarDocumento = aEnvio("NoGenerarDocumento")
            lTextoCorporativoObligatorio = aEnvio("IncorporarTextoCorporativo")
            lIncluirTextosDetallados = aEnvio("IncorporarTextosDetallados")
            lIdDocumento = aEnvio("IdDoc")

            lEmail = aEnvio("EMAIL").ToString.Replace(";", ",").Replace(" ", "")
            lEmail = lEmail.Trim(",".ToCharArray)

            If General.IsBlank(lEmail) Then
                lMsgError = "Se debe añadir un email al contacto o al cliente como destinatario del correo"
                If aVerbose Then aMsgError = lMsgError
                Return False
            End If

            If lNoGenerarDocumento Then
                ' The send's IdDoc is used as the IdEnvio key of the annex view. With no annex row
                ' there would be nothing to send, because no document will be generated.
                lTieneDocumento = CInt(pCn.DameValorCampo(lSql & " WHERE IdEnvio=" & lIdDocumento, ""))
                If lTieneDocumento = 0 Then
                    lMsgError = "Imposible realizar el envío. Tiene marcado en el envío 'No generar documento' y el documento no está en la gestión documental."
                    If aVerbose Then aMsgError = lMsgError
                    Return False
                End If
            End If

            lTextoCorporativo = aEnvio("TextoCorporativo").ToString
            If lTextoCorporativoObligatorio Then
                If lTextoCorporativo.Length = 0 Then
                    lMsgError = "Error. Tiene marcado en el envío 'Incorporar texto corporativo' pero no existe dicho texto."
                    If aVerbose Then aMsgError = lMsgError
                    Return False
                End If
            End If

            lTextoEntrada = aEnvio("TextoEntrada").ToString
            lTextoAsunto = aEnvio("TextoCab").ToString
            lTextoMensaje = aEnvio("TextoPie").ToString
            lTextoFirma = aEnvio("TextoFirma").ToString

            If lIncluirTextosDetallados Then
                ' Both missing parts are added to one message. For example, with subject and
                ' message both empty, the text ends in both suffixes, not just the first.
                lMsgError = "Error. Tiene marcado en el envío 'Incorporar textos detallados' y :"
                If lTextoAsunto.Length = 0 Then
                    lMsgError = lMsgError & " No hay texto de asunto establecido."
                End If

                If lTextoMensaje.Length = 0 Then
                    lMsgError = lMsgError & " No hay texto de mensaje establecido."
                End If

                ' Non-short-circuit Or is harmless here, as both operands are plain length checks.
                If lTextoMensaje.Length = 0 Or lTextoAsunto.Length = 0 Then
                    If aVerbose Then aMsgError = lMsgError
                    Return False
                End If
            End If

            lListadoIndicado = aEnvio("Listado").ToString

            If lListadoIndicado.Length = 0 Then
                lMsgError = "No se ha asignado un listado al objeto a enviar"
                If aVerbose Then aMsgError = lMsgError
                Return False
            End If

            lCondicionListado = aEnvio("WHEREList").ToString

            If lCondicionListado.Length = 0 Then
                lMsgError = "No se ha asignado una condición de impresión al listado"
                If aVerbose Then aMsgError = lMsgError
                Return False
            End If


            ' The report name goes through SharedUtils.SQLString before it is joined into the SQL
            ' text.
            lSql = "SELECT Fichero FROM CEESI_Listados WHERE Listado=" & SharedUtils.SQLString(lListadoIndicado)
            lFicheroPrint = pCn.DameValorCampo(lSql, "").ToString
            ' An empty result covers both a missing CEESI_Listados row and a row with an empty
            ' Fichero, since DameValorCampo is given "" as its default.
            If lFicheroPrint.Length = 0 Then
                lMsgError = "No hay un fichero asignado al listado " & lListadoIndicado
                If aVerbose Then aMsgError = lMsgError
                Return False
            End If

            Return True

        Catch ex As Exception
            ' This message is set whatever the value of aVerbose, unlike every rule failure above.
            aMsgError = "Impresion_Ahora.ValidarEnvioMail.Error no controlado al validar el envío de mail."

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Returns the Documento column from the getFicheroEML table function for the given table and
    ''' id. Any exception gives "", the same as not found, so the caller creates the .eml in both
    ''' cases.
    ''' </summary>
    Private Function _getFicheroEML(ByVal aNombreTabla As String, ByVal aIdDocTabla As Integer) As String
        Dim lSql As String
        Dim lFichero As String = ""

        Try

            lSql = "SELECT Documento FROM getFicheroEML(" & SharedUtils.SQLString(aNombreTabla) & "," & aIdDocTabla & ")"
            lFichero = pCn.DameValorCampo(lSql, "").ToString

            Return lFichero

        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Returns the result of SendMail2, or False on any earlier failure. Each failure except an
    ''' exception or a failed annex lookup (reported inside the annex helpers) is first reported
    ''' through Gestiona_Error with the row. Files and the Documentos_CEESI row created here are
    ''' removed again if printing or signing fails.
    ''' </summary>
    Public Function EnviarMail(aEnvio As DataRow, aTipo_Envio As Integer, aIdEmpresa As Integer) As Boolean
        Dim lMsgError As String = ""
        Dim lAFormato As String = ""
        Dim lWHEREList As String = ""
        Dim lObjeto As String = ""
        Dim lClasificacion As Integer = 0
        Dim lDoc As String = ""
        Dim lFichero_Mail As String = ""
        Dim lFichero As String = ""
        Dim lFichero_print As String = ""
        Dim lIdDocumento As Integer = 0
        Dim lIdDocumentoGenerado As Integer = 0
        Dim lTipoEnvio As Integer = 0
        Dim lTipo_Factura As Integer = 0

        Dim lEMAIL As String = ""
        Dim lEMail_CC As String = ""
        Dim lEMail_CCO As String = ""
        Dim lSubject As String = ""
        Dim lBody As String = ""
        Dim lTextoCorporativo As String = ""
        Dim lNoGenerarDocumento As Boolean

        Dim lRegistro As Registro
        Dim lRegistros As New List(Of Registro)

        Dim lFichero_SF As String = ""

        Try
            Dim lSensei As Boolean

            ' The parameter is read only when a configuration row exists, so a missing
            ' SENSEI_ACTIVO leaves lSensei False. The comparison is case-insensitive thanks to
            ' ToUpper, so "on" also counts.
            Dim i_SensCnt As String = pCn.DameValorCampo("SELECT COUNT(1) FROM CEESI_Configuracion  WHERE Parametro='SENSEI_ACTIVO'", "").ToString

            If i_SensCnt <> "0" Then lSensei = (pCn.DameValorParametro("SENSEI_ACTIVO").ToUpper = "ON")

            If IsNothing(aEnvio) Then
                Return False
            End If

            lNoGenerarDocumento = aEnvio("NoGenerarDocumento")
            lObjeto = aEnvio("Objeto").ToString
            lIdDocumento = aEnvio("IdDocObjeto")
            lClasificacion = aEnvio("IdClasificacion")
            lTipoEnvio = aEnvio("Tipo_Envio")
            lTipo_Factura = aEnvio("Tipo_Factura")
            lDoc = aEnvio("Descrip").ToString

            Dim lIdDoc As Integer = aEnvio("IdDoc")

            ' Only types 1 and 2 map to a format; any other Tipo_Factura passes an empty format to
            ' GeneraDocumento.
            Select Case lTipo_Factura
                Case 1
                    lAFormato = "Acrobat"
                Case 2
                    lAFormato = "Fichero"
            End Select

            If Not lNoGenerarDocumento Then
                ' GeneraDocumento fills lFichero and lFichero_Mail (the target PDF and .eml paths)
                ' and lIdDocumentoGenerado by reference; everything below builds on them.
                If Not GeneraDocumento(lObjeto, lIdDocumento, lAFormato, lClasificacion, lDoc, lFichero, lFichero_Mail, lTipo_Factura, lTipoEnvio, lMsgError, lIdDocumentoGenerado) Then
                    Gestiona_Error("Impresion_Ahora._MandaEmail.pGenerar_Documento_Mail", "Error generando documento", True, False, False, aEnvio, "Error Generando Documento", lMsgError)

                    Return False
                End If

                Dim lSql As String
                Dim lListado As String, lListadoMsg As String
                Dim lWhereMsg As String
                Dim lFicheroMsg As String

                lListado = aEnvio("Listado").ToString

                If lListado.Length = 0 Then
                    lListadoMsg = "No se ha asignado un listado al objeto a enviar"
                    Gestiona_Error("Impresion_Ahora._MandaEmail", lListadoMsg, True, False, False, aEnvio, "Listado no informado", lListadoMsg)
                    Return False
                End If

                lWHEREList = aEnvio("WHEREList").ToString

                If lWHEREList.Length = 0 Then
                    lWhereMsg = "No se ha asignado una condición de impresión al listado"
                    Gestiona_Error("Impresion_Ahora._MandaEmail", lWhereMsg, True, False, False, aEnvio, "Condición listado no informada", lWhereMsg)

                    Return False
                End If

                lAFormato = "Acrobat"

                lSql = "SELECT Fichero FROM CEESI_Listados WHERE Listado=" & SharedUtils.SQLString(lListado)
                lFichero_print = pCn.DameValorCampo(lSql, "").ToString
                If Len(lFichero_print) = 0 Then
                    lFicheroMsg = "No hay un fichero asignado al listado " & lListado
                    Gestiona_Error("Impresion_Ahora._MandaEmail", lFicheroMsg, True, False, False, aEnvio, "Fichero no informado", lFicheroMsg)
                    Return False
                End If

                ' Removes a single leading backslash so the join does not double it. For example,
                ' "\Ventas\Factura.rpt" becomes "Ventas\Factura.rpt" and then PathListados &
                ' "Ventas\Factura.rpt".
                If Left(lFichero_print, 1) = "\" Then
                    lFichero_print = Right(lFichero_print, Len(lFichero_print) - 1)
                End If

                lFichero_print = PathListados & lFichero_print

                ' For a signed send, the unsigned print goes to a side file. For example,
                ' "D:\Docs\F001.pdf" loses its last four characters and becomes
                ' "D:\Docs\F001_SF.PDF"; the signer then writes the final file to lFichero. Other
                ' types print straight to lFichero.
                If lTipoEnvio = 1 Then
                    lFichero_SF = Left(lFichero, Len(lFichero) - 4) & "_SF.PDF"
                Else
                    lFichero_SF = lFichero
                End If

                Try
                    ' The report output folder may not exist yet; creating it first keeps the
                    ' print from failing on the path.
                    IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(lFichero_SF))
                Catch ex As Exception
                    Gestiona_Error("Impresion_Ahora._MandaEmail.EnviarMail", "Error creando directorio de fichero", True, False, False, aEnvio, "Error creando directorio", ex.Message)

                    Return False
                End Try

                pReportSql = vbNullString
                If Not ImprimirGenerarPDF(lDoc, lObjeto, lWHEREList, lFichero_print, lFichero_SF, _pError) Then
                    ' When printing fails, the generated Documentos_CEESI row and the files
                    ' from GeneraDocumento are removed. This leaves no document record pointing at
                    ' a PDF that was never produced.
                    lSql = "DELETE FROM Documentos_CEESI WHERE Id=" & lIdDocumentoGenerado
                    pCn.ExecuteSql(lSql, Nothing)
                    BorraFichero(lFichero_Mail)
                    BorraFichero(lFichero)

                    Gestiona_Error("Impresion_Ahora._MandaEmail.ImprimirGenerarPDF", "Error generando PDF", True, False, False, aEnvio, "Error Generando PDF", _pError)
                    Return False
                End If

                If lTipoEnvio = 1 Then
                    ' Firma_Documento reads the unsigned lFichero_SF and produces lFichero. On
                    ' failure the generated record and the side file are removed.
                    If Not Firma_Documento(aIdEmpresa, lFichero_SF, lFichero, aEnvio, _pError) Then
                        lSql = "DELETE FROM Documentos_CEESI WHERE Id=" & lIdDocumentoGenerado
                        pCn.ExecuteSql(lSql, Nothing)
                        BorraFichero(lFichero_SF)

                        Gestiona_Error("Impresion_Ahora.EnviarMail.Firma_Documento", "Error generando Firma Documento", True, True, False, aEnvio, "Error Firmando Documento", _pError)
                        Return False
                    Else
                        ' After a successful signature only the signed lFichero is kept; the
                        ' unsigned copy is deleted.
                        BorraFichero(lFichero_SF)
                    End If
                Else
                    ' Same path as before for unsigned sends, since lFichero_SF was set to
                    ' lFichero above.
                    lFichero = lFichero_SF

                End If
                'Documentos adjuntos
                If lSensei Then

                    ' With Sensei, the main document becomes a non-attachment entry here, and only
                    ' the file path is set on it.
                    If lFichero.Length > 0 Then
                        lRegistro = New Registro
                        lRegistro.FicheroDocumento = lFichero
                        lRegistro.EsAdjunto = False
                        lRegistros.Add(lRegistro)
                    End If

                End If
            Else
                ' For sends marked 'No generar documento', lFichero stays "" and
                ' lIdDocumentoGenerado stays 0. The message is then an existing or newly built
                ' .eml plus the annexes.
                lFichero_Mail = _getFicheroEML("Envio_Mail_Pendiente", lIdDoc)

                ' Documento de correo .eml
                If Len(lFichero_Mail) = 0 Then
                    ' Creamos el eml
                    If Not Genera_eml("Envio_Mail_Pendiente", lIdDoc, lFichero_Mail, lTipo_Factura, lTipoEnvio, lMsgError) Then
                        Gestiona_Error("Impresion_Ahora._MandaEmail.Genera_eml", "Error generando documento .eml", True, False, False, aEnvio, "Error Generando Documento .eml", lMsgError)
                        Return False
                    End If
                End If
            End If

            ' Enviamos el correo
            lEMAIL = aEnvio("EMAIL").ToString
            lEMail_CC = aEnvio("EMail_CC").ToString
            lEMail_CCO = aEnvio("EMail_CCO").ToString

            ' A blank subject is replaced by a fixed default; the other texts are used as they
            ' are.
            lSubject = aEnvio("TextoCab").ToString
            If lSubject.Length = 0 Then
                lSubject = "Envío automático de documentos"
            End If

            ' Joined with HTML line breaks, so empty parts still leave "<br>" markers in the body.
            lBody = aEnvio("TextoEntrada").ToString & "<br>" & aEnvio("TextoPie").ToString & "<br>" & aEnvio("TextoFirma").ToString
            lTextoCorporativo = aEnvio("TextoCorporativo").ToString


            'Documento(s) adjunto(s)
            If lSensei Then
                If Not SenseiArchivosAdjuntos(lIdDoc, lFichero_Mail, aEnvio, lRegistros, lMsgError) Then
                    Return False
                End If
            Else

                lRegistro = New Registro
                lRegistro.FicheroEmail = lFichero_Mail
                lRegistro.FicheroDocumento = lFichero
                lRegistro.IdDocumento = lIdDocumentoGenerado
                lRegistro.IdDocObjeto = lIdDocumento
                lRegistro.IdDoc = lIdDoc

                If Not General.IsBlank(lDoc) AndAlso Not General.IsBlank(lFichero) Then
                    lRegistro.Descrip = IO.Path.GetDirectoryName(lFichero) & "\"
                    lRegistro.Descrip &= QuitarCaracteresEspeciales(lDoc, ":<>/*?\")
                    lRegistro.Descrip &= IO.Path.GetExtension(lFichero)
                End If

                lRegistro.Objeto = aEnvio("Objeto").ToString
                lRegistro.EsAdjunto = False
                ' The entry is added only when a document file exists, which leaves it out for the
                ' 'No generar documento' path.
                If lFichero.Length > 0 Then lRegistros.Add(lRegistro)
                'Anexos al correo Sin Sensei
                If Not EstandarArchivosAdjuntos(lIdDoc, lFichero_Mail, aEnvio, lRegistros, lMsgError) Then
                    Return False
                End If
            End If

            Dim lIdEmpleado As Integer = aEnvio("IdEmpleado")
            Dim lServidorCorreo As String = Servidor_Correo
            Dim lCuentaCorreo As String = Cuenta_Correo
            Dim lUsuarioCorreo As String = Usuario_Correo
            Dim lContraseñaCorreo As String = Contraseña_Correo
            Dim lTipoSMTP As Integer = TipoSMTP

            ' Starts from the company account; ObtenerConfiguracionEnvioEmpleado may overwrite the
            ' five values by reference for the send's employee.
            If Envio_Cuenta_Empleado Then
                ObtenerConfiguracionEnvioEmpleado(lIdEmpleado, lServidorCorreo, lUsuarioCorreo, lContraseñaCorreo, lCuentaCorreo, lTipoSMTP)

                If Not pOAuth2 Then
                    ' Without OAuth2, a blank server, user or account makes all five values revert
                    ' together to the company settings, so settings from the two sources are never
                    ' mixed. The password itself is not checked.
                    If lServidorCorreo = "" OrElse
                       lUsuarioCorreo = "" OrElse
                       lCuentaCorreo = "" Then
                        lServidorCorreo = Servidor_Correo
                        lUsuarioCorreo = Usuario_Correo
                        lContraseñaCorreo = Contraseña_Correo
                        lCuentaCorreo = Cuenta_Correo
                        lTipoSMTP = TipoSMTP
                    End If
                Else
                    ' With OAuth2, only the sending account falls back; server, user, password and
                    ' SMTP type stay as the employee lookup left them.
                    If lCuentaCorreo = "" Then lCuentaCorreo = Cuenta_Correo
                End If
            End If

            Return SendMail2(lEMAIL, lEMail_CC, lEMail_CCO, lSubject, lBody, lTextoCorporativo, False, lServidorCorreo, lCuentaCorreo, lUsuarioCorreo, lContraseñaCorreo, lTipoSMTP, lRegistros, lMsgError)

        Catch ex As Exception
            ' Exceptions give False with no Gestiona_Error call and no message.
            Return False

        End Try

    End Function
    ''' <summary>
    ''' Appends one attachment Registro per annex row of the send to the caller's list. Entries
    ''' added before a failure stay in the list. Returns False on the first missing file or on any
    ''' exception.
    ''' </summary>
    Private Function EstandarArchivosAdjuntos(ByVal aIdDoc As Integer, ByVal aFichero_Mail As String, ByVal aEnvio As DataRow, ByRef aRegistros As List(Of Registro), ByRef aMsgError As String) As Boolean
        Dim lRegistro As Registro

        Dim RgAnexos As DataTable = Nothing

        Dim lFichero As String
        Dim lPathFicheros As String
        Dim lDocumento As String
        Try
            ' Ensures a trailing backslash so the base folder and the relative path join cleanly
            ' below.
            lPathFicheros = pCn.DameValorParametro("PATHFICHEROS")

            If Right(lPathFicheros, 1) <> "\" Then
                lPathFicheros = lPathFicheros & "\"
            End If

            '------------------------------------------------------------------
            ' Información de documentos requeridos por el objeto a enviar
            '------------------------------------------------------------------
            RgAnexos = pCn.OpenDataTable("SELECT * FROM vEnvios_Mail_Pendientes_Anexos WHERE IdEnvio=" & aIdDoc, aMsgError)
            For Each lDataRow As DataRow In RgAnexos.Rows
                lRegistro = New Registro
                lRegistro.FicheroEmail = aFichero_Mail

                ' El documento
                lRegistro.IdDocumento = lDataRow("IdDocumento")
                lRegistro.IdDocObjeto = aEnvio("IdDocObjeto")
                lDocumento = lDataRow("Documento").ToString

                ' The database function maps the stored document to a relative path. It is then
                ' normalised, so "\\Clientes\\A.pdf" becomes "\Clientes\A.pdf", then
                ' "Clientes\A.pdf", then PATHFICHEROS & "Clientes\A.pdf".
                lFichero = pCn.DameValorCampo("SELECT dbo.DamePathFicheros(" & SharedUtils.SQLString(lDocumento) & ")", "").ToString
                lFichero = lFichero.Replace("\\", "\")
                If Left(lFichero, 1) = "\" Then
                    lFichero = Mid(lFichero, 2)
                End If
                lFichero = lPathFicheros & lFichero

                ' A missing annex is recorded and ends the list with False. EnviarMail then
                ' sends nothing; _MandaEmail records the error and sends what was attached.
                If Not System.IO.File.Exists(lFichero) Then
                    Gestiona_Error("Impresion_Ahora.EstandarArchivosAdjuntos", "Error adjuntando documentos al correo", True, False, False, aEnvio, "Error adjuntando documentos", "El archivo " & lFichero & " no existe.")
                    Return False
                End If

                lRegistro.FicheroDocumento = lFichero
                lRegistro.IdDoc = aEnvio("IdDoc")

                ' Observaciones, when not blank, replaces Nombre as the attachment's description.
                lRegistro.Descrip = lDataRow("Nombre").ToString
                If Not General.IsBlank(lDataRow("Observaciones").ToString) Then
                    lRegistro.Descrip = lDataRow("Observaciones").ToString
                End If

                lRegistro.Objeto = aEnvio("Objeto").ToString
                lRegistro.EsAdjunto = True

                aRegistros.Add(lRegistro)
            Next

            Return True

        Catch ex As Exception
            Return False
        Finally
            ' The table is disposed on every exit path, including the early return for a missing
            ' file.
            If RgAnexos IsNot Nothing Then RgAnexos.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Same lookup, path building and missing-file rule as EstandarArchivosAdjuntos. The difference
    ''' is in the entries: Descrip always comes from Nombre, and Objeto is not set.
    ''' </summary>
    Private Function SenseiArchivosAdjuntos(ByVal aIdDoc As Integer, ByVal aFichero_Mail As String, ByVal aEnvio As DataRow, ByRef aRegistros As List(Of Registro), ByRef aMsgError As String) As Boolean
        Dim lRegistro As Registro

        Dim RgAnexos As DataTable = Nothing

        Dim lFichero As String
        Dim lPathFicheros As String
        Dim lDocumento As String
        Try
            lPathFicheros = pCn.DameValorParametro("PATHFICHEROS")

            If Right(lPathFicheros, 1) <> "\" Then
                lPathFicheros = lPathFicheros & "\"
            End If

            '------------------------------------------------------------------
            ' Información de documentos requeridos por el objeto a enviar
            '------------------------------------------------------------------
            RgAnexos = pCn.OpenDataTable("SELECT * FROM vEnvios_Mail_Pendientes_Anexos WHERE IdEnvio=" & aIdDoc, aMsgError)
            For Each lDataRow As DataRow In RgAnexos.Rows
                lRegistro = New Registro
                lRegistro.FicheroEmail = aFichero_Mail

                ' El documento
                lRegistro.IdDocumento = lDataRow("IdDocumento")
                lRegistro.IdDocObjeto = aEnvio("IdDocObjeto")
                lDocumento = lDataRow("Documento").ToString

                lFichero = pCn.DameValorCampo("SELECT dbo.DamePathFicheros(" & SharedUtils.SQLString(lDocumento) & ")", "").ToString
                lFichero = lFichero.Replace("\\", "\")
                If Left(lFichero, 1) = "\" Then
                    lFichero = Mid(lFichero, 2)
                End If
                lFichero = lPathFicheros & lFichero

                If Not System.IO.File.Exists(lFichero) Then
                    Gestiona_Error("Impresion_Ahora.SenseiArchivosAdjuntos", "Error adjuntando documentos al correo", True, False, False, aEnvio, "Error adjuntando documentos", "El archivo " & lFichero & " no existe.")
                    Return False
                End If

                lRegistro.FicheroDocumento = lFichero
                lRegistro.IdDoc = aEnvio("IdDoc")

                lRegistro.Descrip = lDataRow("Nombre").ToString

                lRegistro.EsAdjunto = True

                aRegistros.Add(lRegistro)
            Next

            Return True

        Catch ex As Exception
            Return False
        Finally
            If RgAnexos IsNot Nothing Then RgAnexos.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Runs the pGenera_eml stored procedure and returns the .eml path it produces through
    ''' aFichero_Mail. On failure aError holds either the execution message or the full chain of
    ''' exception messages.
    ''' </summary>
    Public Function Genera_eml(ByVal aObjeto As String,
                            ByVal aIdDocObjeto As Integer,
                            ByRef aFichero_Mail As String,
                            ByVal aTipo_Factura As Integer,
                            ByVal aTipo_Envio As Integer,
                            ByRef aError As String) As Boolean
        Dim lRes As Boolean

        Try
            ' Seven slots, 0 to 6; only slots 1 to 6 are filled and passed to the procedure.
            Dim lParamSQL(6) As SqlParameter

            lParamSQL(1) = New SqlParameter("@Objeto", aObjeto)
            lParamSQL(2) = New SqlParameter("@IdDocObjeto", aIdDocObjeto)
            lParamSQL(3) = New SqlParameter("@TipoFactura", aTipo_Factura)
            lParamSQL(4) = New SqlParameter("@TipoEnvio", aTipo_Envio)
            ' Output parameters: @NombreEML is varchar(1000) and @MsgError is varchar(max), which
            ' is what size -1 means. Their initial values come from the ByRef arguments.
            lParamSQL(5) = New SqlParameter("@NombreEML", SqlDbType.VarChar, 1000, ParameterDirection.Output, True, 0, 0, "", DataRowVersion.Current, aFichero_Mail)
            lParamSQL(6) = New SqlParameter("@MsgError", SqlDbType.VarChar, -1, ParameterDirection.Output, True, 0, 0, "", DataRowVersion.Current, aError)

            Dim lMsgError As String = ""

            If Not pCn.EjecutaStoredProcedure("pGenera_eml", lParamSQL, lMsgError) Then
                aError = lMsgError
                Return False
            End If

            ' The output value is read back after execution; a DBNull result becomes "" through
            ' ToString.
            aFichero_Mail = lParamSQL(5).Value.ToString
            lRes = True

        Catch ex As Exception
            aError = ex.Message
            ' Walks the inner exceptions and adds each message on a new line, so the deepest cause
            ' is also kept.
            While Not ex.InnerException Is Nothing
                aError = aError & vbNewLine & ex.InnerException.Message
                ex = ex.InnerException
            End While
            lRes = False
        End Try

        Return lRes
    End Function

#End Region

End Class
