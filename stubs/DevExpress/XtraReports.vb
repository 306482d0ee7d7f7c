' Sustituto de DevExpress XtraReports (DevExpress.XtraReports.UI y DataSourceManager): el motor de informes
' ".repx". Sólo los miembros que llaman src/DevExpressAux.vb y src/Procesos*.vb.
' Un ".repx" de este sustituto es un XML propio, al estilo del real:
'   <XtraReport DataMember="consulta">
'     <SqlDataSource Name="..." ConnectionName="...">
'       <SelectQuery Name="consulta" Table="tabla" FilterString="filtro opcional" />
'       <CustomSqlQuery Name="otra">SELECT ...</CustomSqlQuery>
'     </SqlDataSource>
'     <XRSubreport Name="..." ReportSourceUrl="~\otro.repx" />
'   </XtraReport>
' CreateDocument lanza DataSourceDemanded, rellena el origen y hace una página por fila de la consulta
' DataMember (con las filas de sus subinformes); ExportToPdf escribe el texto de esas páginas en un PDF.
Imports System.Configuration
Imports System.IO
Imports DevExpress.DataAccess.Sql

Namespace DevExpress.XtraReports.UI

    Public Class XRControl
        Public Property Name As String
    End Class

    Public Class XRSubreport
        Inherits XRControl
        Private pInforme As XtraReport
        Public Property ReportSourceUrl As String = ""

        ''' <summary>El informe incrustado; si no se asignó, se carga de ReportSourceUrl cuando ese fichero existe.</summary>
        Public Property ReportSource As XtraReport
            Get
                If pInforme Is Nothing AndAlso File.Exists(ReportSourceUrl) Then
                    pInforme = XtraReport.FromFile(ReportSourceUrl, True)
                End If
                Return pInforme
            End Get
            Set(value As XtraReport)
                pInforme = value
            End Set
        End Property
    End Class

    Public Class XtraReport
        Private ReadOnly pControles As New List(Of XRControl)
        Private pNombre As String = ""

        Public Property DataSource As Object
        Public Property DataMember As String = ""
        Public Property RequestParameters As Boolean = True
        Public Property Margins As New System.Drawing.Printing.Margins
        ''' <summary>Las líneas de texto de cada página del documento creado.</summary>
        Public ReadOnly Property Pages As New List(Of String())

        Public Event DataSourceDemanded As EventHandler

        Public Shared Function FromFile(aFichero As String, Optional aCargarEstado As Boolean = True) As XtraReport
            Dim lRaiz As XElement
            Using lFs = File.OpenRead(aFichero)
                lRaiz = XDocument.Load(lFs).Root
            End Using
            Dim lInforme As New XtraReport With {.pNombre = Path.GetFileName(aFichero), .DataMember = If(lRaiz.@DataMember, "")}

            Dim lOrigen As XElement = lRaiz.Element("SqlDataSource")
            If lOrigen IsNot Nothing Then
                Dim lDs As New SqlDataSource With {.Name = lOrigen.@Name, .ConnectionName = lOrigen.@ConnectionName}
                Dim lCadena = ConfigurationManager.ConnectionStrings(If(lDs.ConnectionName, ""))
                If lCadena IsNot Nothing Then lDs.Connection.ConnectionString = lCadena.ConnectionString
                For Each lConsulta In lOrigen.Elements("SelectQuery")
                    lDs.Queries.Add(New SelectQuery With {.Name = lConsulta.@Name, .Tabla = lConsulta.@Table, .FilterString = If(lConsulta.@FilterString, "")})
                Next
                For Each lConsulta In lOrigen.Elements("CustomSqlQuery")
                    lDs.Queries.Add(New CustomSqlQuery With {.Name = lConsulta.@Name, .Sql = lConsulta.Value})
                Next
                lInforme.DataSource = lDs
            End If

            For Each lSub In lRaiz.Descendants("XRSubreport")
                lInforme.pControles.Add(New XRSubreport With {.Name = lSub.@Name, .ReportSourceUrl = If(lSub.@ReportSourceUrl, "")})
            Next
            Return lInforme
        End Function

        Public Function AllControls(Of T As XRControl)() As IEnumerable(Of T)
            Return pControles.OfType(Of T)()
        End Function

        ''' <summary>Una página por fila de la consulta DataMember; ninguna si no hay filas.</summary>
        Public Sub CreateDocument()
            Pages.Clear()
            RaiseEvent DataSourceDemanded(Me, EventArgs.Empty)

            Dim lOrigen As SqlDataSource = TryCast(DataSource, SqlDataSource)
            If lOrigen Is Nothing OrElse lOrigen.Queries.Count = 0 Then Exit Sub
            lOrigen.Fill()
            Dim lFilas As List(Of String()) = Nothing
            If Not lOrigen.pResultados.TryGetValue(If(DataMember = "", lOrigen.Queries(0).Name, DataMember), lFilas) Then Exit Sub

            Dim lLineasSubinformes As New List(Of String)
            For Each lSub In AllControls(Of XRSubreport)()
                If lSub.ReportSource Is Nothing Then Continue For
                lSub.ReportSource.CreateDocument()
                lLineasSubinformes.AddRange(lSub.ReportSource.Pages.SelectMany(Function(p) p))
            Next

            For Each lFila In lFilas
                Dim lLineas As New List(Of String) From {"Informe: " & pNombre}
                For i As Integer = 0 To lFila.Length - 1 Step 2
                    lLineas.Add(lFila(i) & ": " & lFila(i + 1))
                Next
                lLineas.AddRange(lLineasSubinformes)
                Pages.Add(lLineas.ToArray())
            Next
        End Sub

        Public Sub ExportToPdf(aFichero As String, Optional aOpciones As Object = Nothing)
            If Pages.Count = 0 Then CreateDocument()
            EscritorPdf.EscribePdf(aFichero, Pages)
        End Sub
    End Class

End Namespace

Namespace DevExpress.XtraReports

    Public NotInheritable Class DataSourceManager
        ''' <summary>Pone aNuevo donde el informe (y, si se pide, sus subinformes) usaba aAnterior.</summary>
        Public Shared Sub ReplaceDataSource(aInforme As UI.XtraReport, aAnterior As Object, aNuevo As Object, Optional aSubinformes As Boolean = True)
            If aInforme.DataSource Is aAnterior Then aInforme.DataSource = aNuevo
            If Not aSubinformes Then Exit Sub
            For Each lSub In aInforme.AllControls(Of UI.XRSubreport)()
                If lSub.ReportSource IsNot Nothing AndAlso lSub.ReportSource.DataSource Is aAnterior Then lSub.ReportSource.DataSource = aNuevo
            Next
        End Sub
    End Class

End Namespace
