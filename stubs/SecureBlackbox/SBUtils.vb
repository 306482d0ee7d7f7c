' Sustituto de SecureBlackbox: espacios de nombres SBUtils (licencia y cadenas de bytes), SBEncoding (base64),
' SBRandom (números aleatorios), y el delegado del sello de tiempo, en SBUtils porque es el espacio de SecureBlackbox
' que importa Procesos.Firma.vb, donde se declara su evento. Sólo lo que llama el programa.
Imports System.IO
Imports System.Security.Cryptography

Namespace SBUtils

    Public Module __Global

        ''' <summary>
        ''' Comprobación de licencia. Este sustituto no tiene ninguna clave válida: rechaza cualquiera, de modo que
        ''' quien la llama (Inicializar_Firma) registra el error y no prepara la firma.
        ''' </summary>
        Public Sub SetLicenseKey(ByVal aClave As String)
            Throw New System.Security.SecurityException("Licencia de SecureBlackbox no válida: no se acepta la clave '" & aClave & "'")
        End Sub

        ''' <summary>
        ''' Bytes de una cadena en la que cada carácter lleva un byte (la forma en que Base64DecodeString los devuelve).
        ''' </summary>
        Public Function BytesOfString(ByVal aCadena As String) As Byte()
            Dim lBytes(aCadena.Length - 1) As Byte
            For i As Integer = 0 To aCadena.Length - 1
                lBytes(i) = CByte(AscW(aCadena(i)) And &HFF)
            Next
            Return lBytes
        End Function

    End Module

    ''' <summary>
    ''' Petición de sello de tiempo: aPeticion lleva la petición TSP (RFC 3161) que hay que enviar a la autoridad,
    ''' en aRespuesta se escribe su contestación y aCorrecto dice si se obtuvo.
    ''' </summary>
    Public Delegate Sub TSBTimestampNeededEvent(ByVal aEmisor As Object, ByVal aPeticion As Stream, ByVal aRespuesta As Stream, ByRef aCorrecto As Boolean)

End Namespace

Namespace SBEncoding

    Public Module __Global

        ''' <summary>Decodifica base64 y devuelve los bytes como cadena, un carácter por byte.</summary>
        Public Function Base64DecodeString(ByVal aTexto As String) As String
            Dim lBytes As Byte() = Convert.FromBase64String(aTexto)
            Dim lCaracteres(lBytes.Length - 1) As Char
            For i As Integer = 0 To lBytes.Length - 1
                lCaracteres(i) = ChrW(lBytes(i))
            Next
            Return New String(lCaracteres)
        End Function

    End Module

End Namespace

Namespace SBRandom

    Public Module __Global

        ''' <summary>Rellena aLongitud bytes de aBuffer, desde aInicio, con bytes aleatorios criptográficos.</summary>
        Public Sub SBRndGenerate(ByVal aBuffer As Byte(), ByVal aInicio As Integer, ByVal aLongitud As Integer)
            Dim lAleatorios(aLongitud - 1) As Byte
            Using lGenerador As New RNGCryptoServiceProvider()
                lGenerador.GetBytes(lAleatorios)
            End Using
            Array.Copy(lAleatorios, 0, aBuffer, aInicio, aLongitud)
        End Sub

    End Module

End Namespace
