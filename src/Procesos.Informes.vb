Imports DevExpress.DataAccess.Sql

Partial Public Class Procesos

    ''' <summary>
    ''' Runs pPreparar_Generacion_XML for the given record id and writes every returned row's
    ''' "Linea" column into aFichero. It returns True on success; on any failure it puts the message
    ''' in aError, logs it and returns False.
    ''' </summary>
    Function GeneraXML(ByVal aFichero As String, ByVal aIdDocRegistro As Integer, ByRef aError As String) As Boolean
        Dim dt As DataTable = Nothing
        Dim strError As String = ""

        Try
            ' The integer id is appended to the EXEC text as a literal. OpenDataTable reports its
            ' own failure text through strError, which is reused in the exception below.
            dt = pCn.OpenDataTable("EXEC pPreparar_Generacion_XML " & aIdDocRegistro, strError)

            ' A null or empty result counts as a failure, so no file is created or overwritten
            ' when the procedure returns nothing.
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then
                Throw New Exception("No se generó resultado del informe: " & strError)
            End If

            ' StreamWriter opened on a path overwrites any existing file instead of appending to
            ' it.
            Using strOut As New System.IO.StreamWriter(aFichero)
                Dim r As DataRow
                For Each r In dt.Rows
                    ' Write is used rather than WriteLine, so rows are joined with no separator
                    ' after each one is trimmed. For example, rows "<a> " and " <b/>" produce the
                    ' file content "<a><b/>".
                    strOut.Write(r("Linea").ToString.Trim)
                Next
                strOut.Close()
            End Using

            Return True
        Catch ex As Exception
            aError = ex.Message
            ' Only the message text reaches the caller through aError; the full error is handed to
            ' Gestiona_Error for logging before False is returned.
            Gestiona_Error("Impresion_Ahora._MandaEmail.Firma GeneraXML", ex.Message, True, False, False, Nothing)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Exports a report file to a PDF at aFichero, with aWhereInforme as an extra filter. Any
    ''' aInforme path containing "repx" is handled by DevExpress, and every other path by the
    ''' Crystal automation objects. On failure the error is logged, aError gets the message and
    ''' False is returned.
    ''' </summary>
    Function ImprimirGenerarPDF(ByVal aDescrip As String, ByVal aObjeto As String, ByVal aWhereInforme As String, ByVal aInforme As String, ByVal aFichero As String, ByRef aError As String) As Boolean
        Try
            ' The test is case-insensitive and matches anywhere in the path.
            ' "C:\Listados\Factura.REPX" takes the DevExpress branch, while "Factura.rpt" takes
            ' the Crystal branch.
            If aInforme.ToLower.Contains("repx") = False Then
                Dim rOpenReport As CRAXDDRT.Report
                Dim RptTable As CRAXDDRT.DatabaseTable
                Dim RptTables As CRAXDDRT.DatabaseTables
                Dim Table_Report_Connection_Properties As CRAXDDRT.ConnectionProperties

                '//Create Application object
                If pCrApp Is Nothing Then
                    ' The Crystal Application object is created once, kept in pCrApp and reused by
                    ' later calls.
                    pCrApp = New CRAXDDRT.Application
                End If
                '//Open report
                Try
                    rOpenReport = pCrApp.OpenReport(aInforme, CRAXDDRT.CROpenReportMethod.crOpenReportByTempCopy)
                Catch ex As Exception
                    ' The error is rethrown with the report path added, so the log shows which
                    ' file could not be opened.
                    Throw New Exception("ImprimirGenerarPDF.Error al abrir el informe (" & aInforme & ")" & vbCrLf & ex.Message)
                End Try
                '//Discard any saved data that may have come along with the report so to pick up the fresh table information           
                rOpenReport.DiscardSavedData()
                '//Loop through each table in the Tables collection and update the connection information
                RptTables = rOpenReport.Database.Tables
                ' Every table's connection is rebuilt from the Server, BBDD, User and Password
                ' values, so the report reads the current database rather than the one it was
                ' designed against.
                For Each RptTable In RptTables
                    '//Get the report connection parameters
                    Table_Report_Connection_Properties = RptTable.ConnectionProperties
                    '//Delete all existing entries in the collection
                    With Table_Report_Connection_Properties
                        ' The collection is cleared first so that no property saved with the
                        ' report survives next to the new values.
                        .DeleteAll()
                        '//Add in new values to ConnectionProperties
                        .Add("Provider", "SQLOLEDB")
                        .Add("Data Source", Server)
                        .Add("Initial Catalog", BBDD)
                        .Add("User ID", User)
                        .Add("Password", Password)
                    End With
                    '//Note the following usually is not needed.  Sometimes Crystal adds this into the report when there is more than 
                    '//one table and it happens to be the same database.  This needs to be broken up to apply to the new database
                    If Not RptTable.Location.ToLower.StartsWith("proc") Then
                        ' Locations starting with "proc" are left as they are. For other tables,
                        ' only the text up to the first period is removed: "dbo.Clientes" becomes
                        ' "Clientes" and "BD.dbo.Clientes" becomes "dbo.Clientes".
                        If RptTable.Location.IndexOf(".") > -1 Then
                            '//Strip off everything before the first period
                            RptTable.Location = RptTable.Location.Substring(RptTable.Location.IndexOf(".") + 1)
                        Else
                            RptTable.Location = RptTable.Location
                        End If
                    End If
                Next

                Dim s As CRAXDDRT.Section
                ' Subreports keep their own Database.Tables, so each section's objects are
                ' searched for them and the same connection rewrite is applied to each one.
                For Each s In rOpenReport.Sections
                    'Buscamos los subinformes
                    For Each r As Object In s.ReportObjects
                        ' TryCast returns Nothing for objects that are not subreports, and the
                        ' check below then skips them.
                        Dim so As CRAXDDRT.SubreportObject = TryCast(r, CRAXDDRT.SubreportObject)

                        If Not so Is Nothing AndAlso so.Kind = CRAXDDRT.CRObjectKind.crSubreportObject Then
                            'Abrimos el report embebido
                            Dim srOpen As CRAXDDRT.Report = rOpenReport.OpenSubreport(so.SubreportName)
                            '//Loop through each table in the Tables collection and update the connection information
                            RptTables = srOpen.Database.Tables
                            ' This uses the same connection and location rules as the main
                            ' report's tables above.
                            For Each RptTable In RptTables
                                '//Get the report connection parameters
                                Table_Report_Connection_Properties = RptTable.ConnectionProperties

                                '//Delete all existing entries in the collection
                                With Table_Report_Connection_Properties
                                    .DeleteAll()

                                    '//Add in new values to ConnectionProperties
                                    .Add("Provider", "SQLOLEDB")
                                    .Add("Data Source", Server)
                                    .Add("Initial Catalog", BBDD)
                                    .Add("User ID", User)
                                    .Add("Password", Password)
                                End With

                                '//Note the following usually is not needed.  Sometimes Crystal adds this into the report when there is more than 
                                '//one table and it happens to be the same database.  This needs to be broken up to apply to the new database
                                If Not RptTable.Location.ToLower.StartsWith("proc") Then
                                    If RptTable.Location.IndexOf(".") > -1 Then
                                        '//Strip off everything before the first period
                                        RptTable.Location = RptTable.Location.Substring(RptTable.Location.IndexOf(".") + 1)
                                    Else
                                        RptTable.Location = RptTable.Location
                                    End If
                                End If
                            Next
                        End If
                    Next
                Next

                ' If the report has no formula of its own, aWhereInforme replaces it, even when
                ' aWhereInforme is blank. If the report has a formula and aWhereInforme is not
                ' blank, the two are ANDed; for example "{F.Id}=5" with "{F.Serie}='A'" gives
                ' "({F.Id}=5) AND ({F.Serie}='A')". A blank aWhereInforme leaves an existing
                ' formula untouched.
                If rOpenReport.RecordSelectionFormula Is Nothing OrElse rOpenReport.RecordSelectionFormula.Trim.Length = 0 Then
                    rOpenReport.RecordSelectionFormula = aWhereInforme
                ElseIf Len(Trim(aWhereInforme)) > 0 Then
                    ' The existing formula is passed through QuitarComentarios with the "//"
                    ' marker before it is wrapped in parentheses.
                    rOpenReport.RecordSelectionFormula = "(" & aWhereInforme & ") AND (" & QuitarComentarios(rOpenReport.RecordSelectionFormula, "//") & ")"
                End If

                With rOpenReport.ExportOptions
                    .FormatType = CRAXDDRT.CRExportFormatType.crEFTPortableDocFormat
                    .DestinationType = CRAXDDRT.CRExportDestinationType.crEDTDiskFile
                    ' The target folders are created before the file name is assigned, so the
                    ' export has somewhere to write.
                    CrearDirectoriosFichero(aFichero)
                    .DiskFileName = aFichero
                    .PDFExportAllPages = True
                End With

                ' Runs the export with the options set above, without prompting the user.
                rOpenReport.Export(False)

            Else
                Dim rpt As DevExpress.XtraReports.UI.XtraReport = DevExpress.XtraReports.UI.XtraReport.FromFile(aInforme, True)

                'Establecemos metodo para cargar datos
                AddHandler rpt.DataSourceDemanded, AddressOf Report_DataSourceDemanded
                ' pWhereInforme is shared state read by Report_DataSourceDemanded. It must be set
                ' before CreateDocument, which is what raises that event.
                pWhereInforme = aWhereInforme
                Dim oDxAux As New DevExpressAux With {
                    .ConexionCn = pCn}

                ' Subreport paths are rewritten and FlexybilizaReportCompleto is applied only when
                ' the report has no data source or its SqlDataSource uses the connection named by
                ' NombreConexionFX.
                If rpt.DataSource Is Nothing OrElse TryCast(rpt.DataSource, SqlDataSource).ConnectionName = oDxAux.NombreConexionFX Then           'Lo lógico es que el subinforme comparta conexión con el principal
                    For Each ctrl As DevExpress.XtraReports.UI.XRControl In rpt.AllControls(Of DevExpress.XtraReports.UI.XRControl)()
                        If TypeOf ctrl Is DevExpress.XtraReports.UI.XRSubreport Then
                            Dim xrSubreport As DevExpress.XtraReports.UI.XRSubreport = TryCast(ctrl, DevExpress.XtraReports.UI.XRSubreport)
                            ' "~" in a subreport URL is replaced by PathListados with any trailing
                            ' backslash removed. With PathListados "C:\Listados\", the URL
                            ' "~\Sub\Lineas.repx" becomes "C:\Listados\Sub\Lineas.repx".
                            Dim path As String = If(PathListados.EndsWith("\"), PathListados.TrimEnd("\"c), PathListados)
                            xrSubreport.ReportSourceUrl = xrSubreport.ReportSourceUrl.Replace("~", path)
                        End If
                    Next
                    oDxAux.FlexybilizaReportCompleto(rpt, PathListados, True)

                End If

                rpt.RequestParameters = True
                rpt.Margins = New System.Drawing.Printing.Margins(17, 19, 18, 20)
                ' Clearing pReportSql makes the first DataSourceDemanded in this run build its SQL
                ' from the main report's query plus the filter. Later calls, such as those for
                ' subreports, see it set and take the other branch.
                pReportSql = Nothing
                ' Building the document raises DataSourceDemanded, first for the main report and
                ' then for any subreport the handler has been attached to.
                rpt.CreateDocument()
                ' A document with no pages is treated as a failure, and no PDF is written.
                If rpt.Pages.Count = 0 Then
                    Throw New Exception("Documento no generado.")
                End If
                CrearDirectoriosFichero(aFichero)

                rpt.ExportToPdf(aFichero, Nothing)
            End If
            Return True
        Catch ex As Exception
            ' The error is logged before aError is set, and False is returned to the caller.
            Gestiona_Error("Impresion_Ahora.ImprimirGenerarPDF", ex, True, True, False)
            aError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Points a DevExpress report's SqlDataSource at pCn's connection string and rewrites its
    ''' queries as CustomSqlQuery objects, adding pWhereInforme on the first call of a run. It then
    ''' hooks itself onto any subreports. pReportsAsignadosDataSource holds the reports already
    ''' handled, so repeated events for the same report do nothing.
    ''' </summary>
    Private Sub Report_DataSourceDemanded(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim report As DevExpress.XtraReports.UI.XtraReport = TryCast(sender, DevExpress.XtraReports.UI.XtraReport)

        If pReportsAsignadosDataSource.Contains(report) Then Exit Sub

        If report.DataSource Is Nothing Then
            ' A report with no DataSource stops document generation with this exception.
            Throw New Exception("El informe DevExpress no tiene establecido el origen de datos (DataSource). Revise el informe.")
        End If


        Dim oDxAux As New DevExpressAux With {.ConexionCn = pCn}

        Dim rds As DevExpress.DataAccess.Sql.SqlDataSource = TryCast(report.DataSource, DevExpress.DataAccess.Sql.SqlDataSource)

        If report.DataSource Is Nothing Then
            Dim ds = oDxAux.DameSqlDataSource(Nothing)
            report.DataSource = ds
        Else
            ' The connection string is replaced only when it differs from pCn's, so every report
            ' and subreport queries the same database.
            If rds.Connection.ConnectionString <> pCn.ConnectionString Then
                rds.Connection.ConnectionString = pCn.ConnectionString
            End If

        End If
        ' A null pReportSql means this is the first report handled since ImprimirGenerarPDF
        ' cleared it, which is the main report.
        If pReportSql Is Nothing Then
            Dim qry As DevExpress.DataAccess.Sql.SqlQuery

            ' Only the first query is rewritten. It must be a SelectQuery, because CType throws
            ' for any other query type.
            qry = rds.Queries.First()
            Dim qrySelect As DevExpress.DataAccess.Sql.SelectQuery = CType(qry, DevExpress.DataAccess.Sql.SelectQuery)
            rds.Connection.Open()

            ' The database schema is fetched once, with a 500-second command timeout, and cached
            ' in DBSchemaCacheado. Every later call reuses that cached schema.
            If DBSchemaCacheado Is Nothing Then
                rds.ConnectionOptions.DbCommandTimeout = 500
                rds.RebuildResultSchema()

                DBSchemaCacheado = rds.Connection.GetDBSchema()
            End If

            ' GetSql turns the query-builder definition into SELECT text, using the cached schema.
            Dim sql As String = qrySelect.GetSql(DBSchemaCacheado)

            Dim whereTraducido As String = pWhereInforme
            ' Crystal-style references in braces are turned into bracketed SQL names. For example,
            ' "{Facturas.Id} = 5" becomes "[Facturas].[Id] = 5". Each "{" needs a matching "}"
            ' after it, or Substring throws. Each pass replaces every copy of one token, and the
            ' loop ends when no "{" remains.
            Do While whereTraducido.IndexOf("{") > -1
                Dim aTraducir As String = whereTraducido.Substring(whereTraducido.IndexOf("{"), whereTraducido.IndexOf("}") - whereTraducido.IndexOf("{") + 1)
                ' Collapsing "[[" and "]]" keeps names that were already bracketed inside the
                ' braces from being bracketed twice.
                Dim traducido As String = aTraducir.Replace(".", "].[").Replace("{", "[").Replace("}", "]").Replace("[[", "[").Replace("]]", "]")
                whereTraducido = whereTraducido.Replace(aTraducir, traducido)
            Loop
            If String.IsNullOrEmpty(whereTraducido) Then
                pReportSql = sql
            Else
                ' When the query already has a FilterString, the filter is appended with AND.
                ' Otherwise it starts a new WHERE clause. For example, "...WHERE F.Serie='A'"
                ' becomes "...WHERE F.Serie='A' AND ([F].[Id]=5)".
                If String.IsNullOrEmpty(qrySelect.FilterString) Then
                    pReportSql = sql & " WHERE " & whereTraducido
                Else
                    pReportSql = sql & " AND (" & whereTraducido & ")"
                End If
            End If

            Dim custQry As DevExpress.DataAccess.Sql.CustomSqlQuery = New DevExpress.DataAccess.Sql.CustomSqlQuery()
            ' The custom query keeps the original name, so data members that refer to the query by
            ' name still resolve.
            custQry.Name = qry.Name
            custQry.Sql = pReportSql

            rds.Queries.RemoveAt(0)
            ' Add appends the new query, so with several queries the rewritten one moves to the
            ' end of the list.
            rds.Queries.Add(custQry)
        Else
            ' On later calls, each SelectQuery whose SQL has no "@" is swapped in place for a
            ' CustomSqlQuery. pWhereInforme is not applied to these queries.
            Dim totalQueries As Integer = rds.Queries.Count - 1

            For index As Integer = 0 To totalQueries
                Dim qry As DevExpress.DataAccess.Sql.SqlQuery

                qry = rds.Queries.Item(index)
                'Si es de datos libres: recuperamos el sql y lo guardamos
                If TypeOf qry Is DevExpress.DataAccess.Sql.SelectQuery Then
                    Dim qrySelect As DevExpress.DataAccess.Sql.SelectQuery = CType(qry, DevExpress.DataAccess.Sql.SelectQuery)
                    rds.Connection.Open()
                    If DBSchemaCacheado Is Nothing Then
                        rds.ConnectionOptions.DbCommandTimeout = 500
                        rds.RebuildResultSchema()

                        DBSchemaCacheado = rds.Connection.GetDBSchema()
                    End If

                    Dim sql As String = qrySelect.GetSql(DBSchemaCacheado)

                    'Si no tienen parámetros incrustados, sacamos el sql y la custom query
                    If Not sql.Contains("@") Then

                        pReportSql = sql


                        Dim custQry As DevExpress.DataAccess.Sql.CustomSqlQuery = New DevExpress.DataAccess.Sql.CustomSqlQuery()
                        custQry.Name = qry.Name
                        custQry.Sql = pReportSql

                        ' RemoveAt followed by Insert at the same index keeps both the order and
                        ' the count, so the loop bounds stay valid.
                        rds.Queries.RemoveAt(index)
                        rds.Queries.Insert(index, custQry)

                    End If
                End If

            Next
        End If

        'Buscamos los subinformes
        Dim xrSubreports As List(Of DevExpress.XtraReports.UI.XRSubreport) = report.AllControls(Of DevExpress.XtraReports.UI.XRSubreport).ToList()

        ' Attaching the handler to each subreport's ReportSource makes their data sources go
        ' through this same rewrite when they demand data. Subreports with no ReportSource are
        ' skipped.
        For Each xrSubreport As DevExpress.XtraReports.UI.XRSubreport In xrSubreports
            ' Se produce el evento DataSourceDemanded para el informe incrustado.
            If xrSubreport.ReportSource IsNot Nothing Then
                AddHandler xrSubreport.ReportSource.DataSourceDemanded, AddressOf Report_DataSourceDemanded
            End If
        Next
        ' The report is recorded only after all steps succeed, so if an exception occurs earlier,
        ' the next event for it runs the rewrite again.
        pReportsAsignadosDataSource.Add(report)
    End Sub
    ''' <summary>
    ''' Prepares the SecureBlackbox objects used for PDF signing. It sets the license key,
    ''' initializes the PDF and PDF-security modules, and creates the document, public-key handler,
    ''' certificate stores, certificate, HTTPS client and TSP client in shared fields. Any error is
    ''' logged with the text "Error inicializando firma electronica".
    ''' </summary>
    Sub Inicializar_Firma()
        Try
            SBUtils.__Global.SetLicenseKey("YOUR_SECUREBLACKBOX_LICENSE_KEY")

            ' The PDF modules are initialized before any PDF document or security handler is
            ' created.
            SBPDF.__Global.Initialize()
            SBPDFSecurity.__Global.Initialize()
            ''this sample does not handle undecryptable document request.
            ''this sample does not handle password prompt request.
            Document = New SBPDF.TElPDFDocument()
            Document.OwnActivatedSecurityHandlers = True

            ''creating a PDF public key security handler instance.
            PublicKeyHandler = New SBPDFSecurity.TElPDFPublicKeySecurityHandler()

            ''creating a memory certificate storage.
            CertStorage = New SBCustomCertStorage.TElMemoryCertStorage()
            ''creating a system certificate store
            SystemStore = New SBWinCertStorage.TElWinCertStorage()

            ''creating a certificate object.
            Cert = New SBX509.TElX509Certificate()
            ''creating a HTTP client object
            HTTPClient = New SBHTTPSClient.TElHTTPSClient()

            ''creating a TSP (timestamping protocol) client object
            TSPClient = New SBTSPClient.TElFileTSPClient()
            ''end initialization

        Catch ex As Exception
            Gestiona_Error("Impresion_Ahora.Inicializar_Firma", ex.Message, True, True, False, Nothing, "Error inicializando firma electronica", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Keeps one counter row per distinct error. When aRow is given, the key is Objeto,
    ''' IdDocObjeto, IdEmpresa, IdDelegacion, Tipo_Factura (stored as TipoDocumento), Tipo_Envio
    ''' (stored as TipoEnvio) and IdError. When aRow is Nothing, the key is the 'Configuración'
    ''' object for the IdEmpresa and IdDelegacion in My.Settings, plus IdError.
    ''' </summary>
    Private Sub GuardaError(ByVal aRow As DataRow, aIdError As String, ByVal aDescripError As String)
        Try
            Dim sql As String = ""
            If aRow IsNot Nothing Then

                sql = "SELECT ISNULL(Count(1),0) FROM Envios_Mail_Pendientes_Errores WHERE Objeto = " & SharedUtils.SQLString(aRow("Objeto")) & " AND IdDocObjeto = " & CStr(aRow("IdDocObjeto")) & " AND IdEmpresa = " & CStr(aRow("IdEmpresa")) &
                " AND IdDelegacion = " & CStr(aRow("IdDelegacion")) & " AND TipoDocumento = " & CStr(aRow("Tipo_Factura")) & " AND TipoEnvio = " & CStr(aRow("Tipo_Envio")) & " AND IdError = " & SQLString(aIdError)
                ' A first occurrence inserts a row with Numero 1. Each repeat adds 1 to Numero and
                ' refreshes Fecha_Hora and Descrip, so the third identical failure leaves Numero
                ' at 3.
                If CInt(pCn.DameValorCampo(sql, "")) = 0 Then
                    sql = "INSERT INTO Envios_Mail_Pendientes_Errores(Objeto, IdDocObjeto, IdEmpresa,IdDelegacion,TipoDocumento,TipoEnvio, IdError, Descrip, Numero, Fecha_Hora) "
                    sql = sql & "SELECT " & SharedUtils.SQLString(aRow("Objeto")) & ", " & CStr(aRow("IdDocObjeto")) & ", " & CStr(aRow("IdEmpresa")) & "," & CStr(aRow("IdDelegacion")) & "," & CStr(aRow("Tipo_Factura")) & "," & CStr(aRow("Tipo_Envio")) & "," & SQLString(aIdError) & "," & SQLString(aDescripError) & ", 1, GETDATE()"

                    pCn.ExecuteSql(sql)
                Else
                    sql = "UPDATE Envios_Mail_Pendientes_Errores SET Numero = Numero + 1, Fecha_Hora=GETDATE(), Descrip = " & SQLString(aDescripError) & " WHERE Objeto =" & SharedUtils.SQLString(aRow("Objeto")) & " AND IdDocObjeto = " & CStr(aRow("IdDocObjeto")) & " AND IdEmpresa = " & CStr(aRow("IdEmpresa")) &
                " AND IdDelegacion = " & CStr(aRow("IdDelegacion")) & " AND TipoDocumento = " & CStr(aRow("Tipo_Factura")) & " AND TipoEnvio = " & CStr(aRow("Tipo_Envio")) & " AND IdError = " & SQLString(aIdError)
                    pCn.ExecuteSql(sql)
                End If
            Else
                sql = "SELECT ISNULL(Count(1),0) FROM Envios_Mail_Errores_Configuracion WHERE Objeto ='Configuración' AND IdEmpresa = " & My.Settings.IdEmpresa & " AND IdDelegacion = " & My.Settings.IdDelegacion &
                 "  AND IdError = " & SQLString(aIdError)
                If CInt(pCn.DameValorCampo(sql, "")) = 0 Then

                    sql = "INSERT INTO Envios_Mail_Errores_Configuracion(Objeto, IdEmpresa,IdDelegacion,IdError, Descrip, Numero, Fecha_Hora) "
                    sql = sql & "SELECT 'Configuración'," & My.Settings.IdEmpresa & "," & My.Settings.IdDelegacion & "," & SQLString(aIdError) & "," & SQLString(aDescripError) & ", 1, GETDATE()"

                    pCn.ExecuteSql(sql)
                Else
                    sql = "UPDATE Envios_Mail_Errores_Configuracion SET Numero = Numero + 1, Fecha_Hora=GETDATE(), Descrip = " & SQLString(aDescripError) & " WHERE Objeto ='Configuración' AND IdEmpresa = " & My.Settings.IdEmpresa & " AND IdDelegacion = " & My.Settings.IdDelegacion &
                     "  AND IdError = " & SQLString(aIdError)
                    pCn.ExecuteSql(sql)
                End If
            End If

        Catch ex As Exception
            ' Failures while saving the counter are only logged and are not passed back to the
            ' caller.
            Gestiona_Error("Impresion_Ahora.GuardaError", ex, True, False, False)
        End Try
    End Sub
    ''' <summary>
    ''' Saves the error counter, logs through the five-argument overload, and may mail
    ''' Mail_Incidencias. A mail is considered only when aAviso_Empleado is set, EsServicio is true
    ''' and a mail address is configured. Any exception in this method is swallowed.
    ''' </summary>
    Public Sub Gestiona_Error(ByVal aProceso As String, ByVal err As Exception, ByVal aCritico As Boolean, ByVal aAviso_Empleado As Boolean, ByVal aSoloPantalla As Boolean, ByVal aRow As DataRow, ByVal aIdError As String, aDescripError As String)
        Try
            ' The counter is saved before the count is read below, so the count includes the
            ' current occurrence.
            GuardaError(aRow, aIdError, aDescripError)
            Gestiona_Error(aProceso, err, aCritico, aAviso_Empleado, aSoloPantalla)
            If aAviso_Empleado And EsServicio And Not General.IsBlank(Mail_Incidencias) Then
                Dim texto As String
                ' This lookup reads aRow's fields. With aRow Nothing it throws, and the empty
                ' Catch ends the method without sending a mail.
                Dim strSQLVeces As String = "SELECT ISNULL(MAX(Numero),0) FROM Envios_Mail_Pendientes_Errores WHERE Objeto=" & SharedUtils.SQLString(aRow("Objeto")) & " AND IdDocObjeto = " & aRow("IdDocObjeto").ToString() &
                    " AND IdEmpresa = " & aRow("IdEmpresa").ToString() & " AND IdDelegacion = " & aRow("IdDelegacion").ToString() & " AND TipoDocumento =" & aRow("Tipo_Factura").ToString() & " AND TipoEnvio = " & aRow("Tipo_Envio").ToString() & " AND IdError =" & SQLString(aIdError)

                Dim vecesOcurrido As Integer = pCn.DameValorCampo(strSQLVeces, "")

                Dim maxVecesOcurrido As Integer = pCn.DameValorParametro("ENVIO_CORREO_AUTOMATIVO_MAXERROR_AVISO")

                ' A limit of 0 means there is no limit. With a limit of 3, mails go out when the
                ' count is 1 or 2, and none are sent from the third occurrence on.
                If maxVecesOcurrido = 0 OrElse vecesOcurrido < maxVecesOcurrido Then
                    texto = "Error gestionando factura electrónica, por favor revise el sistema: " & vbCrLf & err.Message
                    ' Line breaks in the message are turned into <BR> tags before the text is
                    ' sent.
                    texto = texto.Replace(vbCrLf, "<BR>")

                    SendMail(Mail_Incidencias, "", "", "Error factura electrónica", texto, Servidor_Correo, Cuenta_Correo, Usuario_Correo, Contraseña_Correo, TipoSMTP, Nothing, aDescripError, Nothing, False)
                End If
            End If
        Catch ex As Exception

        End Try


    End Sub

End Class
