Imports System.Security.Cryptography
Imports System.Text
Imports MimeKit

''' <summary>
''' Ciclo de correo de los objetos de vEnvios_Mail_Objetos_TipoEnvio: _MandaEmail, ValidarEnvioMail,
''' EnviarMail y SendMail2, desde la cuenta del empleado (EFACTURA_CORREO_USUARIO) o de la empresa.
''' </summary>
Public Class ObjetosTests
    Implements IClassFixture(Of ServidorSmtp)

    ''' <summary>
    ''' Shared SMTP server fixture; xUnit gives the same instance to every test in the class, so
    ''' each test reads only what it received through Recibidos.
    ''' </summary>
    Private ReadOnly pSmtp As ServidorSmtp
    ''' <summary>
    ''' Folder returned by Prepara; stored documents and generated .eml files are looked up under
    ''' its 00/00/00/00 subfolders.
    ''' </summary>
    Private ReadOnly pFicheros As String

    ''' <summary>
    ''' xUnit builds a new instance for each test, so these parameters, the Partes object row and
    ''' the type 3 default port are set again before every test.
    ''' </summary>
    Public Sub New(aSmtp As ServidorSmtp)
        pSmtp = aSmtp
        pFicheros = Prepara(aSmtp)
        Entorno.Parametro("SMTP_TIPO_CORREO", "3")
        Entorno.Parametro("EFACTURA_CORREO_USUARIO", "ON")
        Entorno.Ejecutar("INSERT INTO Envios_Mail_Objetos (Objeto) VALUES ('Partes')")
        ' El servidor del empleado va sin puerto: SendMail2 toma el del tipo 3 en Envios_SMTP_Tipos
        Entorno.Ejecutar("UPDATE Envios_SMTP_Tipos SET PuertoDefecto = @p0 WHERE IdTipo = 3", aSmtp.Puerto)
    End Sub

    ' Empleado 5 con cuenta de correo de tipo 3; su contraseña va cifrada con su clave o con la de otro empleado
    Private Sub Empleado(aServidor As String, aClaveDeOtro As Boolean)
        ' The IdDoc returned by the insert is the number the key is derived from; with
        ' aClaveDeOtro the password is encrypted with IdDoc + 1, so decrypting with this
        ' employee's own key fails.
        Dim lIdDoc As Integer = CInt(Entorno.Valor("INSERT INTO Empleados_Datos (IdEmpleado, Nombre) VALUES (5, 'Comercial') RETURNING IdDoc"))
        Entorno.Ejecutar("INSERT INTO Envios_Mail_Empleados VALUES (5, @p0, 'comercial', @p1, 'comercial@ejemplo.es', 3)", aServidor, Cifra("secreto", lIdDoc + If(aClaveDeOtro, 1, 0)))
    End Sub

    ' Como lo guarda el ERP: Base64(IV + AES-256-CBC), clave SHA-256 de la de texto de DameClaveCifrado
    Private Shared Function Cifra(aClaro As String, aIdDocEmpleado As Integer) As String
        ' SHA-256 of the key text yields 32 bytes, which makes the AES key 256 bits.
        Using lAes As Aes = Aes.Create(), lSha As SHA256 = SHA256.Create()
            lAes.Key = lSha.ComputeHash(Encoding.UTF8.GetBytes("LORNEVAN_#" & aIdDocEmpleado & "]CLAVE_SECRETA_PLACEHOLDER"))
            lAes.IV = New Byte(15) {}
            Dim lClaro As Byte() = Encoding.UTF8.GetBytes(aClaro)
            ' The stored value is the 16-byte IV followed by the CBC ciphertext, all
            ' Base64-encoded, so the reader takes the first 16 bytes back as the IV.
            Return Convert.ToBase64String(lAes.IV.Concat(lAes.CreateEncryptor().TransformFinalBlock(lClaro, 0, lClaro.Length)).ToArray())
        End Using
    End Function

    ''' <summary>
    ''' Counts logged decryption failures: 0 is expected when the key matches and 1 when it belongs
    ''' to another employee.
    ''' </summary>
    Private Function ErroresDeDescifrado() As Integer
        Return CInt(Entorno.Valor("SELECT COUNT(1) FROM Envios_Mail_Errores_Configuracion WHERE Descrip = 'ObvaTor.Decodificar' AND IdError LIKE '%LORNEVANDescifrar%'"))
    End Function

    <Fact>
    Public Sub Ciclo_EnviaDesdeLaCuentaDelEmpleadoConSuContraseñaDescifrada()
        Empleado("127.0.0.1", False)
        ' The 5 matches the employee created by Empleado, whose account and server should be used
        ' as sender.
        Dim lId As Integer = Pendiente("Partes", 1, "cliente@ejemplo.es", 5)

        ' MandaEmail returns True here and also in the rejection test where nothing is sent, so
        ' the outcome is checked on the SMTP server and in the tables.
        Assert.True(MandaEmail())

        Dim lCorreo As MimeMessage = Assert.Single(pSmtp.Recibidos())
        Assert.Equal("comercial@ejemplo.es", lCorreo.From.Mailboxes.Single().Address)
        Assert.Equal("cliente@ejemplo.es", lCorreo.To.Mailboxes.Single().Address)
        ' The attachment text must hold the selection formula that joins the document filter with
        ' the company condition.
        Assert.Contains("({Partes.IdDoc} = 1) AND ({Facturas.IdEmpresa} = 1 OR {Facturas.Pago})", TextoAdjunto(Assert.Single(lCorreo.Attachments.OfType(Of MimePart))))
        Assert.True(File.Exists(Path.Combine(pFicheros, "00", "00", "00", "00", "1_Documento 1.eml")))
        ' Enviado returns 1 once the record is marked as sent.
        Assert.Equal(1, Enviado(lId))
        Assert.Equal(0, ErroresDeDescifrado())
    End Sub

    <Fact>
    Public Sub ValidarEnvioMail_CadaRechazoSeRegistraYNoSeEnvia()
        ' Un envío por comprobación, en su orden: dirección, documento, texto corporativo, textos, listado, condición, fichero
        Dim lCasos = {("EMAIL", CObj(""), "Se debe añadir un email"), ("NoGenerarDocumento", 1, "'No generar documento' y el documento no está"),
                      ("IncorporarTextoCorporativo", 1, "'Incorporar texto corporativo' pero no existe"), ("TextoCab", "", "No hay texto de asunto establecido."),
                      ("Listado", "", "No se ha asignado un listado"), ("WHEREList", "", "No se ha asignado una condición"), ("Listado", "NoExiste", "No hay un fichero asignado al listado NoExiste")}
        ' Each case gets its own pending record numbered i + 1, and Cambia breaks only that case's
        ' field; for example, i = 0 gives record 1 with an empty EMAIL, which must log "Se debe
        ' añadir un email".
        For i As Integer = 0 To lCasos.Length - 1
            Cambia(Pendiente("Partes", i + 1, "cliente@ejemplo.es"), lCasos(i).Item1, lCasos(i).Item2)
        Next

        ' A single call processes all seven records, so each rejection must not stop the ones
        ' after it.
        Assert.True(MandaEmail())

        For i As Integer = 0 To lCasos.Length - 1
            Assert.StartsWith("Error al procesar registro: ", ErroresDe(i + 1))
            Assert.Contains(lCasos(i).Item3, ErroresDe(i + 1))
        Next
        ' No rejected record may reach the server.
        Assert.Empty(pSmtp.Recibidos())
    End Sub

    <Fact>
    Public Sub SinServidorDelEmpleadoYSinGenerarDocumento_SaleDeLaEmpresaConElAnexoYSuEml()
        ' An empty server for the employee makes the mail go out from the company account.
        Empleado("", False)
        Dim lId As Integer = Pendiente("Partes", 1, "cliente@ejemplo.es", 5)
        Cambia(lId, "NoGenerarDocumento", 1)
        ' Anexo = 1 marks the row as an attachment; the mail shows it as Nombre (Condiciones.pdf)
        ' while the file on disk is Documento (90_Condiciones.pdf).
        Entorno.Ejecutar("INSERT INTO Documentos_CEESI (Objeto, IdDocObjeto, Nombre, Documento, Anexo) VALUES ('Partes', 1, 'Condiciones.pdf', '90_Condiciones.pdf', 1)")
        Directory.CreateDirectory(Path.Combine(pFicheros, "00", "00", "00", "00"))
        File.WriteAllText(Path.Combine(pFicheros, "00", "00", "00", "00", "90_Condiciones.pdf"), "condiciones")

        Assert.True(MandaEmail())

        Dim lCorreo As MimeMessage = Assert.Single(pSmtp.Recibidos())
        Assert.Equal("empresa@ejemplo.es", lCorreo.From.Mailboxes.Single().Address)
        Assert.Equal("Condiciones.pdf", Assert.Single(lCorreo.Attachments).ContentDisposition.FileName)
        ' El .eml que registró pGenera_eml (Documentos_CEESI 2)
        Assert.Equal("Su documento", MimeMessage.Load(Path.Combine(pFicheros, "00", "00", "00", "00", "2_Correo.eml")).Subject)
        Assert.Equal(1, Enviado(lId))
    End Sub

    <Fact>
    Public Sub ClaveDeOtroEmpleado_NoDescifraLaContraseñaYSeRegistra()
        ' The password is encrypted with the next IdDoc's key, so it cannot be decrypted.
        Empleado("127.0.0.1", True)
        Pendiente("Partes", 1, "cliente@ejemplo.es", 5)

        Assert.True(MandaEmail())

        ' Exactly one decryption error must be logged; delivery is not checked here.
        Assert.Equal(1, ErroresDeDescifrado())
    End Sub

End Class
