' Sustituto de SecureBlackbox: DOM XML (SBXMLCore), constantes y referencias de XML-DSig (SBXMLDefs, SBXMLSec,
' SBXMLTransform) y el firmante XML (SBXMLSig). El DOM es System.Xml; la forma canónica (C14N) la da
' System.Security.Cryptography.Xml y la firma RSA, la clave privada del certificado (.NET).
Imports System.IO
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Xml
Imports System.Xml

Namespace SBXMLCore

    ''' <summary>Nodo del DOM.</summary>
    Public Class TElXMLDOMNode

        Friend ReadOnly Nodo As XmlNode

        Friend Sub New(ByVal aNodo As XmlNode)
            Nodo = aNodo
        End Sub

        Friend Shared Function Envolver(ByVal aNodo As XmlNode) As TElXMLDOMNode
            If aNodo Is Nothing Then Return Nothing
            If TypeOf aNodo Is XmlElement Then Return New TElXMLDOMElement(DirectCast(aNodo, XmlElement))
            Return New TElXMLDOMNode(aNodo)
        End Function

        ''' <summary>Tipo de nodo del DOM (1 elemento, 3 texto...): los mismos números que XmlNodeType.</summary>
        Public ReadOnly Property NodeType As Integer
            Get
                Return CInt(Nodo.NodeType)
            End Get
        End Property

        Public ReadOnly Property FirstChild As TElXMLDOMNode
            Get
                Return Envolver(Nodo.FirstChild)
            End Get
        End Property

        Public ReadOnly Property NextSibling As TElXMLDOMNode
            Get
                Return Envolver(Nodo.NextSibling)
            End Get
        End Property

    End Class

    Public Class TElXMLDOMElement
        Inherits TElXMLDOMNode

        Friend Sub New(ByVal aElemento As XmlElement)
            MyBase.New(aElemento)
        End Sub

        Public Sub SetAttribute(ByVal aNombre As String, ByVal aValor As String)
            DirectCast(Nodo, XmlElement).SetAttribute(aNombre, aValor)
        End Sub

        Public Function GetAttribute(ByVal aNombre As String) As String
            Return DirectCast(Nodo, XmlElement).GetAttribute(aNombre)
        End Function

    End Class

    Public Class TElXMLDOMDocument
        Inherits TElXMLDOMNode
        Implements IDisposable

        Public Sub New()
            MyBase.New(New XmlDocument())
        End Sub

        Friend ReadOnly Property Documento As XmlDocument
            Get
                Return DirectCast(Nodo, XmlDocument)
            End Get
        End Property

        ''' <summary>Carga el documento; sin aCodificacion, la de su declaración.</summary>
        Public Sub LoadFromStream(ByVal aFlujo As Stream, ByVal aCodificacion As String, ByVal aConservarEspacios As Boolean)
            ' Con XmlReader.Create los saltos de línea se normalizan como manda XML (CR LF pasa a LF).
            Dim lAjustes As New XmlReaderSettings() With {.DtdProcessing = DtdProcessing.Parse, .XmlResolver = Nothing}
            Documento.PreserveWhitespace = aConservarEspacios
            Using lLector As XmlReader = If(String.IsNullOrEmpty(aCodificacion), XmlReader.Create(aFlujo, lAjustes),
                                            XmlReader.Create(New StreamReader(aFlujo, Text.Encoding.GetEncoding(aCodificacion)), lAjustes))
                Documento.Load(lLector)
            End Using
        End Sub

        Public ReadOnly Property Loaded As Boolean
            Get
                Return Documento.DocumentElement IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property DocumentElement As TElXMLDOMElement
            Get
                Return DirectCast(Envolver(Documento.DocumentElement), TElXMLDOMElement)
            End Get
        End Property

        ''' <summary>
        ''' Escribe el documento tal como está (sin darle formato), con la codificación de su declaración o, si se
        ''' da, con aCodificacion. aModo no cambia nada aquí.
        ''' </summary>
        Public Sub SaveToStream(ByVal aFlujo As Stream, ByVal aModo As Integer, ByVal aCodificacion As String)
            If String.IsNullOrEmpty(aCodificacion) Then
                Documento.Save(aFlujo)
            Else
                Documento.Save(New StreamWriter(aFlujo, Text.Encoding.GetEncoding(aCodificacion)))
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Documento.RemoveAll()
        End Sub

    End Class

End Namespace

Namespace SBXMLDefs

    Public Module __Global
        ' Tipos de firma: separada, envolvente (los datos dentro de la firma) y envuelta (la firma dentro de los datos).
        Public Const xstDetached As Integer = 1
        Public Const xstEnveloping As Integer = 2
        Public Const xstEnveloped As Integer = 4
    End Module

End Namespace

Namespace SBXMLTransform

    ''' <summary>Transformación de una referencia; se aplica sobre una copia de lo referenciado.</summary>
    Public MustInherit Class TElXMLTransform
        Friend MustOverride ReadOnly Property Algoritmo As String
        Friend MustOverride Sub Aplicar(ByVal aCopia As XmlDocument, ByVal aIdFirma As String)
    End Class

    ''' <summary>Deja fuera del resumen el elemento Signature de la propia firma.</summary>
    Public Class TElXMLEnvelopedSignatureTransform
        Inherits TElXMLTransform

        Friend Overrides ReadOnly Property Algoritmo As String
            Get
                Return "http://www.w3.org/2000/09/xmldsig#enveloped-signature"
            End Get
        End Property

        Friend Overrides Sub Aplicar(ByVal aCopia As XmlDocument, ByVal aIdFirma As String)
            Dim lFirma As XmlElement = SBXMLSec.BuscarId(aCopia, aIdFirma)
            If lFirma IsNot Nothing Then lFirma.ParentNode.RemoveChild(lFirma)
        End Sub

    End Class

End Namespace

Namespace SBXMLSec

    Public Module __Global

        Public Const xdmSHA1 As Integer = 1
        ' Resumen que se usa cuando no se dice otro.
        Friend Const xdmSHA256 As Integer = 2

        Friend Const cEspacioDs As String = "http://www.w3.org/2000/09/xmldsig#"
        Friend Const cC14N As String = "http://www.w3.org/TR/2001/REC-xml-c14n-20010315"

        Public Function DigestMethodToURI(ByVal aMetodo As Integer) As String
            Select Case aMetodo
                Case xdmSHA1
                    Return cEspacioDs & "sha1"
                Case xdmSHA256
                    Return "http://www.w3.org/2001/04/xmlenc#sha256"
                Case Else
                    Throw New NotSupportedException("Método de resumen no soportado: " & aMetodo)
            End Select
        End Function

        Friend Function Resumir(ByVal aMetodo As Integer, ByVal aDatos As Byte()) As Byte()
            Select Case aMetodo
                Case xdmSHA1
                    Return SHA1.Create().ComputeHash(aDatos)
                Case xdmSHA256
                    Return SHA256.Create().ComputeHash(aDatos)
                Case Else
                    Throw New NotSupportedException("Método de resumen no soportado: " & aMetodo)
            End Select
        End Function

        ''' <summary>Forma canónica XML 1.0 (sin comentarios) de un documento.</summary>
        Friend Function Canonizar(ByVal aDocumento As XmlDocument) As Byte()
            Dim lTransformacion As New XmlDsigC14NTransform(False)
            lTransformacion.LoadInput(aDocumento)
            Using lSalida As Stream = DirectCast(lTransformacion.GetOutput(GetType(Stream)), Stream), lBytes As New MemoryStream()
                lSalida.CopyTo(lBytes)
                Return lBytes.ToArray()
            End Using
        End Function

        ''' <summary>
        ''' Copia de un elemento como documento propio, con los espacios de nombres (y atributos xml:) que hereda de sus
        ''' antecesores: así su forma canónica es la del elemento dentro del documento.
        ''' </summary>
        Friend Function CopiaConContexto(ByVal aElemento As XmlElement) As XmlDocument
            Dim lDocumento As New XmlDocument() With {.PreserveWhitespace = True}
            Dim lCopia As XmlElement = DirectCast(lDocumento.ImportNode(aElemento, True), XmlElement)
            lDocumento.AppendChild(lCopia)
            Dim lAntecesor As XmlNode = aElemento.ParentNode
            While TypeOf lAntecesor Is XmlElement
                For Each lAtributo As XmlAttribute In lAntecesor.Attributes
                    If (lAtributo.Prefix = "xmlns" OrElse lAtributo.Name = "xmlns" OrElse lAtributo.Prefix = "xml") AndAlso
                       lCopia.Attributes(lAtributo.Name) Is Nothing Then
                        lCopia.Attributes.Append(DirectCast(lDocumento.ImportNode(lAtributo, True), XmlAttribute))
                    End If
                Next
                lAntecesor = lAntecesor.ParentNode
            End While
            Return lDocumento
        End Function

        Friend Function BuscarId(ByVal aDocumento As XmlDocument, ByVal aId As String) As XmlElement
            Return DirectCast(aDocumento.SelectSingleNode("//*[@Id='" & aId & "' or @ID='" & aId & "' or @id='" & aId & "']"), XmlElement)
        End Function

        ''' <summary>Hijo nuevo de aPadre en el espacio de nombres de XML-DSig, con el prefijo ds.</summary>
        Friend Function HijoDs(ByVal aPadre As XmlElement, ByVal aNombre As String) As XmlElement
            Return DirectCast(aPadre.AppendChild(aPadre.OwnerDocument.CreateElement("ds", aNombre, cEspacioDs)), XmlElement)
        End Function

    End Module

    ''' <summary>Referencia de la firma: lo firmado (URI vacía: el documento; "#id": el elemento con ese Id).</summary>
    Public Class TElXMLReference

        Public Property ID As String = ""
        Public Property URI As String = ""
        Public Property URINode As Object
        Public Property DigestMethod As Integer = xdmSHA256
        Public ReadOnly Property TransformChain As New List(Of SBXMLTransform.TElXMLTransform)
        Friend Tipo As String = ""
        Friend Resumen As Byte()

        ''' <summary>Calcula el resumen si lo referenciado está en aDocumento; devuelve si lo calculó.</summary>
        Friend Function ActualizarResumen(ByVal aDocumento As XmlDocument, ByVal aIdFirma As String) As Boolean
            Dim lCopia As XmlDocument
            If URI = "" Then
                lCopia = DirectCast(aDocumento.CloneNode(True), XmlDocument)
            ElseIf URI.StartsWith("#") Then
                Dim lElemento As XmlElement = BuscarId(aDocumento, URI.Substring(1))
                If lElemento Is Nothing Then Return False
                lCopia = CopiaConContexto(lElemento)
            Else
                Throw New NotSupportedException("Referencia no soportada: " & URI)
            End If
            For Each lTransformacion As SBXMLTransform.TElXMLTransform In TransformChain
                lTransformacion.Aplicar(lCopia, aIdFirma)
            Next
            Resumen = Resumir(DigestMethod, Canonizar(lCopia))
            Return True
        End Function

        Friend Sub Escribir(ByVal aInfo As XmlElement)
            Dim lReferencia As XmlElement = HijoDs(aInfo, "Reference")
            If ID <> "" Then lReferencia.SetAttribute("Id", ID)
            If Tipo <> "" Then lReferencia.SetAttribute("Type", Tipo)
            lReferencia.SetAttribute("URI", URI)
            If TransformChain.Count > 0 Then
                Dim lTransformaciones As XmlElement = HijoDs(lReferencia, "Transforms")
                For Each lTransformacion As SBXMLTransform.TElXMLTransform In TransformChain
                    HijoDs(lTransformaciones, "Transform").SetAttribute("Algorithm", lTransformacion.Algoritmo)
                Next
            End If
            HijoDs(lReferencia, "DigestMethod").SetAttribute("Algorithm", DigestMethodToURI(DigestMethod))
            HijoDs(lReferencia, "DigestValue").InnerText = Convert.ToBase64String(Resumen)
        End Sub

    End Class

    Public Class TElXMLReferenceList
        Inherits List(Of TElXMLReference)
    End Class

    ''' <summary>Datos de clave X.509: el certificado (y los demás del almacén) y, si se pide, su clave pública.</summary>
    Public Class TElXMLKeyInfoX509Data
        Implements IDisposable

        Private ReadOnly pPropio As Boolean

        Public Property IncludeKeyValue As Boolean
        Public Property CertStorage As SBCustomCertStorage.TElCustomCertStorage
        Public Property Certificate As SBX509.TElX509Certificate

        ''' <summary>aPropio: el objeto es dueño del certificado y lo libera al liberarse.</summary>
        Public Sub New(ByVal aPropio As Boolean)
            pPropio = aPropio
        End Sub

        Friend Sub Escribir(ByVal aKeyInfo As XmlElement)
            Dim lDatos As XmlElement = HijoDs(aKeyInfo, "X509Data")
            HijoDs(lDatos, "X509Certificate").InnerText = Convert.ToBase64String(Certificate.Certificado.RawData)
            If CertStorage IsNot Nothing Then
                For i As Integer = 0 To CertStorage.Count - 1
                    Dim lOtro As SBX509.TElX509Certificate = CertStorage.Certificates(i)
                    If lOtro.Certificado IsNot Nothing AndAlso lOtro.Certificado.Thumbprint <> Certificate.Certificado.Thumbprint Then
                        HijoDs(lDatos, "X509Certificate").InnerText = Convert.ToBase64String(lOtro.Certificado.RawData)
                    End If
                Next
            End If
            If IncludeKeyValue Then
                Dim lClave As RSAParameters = DirectCast(Certificate.Certificado.PublicKey.Key, RSA).ExportParameters(False)
                Dim lRsa As XmlElement = HijoDs(HijoDs(aKeyInfo, "KeyValue"), "RSAKeyValue")
                HijoDs(lRsa, "Modulus").InnerText = Convert.ToBase64String(lClave.Modulus)
                HijoDs(lRsa, "Exponent").InnerText = Convert.ToBase64String(lClave.Exponent)
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If pPropio AndAlso Certificate IsNot Nothing Then Certificate.Dispose()
        End Sub

    End Class

    ' Otras clases de datos de clave: el programa sólo las declara.
    Public Class TElXMLKeyInfoHMACData
    End Class

    Public Class TElXMLKeyInfoRSAData
    End Class

    Public Class TElXMLKeyInfoPGPData
        Implements IDisposable

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace

Namespace SBXMLSig

    Public Class TElXMLKeyInfo
        Public Property ID As String = ""
    End Class

    Public Class TElXMLSignature
        Public ReadOnly KeyInfo As New TElXMLKeyInfo
    End Class

    ''' <summary>
    ''' Firmante XML-DSig envuelto (la firma va dentro del elemento que se da a Save), con clave RSA de un
    ''' certificado y, si tiene procesador XAdES, sus propiedades cualificadas en un ds:Object.
    ''' </summary>
    Public Class TElXMLSigner
        Implements IDisposable

        Friend ReadOnly IdFirma As String = "Signature-" & Guid.NewGuid().ToString("N").Substring(0, 12)
        Private pDocumento As XmlDocument
        Private pXAdES As SBXMLAdESIntf.TElXAdESSigner

        Public Property References As New SBXMLSec.TElXMLReferenceList
        ''' <summary>0: firma de clave pública (la única que hay aquí).</summary>
        Public Property SignatureMethodType As Integer
        Public Property SignatureType As Integer = SBXMLDefs.xstEnveloped
        ''' <summary>1: XML canónico 1.0 sin comentarios.</summary>
        Public Property CanonicalizationMethod As Integer = 1
        ''' <summary>1: RSA con SHA-1; 2: RSA con SHA-256.</summary>
        Public Property SignatureMethod As Integer = 2
        Public Property IncludeKey As Boolean
        Public Property KeyData As SBXMLSec.TElXMLKeyInfoX509Data
        Public ReadOnly Property Signature As TElXMLSignature

        Public Property XAdESProcessor As SBXMLAdESIntf.TElXAdESSigner
            Get
                Return pXAdES
            End Get
            Set(ByVal aValor As SBXMLAdESIntf.TElXAdESSigner)
                pXAdES = aValor
                If aValor IsNot Nothing Then aValor.Firmante = Me
            End Set
        End Property

        ''' <summary>Recalcula los resúmenes de las referencias cuyo contenido ya está en el documento.</summary>
        Public Sub UpdateReferencesDigest()
            For Each lReferencia As SBXMLSec.TElXMLReference In References
                Dim lDocumento As XmlDocument = pDocumento
                If lDocumento Is Nothing AndAlso TypeOf lReferencia.URINode Is SBXMLCore.TElXMLDOMNode Then
                    lDocumento = DirectCast(lReferencia.URINode, SBXMLCore.TElXMLDOMNode).Nodo.OwnerDocument
                End If
                If lDocumento IsNot Nothing Then lReferencia.ActualizarResumen(lDocumento, IdFirma)
            Next
        End Sub

        ''' <summary>Comprueba lo necesario para firmar y prepara la firma, que Save escribe y calcula.</summary>
        Public Sub GenerateSignature()
            If SignatureType <> SBXMLDefs.xstEnveloped Then Throw New NotSupportedException("Sólo se hacen firmas envueltas")
            If SignatureMethodType <> 0 OrElse CanonicalizationMethod <> 1 OrElse SignatureMethod < 1 OrElse SignatureMethod > 2 Then
                Throw New NotSupportedException("Método de firma o de forma canónica no soportado")
            End If
            If KeyData Is Nothing OrElse KeyData.Certificate Is Nothing OrElse Not KeyData.Certificate.PrivateKeyExists Then
                Throw New Exception("No hay clave privada para firmar")
            End If
            _Signature = New TElXMLSignature()
        End Sub

        ''' <summary>
        ''' Escribe la firma como último hijo de aNodo, calcula los resúmenes de todas las referencias, firma SignedInfo en
        ''' su forma canónica y, si el procesador XAdES tiene cliente de sellos, sella el valor de la firma.
        ''' </summary>
        Public Sub Save(ByVal aNodo As SBXMLCore.TElXMLDOMElement)
            If Signature Is Nothing Then Throw New InvalidOperationException("Falta GenerateSignature")
            Dim lPadre As XmlElement = DirectCast(aNodo.Nodo, XmlElement)
            pDocumento = lPadre.OwnerDocument

            Dim lFirma As XmlElement = pDocumento.CreateElement("ds", "Signature", SBXMLSec.cEspacioDs)
            lFirma.SetAttribute("xmlns:ds", SBXMLSec.cEspacioDs)
            lFirma.SetAttribute("Id", IdFirma)
            Dim lInfo As XmlElement = SBXMLSec.HijoDs(lFirma, "SignedInfo")
            SBXMLSec.HijoDs(lInfo, "CanonicalizationMethod").SetAttribute("Algorithm", SBXMLSec.cC14N)
            SBXMLSec.HijoDs(lInfo, "SignatureMethod").SetAttribute("Algorithm",
                If(SignatureMethod = 1, SBXMLSec.cEspacioDs & "rsa-sha1", "http://www.w3.org/2001/04/xmldsig-more#rsa-sha256"))
            Dim lValor As XmlElement = SBXMLSec.HijoDs(lFirma, "SignatureValue")
            If IncludeKey Then
                Dim lClave As XmlElement = SBXMLSec.HijoDs(lFirma, "KeyInfo")
                If Signature.KeyInfo.ID <> "" Then lClave.SetAttribute("Id", Signature.KeyInfo.ID)
                KeyData.Escribir(lClave)
            End If
            If pXAdES IsNot Nothing Then SBXMLSec.HijoDs(lFirma, "Object").AppendChild(pXAdES.Escribir(pDocumento))
            lPadre.AppendChild(lFirma)

            For Each lReferencia As SBXMLSec.TElXMLReference In References
                If Not lReferencia.ActualizarResumen(pDocumento, IdFirma) Then
                    Throw New Exception("No se encuentra lo referenciado por " & lReferencia.URI)
                End If
                lReferencia.Escribir(lInfo)
            Next

            Dim lCanonica As Byte() = SBXMLSec.Canonizar(SBXMLSec.CopiaConContexto(lInfo))
            Dim lRsa As RSA = DirectCast(KeyData.Certificate.Certificado.PrivateKey, RSA)
            lValor.InnerText = Convert.ToBase64String(lRsa.SignData(lCanonica,
                If(SignatureMethod = 1, HashAlgorithmName.SHA1, HashAlgorithmName.SHA256), RSASignaturePadding.Pkcs1))

            If pXAdES IsNot Nothing Then pXAdES.Sellar(lValor)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            References.Clear()
            pDocumento = Nothing
        End Sub

    End Class

End Namespace
