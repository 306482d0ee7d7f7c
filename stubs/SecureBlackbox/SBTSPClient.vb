' Sustituto de SecureBlackbox: SBTSPClient.TElFileTSPClient, el cliente de sellos de tiempo (RFC 3161) que deja el
' transporte a quien atiende su evento OnTimestampNeeded. Las peticiones y respuestas TSP las hace BouncyCastle.
Imports System.IO
Imports Org.BouncyCastle.Math
Imports Org.BouncyCastle.Tsp

Namespace SBTSPClient

    Public Class TElFileTSPClient
        Implements IDisposable

        ' Identificador del resumen SHA-1, el que pone el programa en HashAlgorithm.
        Private Const cSHA1 As Integer = 28929

        Public Property HashAlgorithm As Integer = cSHA1

        Public Event OnTimestampNeeded As SBUtils.TSBTimestampNeededEvent

        ''' <summary>
        ''' Pide un sello de tiempo sobre aDatos: forma la petición TSP con su resumen, la entrega al evento
        ''' OnTimestampNeeded y comprueba la respuesta. Devuelve el sello (TimeStampToken) o lanza una excepción.
        ''' </summary>
        Friend Function Sellar(ByVal aDatos As Byte()) As TimeStampToken
            Dim lOid As String
            Dim lResumen As Byte()
            Select Case HashAlgorithm
                Case cSHA1
                    lOid = TspAlgorithms.Sha1
                    Using lSha As New Security.Cryptography.SHA1Managed()
                        lResumen = lSha.ComputeHash(aDatos)
                    End Using
                Case Else
                    Throw New NotSupportedException("Algoritmo de resumen del sello no soportado: " & HashAlgorithm)
            End Select

            Dim lGenerador As New TimeStampRequestGenerator()
            lGenerador.SetCertReq(True)
            Dim lPeticion As TimeStampRequest = lGenerador.Generate(lOid, lResumen, BigInteger.ValueOf(DateTime.UtcNow.Ticks))

            Dim lCorrecto As Boolean = False
            Using lFlujoPeticion As New MemoryStream(lPeticion.GetEncoded()), lFlujoRespuesta As New MemoryStream()
                RaiseEvent OnTimestampNeeded(Me, lFlujoPeticion, lFlujoRespuesta, lCorrecto)
                If Not lCorrecto Then
                    Throw New Exception("No se obtuvo el sello de tiempo")
                End If
                Dim lRespuesta As New TimeStampResponse(lFlujoRespuesta.ToArray())
                lRespuesta.Validate(lPeticion)
                If lRespuesta.TimeStampToken Is Nothing Then
                    Throw New Exception("Sello de tiempo rechazado: " & lRespuesta.GetStatusString())
                End If
                Return lRespuesta.TimeStampToken
            End Using
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            OnTimestampNeededEvent = Nothing
        End Sub

    End Class

End Namespace
