Imports System.IO
Imports System.IO.Compression

Partial Public Class Procesos

    ''' <summary>
    ''' Empaqueta en aFicheroZip el PDF de la factura (si lo hay) y los ficheros de las filas de
    ''' gestión documental de aTabla (funTbl_FACE_getGestionDocumental), que se buscan bajo
    ''' PATHFICHEROS como los anexos del correo. El llamador nombra el ZIP como el PDF con extensión
    ''' .zip; sin PDF llega vacío y se crea en la carpeta temporal como "Documentacion_IdDocObjeto.zip",
    ''' nombre que vuelve en aFicheroZip. Un fichero que no existe hace fallar todo el ZIP.
    ''' </summary>
    Public Function ComprimirFicheros(ByVal aTabla As DataTable, ByVal aIdDocObjeto As Integer, ByVal aFicheroFactura As String, ByRef aFicheroZip As String, ByRef aError As String) As Boolean
        Dim lFicheros As New List(Of String)
        Dim lPathFicheros As String
        Dim lFichero As String

        Try
            If aFicheroFactura.Length > 0 Then lFicheros.Add(aFicheroFactura)

            If aTabla IsNot Nothing AndAlso aTabla.Rows.Count > 0 Then
                lPathFicheros = pCn.DameValorParametro("PATHFICHEROS")
                If Right(lPathFicheros, 1) <> "\" Then lPathFicheros &= "\"

                ' Ruta relativa sin barras dobles ni la barra inicial, como en EstandarArchivosAdjuntos.
                For Each lFila As DataRow In aTabla.Rows
                    lFichero = lFila("Ruta").ToString.Replace("\\", "\")
                    If Left(lFichero, 1) = "\" Then lFichero = Mid(lFichero, 2)
                    lFicheros.Add(lPathFicheros & lFichero)
                Next
            End If

            For Each lFichero In lFicheros
                If Not File.Exists(lFichero) Then
                    aError = "El archivo " & lFichero & " no existe."
                    Return False
                End If
            Next

            If aFicheroZip.Length = 0 Then aFicheroZip = Path.Combine(Path.GetTempPath(), "Documentacion_" & aIdDocObjeto & ".zip")
            If File.Exists(aFicheroZip) Then File.Delete(aFicheroZip)

            ' Cada fichero entra con su nombre, sin carpeta.
            Using lZip As ZipArchive = ZipFile.Open(aFicheroZip, ZipArchiveMode.Create)
                For Each lFichero In lFicheros
                    lZip.CreateEntryFromFile(lFichero, lFichero.Substring(lFichero.LastIndexOfAny({"\"c, "/"c}) + 1))
                Next
            End Using

            Return True

        Catch ex As Exception
            aError = ex.Message
            Return False
        End Try

    End Function

End Class
