Imports System.Reflection

''' <summary>
''' Cola de impresión (Ahora_Servicio_Impresion) por el ciclo del servicio, SrvImprimir._ejecutaAccionesImpresion.
''' La impresora es la del sustituto de CRAXDDRT: cada copia, un PDF en AHORA_IMPRESORAS\&lt;impresora&gt;.
''' </summary>
Public Class ImpresionTests
    Implements IDisposable

    ''' <summary>
    ''' This folder is exported as AHORA_IMPRESORAS. The printing code writes each copy as a PDF
    ''' into a subfolder named after the printer.
    ''' </summary>
    Private ReadOnly pImpresoras As String = Path.Combine(Path.GetTempPath(), "ahora_impresoras_" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' The lower bound for Entorno.Registro, one second before construction so that entries logged
    ''' during the test are included.
    ''' </summary>
    Private ReadOnly pInicio As DateTime = DateTime.Now.AddSeconds(-1)

    Public Sub New()
        Entorno.Limpiar()
        Environment.SetEnvironmentVariable("AHORA_IMPRESORAS", pImpresoras)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The folder only exists if something was printed, hence the check before deleting.
        If Directory.Exists(pImpresoras) Then Directory.Delete(pImpresoras, True)
    End Sub

    ' Una fila activa de la cola, dos copias del informe de tests/datos; su PostEjecucion la desactiva
    Private Sub Encola(aId As Integer, aInforme As String, aImpresora As String, aPreEjecucion As String, aComprobacion As String)
        ' IdListado also fills Prioridad through the repeated @p0, and each row asks for two
        ' copies. The selection filters on the invoice whose id equals the listing id, and
        ' PostEjecucion sets Activo to 0 for this row only.
        Entorno.Ejecutar("INSERT INTO Ahora_Servicio_Impresion (IdListado, Objeto, Informe, cWhere, Impresora, Copias, PreEjecucion, Comprobacion, PostEjecucion, Activo, Prioridad) " &
                         "VALUES (@p0, 'Facturas', @p1, @p2, @p3, 2, @p4, @p5, @p6, 1, @p0)",
                         aId, Path.Combine(Entorno.Raiz, "tests", "datos", aInforme), "{Facturas.IdFactura} = " & aId, aImpresora,
                         aPreEjecucion, aComprobacion, "UPDATE Ahora_Servicio_Impresion SET Activo = 0 WHERE IdListado = " & aId)
    End Sub

    ' Un tic del servicio para la cola, con su registro de eventos creado como en OnStart
    Private Sub EjecutaCiclo()
        Dim lServicio As New SrvImprimir()
        ' CreaEventLog runs before the print pass, as in OnStart; the pass logs through that event
        ' log. A renamed method makes GetMethod return Nothing and Invoke throw.
        For Each lMetodo In {"CreaEventLog", "_ejecutaAccionesImpresion"}
            GetType(SrvImprimir).GetMethod(lMetodo, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(lServicio, Nothing)
        Next
    End Sub

    Private Function Impresos(aImpresora As String) As String()
        Dim lCarpeta As String = Path.Combine(pImpresoras, aImpresora)
        ' An empty array stands for a printer that never received a copy, so Assert.Empty can
        ' check it.
        Return If(Directory.Exists(lCarpeta), Directory.GetFiles(lCarpeta, "*.pdf"), New String() {})
    End Function

    Private Function Activo(aId As Integer) As Integer
        Return CInt(Entorno.Valor("SELECT Activo FROM Ahora_Servicio_Impresion WHERE IdListado = @p0", aId))
    End Function

    <Fact>
    Public Sub Ciclo_ImprimeLasCopiasEnSuImpresoraYEjecutaLaPostEjecucion()
        Encola(901, "Factura.rpt", "Oficina", "UPDATE Ahora_Servicio_Impresion SET Prioridad = 5 WHERE IdListado = 901",
               "SELECT COUNT(1) FROM Ahora_Servicio_Impresion WHERE Prioridad = 5")
        Encola(906, "Factura.rpt", "Almacen", Nothing, "SELECT 1")
        Entorno.Ejecutar("UPDATE Ahora_Servicio_Impresion SET cWhere = '' WHERE IdListado = 906")

        EjecutaCiclo()

        Dim lPdfs As String() = Impresos("Oficina")
        Assert.Equal(2, lPdfs.Length)
        Assert.Contains("({Facturas.IdEmpresa} = 1 OR {Facturas.Pago}) AND ({Facturas.IdFactura} = 901)", TextoDePdf(lPdfs(0)))
        ' Activo is 0 only if PostEjecucion ran, which happens after the copies are printed.
        Assert.Equal(0, Activo(901))
        ' Sin cWhere queda la fórmula guardada, sin un AND colgando
        Assert.Contains("seleccion: {Facturas.IdEmpresa} = 1 OR {Facturas.Pago}" & vbLf, TextoDePdf(Impresos("Almacen")(0)))
    End Sub

    <Fact>
    Public Sub PreEjecucionFallida_DecideLaComprobacionYSinEllaSeRegistra()
        ' Both rows have a failing PreEjecucion. Row 902 has a check that returns 1 and still
        ' prints both copies; row 903 has no check, so it is skipped, stays active and is logged.
        Encola(902, "Factura.rpt", "Con", "UPDATE NoExiste SET a = 1", "SELECT 1")
        Encola(903, "Factura.rpt", "Sin", "UPDATE NoExiste SET a = 1", Nothing)

        EjecutaCiclo()

        Assert.Equal(2, Impresos("Con").Length)
        Assert.Empty(Impresos("Sin"))
        Assert.Equal(1, Activo(903))
        Assert.Contains("(Listado 903): Debe de existir condición de comprobación", Entorno.Registro(pInicio))
    End Sub

    <Fact>
    Public Sub ComprobacionCeroEInformeQueFalta_NoImprimenNiEjecutanLaPostEjecucion()
        ' A check that returns 0 blocks printing, and so does a report file that does not exist.
        ' Neither row runs its PostEjecucion, and only the missing report is logged, under
        ' ImprimirEnviarObjeto.
        Encola(904, "Factura.rpt", "Oficina", Nothing, "SELECT 0")
        Encola(905, "NoExiste.rpt", "Oficina", Nothing, "SELECT 1")

        EjecutaCiclo()

        Assert.Empty(Impresos("Oficina"))
        Assert.Equal(1, Activo(904))
        Assert.Equal(1, Activo(905))
        Assert.Contains("ImprimirEnviarObjeto (Listado 905)", Entorno.Registro(pInicio))
    End Sub

End Class
