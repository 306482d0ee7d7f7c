' Builds one SqlDataSource from the connection string of ConexionCn, caches it, and attaches it to
' a report and to each of its subreports. A report with no data source simply gets the shared one.
' A report whose SqlDataSource has the fixed connection name has that source swapped for the
' shared one and its queries copied over; when not printing, the shared source is filled.
' ConexionCn must be set before the first build, or Nothing is returned until a source is passed
' in.
Imports DevExpress.DataAccess.ConnectionParameters
Imports DevExpress.DataAccess.Sql
Imports DevExpress.XtraReports.UI

Friend Class DevExpressAux

    ''' <summary>
    ''' Once set, every later DameSqlDataSource call returns this same instance, so the connection
    ''' string is read only when it is first built.
    ''' </summary>
    Private pSqlDataSource As SqlDataSource = Nothing
    Private pCn As AhoraConexion


    Friend ReadOnly Property NombreConexionFX As String
        Get
            Return "DataConnectionString"
        End Get
    End Property

    Public Property ConexionCn As AhoraConexion
        Get
            Return pCn
        End Get
        Set(value As AhoraConexion)
            pCn = value
        End Set
    End Property

    ''' <summary>
    ''' A non-Nothing argument replaces the cache. With ConexionCn set and an empty cache, a new
    ''' source is built; a second call returns that same instance. With ConexionCn Nothing and an
    ''' empty cache, it returns Nothing.
    ''' </summary>
    Friend Function DameSqlDataSource(Optional ByVal sqlDataSourceOrigen As SqlDataSource = Nothing) As SqlDataSource
        If Not sqlDataSourceOrigen Is Nothing Then
            Me.pSqlDataSource = sqlDataSourceOrigen
        End If
        If (ConexionCn Is Nothing) OrElse (Not pSqlDataSource Is Nothing) Then
            Return pSqlDataSource
        End If

        Dim dataConnectionParameters As DataConnectionParametersBase = New CustomStringConnectionParameters(ConexionCn.ConnectionString)

        pSqlDataSource = New SqlDataSource(dataConnectionParameters)
        pSqlDataSource.Name = NombreConexionFX
        pSqlDataSource.ConnectionName = NombreConexionFX

        Return pSqlDataSource
    End Function


    ''' <summary>
    ''' pathListados is not read here, and the error text returned for the main report and for each
    ''' subreport is discarded.
    ''' </summary>
    Friend Sub FlexybilizaReportCompleto(ByVal report As XtraReport, ByVal pathListados As String, Optional ByVal imprimimos As Boolean = False)

        AsignaDataSourceFlexyFriendly(report, imprimimos, Nothing)

        For Each xrc In report.AllControls(Of DevExpress.XtraReports.UI.XRControl)

            If TypeOf xrc Is DevExpress.XtraReports.UI.XRSubreport Then
                Dim subreport As DevExpress.XtraReports.UI.XRSubreport = TryCast(xrc, DevExpress.XtraReports.UI.XRSubreport)
                Me.AsignaDataSourceFlexyFriendly(subreport.ReportSource, imprimimos, Nothing)
            End If
        Next


    End Sub
    ''' <summary>
    ''' Returns "" or the Fill error message. A report bound to any other kind of data source, or to
    ''' another connection name, is left untouched.
    ''' </summary>
    Friend Function AsignaDataSourceFlexyFriendly(ByVal report As XtraReport, Optional ByVal imprimimos As Boolean = False, Optional ByVal sqlDataSourceExistente As SqlDataSource = Nothing) As String

        Dim mensajeError As String = ""
        Dim encontrada As Boolean = False
        If report.DataSource Is Nothing Then
            encontrada = True
            If Not imprimimos Then
                report.DataSource = DameSqlDataSource(sqlDataSourceExistente)
            Else
                report.DataSource = DameSqlDataSource(Nothing)
            End If
        Else
            If TypeOf report.DataSource Is SqlDataSource AndAlso (TryCast(report.DataSource, SqlDataSource)).ConnectionName = NombreConexionFX Then
                encontrada = True
                Dim SqlDataSourceXR As SqlDataSource = TryCast(report.DataSource, SqlDataSource)
                Dim tabla As String = report.DataMember

                Dim queries As SqlQueryCollection = SqlDataSourceXR.Queries


                ' The queries were captured before this swap, which replaces the report's source
                ' with the shared one. A query whose name already exists there is renamed, and the
                ' report's DataMember follows it, so the report keeps its own SQL.
                DevExpress.XtraReports.DataSourceManager.ReplaceDataSource(report, report.DataSource, DameSqlDataSource(sqlDataSourceExistente), True)
                For Each q In queries
                    If (TryCast(report.DataSource, SqlDataSource)).Queries.ContainsName(q.Name) Then
                        ' If the shared source holds 3 queries and one is already named
                        ' "Clientes", the copy becomes "Clientes_3". A DataMember of "clientes"
                        ' also becomes "Clientes_3", because that comparison ignores case.
                        Dim nombre As String = q.Name & "_" & (TryCast(report.DataSource, SqlDataSource)).Queries.Count
                        If String.Equals(tabla, q.Name, StringComparison.OrdinalIgnoreCase) Then tabla = nombre
                        q.Name = nombre
                    End If
                    TryCast(report.DataSource, SqlDataSource).Queries.Add(q)
                Next

                If Not imprimimos Then
                    ' Fill errors are caught and their message is kept for the caller.
                    Try
                        TryCast(report.DataSource, SqlDataSource).Fill()
                    Catch ex As Exception
                        If Not mensajeError.Contains(ex.Message) Then
                            If mensajeError.Length > 0 Then
                                mensajeError = mensajeError & Environment.NewLine.ToString & ex.Message
                            Else
                                mensajeError = ex.Message
                            End If
                        End If
                    End Try
                End If


                ' This is set last so the report points at the renamed query when a rename
                ' happened.
                report.DataMember = tabla
            End If
        End If


        Return mensajeError
    End Function

End Class
