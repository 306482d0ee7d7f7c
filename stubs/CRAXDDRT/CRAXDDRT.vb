' Sustituto de Crystal Reports (biblioteca COM CRAXDDRT, "Crystal Reports ActiveX Designer Run Time"),
' y de la impresora a la que imprime. Sólo los miembros que llaman src/SrvImprimir.vb y src/Procesos*.vb.
' Un ".rpt" de este sustituto es un fichero de texto propio, por secciones:
'   [Informe]                      tablas y fórmula guardada del informe principal
'   Tabla=Nombre,Ubicacion         una por tabla (Ubicacion como "bbdd.dbo.Tabla" o "proc...")
'   Formula=texto                  fórmula de selección guardada (opcional)
'   [Subinforme Nombre]            un subinforme, con sus propias líneas Tabla= y Formula=
' Export escribe un PDF de una página con el fichero del informe y su fórmula de selección final.
' PrintOut escribe cada copia como ese PDF en la carpeta de la impresora elegida con SelectPrinter,
' dentro de la carpeta de la variable de entorno AHORA_IMPRESORAS (por defecto <temp>/ahora_impresoras).
Imports System.IO
Imports System.Runtime.InteropServices

Namespace CRAXDDRT

    Public Enum CROpenReportMethod
        crOpenReportByDefault = 0
        crOpenReportByTempCopy = 1
    End Enum

    Public Enum CRObjectKind
        crSubreportObject = 5
    End Enum

    Public Enum CRExportFormatType
        crEFTPortableDocFormat = 31
    End Enum

    Public Enum CRExportDestinationType
        crEDTDiskFile = 1
    End Enum

    Public Class Application
        ''' <summary>Abre el informe; un fichero que no existe falla como lo haría el motor real.</summary>
        Public Function OpenReport(aFichero As String, Optional aMetodo As CROpenReportMethod = CROpenReportMethod.crOpenReportByDefault) As Report
            If String.IsNullOrEmpty(aFichero) OrElse Not File.Exists(aFichero) Then
                Throw New COMException("No se encuentra el fichero del informe: " & aFichero)
            End If

            Dim lPrincipal As New Report(aFichero, "")
            Dim lActual As Report = lPrincipal
            For Each lLinea In File.ReadAllLines(aFichero)
                Dim lTexto As String = lLinea.Trim
                If lTexto.StartsWith("[Subinforme ", StringComparison.OrdinalIgnoreCase) Then
                    lActual = New Report(aFichero, lTexto.Substring(12).TrimEnd("]"c).Trim)
                    lPrincipal.pSubinformes.Add(lActual)
                ElseIf lTexto.StartsWith("Tabla=", StringComparison.OrdinalIgnoreCase) Then
                    Dim lPartes As String() = lTexto.Substring(6).Split(","c)
                    lActual.Database.Tables.pTablas.Add(New DatabaseTable With {
                        .Name = lPartes(0).Trim,
                        .Location = If(lPartes.Length > 1, lPartes(1).Trim, lPartes(0).Trim)})
                ElseIf lTexto.StartsWith("Formula=", StringComparison.OrdinalIgnoreCase) Then
                    lActual.RecordSelectionFormula = lTexto.Substring(8)
                End If
            Next
            Return lPrincipal
        End Function
    End Class

    Public Class Report
        Friend ReadOnly pFichero As String
        Friend ReadOnly pNombre As String
        Friend ReadOnly pSubinformes As New List(Of Report)
        Private pImpresora As String = ""

        Public ReadOnly Property Database As New Database
        Public ReadOnly Property ExportOptions As New ExportOptions
        Public Property RecordSelectionFormula As String = ""

        Friend Sub New(aFichero As String, aNombre As String)
            pFichero = aFichero
            pNombre = aNombre
        End Sub

        ''' <summary>Una sola sección, la de detalle, con un objeto por subinforme.</summary>
        Public ReadOnly Property Sections As List(Of Section)
            Get
                Dim lSeccion As New Section
                For Each lSub In pSubinformes
                    lSeccion.ReportObjects.Add(New SubreportObject With {.SubreportName = lSub.pNombre})
                Next
                Return New List(Of Section) From {lSeccion}
            End Get
        End Property

        Public Sub DiscardSavedData()
            ' Sin datos guardados: el sustituto siempre lee lo que se le entrega
        End Sub

        Public Function OpenSubreport(aNombre As String) As Report
            Dim lSub = pSubinformes.Find(Function(r) String.Equals(r.pNombre, aNombre, StringComparison.OrdinalIgnoreCase))
            If lSub Is Nothing Then Throw New COMException("Subinforme no encontrado: " & aNombre)
            Return lSub
        End Function

        Public Sub Export(Optional aPreguntar As Boolean = True)
            If ExportOptions.FormatType <> CRExportFormatType.crEFTPortableDocFormat OrElse ExportOptions.DestinationType <> CRExportDestinationType.crEDTDiskFile Then
                Throw New COMException("Formato o destino de exportación no admitido")
            End If
            EscritorPdf.EscribePdf(ExportOptions.DiskFileName, {DameLineas()})
        End Sub

        Public Sub SelectPrinter(aDriver As String, aImpresora As String, aPuerto As String)
            pImpresora = aImpresora
        End Sub

        ''' <summary>Cada copia es un PDF en la carpeta de la impresora elegida.</summary>
        Public Sub PrintOut(Optional aPreguntar As Boolean = True, Optional aCopias As Integer = 1)
            Dim lRaiz As String = Environment.GetEnvironmentVariable("AHORA_IMPRESORAS")
            If String.IsNullOrEmpty(lRaiz) Then lRaiz = Path.Combine(Path.GetTempPath(), "ahora_impresoras")
            Dim lImpresora As String = If(String.IsNullOrEmpty(pImpresora), "Predeterminada", pImpresora)
            Dim lCarpeta As String = Path.Combine(lRaiz, lImpresora.Replace("\", "_").Replace("/", "_").Replace(":", "_"))
            Dim lMarca As String = Path.GetFileNameWithoutExtension(pFichero) & "_" & DateTime.Now.ToString("yyyyMMddHHmmssfff")
            For lCopia As Integer = 1 To Math.Max(aCopias, 1)
                Dim lLineas As New List(Of String)(DameLineas())
                lLineas.Add("Impresora: " & lImpresora & " - copia " & lCopia & " de " & Math.Max(aCopias, 1))
                EscritorPdf.EscribePdf(Path.Combine(lCarpeta, lMarca & "_" & lCopia & ".pdf"), {lLineas})
            Next
        End Sub

        ' Texto de la página: el informe, su fórmula final, y las tablas con su conexión
        Private Function DameLineas() As List(Of String)
            Dim lLineas As New List(Of String) From {
                "Informe: " & pFichero,
                "Formula de seleccion: " & RecordSelectionFormula}
            For Each lInforme In New Report() {Me}.Concat(pSubinformes)
                For Each lTabla In lInforme.Database.Tables
                    lLineas.Add(If(lInforme Is Me, "", "Subinforme " & lInforme.pNombre & ": ") & "Tabla " & lTabla.Name & " (" & lTabla.Location & ") " & lTabla.ConnectionProperties.DameValor("Initial Catalog"))
                Next
            Next
            Return lLineas
        End Function
    End Class

    Public Class Database
        Public ReadOnly Property Tables As New DatabaseTables
    End Class

    Public Class DatabaseTables
        Implements IEnumerable(Of DatabaseTable)
        Friend ReadOnly pTablas As New List(Of DatabaseTable)

        Public Function GetEnumerator() As IEnumerator(Of DatabaseTable) Implements IEnumerable(Of DatabaseTable).GetEnumerator
            Return pTablas.GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pTablas.GetEnumerator()
        End Function
    End Class

    Public Class DatabaseTable
        Public Property Name As String
        Public Property Location As String
        Public ReadOnly Property ConnectionProperties As New ConnectionProperties
    End Class

    Public Class ConnectionProperties
        Private ReadOnly pValores As New List(Of KeyValuePair(Of String, Object))

        Public Sub DeleteAll()
            pValores.Clear()
        End Sub

        Public Sub Add(aNombre As String, aValor As Object)
            pValores.Add(New KeyValuePair(Of String, Object)(aNombre, aValor))
        End Sub

        Friend Function DameValor(aNombre As String) As String
            Dim lPar = pValores.Find(Function(p) p.Key = aNombre)
            Return If(lPar.Value Is Nothing, "", lPar.Value.ToString)
        End Function
    End Class

    Public Class Section
        Public ReadOnly Property ReportObjects As New List(Of Object)
    End Class

    Public Class SubreportObject
        Public ReadOnly Property Kind As CRObjectKind = CRObjectKind.crSubreportObject
        Public Property SubreportName As String
    End Class

    Public Class ExportOptions
        Public Property FormatType As CRExportFormatType
        Public Property DestinationType As CRExportDestinationType
        Public Property DiskFileName As String
        Public Property PDFExportAllPages As Boolean
    End Class

End Namespace
