' Sustituto de SecureBlackbox: XAdES (SBXMLAdESIntf, SBXMLAdES), las propiedades cualificadas que el firmante XML
' (SBXMLSig) pone en su ds:Object: hora de firma, certificado firmante, política, papel del firmante, formato de los
' datos y, con cliente de sellos, el sello de tiempo de la firma. Se escriben con System.Xml.
Imports System.Xml
Imports Org.BouncyCastle.Security

Namespace SBXMLAdESIntf

    Public Module __Global

        Public Const xav132 As Integer = 4

        Friend Function EspacioXAdES(ByVal aVersion As Integer) As String
            ' Any version other than xav132 throws here, so this stub writes only XAdES 1.3.2,
            ' while SecureBlackbox itself also handles other XAdES versions.
            If aVersion <> xav132 Then Throw New NotSupportedException("Versión de XAdES no soportada: " & aVersion)
            Return "http://uri.etsi.org/01903/v1.3.2#"
        End Function

    End Module

    Public Class TElXAdESSigner
        Implements IDisposable

        Friend Firmante As SBXMLSig.TElXMLSigner
        Private pPropiedades As XmlElement

        Public Property XAdESVersion As Integer = xav132
        ''' <summary>Propiedades que se incluyen: aquí, todas las que se dan.</summary>
        Public Property Included As Integer
        Public ReadOnly SignerRole As New TElXAdESPapel
        Public ReadOnly PolicyId As New TElXAdESPolitica
        Public Property TSPClient As SBTSPClient.TElFileTSPClient
        Public Property IgnoreTimestampFailure As Boolean
        Public Property SigningTime As DateTime
        Public Property SigningCertificates As SBCustomCertStorage.TElCustomCertStorage
        Public ReadOnly Property QualifyingProperties As SBXMLAdES.TElXAdESQualifyingProperties

        ''' <summary>
        ''' Crea las propiedades cualificadas y añade al firmante la referencia que las firma. Lo que se cambie en ellas
        ''' hasta que el firmante guarde la firma queda en la firma.
        ''' </summary>
        Public Sub Generate()
            EspacioXAdES(XAdESVersion)
            If Firmante Is Nothing Then Throw New InvalidOperationException("El procesador XAdES no tiene firmante")
            If SigningCertificates Is Nothing OrElse SigningCertificates.Count = 0 Then
                Throw New Exception("XAdES: falta el certificado del firmante")
            End If
            _QualifyingProperties = New SBXMLAdES.TElXAdESQualifyingProperties()
            Firmante.References.Add(New SBXMLSec.TElXMLReference() With {
                .URI = "#" & Firmante.IdFirma & "-SignedProperties", .Tipo = "http://uri.etsi.org/01903#SignedProperties"})
        End Sub

        Friend Function Escribir(ByVal aDocumento As XmlDocument) As XmlElement
            Dim lEspacio As String = EspacioXAdES(XAdESVersion)
            Dim lPrefijo As String = QualifyingProperties.XAdESPrefix
            Dim lHijo = Function(aPadre As XmlElement, aNombre As String) DirectCast(aPadre.AppendChild(aDocumento.CreateElement(lPrefijo, aNombre, lEspacio)), XmlElement)

            pPropiedades = aDocumento.CreateElement(lPrefijo, "QualifyingProperties", lEspacio)
            pPropiedades.SetAttribute("xmlns:" & lPrefijo, lEspacio)
            pPropiedades.SetAttribute("Target", "#" & Firmante.IdFirma)
            Dim lFirmadas As XmlElement = lHijo(pPropiedades, "SignedProperties")
            lFirmadas.SetAttribute("Id", Firmante.IdFirma & "-SignedProperties")
            Dim lDeFirma As XmlElement = lHijo(lFirmadas, "SignedSignatureProperties")
            lHijo(lDeFirma, "SigningTime").InnerText = SigningTime.ToUniversalTime().ToString("yyyy-MM-dd'T'HH:mm:ss'Z'")

            Dim lCertificados As XmlElement = lHijo(lDeFirma, "SigningCertificate")
            For i As Integer = 0 To SigningCertificates.Count - 1
                Dim lCertificado As Security.Cryptography.X509Certificates.X509Certificate2 = SigningCertificates.Certificates(i).Certificado
                Dim lCert As XmlElement = lHijo(lCertificados, "Cert")
                Dim lResumen As XmlElement = lHijo(lCert, "CertDigest")
                SBXMLSec.HijoDs(lResumen, "DigestMethod").SetAttribute("Algorithm", SBXMLSec.DigestMethodToURI(SBXMLSec.xdmSHA256))
                SBXMLSec.HijoDs(lResumen, "DigestValue").InnerText = Convert.ToBase64String(SBXMLSec.Resumir(SBXMLSec.xdmSHA256, lCertificado.RawData))
                Dim lEmisor As XmlElement = lHijo(lCert, "IssuerSerial")
                SBXMLSec.HijoDs(lEmisor, "X509IssuerName").InnerText = lCertificado.IssuerName.Name
                SBXMLSec.HijoDs(lEmisor, "X509SerialNumber").InnerText = DotNetUtilities.FromX509Certificate(lCertificado).SerialNumber.ToString()
            Next

            If Not String.IsNullOrEmpty(PolicyId.SigPolicyId.Identifier) Then
                Dim lPolitica As XmlElement = lHijo(lHijo(lDeFirma, "SignaturePolicyIdentifier"), "SignaturePolicyId")
                Dim lId As XmlElement = lHijo(lPolitica, "SigPolicyId")
                lHijo(lId, "Identifier").InnerText = PolicyId.SigPolicyId.Identifier
                ' La descripción viene escrita como contenido XML (con referencias de carácter).
                If Not String.IsNullOrEmpty(PolicyId.SigPolicyId.Description) Then lHijo(lId, "Description").InnerXml = PolicyId.SigPolicyId.Description
                Dim lHuella As XmlElement = lHijo(lPolitica, "SigPolicyHash")
                SBXMLSec.HijoDs(lHuella, "DigestMethod").SetAttribute("Algorithm", PolicyId.SigPolicyHash.DigestMethod)
                SBXMLSec.HijoDs(lHuella, "DigestValue").InnerText = Convert.ToBase64String(PolicyId.SigPolicyHash.DigestValue)
            End If

            If SignerRole.ClaimedRoles.Papeles.Count > 0 Then
                Dim lPapeles As XmlElement = lHijo(lHijo(lDeFirma, "SignerRole"), "ClaimedRoles")
                For Each lPapel As String In SignerRole.ClaimedRoles.Papeles
                    lHijo(lPapeles, "ClaimedRole").InnerText = lPapel
                Next
            End If

            Dim lFormatos As List(Of SBXMLAdES.TElXMLDataObjectFormat) = QualifyingProperties.SignedProperties.SignedDataObjectProperties.DataObjectFormats
            If lFormatos.Count > 0 Then
                Dim lDeDatos As XmlElement = lHijo(lFirmadas, "SignedDataObjectProperties")
                For Each lFormato As SBXMLAdES.TElXMLDataObjectFormat In lFormatos
                    Dim lElemento As XmlElement = lHijo(lDeDatos, "DataObjectFormat")
                    lElemento.SetAttribute("ObjectReference", lFormato.ObjectReference)
                    If lFormato.Description <> "" Then lHijo(lElemento, "Description").InnerText = lFormato.Description
                    If lFormato.MimeType <> "" Then lHijo(lElemento, "MimeType").InnerText = lFormato.MimeType
                Next
            End If
            Return pPropiedades
        End Function

        ''' <summary>
        ''' Con cliente de sellos, añade a las propiedades no firmadas el sello de tiempo de la forma canónica de
        ''' SignatureValue. Un fallo se pasa por alto si IgnoreTimestampFailure lo dice.
        ''' </summary>
        Friend Sub Sellar(ByVal aValor As XmlElement)
            If TSPClient Is Nothing Then Return
            Try
                Dim lSello = TSPClient.Sellar(SBXMLSec.Canonizar(SBXMLSec.CopiaConContexto(aValor)))
                Dim lEspacio As String = EspacioXAdES(XAdESVersion)
                Dim lPrefijo As String = QualifyingProperties.XAdESPrefix
                Dim lElemento As XmlElement = pPropiedades
                For Each lNombre As String In {"UnsignedProperties", "UnsignedSignatureProperties", "SignatureTimeStamp"}
                    lElemento = DirectCast(lElemento.AppendChild(pPropiedades.OwnerDocument.CreateElement(lPrefijo, lNombre, lEspacio)), XmlElement)
                Next
                SBXMLSec.HijoDs(lElemento, "CanonicalizationMethod").SetAttribute("Algorithm", SBXMLSec.cC14N)
                lElemento.AppendChild(pPropiedades.OwnerDocument.CreateElement(lPrefijo, "EncapsulatedTimeStamp", lEspacio)).InnerText =
                    Convert.ToBase64String(lSello.GetEncoded())
            Catch ex As Exception When IgnoreTimestampFailure
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Firmante = Nothing
            pPropiedades = Nothing
        End Sub

    End Class

    Public Class TElXAdESPapel
        Public ReadOnly ClaimedRoles As New TElXAdESPapelesDeclarados
    End Class

    Public Class TElXAdESPapelesDeclarados

        Friend ReadOnly Papeles As New List(Of String)

        ''' <summary>Añade un papel declarado del firmante, como texto.</summary>
        Public Sub AddText(ByVal aVersion As Integer, ByVal aDocumento As SBXMLCore.TElXMLDOMDocument, ByVal aTexto As String)
            EspacioXAdES(aVersion)
            Papeles.Add(aTexto)
        End Sub

    End Class

    Public Class TElXAdESPolitica
        Public ReadOnly SigPolicyId As New TElXAdESIdPolitica
        Public ReadOnly SigPolicyHash As New TElXAdESHuellaPolitica
    End Class

    Public Class TElXAdESIdPolitica
        Public Property Identifier As String
        Public Property Description As String
    End Class

    Public Class TElXAdESHuellaPolitica
        ''' <summary>URI del método de resumen.</summary>
        Public Property DigestMethod As String
        Public Property DigestValue As Byte()
    End Class

End Namespace

Namespace SBXMLAdES

    Public Class TElXMLDataObjectFormat

        Public Property ObjectReference As String = ""
        Public Property Description As String = ""
        Public Property MimeType As String = ""

        Public Sub New(ByVal aVersion As Integer)
            SBXMLAdESIntf.EspacioXAdES(aVersion)
        End Sub

    End Class

    Public Class TElXAdESQualifyingProperties
        Public Property XAdESPrefix As String = "xades"
        Public ReadOnly SignedProperties As New TElXAdESSignedProperties
    End Class

    Public Class TElXAdESSignedProperties
        Public ReadOnly SignedDataObjectProperties As New TElXAdESSignedDataObjectProperties
    End Class

    Public Class TElXAdESSignedDataObjectProperties
        Public ReadOnly DataObjectFormats As New List(Of TElXMLDataObjectFormat)
    End Class

End Namespace
