Imports System.Net
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Crypto.Operators
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.Tsp
Imports Org.BouncyCastle.X509

''' <summary>
''' Firma con el sustituto de SecureBlackbox: FirmaXML (XAdES que xmlsec1 acepta) y Firma_Documento (PDF que pdfsig
''' valida), detrás de la licencia (que se rechaza), con el certificado de la empresa en el almacén "MY".
''' </summary>
Public Class FirmaTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own class instance, so each gets a fresh folder under the temp path;
    ''' Dispose deletes it recursively. Every file the tests create goes here.
    ''' </summary>
    Private ReadOnly pCarpeta As String = Path.Combine(Path.GetTempPath(), "firma_" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' The random eight-character suffix makes the certificate subject unique to this instance. The
    ''' constructor stores the same text in Empresas.Certificado, which is how the signing code is
    ''' expected to pick this certificate out of the "MY" store.
    ''' </summary>
    Private ReadOnly pNombre As String = "Empresa Pruebas " & Guid.NewGuid().ToString("N").Substring(0, 8)
    Private ReadOnly pProcesos As New Procesos With {.EsServicio = True}
    ''' <summary>
    ''' Everything Certificado adds to the user store and the CSP is listed in these two lists, so
    ''' that Dispose can remove it after the test whether it passed or failed.
    ''' </summary>
    Private ReadOnly pCertificados As New List(Of X509Certificate2)
    Private ReadOnly pContenedores As New List(Of String)
    ''' <summary>
    ''' Taken one second before construction, this is the lower bound given to Entorno.Registro, so
    ''' that log entries written during this test are included.
    ''' </summary>
    Private ReadOnly pInicio As DateTime = DateTime.Now.AddSeconds(-1)
    ''' <summary>
    ''' Filled ByRef by FirmaXML and Firma_Documento, and passed as the assertion message so that a
    ''' failed signing shows its reason.
    ''' </summary>
    Private pError As String = ""
    ''' <summary>
    ''' Set only by Tsa. Closing it in Dispose makes the blocked GetContext in the serving loop
    ''' throw, which ends that background task.
    ''' </summary>
    Private pTsa As HttpListener

    Public Sub New()
        Entorno.Limpiar()
        Directory.CreateDirectory(pCarpeta)
        With Global.My.MySettings.Default
            ' The connection settings must be in place before CreaConexionSiNecesario, which opens
            ' the connection with them.
            pProcesos.Server = .Server : pProcesos.BBDD = .BBDD : pProcesos.User = .User : pProcesos.Password = .Password
        End With
        pProcesos.CreaConexionSiNecesario()
        ' Lo que hace Inicializar_Firma tras la línea de la licencia
        SBPDF.__Global.Initialize()
        SBPDFSecurity.__Global.Initialize()
        ' Private fields of Procesos are filled by reflection through Campo, because the real
        ' Inicializar_Firma stops at the rejected licence and leaves Document empty (see
        ' LicenciaRechazada_QuedaRegistradaYNoSePreparaLaFirma).
        Campo("Document", New SBPDF.TElPDFDocument() With {.OwnActivatedSecurityHandlers = True})
        Campo("PublicKeyHandler", New SBPDFSecurity.TElPDFPublicKeySecurityHandler())
        Campo("CertStorage", New SBCustomCertStorage.TElMemoryCertStorage())
        Campo("SystemStore", New SBWinCertStorage.TElWinCertStorage())
        Campo("Cert", New SBX509.TElX509Certificate())
        Campo("HTTPClient", New SBHTTPSClient.TElHTTPSClient())
        Campo("TSPClient", New SBTSPClient.TElFileTSPClient())
        ' Lo que _MandaEmail lee de CEESI_Configuracion
        Campo("http_Timestamp", "")
        Campo("Doc_Politica_firma", "http://www.facturae.es/politica_de_firma_formato_facturae/politica_de_firma_formato_facturae_v3_1.pdf")
        ' Company 1's Certificado column holds pNombre, the subject name of the certificates made
        ' by Certificado. Tests that set the column to NULL or to another name drive the not-found
        ' paths.
        Entorno.Ejecutar("INSERT INTO Empresas (IdEmpresa, Nombre, Certificado) VALUES (1, 'Empresa', @p0)", pNombre)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The listener is closed first, so the loop started by Tsa stops before the files and keys
        ' it might touch are removed.
        If pTsa IsNot Nothing Then pTsa.Close()
        Using lAlmacen As New X509Store(StoreName.My, StoreLocation.CurrentUser)
            lAlmacen.Open(OpenFlags.ReadWrite)
            pCertificados.ForEach(Sub(c) lAlmacen.Remove(c))
        End Using
        For Each lContenedor As String In pContenedores
            ' Reopening the container by name and turning persistence off makes disposal delete
            ' the stored key. This undoes the PersistKeyInCsp = True step in Certificado.
            Using lRsa As New RSACryptoServiceProvider(New CspParameters() With {.KeyContainerName = lContenedor})
                lRsa.PersistKeyInCsp = False
            End Using
        Next
        Directory.Delete(pCarpeta, True)
    End Sub

    Private Sub Campo(aNombre As String, aValor As Object)
        ' GetField returns Nothing for a misspelt or renamed field, so SetValue then throws a
        ' NullReferenceException rather than silently doing nothing.
        GetType(Procesos).GetField(aNombre, BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(pProcesos, aValor)
    End Sub

    ' Certificado de la empresa con su clave, válido hasta aHasta, en el almacén personal del usuario, como lo dejan
    ' "certmgr -importKey" y "certmgr -add": Mono guarda la clave en el contenedor CSP que nombra el resumen
    ' SHA-256 del certificado firmado (tbsCertificate).
    Private Function Certificado(aHasta As DateTime) As X509Certificate2
        ' One 2048-bit key serves both sides: it is turned into a BouncyCastle pair to sign the
        ' certificate, and it is exported with its private part into the named container below.
        Using lClave As New RSACryptoServiceProvider(2048)
            Dim lClaves As AsymmetricCipherKeyPair = DotNetUtilities.GetRsaKeyPair(lClave)
            Dim lDatos As New X509V3CertificateGenerator()
            Dim lNombre As New Org.BouncyCastle.Asn1.X509.X509Name("CN=" & pNombre)
            ' The serial comes from DateTime.Now.Ticks, so two certificates made in one test
            ' normally get different serials.
            lDatos.SetSerialNumber(Org.BouncyCastle.Math.BigInteger.ValueOf(DateTime.Now.Ticks))
            lDatos.SetIssuerDN(lNombre) : lDatos.SetSubjectDN(lNombre)
            ' The validity is the year that ends at aHasta. With Now.AddYears(1) it starts about
            ' now; with Now.AddDays(-1) the whole year is already past, which is the expired case
            ' in CertificadoCaducado_SeSaltaYNoSeFirma.
            lDatos.SetNotBefore(aHasta.AddYears(-1)) : lDatos.SetNotAfter(aHasta)
            lDatos.SetPublicKey(lClaves.Public)
            ' Issuer and subject are the same name and the certificate is signed with its own
            ' private key, so it is self-signed. That is why xmlsec1 is later given it directly
            ' with --trusted-pem.
            Dim lBc As Org.BouncyCastle.X509.X509Certificate = lDatos.Generate(New Asn1SignatureFactory("SHA256WithRSA", lClaves.Private))

            ' BitConverter.ToString gives uppercase hex pairs joined by dashes. Removing the
            ' dashes leaves a 64-character container name for the 32-byte SHA-256 digest.
            Dim lContenedor As String = BitConverter.ToString(SHA256.Create().ComputeHash(lBc.GetTbsCertificate())).Replace("-", "")
            Using lRsa As New RSACryptoServiceProvider(New CspParameters() With {.KeyContainerName = lContenedor})
                lRsa.ImportParameters(lClave.ExportParameters(True))
                lRsa.PersistKeyInCsp = True
            End Using
            ' The container is recorded as soon as it is persisted, so Dispose still deletes it if
            ' adding the certificate to the store throws.
            pContenedores.Add(lContenedor)
            ' The certificate is built from the DER encoding alone and carries no private key. The
            ' key is reached only through the container named above.
            Dim lCertificado As New X509Certificate2(lBc.GetEncoded())
            Using lAlmacen As New X509Store(StoreName.My, StoreLocation.CurrentUser)
                lAlmacen.Open(OpenFlags.ReadWrite)
                lAlmacen.Add(lCertificado)
            End Using
            pCertificados.Add(lCertificado)
            Return lCertificado
        End Using
    End Function

    ''' <summary>
    ''' The file is always named F0001.xml in the test folder. FirmaXML writes its output next to it
    ''' under the same name with the .xsig extension.
    ''' </summary>
    Private Function Factura() As String
        Dim lXml As String = Path.Combine(pCarpeta, "F0001.xml")
        File.WriteAllText(lXml, "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbCrLf &
            "<fe:Facturae xmlns:ds=""http://www.w3.org/2000/09/xmldsig#"" xmlns:fe=""http://www.facturae.es/Facturae/2014/v3.2.1/Facturae"">" & vbCrLf &
            "  <Invoices><Invoice><InvoiceNumber>F0001</InvoiceNumber><Total>121.00</Total></Invoice></Invoices>" & vbCrLf & "</fe:Facturae>")
        Return lXml
    End Function

    ''' <summary>
    ''' Each call rewrites the same F0001_SF.PDF, a one-page blank document. Setting a user password
    ''' makes PdfSharp save it encrypted, which PdfCifrado_SeRechaza relies on.
    ''' </summary>
    Private Function Pdf(Optional aClave As String = Nothing) As String
        Dim lPdf As String = Path.Combine(pCarpeta, "F0001_SF.PDF")
        Dim lDocumento As New PdfSharp.Pdf.PdfDocument()
        lDocumento.AddPage()
        If aClave IsNot Nothing Then lDocumento.SecuritySettings.UserPassword = aClave
        lDocumento.Save(lPdf)
        Return lPdf
    End Function

    Private Shared Function Salida(aPrograma As String, aArgumentos As String) As String
        ' The call only returns once the program exits; a missing executable makes Process.Start
        ' throw.
        Dim lInfo As New ProcessStartInfo(aPrograma, aArgumentos) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using lProceso As Process = Process.Start(lInfo)
            ' Standard error is drained asynchronously while standard output is read
            ' synchronously, so a child that fills one pipe's buffer cannot block on it while the
            ' other is being read.
            Dim lErrores As Task(Of String) = lProceso.StandardError.ReadToEndAsync()
            Dim lTexto As String = lProceso.StandardOutput.ReadToEnd() & lErrores.Result
            lProceso.WaitForExit()
            ' The result is stdout, then stderr, then "exit N". That order lets the XAdES test
            ' match the tail of xmlsec1's report together with its exit code.
            Return lTexto & "exit " & lProceso.ExitCode
        End Using
    End Function

    ' Escucha una petición en 127.0.0.1 y contesta aRespuesta con aEstado; la tarea da el tipo y el cuerpo recibidos
    Private Shared Function Escucha(aRespuesta As Byte(), aEstado As Integer, ByRef aUrl As String) As Task(Of Tuple(Of String, Byte()))
        ' The URL is returned ByRef and the listener is started before the task is created, so the
        ' caller can send its request as soon as this returns.
        aUrl = "http://127.0.0.1:" & Entorno.PuertoLibre() & "/"
        Dim lEscucha As New HttpListener
        lEscucha.Prefixes.Add(aUrl)
        lEscucha.Start()
        Return Task.Run(Function()
                            ' Only one request is served, then the listener closes. A second
                            ' request to the same URL finds nothing listening. Reading Result
                            ' blocks until a request arrives.
                            Dim lContexto As HttpListenerContext = lEscucha.GetContext()
                            Dim lCuerpo As New MemoryStream()
                            lContexto.Request.InputStream.CopyTo(lCuerpo)
                            lContexto.Response.StatusCode = aEstado
                            ' Sin keep-alive la conexión se cierra con la respuesta: al cerrar la escucha no queda otra respuesta en ella.
                            lContexto.Response.KeepAlive = False
                            lContexto.Response.ContentLength64 = aRespuesta.Length
                            lContexto.Response.OutputStream.Write(aRespuesta, 0, aRespuesta.Length)
                            lContexto.Response.Close()
                            lEscucha.Close()
                            Return Tuple.Create(lContexto.Request.ContentType, lCuerpo.ToArray())
                        End Function)
    End Function

    ' TSA en 127.0.0.1 que sella con su propio certificado cada petición, y la anota en aPeticiones
    Private Function Tsa(aPeticiones As List(Of Byte())) As String
        Dim lClaves As AsymmetricCipherKeyPair
        ' Only the BouncyCastle pair is kept: it signs both the TSA certificate and the tokens.
        ' The .NET key object is disposed.
        Using lClave As New RSACryptoServiceProvider(2048)
            lClaves = DotNetUtilities.GetRsaKeyPair(lClave)
        End Using
        Dim lDatos As New X509V3CertificateGenerator()
        Dim lNombre As New Org.BouncyCastle.Asn1.X509.X509Name("CN=TSA " & pNombre)
        lDatos.SetSerialNumber(Org.BouncyCastle.Math.BigInteger.One)
        lDatos.SetIssuerDN(lNombre) : lDatos.SetSubjectDN(lNombre)
        ' The certificate is valid from one day before to one day after now, which covers every
        ' token signed during a test.
        lDatos.SetNotBefore(Now.AddDays(-1)) : lDatos.SetNotAfter(Now.AddDays(1))
        lDatos.SetPublicKey(lClaves.Public)
        ' The critical extended key usage with timeStamping is what TimeStampTokenGenerator checks
        ' for in the TSA certificate; without it, building the generator fails.
        lDatos.AddExtension(Org.BouncyCastle.Asn1.X509.X509Extensions.ExtendedKeyUsage, True,
                            New Org.BouncyCastle.Asn1.X509.ExtendedKeyUsage(Org.BouncyCastle.Asn1.X509.KeyPurposeID.id_kp_timeStamping))
        Dim lCertificado As Org.BouncyCastle.X509.X509Certificate = lDatos.Generate(New Asn1SignatureFactory("SHA256WithRSA", lClaves.Private))
        Dim lSellador As New TimeStampTokenGenerator(lClaves.Private, lCertificado, TspAlgorithms.Sha256, "1.2.3.4")
        ' The TSA certificate is attached to every token, so whoever reads a token can find the
        ' signer.
        lSellador.SetCertificates(Org.BouncyCastle.Utilities.Collections.CollectionUtilities.CreateStore({lCertificado}))

        Dim lUrl As String = "http://127.0.0.1:" & Entorno.PuertoLibre() & "/"
        pTsa = New HttpListener
        pTsa.Prefixes.Add(lUrl)
        pTsa.Start()
        ' Requests are served one after another until Dispose closes pTsa. Each body is recorded
        ' before the response is built, and the list's count becomes the token serial: the first
        ' request gets serial 1, the second serial 2.
        Task.Run(Sub()
                     Do
                         Dim lContexto As HttpListenerContext = pTsa.GetContext()
                         Dim lCuerpo As New MemoryStream()
                         lContexto.Request.InputStream.CopyTo(lCuerpo)
                         aPeticiones.Add(lCuerpo.ToArray())
                         ' TspAlgorithms.Allowed accepts a request using any of the digest
                         ' algorithms BouncyCastle knows. No status is set, so a successful
                         ' generation goes out with the default 200.
                         Dim lSello As Byte() = New TimeStampResponseGenerator(lSellador, TspAlgorithms.Allowed).
                             Generate(New TimeStampRequest(lCuerpo.ToArray()), Org.BouncyCastle.Math.BigInteger.ValueOf(aPeticiones.Count), DateTime.UtcNow).GetEncoded()
                         lContexto.Response.ContentLength64 = lSello.Length
                         lContexto.Response.OutputStream.Write(lSello, 0, lSello.Length)
                         lContexto.Response.Close()
                     Loop
                 End Sub)
        Return lUrl
    End Function

    <Fact>
    Public Sub FirmaXML_FirmaXAdESQueXmlsec1AceptaYBorraLaFacturaSinFirma()
        Dim lPem As String = Path.Combine(pCarpeta, "certificado.pem")
        ' The self-signed certificate is written as PEM so that xmlsec1 can take it as the trusted
        ' root when verifying.
        File.WriteAllText(lPem, "-----BEGIN CERTIFICATE-----" & vbLf & Convert.ToBase64String(Certificado(Now.AddYears(1)).RawData) & vbLf & "-----END CERTIFICATE-----" & vbLf)
        Dim lXml As String = Factura()

        ' The first argument is the output path, the same file name as the invoice with the .xsig
        ' extension; 1 is the company id.
        Assert.True(pProcesos.FirmaXML(Path.ChangeExtension(lXml, "xsig"), lXml, 1, pError), pError)

        Dim lFirmado As String = Path.ChangeExtension(lXml, "xsig")
        ' A successful XML signing removes the unsigned invoice, leaving only the .xsig.
        Assert.False(File.Exists(lXml))
        ' The --id-attr:Id SignedProperties option lets xmlsec1 resolve references to the element
        ' carrying that Id. "3/3" requires every SignedInfo reference to verify; two of them are
        ' checked by their text below.
        Assert.EndsWith("OK" & vbLf & "SignedInfo References (ok/all): 3/3" & vbLf & "Manifests References (ok/all): 0/0" & vbLf & "exit 0",
                        Salida("xmlsec1", "--verify --trusted-pem """ & lPem & """ --id-attr:Id SignedProperties """ & lFirmado & """"))
        Dim lTexto As String = File.ReadAllText(lFirmado)
        Assert.Contains("<ds:Reference Id=""Reference-ID-1"" URI="""">", lTexto)
        Assert.Contains("<ds:Reference URI=""#Certificate1"">", lTexto)
        Assert.Contains("<etsi:ClaimedRole>emisor</etsi:ClaimedRole>", lTexto)
        Assert.Contains("<ds:DigestValue>Ohixl6upD6av8N7pEvDABhEL6hM=</ds:DigestValue>", lTexto)
        Assert.Contains("<etsi:DataObjectFormat ObjectReference=""#Reference-ID-1""><etsi:Description>Factura electronica</etsi:Description><etsi:MimeType>text/xml</etsi:MimeType>", lTexto)
    End Sub

    <Fact>
    Public Sub Firma_Documento_FirmaElPdfQuePdfsigValidaSinTocarElOrigen()
        Certificado(Now.AddYears(1))
        Dim lOrigen As String = Pdf()
        Dim lBytes As Byte() = File.ReadAllBytes(lOrigen)
        Dim lDestino As String = Path.Combine(pCarpeta, "F0001.PDF")

        Assert.True(pProcesos.Firma_Documento(1, lOrigen, lDestino, Nothing, pError), pError)

        ' The source PDF must stay byte-for-byte unchanged; the signature goes only into the
        ' destination.
        Assert.Equal(lBytes, File.ReadAllBytes(lOrigen))
        Dim lInforme As String = Salida("pdfsig", """" & lDestino & """")
        Assert.Contains("Signer Certificate Common Name: " & pNombre, lInforme)
        Assert.Contains("Total document signed", lInforme)
        Assert.Contains("Signature Validation: Signature is Valid.", lInforme)
        ' Otra empresa, sin su certificado en el almacén, no firma con el de la anterior
        Entorno.Ejecutar("UPDATE Empresas SET Certificado = 'Otra empresa'")
        Assert.False(pProcesos.Firma_Documento(1, lOrigen, Path.Combine(pCarpeta, "F0002.PDF"), Nothing, pError))
        Assert.False(File.Exists(Path.Combine(pCarpeta, "F0002.PDF")))
    End Sub

    <Fact>
    Public Sub Firma_Documento_PideUnSelloDeTiempoPorFirma()
        Certificado(Now.AddYears(1))
        Dim lPeticiones As New List(Of Byte())
        Campo("http_Timestamp", Tsa(lPeticiones))

        ' Two signatures in a row must produce two timestamp requests, so a token is never reused
        ' between documents.
        For i As Integer = 1 To 2
            Assert.True(pProcesos.Firma_Documento(1, Pdf(), Path.Combine(pCarpeta, i & ".PDF"), Nothing, pError), pError)
        Next

        Assert.Equal(2, lPeticiones.Count)
    End Sub

    <Fact>
    Public Sub EmpresaSinCertificado_NoSeFirma()
        ' With no certificate name, FirmaXML reports its fixed error and Firma_Documento only
        ' logs, which is why the second check reads the log.
        Entorno.Ejecutar("UPDATE Empresas SET Certificado = NULL")

        Assert.False(pProcesos.FirmaXML("", Factura(), 1, pError))
        Assert.Equal("FirmaXML.No se encontró certificado para la empresa 1", pError)
        Assert.False(pProcesos.Firma_Documento(1, Pdf(), Path.Combine(pCarpeta, "F0001.PDF"), Nothing, pError))
        Assert.Contains("Empresa sin certificado", Entorno.Registro(pInicio))
    End Sub

    <Fact>
    Public Sub CertificadoCaducado_SeSaltaYNoSeFirma()
        Certificado(Now.AddDays(-1))
        Dim lXml As String = Factura()

        ' An expired certificate fails before anything is written: the unsigned invoice stays, and
        ' Firma_Documento logs its own access error and leaves no destination file.
        Assert.False(pProcesos.FirmaXML("", lXml, 1, pError))
        Assert.StartsWith("FirmaXML.FirmaXML. No se pudo acceder al certificado de firma", pError)
        Assert.True(File.Exists(lXml))
        Assert.False(pProcesos.Firma_Documento(1, Pdf(), Path.Combine(pCarpeta, "F0001.PDF"), Nothing, pError))
        Assert.Contains("Firma_Documento. No se pudo acceder al certificado de firma", Entorno.Registro(pInicio))
        Assert.False(File.Exists(Path.Combine(pCarpeta, "F0001.PDF")))
    End Sub

    <Fact>
    Public Sub PdfCifrado_SeRechaza()
        Certificado(Now.AddYears(1))

        ' An encrypted source is refused, and the refusal is logged with the text "Documento ya
        ' firmado".
        Assert.False(pProcesos.Firma_Documento(1, Pdf("clave"), Path.Combine(pCarpeta, "F0001.PDF"), Nothing, pError))
        Assert.Contains("Documento ya firmado", Entorno.Registro(pInicio))
        Assert.False(File.Exists(Path.Combine(pCarpeta, "F0001.PDF")))
    End Sub

    <Fact>
    Public Sub LicenciaRechazada_QuedaRegistradaYNoSePreparaLaFirma()
        ' A separate Procesos is used, so the fields set by reflection in the constructor cannot
        ' hide what the real Inicializar_Firma leaves behind.
        Dim lProcesos As New Procesos With {.EsServicio = True, .Server = pProcesos.Server, .BBDD = pProcesos.BBDD, .User = pProcesos.User, .Password = pProcesos.Password}
        lProcesos.CreaConexionSiNecesario()

        lProcesos.Inicializar_Firma()

        Assert.Equal("Licencia de SecureBlackbox no válida: no se acepta la clave 'YOUR_SECUREBLACKBOX_LICENSE_KEY'",
                     Entorno.Valor("SELECT Descrip FROM Envios_Mail_Errores_Configuracion WHERE IdError = 'Error inicializando firma electronica'"))
        ' The Document field stays Nothing after the rejection, showing that no signing object was
        ' prepared.
        Assert.Null(GetType(Procesos).GetField("Document", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(lProcesos))
    End Sub

    <Fact>
    Public Sub SelloDeTiempo_SePideAlServidorYSuFalloNoImpideLaFirmaXML()
        Certificado(Now.AddYears(1))
        Dim lUrl As String = ""
        ' The listener answers 500 with an empty body. FirmaXML must still succeed, just without
        ' an embedded timestamp.
        Dim lPeticion = Escucha({}, 500, lUrl)
        Campo("http_Timestamp", lUrl)
        Dim lXml As String = Factura()

        Assert.True(pProcesos.FirmaXML("", lXml, 1, pError), pError)

        ' FirmaXML has already returned, so Result only returns if the request was made during
        ' signing; otherwise the test waits forever.
        Assert.Equal("application/timestamp-query", lPeticion.Result.Item1)
        Assert.Equal("1.3.14.3.2.26", New Org.BouncyCastle.Tsp.TimeStampRequest(lPeticion.Result.Item2).MessageImprintAlgOid)  ' SHA-1
        Assert.DoesNotContain("EncapsulatedTimeStamp", File.ReadAllText(Path.ChangeExtension(lXml, "xsig")))
    End Sub

    <Fact>
    Public Sub MandarPeticionTSA_EnviaLaPeticionYDevuelveLaRespuesta()
        Dim lUrl As String = ""
        Dim lPeticion = Escucha({9, 8, 7}, 200, lUrl)
        Campo("http_Timestamp", lUrl)
        Dim lRespuesta As New MemoryStream()
        Dim lCorrecto As Boolean

        ' The request stream is posted to http_Timestamp and the body answered is copied into
        ' lRespuesta. That stream is left at position 0 for the caller to read, and lCorrecto is
        ' True after the 200 reply.
        pProcesos.mandarPeticionTSA(Nothing, New MemoryStream({1, 2, 3}), lRespuesta, lCorrecto)

        Assert.True(lCorrecto)
        Assert.Equal(New Byte() {9, 8, 7}, lRespuesta.ToArray())
        Assert.Equal(0L, lRespuesta.Position)
        Assert.Equal(New Byte() {1, 2, 3}, lPeticion.Result.Item2)
    End Sub

End Class
