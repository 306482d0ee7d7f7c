' Sustituto de SecureBlackbox: SBPDF (documento PDF y sus firmas) y SBPDFSecurity (manejador de firma de clave
' pública). PDFsharp abre el documento y lo vuelve a escribir con el campo de firma invisible; BouncyCastle forma la
' firma CMS separada (adbe.pkcs7.detached) con la clave privada del certificado y, si hay cliente de sellos, su sello.
Imports System.IO
Imports System.Security.Cryptography
Imports Org.BouncyCastle.Asn1
Imports Org.BouncyCastle.Asn1.Pkcs
Imports Org.BouncyCastle.Cms
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.Utilities.Collections
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO
Imports PdfSharp.Pdf.Signatures

Namespace SBPDF

    Public Module __Global
        ''' <summary>Inicializa el módulo PDF: en este sustituto no hay nada que registrar.</summary>
        Public Sub Initialize()
        End Sub
    End Module

    Public Class TElPDFSignature
        Public Property Handler As SBPDFSecurity.TElPDFPublicKeySecurityHandler
        Public Property SigningTime As DateTime = DateTime.UtcNow
        Public Property Reason As String = ""
        Public Property Invisible As Boolean
    End Class

    Public Class TElPDFDocument

        Private pFlujo As Stream
        Private pDocumento As PdfDocument
        Private pCifrado As Boolean
        Private ReadOnly pFirmas As New List(Of TElPDFSignature)

        Public Property OwnActivatedSecurityHandlers As Boolean

        ''' <summary>Lee el documento de aFlujo, donde Close(True) lo volverá a escribir.</summary>
        Public Sub Open(ByVal aFlujo As Stream)
            Dim lCopia As New MemoryStream()
            aFlujo.CopyTo(lCopia)
            lCopia.Position = 0
            pFlujo = aFlujo
            pFirmas.Clear()
            pCifrado = False
            Try
                pDocumento = PdfReader.Open(lCopia, PdfDocumentOpenMode.Modify, Sub(aPeticion As PdfPasswordProviderArgs)
                                                                                    pCifrado = True
                                                                                    aPeticion.Abort = True
                                                                                End Sub)
            Catch ex As PdfReaderException When pCifrado
                ' Cifrado con contraseña: se abre sólo para decir que lo está.
                pDocumento = Nothing
            End Try
        End Sub

        Public ReadOnly Property Encrypted As Boolean
            Get
                Return pCifrado OrElse (pDocumento IsNot Nothing AndAlso pDocumento.SecuritySettings.IsEncrypted)
            End Get
        End Property

        ''' <summary>Añade una firma (que se hace al cerrar guardando) y devuelve su índice.</summary>
        Public Function AddSignature() As Integer
            If pDocumento Is Nothing Then Throw New InvalidOperationException("No hay documento abierto que se pueda firmar")
            pFirmas.Add(New TElPDFSignature())
            Return pFirmas.Count - 1
        End Function

        Public ReadOnly Property Signatures(ByVal aIndice As Integer) As TElPDFSignature
            Get
                Return pFirmas(aIndice)
            End Get
        End Property

        ''' <summary>Con aGuardar, escribe de nuevo el documento en su flujo, firmado con las firmas añadidas.</summary>
        Public Sub Close(ByVal aGuardar As Boolean)
            Try
                If aGuardar Then
                    If Encrypted Then Throw New InvalidOperationException("No se puede firmar un documento cifrado")
                    If pFirmas.Count > 1 Then Throw New NotSupportedException("Sólo se hace una firma por documento")
                    Dim lSalida As New MemoryStream()
                    For Each lFirma As TElPDFSignature In pFirmas
                        If Not lFirma.Invisible Then Throw New NotImplementedException("Firma visible")
                        DigitalSignatureHandler.ForDocument(pDocumento, New SBPDFSecurity.FirmanteCms(lFirma, lSalida),
                                                            New DigitalSignatureOptions() With {.Reason = lFirma.Reason})
                    Next
                    pDocumento.Save(lSalida, False)
                    pFlujo.Position = 0
                    pFlujo.SetLength(0)
                    lSalida.WriteTo(pFlujo)
                    pFlujo.Flush()
                End If
            Finally
                pDocumento = Nothing
                pFlujo = Nothing
                pFirmas.Clear()
            End Try
        End Sub

    End Class

End Namespace

Namespace SBPDFSecurity

    Public Module __Global
        ''' <summary>Inicializa los manejadores de seguridad: en este sustituto no hay nada que registrar.</summary>
        Public Sub Initialize()
        End Sub
    End Module

    Public Enum TSBPDFPublicKeySignatureType
        ''' <summary>Certificado X.509, RSA con resumen SHA-1.</summary>
        pstX509RSASHA1
    End Enum

    Public Class TElPDFPublicKeySecurityHandler

        Private pAlmacen As SBCustomCertStorage.TElCustomCertStorage

        ''' <summary>Almacén con el certificado firmante (el primero con clave privada); sin él no se admite.</summary>
        Public Property CertStorage As SBCustomCertStorage.TElCustomCertStorage
            Get
                Return pAlmacen
            End Get
            Set(ByVal aValor As SBCustomCertStorage.TElCustomCertStorage)
                If aValor IsNot Nothing AndAlso CertificadoFirmante(aValor) Is Nothing Then
                    Throw New InvalidOperationException("No hay certificado con clave privada para firmar")
                End If
                pAlmacen = aValor
            End Set
        End Property

        Public Property SignatureType As TSBPDFPublicKeySignatureType
        ''' <summary>Nombre del manejador de firma (/Filter del diccionario de firma).</summary>
        Public Property CustomName As String = ""
        Public Property TSPClient As SBTSPClient.TElFileTSPClient
        Public Property IgnoreTimestampFailure As Boolean

        Friend Shared Function CertificadoFirmante(ByVal aAlmacen As SBCustomCertStorage.TElCustomCertStorage) As X509Certificates.X509Certificate2
            For i As Integer = 0 To aAlmacen.Count - 1
                If aAlmacen.Certificates(i).PrivateKeyExists Then Return aAlmacen.Certificates(i).Certificado
            Next
            Return Nothing
        End Function

    End Class

    ''' <summary>Firma CMS de los rangos del documento que PDFsharp le pasa al escribirlo.</summary>
    Friend Class FirmanteCms
        Implements IDigitalSigner

        ' Filtro que escribe PDFsharp en el diccionario de firma.
        Private Const cFiltroPdfSharp As String = "/Adobe.PPKLite"

        Private ReadOnly pFirma As SBPDF.TElPDFSignature
        Private ReadOnly pSalida As MemoryStream
        Private ReadOnly pCertificado As X509Certificates.X509Certificate2

        Friend Sub New(ByVal aFirma As SBPDF.TElPDFSignature, ByVal aSalida As MemoryStream)
            pFirma = aFirma
            pSalida = aSalida
            If aFirma.Handler.CertStorage IsNot Nothing Then pCertificado = TElPDFPublicKeySecurityHandler.CertificadoFirmante(aFirma.Handler.CertStorage)
            If pCertificado Is Nothing Then Throw New InvalidOperationException("No hay certificado con clave privada para firmar")
            If aFirma.Handler.CustomName.Length > cFiltroPdfSharp.Length - 1 Then
                Throw New NotSupportedException("Nombre de manejador demasiado largo: " & aFirma.Handler.CustomName)
            End If
        End Sub

        Public ReadOnly Property CertificateName As String Implements IDigitalSigner.CertificateName
            Get
                Return pCertificado.GetNameInfo(X509Certificates.X509NameType.SimpleName, False)
            End Get
        End Property

        ''' <summary>Sitio que se reserva para la firma: certificado y estructura CMS, más el sello si lo hay.</summary>
        Public Function GetSignatureSizeAsync() As Task(Of Integer) Implements IDigitalSigner.GetSignatureSizeAsync
            Return Task.FromResult(pCertificado.RawData.Length + 2048 + If(pFirma.Handler.TSPClient Is Nothing, 0, 16384))
        End Function

        Public Function GetSignatureAsync(ByVal aRangos As Stream) As Task(Of Byte()) Implements IDigitalSigner.GetSignatureAsync
            Dim lManejador As TElPDFPublicKeySecurityHandler = pFirma.Handler
            ' El nombre del manejador sustituye al filtro de PDFsharp (rellenado con espacios, que no cambian la
            ' posición de nada) antes de leer los rangos firmados.
            If lManejador.CustomName <> "" Then
                Dim lBuffer As Byte() = pSalida.GetBuffer()
                Dim lPosicion As Integer = Text.Encoding.ASCII.GetString(lBuffer, 0, CInt(pSalida.Length)).LastIndexOf(cFiltroPdfSharp)
                If lPosicion >= 0 Then
                    Text.Encoding.ASCII.GetBytes(("/" & lManejador.CustomName).PadRight(cFiltroPdfSharp.Length), 0, cFiltroPdfSharp.Length, lBuffer, lPosicion)
                End If
            End If
            ' Los rangos se leen de una vez: PDFsharp sólo los entrega enteros en una lectura completa.
            Dim lDatos(CInt(aRangos.Length) - 1) As Byte
            aRangos.Read(lDatos, 0, lDatos.Length)

            Dim lBcCertificado = DotNetUtilities.FromX509Certificate(pCertificado)
            Dim lClave = DotNetUtilities.GetRsaKeyPair(DirectCast(pCertificado.PrivateKey, RSA).ExportParameters(True)).Private
            Dim lAtributos As New Org.BouncyCastle.Asn1.Cms.AttributeTable(New Asn1EncodableVector(New Org.BouncyCastle.Asn1.Cms.Attribute(
                Org.BouncyCastle.Asn1.Cms.CmsAttributes.SigningTime, New DerSet(New Org.BouncyCastle.Asn1.Cms.Time(pFirma.SigningTime.ToUniversalTime())))))
            Dim lGenerador As New CmsSignedDataGenerator()
            ' pstX509RSASHA1, el único tipo: RSA con resumen SHA-1; la hora de firma va como atributo firmado.
            lGenerador.AddSigner(lClave, lBcCertificado, CmsSignedGenerator.DigestSha1, lAtributos, Nothing)
            lGenerador.AddCertificates(CollectionUtilities.CreateStore(New List(Of Org.BouncyCastle.X509.X509Certificate) From {lBcCertificado}))
            Dim lCms As CmsSignedData = lGenerador.Generate(New CmsProcessableByteArray(lDatos), False)

            If lManejador.TSPClient IsNot Nothing Then
                Try
                    Dim lFirmante As SignerInformation = lCms.GetSignerInfos().GetSigners()(0)
                    Dim lSello = lManejador.TSPClient.Sellar(lFirmante.GetSignature())
                    Dim lNoFirmados As New Org.BouncyCastle.Asn1.Cms.AttributeTable(New Asn1EncodableVector(New Org.BouncyCastle.Asn1.Cms.Attribute(
                        PkcsObjectIdentifiers.IdAASignatureTimeStampToken, New DerSet(Asn1Object.FromByteArray(lSello.GetEncoded())))))
                    lCms = CmsSignedData.ReplaceSigners(lCms, New SignerInformationStore(SignerInformation.ReplaceUnsignedAttributes(lFirmante, lNoFirmados)))
                Catch ex As Exception When lManejador.IgnoreTimestampFailure
                End Try
            End If
            Return Task.FromResult(lCms.GetEncoded("DER"))
        End Function

    End Class

End Namespace
