Imports System.Data.SqlClient

''' <summary>
''' Reglas de AhoraConexion y de los objetos de db/ en que se apoyan los trabajos.
''' </summary>
Public Class BaseDatosTests

    ''' <summary>
    ''' xUnit builds a new instance for every test, so each test starts from tables truncated by
    ''' Entorno.Limpiar, with their identity counters restarted, and then holds only the three rows
    ''' inserted below.
    ''' </summary>
    Public Sub New()
        Entorno.Limpiar()
        ' Identity is restarted, so these rows get IdDoc 1, 2 and 3 in insertion order. Row 1 is
        ' unsent with an address, row 2 is unsent with a NULL EMAIL, and row 3 is already sent
        ' (Enviado = 1).
        Ejecutar("INSERT INTO Envios_Mail_Pendientes (IdEmpresa, IdDelegacion, Objeto, IdDocObjeto, Tipo_Factura, Tipo_Envio, EMAIL, Enviado) VALUES (1, 1, 'Facturas', 1, 2, 1, 'a@b.es', 0), (1, 1, 'Facturas', 1, 2, 1, NULL, 0), (1, 1, 'Facturas', 2, 1, 0, 'c@d.es', 1)")
    End Sub

    <Fact>
    Public Sub DameValorCampo_PrimeraFila_SinConectar_VacioSinFilaONulo()
        Dim lCn As AhoraConexion = Entorno.Conexion()

        ' The count is expected as a Long (2L), because an Integer 2 would not be Equal to it.
        ' Only the two unsent rows are expected in the view.
        Assert.Equal(2L, lCn.DameValorCampo("SELECT COUNT(1) FROM vEnvios_Mail_Automatico", ""))
        ' With several columns, the second argument picks the column by name; ORDER BY makes IdDoc
        ' 1 the first row that is read.
        Assert.Equal("a@b.es", lCn.DameValorCampo("SELECT IdDoc, EMAIL FROM vEnvios_Mail_Automatico ORDER BY IdDoc", "EMAIL"))
        ' IdDoc 2 has a NULL EMAIL, which must come back as an empty string rather than DBNull.
        Assert.Equal("", lCn.DameValorCampo("SELECT EMAIL FROM vEnvios_Mail_Automatico WHERE IdDoc = 2", ""))
        ' IdDoc 3 is sent, so the view yields no row, and that case also returns an empty string.
        Assert.Equal("", lCn.DameValorCampo("SELECT EMAIL FROM vEnvios_Mail_Automatico WHERE IdDoc = 3", ""))
        ' Sin Conectar cada llamada abre y vuelve a cerrar la conexión.
        Assert.Equal(ConnectionState.Closed, lCn.Estado())
    End Sub

    <Fact>
    Public Sub DameValorParametro_ValorOVacio()
        ' Parametro inserts the row or overwrites its Valor if the name already exists.
        Entorno.Parametro("PATHFICHEROS", "/tmp/ficheros")
        Dim lCn As AhoraConexion = Entorno.Conexion()

        Assert.Equal("/tmp/ficheros", lCn.DameValorParametro("PATHFICHEROS"))
        ' The apostrophe in the name checks that a quote in the key neither breaks the lookup nor
        ' matches anything.
        Assert.Equal("", lCn.DameValorParametro("O'NO_EXISTE"))
    End Sub

    <Fact>
    Public Sub Errores_DevuelvenFalsoONothingConMensaje()
        Dim lCn As AhoraConexion = Entorno.Conexion()
        Dim lError As String = ""

        Assert.False(lCn.ExecuteSql("UPDATE NoExiste SET a = 1", lError))
        ' Unquoted identifiers are folded to lower case by the server, so the message names
        ' "noexiste", not "NoExiste".
        Assert.Contains("noexiste", lError)
        ' The message is reset so that the next assertion only sees the error from OpenDataTable.
        lError = ""
        Assert.Null(lCn.OpenDataTable("SELECT * FROM NoExiste", lError))
        Assert.Contains("noexiste", lError)
    End Sub

    <Fact>
    Public Sub EjecutaStoredProcedure_RellenaLasSalidasDelLlamador()
        Dim lCn As AhoraConexion = Entorno.Conexion()
        Dim lError As String = ""
        ' The array has slots 0 to 5; slot 0 stays Nothing and the procedure's arguments go in
        ' slots 1 to 5.
        Dim lParam(5) As SqlParameter
        lParam(1) = New SqlParameter("@Objeto", "Envio_Mail_Pendiente")
        lParam(2) = New SqlParameter("@IdDocObjeto", 1)
        lParam(3) = New SqlParameter("@TipoFactura", 1)
        lParam(4) = New SqlParameter("@TipoEnvio", CObj(0))
        ' Output VarChar of size 1000 that receives the name of the generated .eml file.
        lParam(5) = New SqlParameter("@NombreEML", SqlDbType.VarChar, 1000, ParameterDirection.Output, True, 0, 0, "", DataRowVersion.Current, "")

        ' Sin PATHFICHEROS el procedimiento falla y el mensaje llega al llamador.
        Assert.False(lCn.EjecutaStoredProcedure("pGenera_eml", lParam, lError))
        Assert.Contains("PATHFICHEROS", lError)

        Entorno.Parametro("PATHFICHEROS", "/tmp/ficheros")
        Assert.True(lCn.EjecutaStoredProcedure("pGenera_eml", lParam, lError))
        ' The output value is the PATHFICHEROS folder, four "00" levels and "1_Correo.eml", and
        ' getFicheroEML returns the same registered path.
        Assert.Equal("/tmp/ficheros\00\00\00\00\1_Correo.eml", lParam(5).Value)
        Assert.Equal("/tmp/ficheros\00\00\00\00\1_Correo.eml", lCn.DameValorCampo("SELECT Documento FROM getFicheroEML('Envio_Mail_Pendiente', 1)", ""))
    End Sub

    <Fact>
    Public Sub DamePathFicheros_UsaLaCarpetaDeValidaRutaCompleta()
        Dim lCn As AhoraConexion = Entorno.Conexion()

        ' The expected path joins Dame_Ruta of the numeric prefix of the file name with the file
        ' name itself, so SQL and .NET must agree on the folder.
        Assert.Equal(New Procesos().Dame_Ruta("1234567") & "\1234567_F.pdf", lCn.DameValorCampo("SELECT dbo.DamePathFicheros('1234567_F.pdf')", ""))
    End Sub

End Class
