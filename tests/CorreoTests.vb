Imports System.Diagnostics
Imports MimeKit

''' <summary>
''' Servidor SMTP de las pruebas del ciclo de correo: aiosmtpd de Debian en un puerto libre, con
''' buzón Maildir.
''' </summary>
Public Class ServidorSmtp
    Implements IDisposable

    ''' <summary>
    ''' This field initializer runs before the constructor, so the port is already chosen when
    ''' aiosmtpd is started on it.
    ''' </summary>
    Public ReadOnly Puerto As Integer = Entorno.PuertoLibre()
    ''' <summary>
    ''' Each fixture gets its own Maildir folder, so leftover mail from another run cannot be read.
    ''' </summary>
    Private ReadOnly pBuzon As String = Path.Combine(Path.GetTempPath(), "buzon_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly pProceso As Process

    Public Sub New()
        ' Arranca returns only once a TCP connection to the port succeeds, so tests never send
        ' before the server listens.
        pProceso = Entorno.Arranca("/usr/bin/python3", $"-m aiosmtpd -n -l 127.0.0.1:{Puerto} -c aiosmtpd.handlers.Mailbox ""{pBuzon}""", Puerto)
    End Sub

    ''' <summary>Correos recibidos, por orden de llegada.</summary>
    Public Function Recibidos() As List(Of MimeMessage)
        ' Maildir drops delivered messages into "new"; until the first delivery that folder does
        ' not exist, hence the empty list.
        Dim lNuevos As String = Path.Combine(pBuzon, "new")
        If Not Directory.Exists(lNuevos) Then Return New List(Of MimeMessage)
        ' Files are ordered by last write time to reproduce arrival order, and each one is parsed
        ' with MimeKit.
        Return Directory.GetFiles(lNuevos).OrderBy(Function(f) File.GetLastWriteTimeUtc(f)).Select(Function(f) MimeMessage.Load(f)).ToList()
    End Function

    Public Sub Vacia()
        Dim lNuevos As String = Path.Combine(pBuzon, "new")
        ' Only delivered messages are removed; the server keeps running and keeps using the same
        ' folder.
        If Directory.Exists(lNuevos) Then Array.ForEach(Directory.GetFiles(lNuevos), AddressOf File.Delete)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only the process is stopped; the mailbox folder stays on disk.
        pProceso.Kill()
    End Sub

End Class

''' <summary>
''' Datos y ejecución del ciclo de correo (Procesos._MandaEmail como lo lanza el servicio), comunes a
''' CorreoTests y ObjetosTests.
''' </summary>
Friend Module CicloDeCorreo

    ''' <summary>
    ''' Vacía la base de datos y el buzón y deja los parámetros del envío apuntando al servidor SMTP
    ''' (tipo 0 sin usuario), a tests/datos (listado "Factura") y a una carpeta nueva, PATHFICHEROS,
    ''' que devuelve.
    ''' </summary>
    Friend Function Prepara(aSmtp As ServidorSmtp) As String
        ' The parameters below are written after Limpiar, because Limpiar truncates every table
        ' that was empty when the database was prepared.
        Entorno.Limpiar()
        aSmtp.Vacia()
        ' A fresh folder per call keeps generated PDFs and .eml files from earlier tests out of
        ' this test's paths.
        Dim lCarpeta As String = Path.Combine(Path.GetTempPath(), "ficheros_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(lCarpeta)
        ' SERVIDOR_CORREO takes "host:port". DIRECTORIO_EFACTURA and PATHFICHEROS share the new
        ' folder, and PATHLISTADOS points at tests/datos, where Factura.rpt is looked up.
        For Each lParametro In {("ENVIO_CORREO_AUTOMATICO", "ON"), ("SERVIDOR_CORREO", "127.0.0.1:" & aSmtp.Puerto), ("SMTP_TIPO_CORREO", "0"),
                                ("CUENTA_CORREO", "empresa@ejemplo.es"), ("NUM_FAC_ENVIO", "0"), ("ENVIO_CORREO_AUTOMATIVO_MAXERROR_AVISO", "0"),
                                ("DIRECTORIO_EFACTURA", lCarpeta), ("PATHFICHEROS", lCarpeta), ("PATHLISTADOS", Path.Combine(Entorno.Raiz, "tests", "datos"))}
            Entorno.Parametro(lParametro.Item1, lParametro.Item2)
        Next
        Entorno.Ejecutar("INSERT INTO Delegaciones (IdDelegacion, IdEmpresa) VALUES (1, 1)")
        ' This maps the listado name "Factura", used by every Pendiente row, to its report file.
        Entorno.Ejecutar("INSERT INTO CEESI_Listados (Listado, Fichero) VALUES ('Factura', 'Factura.rpt')")
        Return lCarpeta
    End Function

    ''' <summary>
    ''' Envío pendiente en PDF del listado "Factura" ("Documento N", textos detallados marcados y
    ''' escritos); devuelve su IdDoc.
    ''' </summary>
    Friend Function Pendiente(aObjeto As String, aIdDocObjeto As Integer, aEmail As String, Optional aIdEmpleado As Integer = 0) As Integer
        ' RETURNING gives the new IdDoc. For example, ("Albaranes", 2, …) stores Descrip
        ' "Documento 2" and WHEREList "{Albaranes.IdDoc} = 2", and the tests expect the attachment
        ' to be named "Documento 2.pdf".
        Return CInt(Entorno.Valor("INSERT INTO Envios_Mail_Pendientes (IdEmpresa, IdDelegacion, Objeto, IdDocObjeto, Tipo_Factura, Tipo_Envio, IdClasificacion, Descrip, IdEmpleado, EMAIL, " &
                                  "TextoCab, TextoPie, Listado, WHEREList, IncorporarTextosDetallados) VALUES (1, 1, @p0, @p1, 1, 0, 1, @p2, @p3, @p4, 'Su documento', 'Le adjuntamos el documento.', 'Factura', @p5, 1) RETURNING IdDoc",
                                  aObjeto, aIdDocObjeto, "Documento " & aIdDocObjeto, aIdEmpleado, aEmail, "{" & aObjeto & ".IdDoc} = " & aIdDocObjeto))
    End Function

    Friend Sub Cambia(aIdDoc As Integer, aColumna As String, aValor As Object)
        ' The column name is spliced into the SQL text while the value travels as @p1; the
        ' ParamArray order makes @p0 the IdDoc.
        Entorno.Ejecutar("UPDATE Envios_Mail_Pendientes SET " & aColumna & " = @p1 WHERE IdDoc = @p0", aIdDoc, aValor)
    End Sub

    Friend Function Enviado(aIdDoc As Integer) As Integer
        Return CInt(Entorno.Valor("SELECT Enviado FROM Envios_Mail_Pendientes WHERE IdDoc = @p0", aIdDoc))
    End Function

    ''' <summary>Errores registrados del documento: "IdError: Descrip (Numero)", separados por " | ".</summary>
    Friend Function ErroresDe(aIdDocObjeto As Integer) As String
        ' Rows are joined in Id order, for example "Listado no informado: No se ha asignado un
        ' listado al objeto a enviar (1)", where the number in parentheses is Numero.
        Return String.Join(" | ", Entorno.Consulta("SELECT IdError || ': ' || Descrip || ' (' || Numero || ')' FROM Envios_Mail_Pendientes_Errores WHERE IdDocObjeto = @p0 ORDER BY Id", aIdDocObjeto).
                                  AsEnumerable().Select(Function(f) f(0).ToString()))
    End Function

    ''' <summary>Un ciclo de correo como el del servicio.</summary>
    Friend Function MandaEmail() As Boolean
        Dim lAjustes = Global.My.MySettings.Default
        ' The credentials are the ones Entorno.Preparar wrote into My.Settings, and EsServicio =
        ' True runs _MandaEmail as the service would.
        Dim lProcesos As New Procesos With {.EsServicio = True, .Server = lAjustes.Server, .BBDD = lAjustes.BBDD, .User = lAjustes.User, .Password = lAjustes.Password}
        Return lProcesos._MandaEmail()
    End Function

    Friend Function TextoAdjunto(aAdjunto As MimePart) As String
        Dim lPdf As String = Path.GetTempFileName()
        Using lFlujo As FileStream = File.Create(lPdf)
            ' The attachment is decoded from its transfer encoding into a temporary file, because
            ' TextoDePdf reads from a path.
            aAdjunto.Content.DecodeTo(lFlujo)
        End Using
        Return TextoDePdf(lPdf)
    End Function

End Module

''' <summary>
''' Ciclo de correo del PDF por listado: _MandaEmail, GeneraDocumento, ImprimirGenerarPDF (Crystal),
''' anexos, enviarYaEmail y SendMail contra el servidor SMTP de la prueba.
''' </summary>
Public Class CorreoTests
    Implements IClassFixture(Of ServidorSmtp)

    Private ReadOnly pSmtp As ServidorSmtp
    Private ReadOnly pFicheros As String

    ''' <summary>
    ''' ServidorSmtp is shared by the whole class, but this constructor runs per test, so Prepara
    ''' resets the database, the mailbox and the files folder before every test.
    ''' </summary>
    Public Sub New(aSmtp As ServidorSmtp)
        pSmtp = aSmtp
        pFicheros = Prepara(aSmtp)
    End Sub

    <Fact>
    Public Sub Ciclo_MandaElPdfDelListadoGuardaElEmlYMarcaEnviado()
        Entorno.Ejecutar("INSERT INTO Facturas_Cli_Cab (IdFactura, IdEmpresa) VALUES (7, 1)")
        Dim lId As Integer = Pendiente("Facturas", 1, "cliente@ejemplo.es")

        Assert.True(MandaEmail())

        Dim lCorreo As MimeMessage = Assert.Single(pSmtp.Recibidos())
        Assert.Equal("empresa@ejemplo.es", lCorreo.From.Mailboxes.Single().Address)
        Assert.Equal("cliente@ejemplo.es", lCorreo.To.Mailboxes.Single().Address)
        Assert.Equal("Su documento", lCorreo.Subject)
        Dim lPdf As MimePart = Assert.Single(lCorreo.Attachments.OfType(Of MimePart))
        Assert.Equal("Documento 1.pdf", lPdf.FileName)
        ' The rendered report is expected to show the stored WHEREList in parentheses, combined
        ' with a condition on the company.
        Assert.Contains("({Facturas.IdDoc} = 1) AND ({Facturas.IdEmpresa} = 1 OR {Facturas.Pago})", TextoAdjunto(lPdf))
        ' La copia .eml, junto al documento que registró pGenerar_Documento_Mail
        Assert.Equal("Documento 1.pdf", MimeMessage.Load(Path.Combine(pFicheros, "00", "00", "00", "00", "1_Documento 1.eml")).Attachments.Single().ContentDisposition.FileName)
        Assert.Equal(1, Enviado(lId))
    End Sub

    <Fact>
    Public Sub Agrupacion_UnCorreoPorGrupoConLosDocumentosDelGrupo()
        ' Grouping by EMAIL turns three pending rows into two messages: IdDoc 1 and 2 go to a@,
        ' and IdDoc 3 goes to b@.
        Entorno.Parametro("ENVIO_CORREO_AUTOMATICO_AGRUPACION_CAMPOS", "EMAIL")
        Dim lIds As Integer() = {Pendiente("Albaranes", 1, "a@ejemplo.es"), Pendiente("Albaranes", 2, "a@ejemplo.es"), Pendiente("Albaranes", 3, "b@ejemplo.es")}

        Assert.True(MandaEmail())

        Dim lCorreos As List(Of MimeMessage) = pSmtp.Recibidos()
        Assert.Equal(2, lCorreos.Count)
        ' ToDictionary throws on a repeated key, so this line also proves there is one message per
        ' address.
        Dim lAdjuntos = lCorreos.ToDictionary(Function(c) c.To.Mailboxes.Single().Address, Function(c) String.Join(",", c.Attachments.Select(Function(a) a.ContentDisposition.FileName)))
        ' The grouped message carries its documents in IdDoc order.
        Assert.Equal("Documento 1.pdf,Documento 2.pdf", lAdjuntos("a@ejemplo.es"))
        Assert.Equal("Documento 3.pdf", lAdjuntos("b@ejemplo.es"))
        Assert.All(lIds, Sub(i) Assert.Equal(1, Enviado(i)))
    End Sub

    <Fact>
    Public Sub SinAgrupar_CadaCorreoLlevaSoloElPieDeSuDocumento()
        Pendiente("Albaranes", 1, "a@ejemplo.es")
        ' Only the second row gets its own footer, so each body can be checked for the other row's
        ' footer.
        Cambia(Pendiente("Albaranes", 2, "b@ejemplo.es"), "TextoPie", "Segundo pie.")

        Assert.True(MandaEmail())

        Dim lCuerpos = pSmtp.Recibidos().ToDictionary(Function(c) c.To.Mailboxes.Single().Address, Function(c) c.HtmlBody)
        Assert.Equal(2, lCuerpos.Count)
        Assert.DoesNotContain("Segundo pie.", lCuerpos("a@ejemplo.es"))
        Assert.DoesNotContain("Le adjuntamos el documento.", lCuerpos("b@ejemplo.es"))
    End Sub

    <Fact>
    Public Sub SendMail_CopiasSeparadasConEspaciosYAdjuntoSinDescripcionConSuNombre()
        Dim lPdf As String = Path.Combine(pFicheros, "1_Albaran.pdf")
        ' The content is only a PDF header; SendMail attaches the file as it is.
        File.WriteAllText(lPdf, "%PDF-1.4")
        Dim lError As String = ""

        ' The copy and blind-copy lists are separated by ", ", the server is given as "host:port",
        ' and the type is 0. lError is passed as the assertion message, so a failure shows the
        ' SMTP error.
        Assert.True(New Procesos().SendMail("cliente@ejemplo.es", "c1@ejemplo.es, c2@ejemplo.es", "o1@ejemplo.es, o2@ejemplo.es", "Asunto", "Cuerpo", "127.0.0.1:" & pSmtp.Puerto,
                                            "empresa@ejemplo.es", "", "", 0, New List(Of Registro) From {New Registro With {.FicheroDocumento = lPdf}}, lError), lError)

        Dim lCorreo As MimeMessage = Assert.Single(pSmtp.Recibidos())
        ' The space after each comma must be dropped, giving two clean Cc addresses.
        Assert.Equal({"c1@ejemplo.es", "c2@ejemplo.es"}, lCorreo.Cc.Mailboxes.Select(Function(m) m.Address))
        ' A Registro with only FicheroDocumento is attached under that file's own name.
        Assert.Equal("1_Albaran.pdf", lCorreo.Attachments.Single().ContentDisposition.FileName)
    End Sub

    <Fact>
    Public Sub SinListadoSinWhereOSinFichero_SeRegistraYNoSeEnvia()
        ' The three rows get IdDocObjeto 1, 2 and 3, which is how ErroresDe tells their errors
        ' apart.
        Cambia(Pendiente("Albaranes", 1, "cliente@ejemplo.es"), "Listado", "")
        Cambia(Pendiente("Albaranes", 2, "cliente@ejemplo.es"), "WHEREList", "")
        Cambia(Pendiente("Albaranes", 3, "cliente@ejemplo.es"), "Listado", "NoExiste")

        Assert.True(MandaEmail())

        Assert.Empty(pSmtp.Recibidos())
        ' "(1)" is Numero: one occurrence of this error for this document.
        Assert.Equal("Listado no informado: No se ha asignado un listado al objeto a enviar (1)", ErroresDe(1))
        Assert.Equal("Condición listado no informada: No se ha asignado una condición de impresión al listado (1)", ErroresDe(2))
        Assert.Equal("Fichero no informado: No hay un fichero asignado al listado NoExiste (1)", ErroresDe(3))
        ' No row may be marked sent when its PDF could not be produced.
        Assert.Equal(0, CInt(Entorno.Valor("SELECT COUNT(1) FROM Envios_Mail_Pendientes WHERE Enviado <> 0")))
    End Sub

    <Fact>
    Public Sub AgrupadoConAnexoQueFalta_SeRegistraYSeMandanLosPdf()
        Entorno.Parametro("ENVIO_CORREO_AUTOMATICO_AGRUPACION_CAMPOS", "EMAIL")
        Dim lIds As Integer() = {Pendiente("Albaranes", 1, "cliente@ejemplo.es"), Pendiente("Albaranes", 2, "cliente@ejemplo.es")}
        ' The annex is registered but its file is never written to PATHFICHEROS, so it cannot be
        ' found when the mail is built.
        Entorno.Ejecutar("INSERT INTO Documentos_CEESI (Objeto, IdDocObjeto, Nombre, Documento, Anexo) VALUES ('Albaranes', 2, 'Condiciones.pdf', '90_Condiciones.pdf', 1)")

        Assert.True(MandaEmail())

        Dim lCorreo As MimeMessage = Assert.Single(pSmtp.Recibidos())
        ' The missing annex is skipped, and both generated PDFs still go out in one message.
        Assert.Equal("Documento 1.pdf,Documento 2.pdf", String.Join(",", lCorreo.Attachments.Select(Function(a) a.ContentDisposition.FileName)))
        Assert.Contains("90_Condiciones.pdf no existe", ErroresDe(2))
        Assert.All(lIds, Sub(i) Assert.Equal(1, Enviado(i)))
    End Sub

    <Fact>
    Public Sub DireccionVaciaONoValida_SeRegistraYSeAvisaAIncidenciasHastaElLimite()
        Entorno.Parametro("MAIL_INCIDENCIAS", "incidencias@ejemplo.es")
        ' The limit is 2, so warnings go to MAIL_INCIDENCIAS only while the error count is below
        ' it.
        Entorno.Parametro("ENVIO_CORREO_AUTOMATIVO_MAXERROR_AVISO", "2")
        Pendiente("Albaranes", 1, "")
        ' The doubled "@" makes the address malformed rather than empty, and it yields a different
        ' message.
        Dim lId As Integer = Pendiente("Albaranes", 2, "cliente@@ejemplo")

        Assert.True(MandaEmail())
        ' Messages are counted after the first cycle, because the mailbox is not emptied between
        ' the two cycles.
        Dim lAvisos As Integer = pSmtp.Recibidos().Count
        Assert.True(MandaEmail())

        Assert.StartsWith("Error con el email de destino: Se debe añadir un email", ErroresDe(1))
        Assert.Contains("""cliente@@ejemplo"" del destinatario tiene un formato incorrecto", ErroresDe(2))
        ' After two cycles, Numero for the same error has reached 2.
        Assert.EndsWith("(2)", ErroresDe(2))
        Assert.Equal(0, Enviado(lId))
        ' Primer ciclo, bajo el límite de 2: un aviso por el error del envío y otro por el general que
        ' anota Gestiona_Error; el segundo ciclo llega al límite y no avisa
        Assert.Equal(2, lAvisos)
        ' The total is unchanged, so the second cycle added no messages.
        Assert.Equal(lAvisos, pSmtp.Recibidos().Count)
        Assert.All(pSmtp.Recibidos(), Sub(c) Assert.Equal("incidencias@ejemplo.es", c.To.Mailboxes.Single().Address))
    End Sub

End Class
