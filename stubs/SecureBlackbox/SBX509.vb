' Sustituto de SecureBlackbox: certificados y almacenes (SBX509, SBCustomCertStorage, SBWinCertStorage) y las
' clases que el programa sólo declara o crea (SBCertValidator, SBHTTPSClient). El trabajo lo hace .NET:
' X509Certificate2 y el almacén X509Store del usuario actual (Mono lo guarda en ~/.config/.mono/certs).
Imports System.Security.Cryptography.X509Certificates

Namespace SBX509

    ''' <summary>Certificado X.509 con su clave privada, si el almacén la tiene.</summary>
    Public Class TElX509Certificate
        Implements IDisposable

        Friend Certificado As X509Certificate2

        ''' <summary>Certificado vacío: sin sujeto, caducado y sin clave.</summary>
        Public Sub New()
        End Sub

        Friend Sub New(ByVal aCertificado As X509Certificate2)
            Certificado = aCertificado
        End Sub

        Public ReadOnly Property SubjectName As TElNombreX509
            Get
                Return New TElNombreX509(If(Certificado Is Nothing, "", Certificado.GetNameInfo(X509NameType.SimpleName, False)))
            End Get
        End Property

        ''' <summary>Fin de validez en hora local (DateTime.MinValue si está vacío).</summary>
        Public ReadOnly Property ValidTo As DateTime
            Get
                Return If(Certificado Is Nothing, DateTime.MinValue, Certificado.NotAfter)
            End Get
        End Property

        Public ReadOnly Property PrivateKeyExists As Boolean
            Get
                Return Certificado IsNot Nothing AndAlso Certificado.HasPrivateKey
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            If Certificado IsNot Nothing Then Certificado.Reset()
        End Sub

    End Class

    Public Class TElNombreX509

        Public ReadOnly CommonName As String

        Friend Sub New(ByVal aNombreComun As String)
            CommonName = aNombreComun
        End Sub

    End Class

End Namespace

Namespace SBCustomCertStorage

    ''' <summary>Lista de certificados.</summary>
    Public MustInherit Class TElCustomCertStorage
        Implements IDisposable

        Protected pCertificados As New List(Of SBX509.TElX509Certificate)

        Public ReadOnly Property Count As Integer
            Get
                Return pCertificados.Count
            End Get
        End Property

        Public ReadOnly Property Certificates(ByVal aIndice As Integer) As SBX509.TElX509Certificate
            Get
                Return pCertificados(aIndice)
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            pCertificados.Clear()
        End Sub

    End Class

    ''' <summary>Certificados en memoria.</summary>
    Public Class TElMemoryCertStorage
        Inherits TElCustomCertStorage

        Public Sub Clear()
            pCertificados.Clear()
        End Sub

        ''' <summary>Añade el certificado; sin aCopiarClave se guarda sólo su parte pública.</summary>
        Public Sub Add(ByVal aCertificado As SBX509.TElX509Certificate, ByVal aCopiarClave As Boolean)
            If aCopiarClave OrElse aCertificado.Certificado Is Nothing Then
                pCertificados.Add(aCertificado)
            Else
                pCertificados.Add(New SBX509.TElX509Certificate(New X509Certificate2(aCertificado.Certificado.RawData)))
            End If
        End Sub

    End Class

End Namespace

Namespace SBWinCertStorage

    ''' <summary>Certificados de los almacenes del sistema (del usuario actual) cuyos nombres lleva SystemStores.</summary>
    Public Class TElWinCertStorage
        Inherits SBCustomCertStorage.TElCustomCertStorage

        Public ReadOnly SystemStores As New TElAlmacenesSistema(Me)

        ''' <summary>Vuelve a leer los certificados de los almacenes nombrados.</summary>
        Friend Sub Cargar()
            pCertificados.Clear()
            For Each lNombre As String In SystemStores.Nombres
                ' En Windows los nombres de almacén no distinguen mayúsculas ("MY" es el personal); en Mono cada uno es
                ' una carpeta, así que los conocidos se abren por su nombre de StoreName (My).
                Dim lConocido As StoreName
                Dim lAlmacen As X509Store = If([Enum].TryParse(lNombre, True, lConocido), New X509Store(lConocido, StoreLocation.CurrentUser),
                                               New X509Store(lNombre, StoreLocation.CurrentUser))
                lAlmacen.Open(OpenFlags.ReadOnly)
                Try
                    For Each lCertificado As X509Certificate2 In lAlmacen.Certificates
                        pCertificados.Add(New SBX509.TElX509Certificate(lCertificado))
                    Next
                Finally
                    lAlmacen.Close()
                End Try
            Next
        End Sub

    End Class

    ''' <summary>Nombres de almacén; los certificados se recargan al terminar cada cambio.</summary>
    Public Class TElAlmacenesSistema

        Friend ReadOnly Nombres As New List(Of String)
        Private ReadOnly pDueño As TElWinCertStorage
        Private pCambiando As Integer

        Friend Sub New(ByVal aDueño As TElWinCertStorage)
            pDueño = aDueño
        End Sub

        Public Sub BeginUpdate()
            pCambiando += 1
        End Sub

        Public Sub EndUpdate()
            pCambiando -= 1
            Cambiado()
        End Sub

        Public Sub Clear()
            Nombres.Clear()
            Cambiado()
        End Sub

        Public Sub Add(ByVal aNombre As String)
            Nombres.Add(aNombre)
            Cambiado()
        End Sub

        Private Sub Cambiado()
            If pCambiando = 0 Then pDueño.Cargar()
        End Sub

    End Class

End Namespace

Namespace SBCertValidator

    ''' <summary>Validador de certificados: el programa sólo lo declara.</summary>
    Public Class TElX509CertificateValidator
    End Class

End Namespace

Namespace SBHTTPSClient

    ''' <summary>Cliente HTTPS: el programa sólo lo crea; las peticiones del sello las envía mandarPeticionTSA.</summary>
    Public Class TElHTTPSClient
    End Class

End Namespace
