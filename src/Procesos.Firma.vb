' Builds, mails, signs and copies the documents that Procesos sends out. GeneraDocumento has a
' stored procedure create a document record and return its file names and id. enviarYaEmail then
' sends the mail and either rolls those records back or marks the pending sends as done. FirmaXML
' adds an enveloped XAdES signature to an XML file, and Firma_Documento adds an invisible
' signature to a PDF. Both find the company's certificate by common name in the "MY" system store,
' and both reuse class-level objects (SystemStore, CertStorage, PublicKeyHandler, FXMLDocument,
' Document, TSPClient), clearing and refilling them on each call. When http_Timestamp holds a URL,
' timestamp requests go through mandarPeticionTSA, and most methods report failure by returning
' False with the text in aError rather than throwing.
Imports DevExpress.XtraReports.UI
Imports SBArchive
Imports SBCrypto
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Mail
Imports System.Text.RegularExpressions
Imports System.Web.Mail
Imports SBHTTPSClient
Imports MailKit.Security
Imports System.IO
Imports SBUtils

Partial Public Class Procesos

    ''' <summary>
    ''' Appends the object kind and, when an IdDoc is given, the document's own number read by IdDoc
    ''' from the matching header table. For example, aObjeto "Facturas" with IdDoc 57 adds a blank
    ''' line, "Facturas" and " con Id. Factura: " followed by that row's IdFactura. Unknown kinds
    ''' fall back to printing the raw IdDoc. Any failure is swallowed, so the message keeps whatever
    ''' had been appended before the failing step.
    ''' </summary>
    Private Sub AmpliarMensajeError(ByRef aErrorMsg As String,
                                    ByVal aObjeto As String,
                                    ByVal aIdDocObjeto As Integer)
        Try
            '  Si se trata de algún objeto en concreto intenta sacar más 
            ' detalle donde falla.
            ' Es setencias se podrían crear de manera más genérica, con un 
            ' campo de base de datos clave de la tabla, que diera el nombre real.
            If Not String.IsNullOrEmpty(aObjeto) Then
                aErrorMsg = aErrorMsg & Environment.NewLine & Environment.NewLine & aObjeto

                ' Zero or negative ids skip every lookup, leaving only the object name appended.
                If aIdDocObjeto > 0 Then
                    Select Case aObjeto

                        Case "Facturas"
                            aErrorMsg = aErrorMsg & " con Id. Factura: " & pCn.DameValorCampo("SELECT IdFactura FROM Facturas_Cli_Cab WHERE IdDoc = " & aIdDocObjeto.ToString(), "").ToString()

                        Case "Albaranes"
                            aErrorMsg = aErrorMsg & " con Id. Albarán: " & pCn.DameValorCampo("SELECT IdAlbaran FROM Albaranes_Cli_Cab WHERE IdDoc = " & aIdDocObjeto.ToString(), "").ToString()

                        Case "Partes"
                            aErrorMsg = aErrorMsg & " con Id. Parte: " & pCn.DameValorCampo("SELECT IdParte FROM Partes WHERE IdDoc = " & aIdDocObjeto.ToString(), "").ToString()

                        Case "Pedidos"
                            aErrorMsg = aErrorMsg & " con Id. Pedido: " & pCn.DameValorCampo("SELECT IdPedido FROM Pedidos_Cli_Cabecera WHERE IdDoc = " & aIdDocObjeto.ToString(), "").ToString()

                        ' Supplier orders print the same "Id. Pedido" label as customer orders;
                        ' only the table queried differs.
                        Case "PedidosProv"
                            aErrorMsg = aErrorMsg & " con Id. Pedido: " & pCn.DameValorCampo("SELECT IdPedido FROM Pedidos_Prov_Cabecera WHERE IdDoc = " & aIdDocObjeto.ToString(), "").ToString()

                        Case "Contratos"
                            aErrorMsg = aErrorMsg & " con Id. Contrato: " & pCn.DameValorCampo("SELECT IdContrato FROM Contratos WHERE IdDoc = " & aIdDocObjeto.ToString(), "").ToString()

                        Case Else
                            aErrorMsg = aErrorMsg & " con IdDoc: " & aIdDocObjeto.ToString()


                    End Select

                End If

            End If
        Catch ex As Exception
            'no hace nada porque si lanza error lo echa todo a perder
        End Try
    End Sub
    ''' <summary>
    ''' Runs pGenerar_Documento_Mail and returns its four output parameters through the ByRef
    ''' arguments. Those arguments are updated only when the procedure call succeeds.
    ''' </summary>
    Public Function GeneraDocumento(ByVal aObjeto As String,
                                    ByVal aIdDocObjeto As Integer,
                                    ByVal aOrigen As String,
                                    ByVal aIdClasificacion As Integer,
                                    ByVal aDescrip As String,
                                    ByRef aFichero As String,
                                    ByRef aFichero_Mail As String,
                                    ByVal aTipo_Factura As Integer,
                                    ByVal aTipo_Envio As Integer,
                                    ByRef aError As String,
                                    ByRef aId As Integer) As Boolean

        Try
            ' The array has twelve slots, indexes 0 to 11. Index 0 is never assigned and stays
            ' Nothing.
            Dim vParam(11) As SqlParameter
            vParam(1) = New SqlParameter("@Objeto", aObjeto)
            vParam(2) = New SqlParameter("@IdDocObjeto", aIdDocObjeto)
            vParam(3) = New SqlParameter("@Origen", aOrigen)
            vParam(4) = New SqlParameter("@IdClasificacion", aIdClasificacion)
            vParam(5) = New SqlParameter("@Nombre", aDescrip)
            ' The ByRef file names are passed as the parameters' initial values, but only the
            ' values present after execution are read back.
            vParam(6) = New SqlParameter("@NombreFichero", SqlDbType.VarChar, 1000, ParameterDirection.Output, True, 0, 0, "", DataRowVersion.Current, aFichero)
            vParam(7) = New SqlParameter("@NombreFichero_Mail", SqlDbType.VarChar, 1000, ParameterDirection.Output, True, 0, 0, "", DataRowVersion.Current, aFichero_Mail)
            ' Size -1 declares @Error as varchar(max), so the procedure's error text is not cut
            ' short.
            vParam(8) = New SqlParameter("@Error", SqlDbType.VarChar, -1, ParameterDirection.Output, True, 0, 0, "", DataRowVersion.Current, aError)
            vParam(9) = New SqlParameter("@Id", SqlDbType.Int, 4, ParameterDirection.Output, True, 0, 0, "", DataRowVersion.Current, aId)
            ' The invoice type argument travels as @TipoDocumento.
            vParam(10) = New SqlParameter("@TipoDocumento", aTipo_Factura)
            vParam(11) = New SqlParameter("@TipoEnvio", aTipo_Envio)

            Dim lError As String = ""
            If Not pCn.EjecutaStoredProcedure("pGenerar_Documento_Mail", vParam, lError) Then
                aError = lError
                Return False
            End If
            ' If @Id comes back as DBNull, CInt throws and the Catch reports the failure with the
            ' "GeneraDocumento: " prefix.
            aId = CInt(vParam(9).Value)
            aFichero = vParam(6).Value.ToString()
            aFichero_Mail = vParam(7).Value.ToString()
            Return True
        Catch ex As Exception
            ' Walks the whole inner-exception chain, one message per line, so the root cause
            ' appears after the outer message.
            aError = "GeneraDocumento: " & ex.Message
            While Not ex.InnerException Is Nothing
                aError = aError & vbCrLf & ex.InnerException.Message
                ex = ex.InnerException
            End While
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends every registro in a single SendMail call. On failure, each registro that produced a
    ''' non-attachment document has its Documentos_CEESI row and both files removed, and the error
    ''' is logged against its own source row. On success, each registro's pending-mail row is
    ''' flagged as sent.
    ''' </summary>
    Public Function enviarYaEmail(ByVal lEmail As String,
                                  ByVal lCC As String,
                                  ByVal lCCO As String,
                                  ByVal lTextoCab As String,
                                  ByVal lTextoPie As String,
                                  ByVal Servidor_Correo As String,
                                  ByVal Cuenta_Correo As String,
                                  ByVal Usuario_Correo As String,
                                  ByVal Contraseña_Correo As String,
                                  ByVal TipoSMTP As Integer,
                                  ByRef aRegistros As List(Of Registro),
                                  ByVal aRow As DataRow,
                                  ByRef aError As String) As Boolean
        Try

            If Not SendMail(lEmail, lCC, lCCO, lTextoCab, lTextoPie, Servidor_Correo, Cuenta_Correo, Usuario_Correo, Contraseña_Correo, TipoSMTP, aRegistros, aError, Nothing, False) Then
                Dim lSql As String = ""
                For Each l As Registro In aRegistros
                    ' Only registros that created a document (IdDocumento above zero) and are not
                    ' attachments are undone, so attached files stay on disk.
                    If l.IdDocumento > 0 AndAlso Not l.EsAdjunto Then
                        lSql = "DELETE FROM Documentos_CEESI WHERE Id=" & l.IdDocumento
                        pCn.ExecuteSql(lSql, Nothing)
                        BorraFichero(l.FicheroDocumento)
                        BorraFichero(l.FicheroEmail)
                    End If

                    ' Finds the row with the same IdDoc in aRow's table. If none matches, indexing
                    ' the empty result throws, and the Catch logs against aRow instead.
                    Dim rFac As DataRow = aRow.Table.Select("IdDoc=" & l.IdDoc)(0)
                    Gestiona_Error("Impresion_Ahora.enviarYaEmail", "Error enviando mail", True, True, False, rFac, "Error enviando mail", aError)
                Next
                Return False
            Else
                For Each l As Registro In aRegistros
                    ' The "Enviado = 0" condition limits the update to rows still pending, so
                    ' running it again changes nothing.
                    pCn.ExecuteSql("UPDATE Envios_Mail_Pendientes SET Enviado = 1 WHERE IdDoc = " & l.IdDoc & " AND Enviado = 0", Nothing)
                Next
            End If
            Return True
        Catch ex As Exception
            aError = ex.Message
            ' The error is logged before the inner messages are appended, so the log holds only
            ' the outer message while aError gets the full chain.
            Gestiona_Error("Impresion_Ahora.enviarYaEmail", "Error enviando mail", True, True, False, aRow, "Error enviando mail", aError)
            While Not ex.InnerException Is Nothing
                aError = aError & vbCrLf & ex.InnerException.Message
                ex = ex.InnerException
            End While
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Signs aFichero_SinFirma and writes the result beside it with extension .xsig. The unsigned
    ''' file is deleted only after the signed one is saved. Any failure returns False with the
    ''' message in aError.
    ''' </summary>
    Public Function FirmaXML(ByVal aFichero As String,
                                    ByVal aFichero_SinFirma As String,
                                    ByVal aIdEmpresa As Integer,
                                    ByRef aError As String) As Boolean

        Try
            Dim lFichero = aFichero_SinFirma.ToString()
            ' For example, "C:\tmp\F001.xml" becomes "C:\tmp\F001.xsig".
            Dim lFichero_firmado As String = System.IO.Path.ChangeExtension(lFichero, "xsig")
            ' FXMLDocument is a class-level field. It is replaced on each call and disposed in the
            ' inner Finally.
            FXMLDocument = New SBXMLCore.TElXMLDOMDocument

            ' Carga el xml.
            Using inStr As New System.IO.FileStream(lFichero, IO.FileMode.Open, IO.FileAccess.Read)
                FXMLDocument.LoadFromStream(inStr, "", True)
            End Using

            If Not FXMLDocument.Loaded Then
                Throw New Exception("no se puede abrir el fichero " & lFichero)
            End If

            ' Firma el xml.
            With New SBXMLSig.TElXMLSigner()
                Dim lXadesProcessor As SBXMLAdESIntf.TElXAdESSigner = Nothing
                Dim lAuthentication_X509Data As SBXMLSec.TElXMLKeyInfoX509Data = Nothing
                Dim lReference As SBXMLSec.TElXMLReference = Nothing
                Dim lReferences As New SBXMLSec.TElXMLReferenceList

                Dim lTSPClient As SBTSPClient.TElFileTSPClient = Nothing
                Dim source As FileStream = Nothing
                Dim reference_ As SBXMLSec.TElXMLReference = Nothing
                Try

                    .References = lReferences
                    .SignatureMethodType = 0
                    .SignatureType = SBXMLDefs.xstEnveloped
                    .CanonicalizationMethod = 1
                    .SignatureMethod = 2
                    .IncludeKey = True

                    'CARGA DE CERTIFICADO
                    Dim lCertificado As SBX509.TElX509Certificate = Nothing
                    Dim lSubject As String = ""
                    ' The stored value is compared with the certificate subject's common name, so
                    ' it must hold exactly that CN.
                    lSubject = pCn.DameValorCampo("SELECT Certificado FROM vEmpresa_Certificados WHERE IdEmpresa=" & aIdEmpresa, "").ToString()

                    If IsBlank(lSubject) Then
                        Throw New Exception("No se encontró certificado para la empresa " & aIdEmpresa)
                    End If

                    ' The store list is narrowed to "MY" inside BeginUpdate/EndUpdate, and the
                    ' Finally guarantees EndUpdate runs even if Clear or Add throws.
                    SystemStore.SystemStores.BeginUpdate()
                    Try
                        SystemStore.SystemStores.Clear()
                        SystemStore.SystemStores.Add("MY")
                    Finally
                        SystemStore.SystemStores.EndUpdate()
                    End Try

                    ' Takes the first certificate whose CN matches and whose ValidTo has not
                    ' passed. An expired certificate with the same CN is skipped, and if several
                    ' valid ones match, store order decides.
                    For i As Integer = 0 To SystemStore.Count - 1
                        If SystemStore.Certificates(i).SubjectName.CommonName = lSubject AndAlso
                            SystemStore.Certificates(i).ValidTo >= Now() Then
                            'Sería ahí donde mirar las nuevas que den de alta
                            lCertificado = SystemStore.Certificates(i)
                            Exit For
                        End If
                    Next
                    If lCertificado Is Nothing Then
                        Throw New Exception("FirmaXML. No se pudo acceder al certificado de firma (BDD:" & pCn.BasedeDatos & "; IdEmpresa: " & aIdEmpresa & ")")
                    End If

                    ' CertStorage is shared with Firma_Documento. It is emptied so that it carries
                    ' only this certificate.
                    CertStorage.Clear()
                    CertStorage.Add(lCertificado, True)
                    If .SignatureType = SBXMLDefs.xstEnveloping AndAlso
                       Not lReference Is Nothing AndAlso
                       lReference.URI = "" AndAlso
                       TypeOf (lReference.URINode) Is SBXMLCore.TElXMLDOMElement Then

                        Dim element_ As SBXMLCore.TElXMLDOMElement = DirectCast(lReference.URINode, SBXMLCore.TElXMLDOMElement)
                        Dim random_ As Byte() = New Byte() {CByte(0), CByte(0)}
                        SBRandom.SBRndGenerate(random_, 0, 1)
                        element_.SetAttribute("Id", "id-" & random_(0).ToString())
                        lReference.URI = "#" & element_.GetAttribute("Id")

                    End If

                    ' Signing needs the private key. A matching certificate without one ends the
                    ' process here with its own message.
                    If Not lCertificado Is Nothing AndAlso lCertificado.PrivateKeyExists Then
                        lAuthentication_X509Data = New SBXMLSec.TElXMLKeyInfoX509Data(False)
                        lAuthentication_X509Data.IncludeKeyValue = True
                        lAuthentication_X509Data.CertStorage = CertStorage
                        lAuthentication_X509Data.Certificate = lCertificado
                    Else
                        Throw New Exception("FirmaXML.Clave no cargada en firma electrónica")
                    End If
                    lXadesProcessor = New SBXMLAdESIntf.TElXAdESSigner
                    .XAdESProcessor = lXadesProcessor
                    ' Sets XAdES 1.3.2 with the claimed role "emisor". The signature policy comes
                    ' from Doc_Politica_firma, together with its fixed SHA-1 digest.
                    .XAdESProcessor.XAdESVersion = SBXMLAdESIntf.xav132
                    .XAdESProcessor.Included = 1

                    .XAdESProcessor.SignerRole.ClaimedRoles.AddText(.XAdESProcessor.XAdESVersion, FXMLDocument, "emisor")
                    ' The accented letters are written as XML character references.
                    .XAdESProcessor.PolicyId.SigPolicyId.Description = "Pol&#237;tica de firma electr&#243;nica para facturaci&#243;n electr&#243;nica con formato Facturae"
                    .XAdESProcessor.PolicyId.SigPolicyId.Identifier = Doc_Politica_firma
                    .XAdESProcessor.PolicyId.SigPolicyHash.DigestMethod = SBXMLSec.DigestMethodToURI(SBXMLSec.xdmSHA1)
                    ' The policy digest is given in Base64 and decoded to raw bytes before being
                    ' assigned.
                    .XAdESProcessor.PolicyId.SigPolicyHash.DigestValue = SBUtils.BytesOfString(SBEncoding.Base64DecodeString("Ohixl6upD6av8N7pEvDABhEL6hM="))
                    ' Timestamping is set up only when http_Timestamp has text. The client's
                    ' requests are routed to mandarPeticionTSA. Timestamp failures are ignored, so
                    ' the signature is still produced without one. The same client is also
                    ' assigned to PublicKeyHandler.
                    If Not IsBlank(http_Timestamp.ToString()) Then
                        lTSPClient = New SBTSPClient.TElFileTSPClient()
                        lTSPClient.HashAlgorithm = 28929
                        AddHandler lTSPClient.OnTimestampNeeded, AddressOf mandarPeticionTSA
                        PublicKeyHandler.TSPClient = lTSPClient
                        PublicKeyHandler.IgnoreTimestampFailure = True
                        .XAdESProcessor.TSPClient = lTSPClient
                        .XAdESProcessor.IgnoreTimestampFailure = True
                    End If
                    ' The signing time is recorded in UTC.
                    .XAdESProcessor.SigningTime = DateTime.Now.ToUniversalTime()
                    .XAdESProcessor.SigningCertificates = CertStorage
                    .XAdESProcessor.Generate()

                    Dim dataObjectFormat As SBXMLAdES.TElXMLDataObjectFormat
                    .XAdESProcessor.QualifyingProperties.XAdESPrefix = "etsi"
                    dataObjectFormat = New SBXMLAdES.TElXMLDataObjectFormat(SBXMLAdESIntf.xav132)
                    ' "#Reference-ID-1" points to the ID given to the document reference further
                    ' down, so the two strings have to stay equal.
                    dataObjectFormat.ObjectReference = "#Reference-ID-1"
                    dataObjectFormat.Description = "Factura electronica"
                    dataObjectFormat.MimeType = "text/xml"
                    .XAdESProcessor.QualifyingProperties.SignedProperties.SignedDataObjectProperties.DataObjectFormats.Add(dataObjectFormat)
                    .UpdateReferencesDigest()

                    .KeyData = lAuthentication_X509Data
                    ' An empty URI makes the reference cover the whole document. The
                    ' enveloped-signature transform leaves the signature element itself out of the
                    ' digest, which the enveloped signature type requires.
                    lReference = New SBXMLSec.TElXMLReference()
                    lReference.URINode = FXMLDocument.DocumentElement
                    lReference.ID = "Reference-ID-1"
                    lReference.URI = ""
                    lReference.TransformChain.Add(New SBXMLTransform.TElXMLEnvelopedSignatureTransform())

                    .References.Add(lReference)
                    .UpdateReferencesDigest()

                    If .SignatureType = SBXMLDefs.xstDetached Then
                    Else

                        ' This second reference covers the KeyInfo element. Its ID is set to
                        ' "Certificate1" right after GenerateSignature, matching this URI.
                        reference_ = New SBXMLSec.TElXMLReference()
                        reference_.URI = "#Certificate1"
                        reference_.DigestMethod = SBXMLSec.xdmSHA1
                        .References.Add(reference_)

                        .GenerateSignature()
                        .Signature.KeyInfo.ID = "Certificate1"

                        Try
                            ' The signature is saved into the document's root element, and a
                            ' failure here is reported with its own message.
                            .Save(FXMLDocument.DocumentElement)
                        Catch ex As Exception
                            Throw New Exception("FirmaXML.Datos de firma salvado incorrecto " & ex.Message)
                        End Try

                    End If

                    ' FileMode.Create overwrites any earlier .xsig with the same name.
                    source = New FileStream(lFichero_firmado, FileMode.Create, FileAccess.ReadWrite)
                    FXMLDocument.SaveToStream(source, 1, "")
                    source.Close()

                Catch ex As Exception
                    ' Inner failures are rethrown with a "FirmaXML." prefix. The outer Catch
                    ' copies that text into aError.
                    Throw New Exception("FirmaXML." & ex.Message)
                Finally
                    ' Runs whether or not signing worked. It disposes the signer, the XAdES
                    ' processor, the TSP client, the key info, the output stream, WinCertStorage
                    ' and the shared FXMLDocument.
                    Call .Dispose()
                    If Not WinCertStorage Is Nothing Then
                        Call WinCertStorage.Dispose()
                    End If
                    If Not FXMLDocument Is Nothing Then
                        Call FXMLDocument.Dispose()
                    End If
                    If Not lXadesProcessor Is Nothing Then
                        Call lXadesProcessor.Dispose()
                    End If
                    If Not lTSPClient Is Nothing Then
                        Call lTSPClient.Dispose()
                    End If


                    If Not lAuthentication_X509Data Is Nothing Then
                        Call lAuthentication_X509Data.Dispose()
                    End If
                    If source IsNot Nothing Then
                        Call source.Dispose()
                    End If
                End Try

            End With

            ' This is reached only when the signed file was written. On any failure the source
            ' file is left in place.
            BorraFichero(aFichero_SinFirma)

            Return True

        Catch ex As Exception
            aError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies aFichero into DirectorioeFactura as "Nombre - file name". For example, Nombre
    ''' "Cliente 7" and "C:\x\F1.xsig" give DirectorioeFactura &amp; "Cliente 7 - F1.xsig".
    ''' File.Copy does not overwrite, so an existing copy makes the method return False.
    ''' </summary>
    Public Function CopiaXML(ByVal aFichero As String,
                             ByVal Nombre As String,
                             ByRef aError As String) As Boolean


        Try
            If IsBlank(DirectorioeFactura) Then
                Throw New Exception("CopiaXML. Directorio de copia XML no definido")

            End If

            ' The trailing backslash is stored back into the field, so later calls see it already
            ' appended.
            If Right(DirectorioeFactura, 1) <> "\" Then
                DirectorioeFactura = DirectorioeFactura & "\"
            End If

            If Not FilenameIsOK(aFichero) Then
                Throw New Exception("CopiaXML.Ruta no válida (" & aFichero & ")")
            End If


            Dim lFichero As String = Nombre & " - " & System.IO.Path.GetFileName(aFichero)
            ' Characters invalid in file names are stripped rather than rejected; for example,
            ' "A/B" becomes "AB".
            lFichero = RemoveInvalidFileNameChars(lFichero)

            If Not FilenameIsOK(lFichero) Then
                Throw New Exception("CopiaXML.Ruta no válida (" & aFichero & ")")
            End If

            lFichero = DirectorioeFactura & lFichero
            System.IO.File.Copy(aFichero, lFichero)

            Return True
        Catch ex As Exception
            aError = ex.Message
            Return False
        End Try
    End Function

    Public Function IsValidEmailFormat(ByVal lEmail As String) As Boolean
        Try
            ' As a Static local, the Regex is built once and then reused. The lookahead limits the
            ' part before "@" to 64 characters, \p{L} admits Unicode letters, and the domain needs
            ' at least one dot. A null input throws at Trim and yields False.
            Static _regex As New Regex("^(?=.{1,64}@)[\p{L}0-9.!#$%&'*+/=?^_`{|}~-]+@([\p{L}0-9-]+\.)+[\p{L}0-9-]+$", RegexOptions.IgnoreCase)

            Return _regex.IsMatch(lEmail.Trim())
        Catch
            Return False
        End Try
    End Function
    Public Shared Function FilenameIsOK(ByVal fileName As String) As Boolean
        ' The file-name part is checked against invalid file-name characters and the directory
        ' part against invalid path characters. Both checks must pass.
        Return Not System.IO.Path.GetFileName(fileName).Intersect(System.IO.Path.GetInvalidFileNameChars()).Any() AndAlso Not System.IO.Path.GetDirectoryName(fileName).Intersect(System.IO.Path.GetInvalidPathChars()).Any()
    End Function

    Private Function RemoveInvalidFileNameChars(ByVal UserInput As String) As String
        For Each c As Char In System.IO.Path.GetInvalidFileNameChars()
            UserInput = UserInput.Replace(c, "")
        Next

        Return UserInput
    End Function

    Public Function EnviaXML(ByRef aError As String) As Boolean
        Try
            Return True
        Catch ex As Exception
            Gestiona_Error("Impresion_Ahora._MandaEmail.EnviaXML", ex.Message, True, False, False, Nothing)
        End Try
        Return False
    End Function

    Public Event OnTimestampNeeded As TSBTimestampNeededEvent

    ''' <summary>
    ''' Works on a temporary copy of the PDF, so lFichero_Destino is written only after signing
    ''' succeeds. Close receives lRet, so changes are kept only when every step before it completed.
    ''' The result is copied over the destination, and the temporary file is removed either way.
    ''' </summary>
    Function Firma_Documento(ByVal aIdEmpresa As Integer,
                             ByVal lFichero_Origen As String,
                             ByVal lFichero_Destino As String,
                             ByVal aRow As DataRow,
                             ByRef aError As String) As Boolean
        Dim lRet As Boolean
        Dim lFichero As String = ""
        Dim inStr As System.IO.FileStream
        Dim lIndiceFirma As Integer

        Dim Signature As SBPDF.TElPDFSignature
        Dim lSubject As String = ""
        Try
            lRet = False
            lSubject = pCn.DameValorCampo("SELECT Certificado FROM vEmpresa_Certificados WHERE IdEmpresa=" & aIdEmpresa, "").ToString()

            If IsBlank(lSubject) Then
                Throw New Exception("Empresa sin certificado")
            End If

            ' (0) Creamos el fichero temporal de trabajo.
            lFichero = System.IO.Path.GetTempFileName
            ' Overwrite is required because GetTempFileName has already created an empty file with
            ' that name.
            System.IO.File.Copy(lFichero_Origen, lFichero, True)
            ' (1) Abrimos el fichero resultante que contempla los cambios incorporados.
            inStr = New System.IO.FileStream(lFichero, IO.FileMode.Open, IO.FileAccess.ReadWrite)
            Try
                Document.Open(inStr)
                Try
                    ' An encrypted PDF is rejected with the message "Documento ya firmado".
                    If Document.Encrypted Then
                        Throw New Exception("Documento ya firmado")
                    End If

                    ' (2) Procedemos a la firma del Pdf.
                    lIndiceFirma = Document.AddSignature()
                    Signature = Document.Signatures(lIndiceFirma)
                    Signature.Handler = PublicKeyHandler
                    Signature.SigningTime = DateTime.Now.ToUniversalTime()
                    Signature.Reason = "Soy el propietario del documento"
                    Signature.Invisible = True

                    'CARGA DE CERTIFICADO
                    SystemStore.SystemStores.BeginUpdate()
                    Try
                        SystemStore.SystemStores.Clear()
                        SystemStore.SystemStores.Add("MY")
                    Finally
                        SystemStore.SystemStores.EndUpdate()
                    End Try

                    ' Cert is a class-level field. It is cleared so that a certificate from a
                    ' previous call is never reused.
                    Cert = Nothing
                    For i As Integer = 0 To SystemStore.Count - 1
                        If SystemStore.Certificates(i).SubjectName.CommonName = lSubject AndAlso
                            SystemStore.Certificates(i).ValidTo >= Now() Then
                            'Sería ahí donde mirar las nuevas que den de alta
                            Cert = SystemStore.Certificates(i)
                            Exit For
                        End If
                    Next
                    If Cert Is Nothing Then
                        Throw New Exception("Firma_Documento. No se pudo acceder al certificado de firma (BDD:" & pCn.BasedeDatos & "; IdEmpresa: " & aIdEmpresa & ")")
                    End If
                    CertStorage.Clear()
                    CertStorage.Add(Cert, True)
                    PublicKeyHandler.CertStorage = CertStorage
                    ' The PDF signature is X.509 RSA-SHA1 under the handler name "Adobe.PPKMS",
                    ' using the shared CertStorage that holds only this certificate.
                    PublicKeyHandler.SignatureType = SBPDFSecurity.TSBPDFPublicKeySignatureType.pstX509RSASHA1
                    PublicKeyHandler.CustomName = "Adobe.PPKMS"

                    If Not IsBlank(http_Timestamp.ToString()) Then
                        TSPClient.HashAlgorithm = 28929
                        ' TSPClient is shared by every call, so the handler is added only once.
                        RemoveHandler TSPClient.OnTimestampNeeded, AddressOf mandarPeticionTSA
                        ' RemoveHandler does nothing when the handler is not attached, so the
                        ' first call also ends with exactly one subscription.
                        AddHandler TSPClient.OnTimestampNeeded, AddressOf mandarPeticionTSA
                        PublicKeyHandler.TSPClient = TSPClient
                    End If

                    lRet = True

                Finally
                    ' This Close runs even when an exception was thrown, and then lRet is still
                    ' False.
                    Document.Close(lRet)
                End Try
            Finally
                inStr.Close()
            End Try

        Catch ex As Exception
            ' Any failure is logged with the exception here, and again with a generic message
            ' below.
            lRet = False
            aError = ex.Message
            Gestiona_Error("Impresion_Ahora._MandaEmail.Firma_Documento", ex, True, False, False, aRow, "Error en proceso firma", aError)
        End Try

        ' The temporary file is copied over the destination on success, and deleted either way.
        If lRet Then
            ' Se ha firmado OK.
            Try
                System.IO.File.Copy(lFichero, lFichero_Destino, True)
                System.IO.File.Delete(lFichero)
            Catch ex As Exception
                aError = ex.Message
                Gestiona_Error("Impresion_Ahora._MandaEmail.Firma Documento error", ex, True, False, False, aRow, "Error en proceso firma", aError)
            End Try
        Else
            ' lFichero is still empty only when the failure happened before the temporary file was
            ' created, for example when the company has no certificate.
            If lFichero <> "" Then BorraFichero(lFichero)
            ' The specific message was already logged above. The caller receives only the generic
            ' "Error firma".
            aError = "Error firma"
            Gestiona_Error("Impresion_Ahora._MandaEmail.Firma Documento error", "Error firma", True, False, False, aRow, "Error en proceso firma", aError)
        End If

        Return lRet

    End Function

    ''' <summary>
    ''' Posts the timestamp query to http_Timestamp as application/timestamp-query over HTTP/1.0. It
    ''' copies the response body into ReplyStream and reports success only for status 200. Any
    ''' exception, including the WebException that GetResponse throws for error statuses, sets
    ''' Succeeded to False.
    ''' </summary>
    Sub mandarPeticionTSA(ByVal Sender As Object, ByVal RequestStream As System.IO.Stream, ByVal ReplyStream As System.IO.Stream, ByRef Succeeded As Boolean)

        Try

            ' Create the request.
            Dim request As HttpWebRequest = CType(HttpWebRequest.Create(http_Timestamp), HttpWebRequest)

            ' Set the Method property of the request to POST.
            request.Method = "POST"

            request.ContentType = "application/timestamp-query"

            request.ProtocolVersion = HttpVersion.Version10
            ' Get the request stream.
            Dim dataStream As Stream = request.GetRequestStream()

            ' Write the data to the request stream.
            Dim buffer As Byte() = New Byte(65536) {}
            Dim r As Integer
            ' RequestStream is rewound because it is read from its start.
            RequestStream.Position = 0
            Do
                r = RequestStream.Read(buffer, 0, buffer.Length)
                dataStream.Write(buffer, 0, r)
                ' A read shorter than the buffer is taken as the end of the request, so the loop
                ' writes at most one short block after any full ones.
                If r < buffer.Length Then
                    Exit Do
                End If
            Loop
            ' Close the Stream object.
            dataStream.Close()

            ' Get the response.
            Dim response As HttpWebResponse = CType(request.GetResponse, HttpWebResponse)

            dataStream = response.GetResponseStream()

            ' The response is copied until Read returns 0, so replies larger than the buffer are
            ' copied in full.
            r = dataStream.Read(buffer, 0, buffer.Length)
            Do While r > 0
                ReplyStream.Write(buffer, 0, r)
                r = dataStream.Read(buffer, 0, buffer.Length)
            Loop

            ' ReplyStream is rewound so the caller reads the reply from its first byte.
            ReplyStream.Position = 0
            If response.StatusCode = System.Net.HttpStatusCode.OK Then
                Succeeded = True

            Else
                Succeeded = False
            End If
            dataStream.Close()
        Catch ex As Exception
            Succeeded = False
        End Try

    End Sub

End Class
