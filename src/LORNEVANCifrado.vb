Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Cifrado de las contraseñas guardadas (Envios_Mail_Empleados.PasswordCorreo): AES-256-CBC con la
''' clave SHA-256 de la clave de texto; el texto guardado es Base64 del IV (16 bytes) seguido del cifrado.
''' </summary>
Public Class LORNEVANCifrado

    ''' <summary>
    ''' Devuelve True y el texto claro en aClaro; False y el motivo en aError si no se puede descifrar
    ''' (Base64 no válido o clave equivocada).
    ''' </summary>
    Public Function LORNEVANDescifrar(ByVal aCifrado As String, ByVal aClave As String, ByRef aClaro As String, ByVal aMostrarError As Boolean, ByRef aError As String) As Boolean
        Try
            Dim lDatos As Byte() = Convert.FromBase64String(aCifrado)

            Using lAes As Aes = Aes.Create()
                Using lSha As SHA256 = SHA256.Create()
                    lAes.Key = lSha.ComputeHash(Encoding.UTF8.GetBytes(aClave))
                End Using
                lAes.IV = lDatos.Take(16).ToArray()

                Using lDescifrador As ICryptoTransform = lAes.CreateDecryptor()
                    aClaro = Encoding.UTF8.GetString(lDescifrador.TransformFinalBlock(lDatos, 16, lDatos.Length - 16))
                End Using
            End Using

            Return True

        Catch ex As Exception
            aError = "LORNEVANCifrado.LORNEVANDescifrar: " & ex.Message
            aClaro = ""
            Return False
        End Try
    End Function

End Class
