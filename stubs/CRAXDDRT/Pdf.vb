' Escritor de PDF mínimo, compartido por los sustitutos de Crystal Reports (CRAXDDRT) y de DevExpress
' XtraReports: no sustituye a ningún producto, es la salida que ambos sustitutos escriben.
' Cada página lleva sus líneas en Helvetica (WinAnsi); la tabla xref y el trailer se calculan al escribir.
Imports System.IO
Imports System.Text

Friend Module EscritorPdf

    Private ReadOnly pLatin1 As Encoding = Encoding.GetEncoding(28591)

    ''' <summary>Escribe aFichero con una página por cada elemento de aPaginas (sus líneas de texto).</summary>
    Friend Sub EscribePdf(aFichero As String, aPaginas As IEnumerable(Of IEnumerable(Of String)))
        Dim lPaginas As New List(Of IEnumerable(Of String))(aPaginas)
        If lPaginas.Count = 0 Then lPaginas.Add(New String() {})

        Dim lObjetos As New List(Of String)
        Dim lHijos As New StringBuilder
        ' 1 catálogo, 2 árbol de páginas, 3 fuente; luego página y contenido por cada página
        For i As Integer = 0 To lPaginas.Count - 1
            lHijos.Append(4 + i * 2).Append(" 0 R ")
        Next
        lObjetos.Add("<< /Type /Catalog /Pages 2 0 R >>")
        lObjetos.Add("<< /Type /Pages /Kids [" & lHijos.ToString.Trim & "] /Count " & lPaginas.Count & " >>")
        lObjetos.Add("<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>")
        For i As Integer = 0 To lPaginas.Count - 1
            Dim lContenido As String = DameContenido(lPaginas(i))
            lObjetos.Add("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 3 0 R >> >> /Contents " & (5 + i * 2) & " 0 R >>")
            lObjetos.Add("<< /Length " & pLatin1.GetByteCount(lContenido) & " >>" & vbLf & "stream" & vbLf & lContenido & vbLf & "endstream")
        Next

        Dim lDirectorio As String = Path.GetDirectoryName(Path.GetFullPath(aFichero))
        Directory.CreateDirectory(lDirectorio)
        Using lFs As New FileStream(aFichero, FileMode.Create, FileAccess.Write)
            Dim lDesplazamientos As New List(Of Long)
            Escribe(lFs, "%PDF-1.4" & vbLf & "%" & ChrW(226) & ChrW(227) & ChrW(207) & ChrW(211) & vbLf)
            For i As Integer = 0 To lObjetos.Count - 1
                lDesplazamientos.Add(lFs.Position)
                Escribe(lFs, (i + 1) & " 0 obj" & vbLf & lObjetos(i) & vbLf & "endobj" & vbLf)
            Next
            Dim lInicioXref As Long = lFs.Position
            Dim lXref As New StringBuilder
            lXref.Append("xref" & vbLf & "0 " & (lObjetos.Count + 1) & vbLf & "0000000000 65535 f " & vbLf)
            For Each lDesp In lDesplazamientos
                lXref.Append(lDesp.ToString("0000000000") & " 00000 n " & vbLf)
            Next
            lXref.Append("trailer" & vbLf & "<< /Size " & (lObjetos.Count + 1) & " /Root 1 0 R >>" & vbLf)
            lXref.Append("startxref" & vbLf & lInicioXref & vbLf & "%%EOF" & vbLf)
            Escribe(lFs, lXref.ToString)
        End Using
    End Sub

    ' Flujo de contenido: Helvetica 9 puntos, una línea de texto por renglón, partida a 100 caracteres
    Private Function DameContenido(aLineas As IEnumerable(Of String)) As String
        Dim lSb As New StringBuilder("BT /F1 9 Tf 11 TL 40 800 Td")
        For Each lLinea In aLineas
            Dim lResto As String = If(lLinea, "").Replace(ChrW(13), " "c).Replace(ChrW(10), " "c)
            Do
                Dim lTrozo As String = lResto.Substring(0, Math.Min(100, lResto.Length))
                lResto = lResto.Substring(lTrozo.Length)
                lSb.Append(" (").Append(Escapa(lTrozo)).Append(") Tj T*")
            Loop While lResto.Length > 0
        Next
        Return lSb.Append(" ET").ToString
    End Function

    Private Function Escapa(aTexto As String) As String
        Dim lSb As New StringBuilder
        For Each c As Char In aTexto
            If c = "\"c OrElse c = "("c OrElse c = ")"c Then
                lSb.Append("\"c).Append(c)
            ElseIf AscW(c) > 255 OrElse AscW(c) < 32 Then
                lSb.Append("?"c)
            Else
                lSb.Append(c)
            End If
        Next
        Return lSb.ToString
    End Function

    Private Sub Escribe(aFs As Stream, aTexto As String)
        Dim lBytes As Byte() = pLatin1.GetBytes(aTexto)
        aFs.Write(lBytes, 0, lBytes.Length)
    End Sub

End Module
