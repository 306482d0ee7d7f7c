Imports System.Diagnostics
Imports System.Reflection

''' <summary>
''' Reglas de Procesos.ImprimirGenerarPDF con un .repx por el sustituto de DevExpress (DevExpressAux y
''' Report_DataSourceDemanded) y con un .rpt por el de Crystal, con el WHERE del envío.
''' </summary>
Public Class InformesTests
    Implements IDisposable

    Private ReadOnly pDatos As String = Path.Combine(Entorno.Raiz, "tests", "datos")
    Private ReadOnly pPdf As String = Path.Combine(Path.GetTempPath(), "informe_" & Guid.NewGuid().ToString("N") & ".pdf")
    Private pError As String = ""

    Public Sub New()
        Entorno.Limpiar()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(pPdf)
    End Sub

    ' Un Procesos conectado y con su carpeta de listados, como lo deja _MandaEmail antes de imprimir
    Private Function Imprime(aWhere As String, aInforme As String) As Boolean
        Dim lProcesos As New Procesos With {.EsServicio = True}
        With Global.My.MySettings.Default
            lProcesos.Server = .Server : lProcesos.BBDD = .BBDD : lProcesos.User = .User : lProcesos.Password = .Password
        End With
        lProcesos.CreaConexionSiNecesario()
        GetType(Procesos).GetField("PathListados", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(lProcesos, pDatos & "\")
        Return lProcesos.ImprimirGenerarPDF("Factura", "Facturas", aWhere, Path.Combine(pDatos, aInforme), pPdf, pError)
    End Function

    <Fact>
    Public Sub Repx_UnaPaginaPorFilaDelWhereConSuSubinforme()
        Entorno.Ejecutar("INSERT INTO Ahora_Servicio_Impresion (IdListado, Impresora, Copias, Activo) VALUES (1, 'A', 1, 0), (2, 'A', 3, 0), (3, 'B', 1, 0)")

        Assert.True(Imprime("{Ahora_Servicio_Impresion.Impresora} = 'A'", "Cola.repx"), pError)

        Dim lPaginas As String() = TextoDePdf(pPdf).Split(ChrW(12))
        Assert.Equal(3, lPaginas.Length)  ' dos páginas y lo que sigue al último salto
        Assert.Contains("impresora: A", lPaginas(1))
        ' el subinforme, con su propia consulta aunque se llame como la del principal: sólo la fila de más de una copia
        Assert.Equal(1, lPaginas(1).Split({"Informe: Copias.repx"}, StringSplitOptions.None).Length - 1)
    End Sub

    <Fact>
    Public Sub Rpt_LaFormulaGuardadaSinComentariosVaEntreParentesisTrasElWhere()
        Dim lRpt As String = Path.ChangeExtension(pPdf, "rpt")
        File.WriteAllText(lRpt, "[Informe]" & vbCrLf & "Formula={Facturas.IdEmpresa} = 1 OR {Facturas.Pago}//empresas")

        Assert.True(Imprime("{Facturas.IdDoc} = 1", lRpt), pError)

        File.Delete(lRpt)
        Assert.Contains("({Facturas.IdDoc} = 1) AND ({Facturas.IdEmpresa} = 1 OR {Facturas.Pago})" & vbLf, TextoDePdf(pPdf))
    End Sub

    <Fact>
    Public Sub Repx_SinFilasNoGeneraDocumento()
        Assert.False(Imprime("{Ahora_Servicio_Impresion.Impresora} = 'A'", "Cola.repx"))
        Assert.Equal("Documento no generado.", pError)
        Assert.False(File.Exists(pPdf))
    End Sub

End Class

Friend Module PdfsDePrueba

    ''' <summary>Texto del PDF por pdftotext (poppler-utils): páginas separadas por salto de página.</summary>
    Friend Function TextoDePdf(aPdf As String) As String
        Dim lInfo As New ProcessStartInfo("pdftotext", """" & aPdf & """ -") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using lProceso As Process = Process.Start(lInfo)
            Dim lTexto As String = lProceso.StandardOutput.ReadToEnd()
            lProceso.WaitForExit()
            Return lTexto
        End Using
    End Function

End Module
