' Handles errors for an electronic-invoice process and holds the file, XML, string and mail
' helpers around it. The Gestiona_Error overloads all funnel into the six-argument one. That
' overload writes to the event log when running as a service, or shows a message box when
' interactive. The errors are stored through GuardaError or Guarda_ErrorFACe, and Mail_Incidencias
' is mailed until the stored count for the same error reaches the
' ENVIO_CORREO_AUTOMATIVO_MAXERROR_AVISO parameter. Other helpers derive a numeric folder tree
' from a file-name prefix, format XML through SecureBlackbox callbacks, load and decrypt
' per-employee mail settings, and send mail through a REST API. Shared state is the connection
' pCn, created lazily by CreaConexionSiNecesario, and pAPIToken, which is kept between sends to
' choose between fetching and refreshing a token.
Imports System.Net.Sockets
Imports System.ServiceProcess
Imports System.Configuration.Install
Imports System.IO
Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Http
Imports System.Runtime.Serialization.Formatters.Binary
Imports SBX509
Imports SBXMLEnc
Imports System.Text
Imports System.Security.Cryptography.X509Certificates
Imports MimeKit
Imports System.Net.Mime
Imports MailKit.Net.Imap
Imports System.Net.Security
Imports System.Security.Authentication
Imports SecureBlackbox
Imports MailKit
Imports MailKit.Net.Smtp
Imports MimeKit.Cryptography
Imports System.Threading
Imports Newtonsoft.Json
Imports DevExpress.DataAccess.Native.Json
Imports DevExpress.DataAccess.Native.Excel

Partial Public Class Procesos

    'Información para factura electrónica
    'Mail si da error

#Region "Gestion_Error"

    ''' <summary>
    ''' The row is stored first, then the six-argument overload runs with no row, so its own branch
    ''' for row-less errors also stores and may mail under the configuration-table limit. This
    ''' method then checks a separate per-document limit, so a notified error can produce two mails.
    ''' Any exception, including a null aRow when mailing, ends in the empty Catch and never reaches
    ''' the caller.
    ''' </summary>
    Public Sub Gestiona_Error(ByVal aProceso As String, ByVal err As String, ByVal aCritico As Boolean, ByVal aAviso_Empleado As Boolean, ByVal aSoloPantalla As Boolean, ByVal aRow As DataRow, ByVal aIdError As String, ByVal aDescripError As String)

        Try

            'Guarda el Error para que el empleado lo vea por pantalla web (si hay aIdError se debe enviar aRow)
            GuardaError(aRow, aIdError, aDescripError)

            'Llamamos la rutina vieja (si le asigno algo a un DR no llamo a la siguiente porque de saltaria la grabación del mailError)
            Gestiona_Error(aProceso, err + IIf(aDescripError <> "", " (" & aDescripError & ")", "").ToString, aCritico, aAviso_Empleado, aSoloPantalla, Nothing)

            ' When mailing, aRow must carry the columns Objeto, IdDocObjeto, IdEmpresa,
            ' IdDelegacion, Tipo_Factura and Tipo_Envio. The overload taking aTipoServicio reads
            ' TipoDocumento and TipoEnvio instead.
            If aAviso_Empleado And EsServicio And Not General.IsBlank(Mail_Incidencias) Then

                Dim sql As String = "SELECT ISNULL(MAX(Numero),0) FROM Envios_Mail_Pendientes_Errores WHERE Objeto=" & SharedUtils.SQLString(aRow("Objeto")) & " AND IdDocObjeto = " & aRow("IdDocObjeto").ToString & " AND IdEmpresa = " & aRow("IdEmpresa").ToString & _
                                                                   " AND IdDelegacion = " & aRow("IdDelegacion").ToString & " AND TipoDocumento =" & aRow("Tipo_Factura").ToString & " AND TipoEnvio = " & aRow("Tipo_Envio").ToString & " AND IdError =" & SharedUtils.SQLString(aIdError)
                ' ISNULL makes the result 0 when no earlier row exists for this document and error
                ' id.
                Dim Contador As Integer = pCn.DameValorCampo(sql, "")

                Dim MaxErrorAviso As Integer = pCn.DameValorParametro("ENVIO_CORREO_AUTOMATIVO_MAXERROR_AVISO")
                ' A limit of 0 disables throttling. With a limit of 3, Contador 2 still sends a
                ' mail, while Contador 3 skips it.
                If MaxErrorAviso = 0 OrElse Contador < MaxErrorAviso Then

                    Dim Mensaje As String = "Error gestionando factura electrónica, por favor revise el sistema: " & vbNewLine & err
                    ' The body goes out as HTML, so "A" & vbNewLine & "B" becomes "A<BR>B".
                    Mensaje = Mensaje.Replace(vbNewLine, "<BR>")

                    SendMail(Mail_Incidencias, "", "", "Error factura electrónica", Mensaje, Servidor_Correo, Cuenta_Correo, Usuario_Correo, Contraseña_Correo, TipoSMTP, Nothing, aDescripError, Nothing, False)

                End If

            End If

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Flattens the exception chain, with the dash count marking depth. An outer "X" wrapping "Y",
    ''' which wraps "Z", gives "Error:", "X", "- Y", "-- Z" on separate lines. The text is then
    ''' forwarded with no row.
    ''' </summary>
    Public Sub Gestiona_Error(ByVal aProceso As String, ByVal err As System.Exception, ByVal aCritico As Boolean, ByVal aAviso_Empleado As Boolean, ByVal aSoloPantalla As Boolean)
        Dim aError As String

        aError = "Error:" & vbNewLine & err.Message
        Dim Ex As Exception = err.InnerException
        Dim i As Integer = 1
        Do Until Ex Is Nothing
            aError &= vbNewLine & New String("-", i) & " " & Ex.Message
            Ex = Ex.InnerException
            i += 1
        Loop

        Gestiona_Error(aProceso, aError, aCritico, aAviso_Empleado, aSoloPantalla, Nothing)
    End Sub

    ''' <summary>
    ''' Picks the output channel from the flags, then records row-less errors and mails about them.
    ''' Everything is wrapped in a Try whose Catch is empty, so reporting never throws back to the
    ''' caller.
    ''' </summary>
    Public Sub Gestiona_Error(ByVal aProceso As String, ByVal aError As String, ByVal aCritico As Boolean, ByVal aAviso_Empleado As Boolean, ByVal aSoloPantalla As Boolean, ByVal aRow As DataRow)

        Dim Mensaje As String = ""
        Try

            ' Without an incident mailbox, a notification request is dropped, which routes the
            ' message to the event log below instead.
            If aAviso_Empleado And EsServicio Then    ' Si es un error critico, avisamos siempre y reportamos
                If General.IsBlank(Mail_Incidencias) Then
                    aAviso_Empleado = False
                End If
            End If

            ' Only a service that is neither notifying nor screen-only writes to the log. An
            ' interactive run always gets a message box. A service that notifies or is screen-only
            ' writes nothing here.
            If EsServicio And Not aAviso_Empleado And Not aSoloPantalla Then
                If aCritico Then
                    ' aCritico only selects the entry type: Error when critical, otherwise
                    ' Warning.
                    EventLog.WriteEntry(pLog, aProceso & ": " & aError, EventLogEntryType.Error)
                Else
                    EventLog.WriteEntry(pLog, aProceso & ": " & aError, EventLogEntryType.Warning)
                End If
            Else
                If Not EsServicio Then
                    If aCritico Then
                        MsgBox("Error: " & aError, CType(MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, MsgBoxStyle), aProceso)
                    Else
                        MsgBox("Error: " & aError, CType(MsgBoxStyle.Information + MsgBoxStyle.OkOnly, MsgBoxStyle), aProceso)
                    End If
                End If
            End If

            ' Errors attached to a row are stored by the callers. Here GuardaError receives no
            ' row, the full message in the error-id position and the process name in the
            ' description position.
            If aRow Is Nothing Then
                GuardaError(Nothing, aError, aProceso)

                If aAviso_Empleado And EsServicio = True Then   ' Si ha dado un error gestionando no volvemos a avisar de que no se ha podido procesar.

                    Dim CuerpoMail As String
                    ' The throttle key is the company and delegation from settings plus the whole
                    ' message text, so a message that differs by one character counts as a new
                    ' error.
                    Dim sql As String = "SELECT ISNULL(MAX(Numero),0) FROM Envios_Mail_Errores_Configuracion WHERE Objeto='Configuración' AND IdEmpresa = " & My.Settings.IdEmpresa & " AND IdDelegacion = " & My.Settings.IdDelegacion & _
                                                                   " AND IdError =" & SharedUtils.SQLString(aError)
                    Dim Contador As Integer = pCn.DameValorCampo(sql, "")

                    Dim MaxErrorAviso As Integer = pCn.DameValorParametro("ENVIO_CORREO_AUTOMATIVO_MAXERROR_AVISO")
                    If MaxErrorAviso = 0 OrElse Contador < MaxErrorAviso Then

                        CuerpoMail = "Error gestionando factura electrónica, por favor revise el sistema: " & vbNewLine & aError
                        CuerpoMail = CuerpoMail.Replace(vbNewLine, "<BR>")

                        ' Mensaje is still the empty string it was declared with when passed here.
                        SendMail(Mail_Incidencias, "", "", "Error factura electrónica", CuerpoMail, Servidor_Correo, Cuenta_Correo, Usuario_Correo, Contraseña_Correo, TipoSMTP, Nothing, Mensaje, Nothing, False)

                    End If

                End If
            End If

        Catch ex As Exception
        End Try


    End Sub

    ''' <summary>
    ''' The two path parts are joined with no separator, so lPath must already end in one.
    ''' FileMode.Create overwrites an existing file, and any failure is silently discarded.
    ''' </summary>
    Public Shared Sub Save_Message2(lMessage As MimeMessage, lPath As String, lFileName As String)
        Try

            Using lFlujo As New FileStream(lPath & lFileName, FileMode.Create)
                lMessage.WriteTo(lFlujo)
            End Using

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Takes the file name's prefix before the first "_", maps it to a subfolder with Dame_Ruta and
    ''' creates that subfolder under the PATHFICHEROS value. It returns whether the folder exists. A
    ''' name without "_" makes InStr return 0, Left receives -1 and throws, and the Catch returns
    ''' False with the message in lError.
    ''' </summary>
    Public Function ValidaRutaCompleta(ByVal aFichero As String, ByRef lError As String) As Boolean
        'Comprobar si existe la ruta para crearla en caso de que no la haya 
        Dim Path As String = ""
        Dim subcarpeta As String = ""
        Try
            Dim lnombre As String = System.IO.Path.GetFileName(aFichero)
            Path = pCn.DameValorCampo("SELECT Valor FROM CEESI_Configuracion WHERE Parametro = 'PATHFICHEROS'", "").ToString
            ' Dame_Ruta's result starts with "\", so the configured base path is expected to have
            ' no trailing separator.
            subcarpeta = Dame_Ruta(Left(lnombre, InStr(lnombre, "_") - 1))


            Validar_Ruta(subcarpeta, Path)
            subcarpeta = Path & subcarpeta
            Return System.IO.Directory.Exists(subcarpeta)


        Catch ex As Exception
            lError = ex.Message & "; Ruta: " & Path

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Directory.CreateDirectory also creates any missing parent folders. Failures are rethrown
    ''' wrapped, so ValidaRutaCompleta reports them through lError.
    ''' </summary>
    Public Sub Validar_Ruta(ByVal Ruta As String, ByVal PathInicial As String)


        Try
            If Not System.IO.Directory.Exists(PathInicial & Ruta) Then
                'Lo creamos
                System.IO.Directory.CreateDirectory(PathInicial & Ruta)

            End If

        Catch ex As Exception
            Throw New Exception("Error en Validar_Ruta:" + ex.Message, ex)
        End Try


    End Sub
    ''' <summary>
    ''' Drops the last two characters, left-pads the rest to eight with zeros and splits it into
    ''' four two-character levels. For example, "1234567" becomes "12345", then "00012345", then
    ''' "\00\01\23\45", so up to 100 ids ending in different final pairs share one folder. Longer
    ''' inputs keep only the rightmost eight characters: "123456789012" becomes "34567890". Inputs
    ''' of two characters or fewer map to "\00\00\00\00".
    ''' </summary>
    Public Function Dame_Ruta(ByVal Doc As String) As String
        Dim subcarpeta As String = ""
        Dim Ruta As String = ""
        Try
            Dame_Ruta = ""
            If Len(Doc) <= 2 Then
                Dame_Ruta = "\00\00\00\00"
                Exit Function
            End If
            Ruta = Left(Doc, Len(Doc) - 2)
            Ruta = Right("00000000" & Ruta, 8)
            For i As Integer = 1 To 8 Step 2
                subcarpeta = subcarpeta & "\"
                subcarpeta = subcarpeta & Mid(Ruta, i, 2)
            Next
            Dame_Ruta = subcarpeta
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Formatting callback for SecureBlackbox XML output. Each start tag begins on a new line
    ''' indented by Level-1 tabs. The closing tag gets its own indented line only when the element
    ''' has at least one element child (NodeType 1), which keeps text-only elements on one line.
    ''' Level must be at least 1, because a negative count makes New String throw.
    ''' </summary>
    Private Sub FormatElement(ByVal Sender As Object, ByVal Element As SBXMLCore.TElXMLDOMElement, ByVal Level As Integer, ByVal Path As String, ByRef StartTagWhitespace As String, ByRef EndTagWhitespace As String)
        Dim nextNode As SBXMLCore.TElXMLDOMNode
        Dim ws As String

        StartTagWhitespace = vbLf

        ws = New String(vbTab, Level - 1)
        StartTagWhitespace &= ws

        'check if there are any child elements
        If Element.FirstChild IsNot Nothing Then
            Dim encontrado As Boolean = False
            nextNode = Element.FirstChild
            While nextNode IsNot Nothing
                If nextNode.NodeType = 1 Then
                    encontrado = True
                    Exit While
                End If
                nextNode = nextNode.NextSibling
            End While

            If encontrado Then   'found at least one element node
                EndTagWhitespace = vbLf & ws
            End If
        End If
    End Sub

    ''' <summary>
    ''' Text callback: text of type 1 longer than 76 characters is split into 76-character lines,
    ''' each ending in a line feed, and the block starts with a line feed. Level-2 tabs are then
    ''' appended so the closing tag lines up. For example, 180 characters become lines of 76, 76 and
    ''' 28. Level must be at least 2.
    ''' </summary>
    Private Sub FormatText(ByVal Sender As Object, ByRef Text As String, ByVal TextType As Short, ByVal Level As Integer, ByVal Path As String)

        If (TextType = 1) AndAlso (Text.Length > 76) Then
            Dim txt As String = vbLf
            While Text.Length > 0
                If Text.Length > 76 Then
                    txt &= Text.Substring(0, 76) & vbLf
                    Text = Text.Remove(0, 76)
                Else
                    txt &= Text & vbLf
                    Text = ""
                End If
            End While
            Text = txt & New String(vbTab, Level - 2)
        End If

    End Sub

    ''' <summary>
    ''' File.Delete does not throw when the file is absent, so only real failures such as access
    ''' denial are reported, as critical and with notification.
    ''' </summary>
    Private Sub BorraFichero(ByVal aFichero As String)

        Try

            File.Delete(aFichero)

        Catch ex As Exception
            Gestiona_Error("ObvaTor.BorraFichero", ex, True, True, False)
        End Try

    End Sub

    ''' <summary>
    ''' Reads the certificate name configured for the company and returns the first certificate in
    ''' WinCertStorage whose subject common name matches it exactly. It returns Nothing when none
    ''' matches. The database query is not wrapped, so its exceptions reach the caller.
    ''' </summary>
    Public Function DameCertificado(ByRef Ahora_Conexion As AhoraConexion, ByVal aIdEmpresa As Integer) As SBX509.TElX509Certificate
        Dim X509 As SBX509.TElX509Certificate
        Dim NombreCertificadoBBDD As String = ""

        DameCertificado = Nothing
        NombreCertificadoBBDD = Ahora_Conexion.DameValorCampo("SELECT Certificado FROM vEmpresa_Certificados WHERE IdEmpresa=" & aIdEmpresa, "").ToString

        Dim i As Integer
        For i = 0 To WinCertStorage.Count - 1
            X509 = WinCertStorage.Certificates(i)
            If X509.SubjectName.CommonName = NombreCertificadoBBDD Then
                DameCertificado = X509
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Removes each character listed in chars, then turns double quotes into two backticks and
    ''' apostrophes into one, and strips CR and LF. For example, a:b"c'd becomes ab``c`d. On any
    ''' failure the untouched input is returned.
    ''' </summary>
    Public Function QuitarCaracteresEspeciales(ByVal cadena As String, Optional ByVal chars As String = ":<>/*?\") As String
        Dim cadena_original As String = cadena
        Dim i As Integer

        Try

            For i = 1 To Len(chars)
                cadena = Replace(cadena, Mid(chars, i, 1), "")
            Next

            cadena = Replace(cadena, """", "``")
            cadena = Replace(cadena, "'", "`")
            cadena = cadena.Replace(vbCrLf, "")
            cadena = cadena.Replace(vbLf, "")
            cadena = cadena.Replace(vbCr, "")
            Return cadena

        Catch ex As Exception
            Gestiona_Error("ObvaTor.QuitarCaracteresEspeciales", ex, True, True, False)
            Return cadena_original
        End Try

    End Function

    ''' <summary>
    ''' Removes each marker up to the next CRLF. pos2 points at the CR, so the LF is kept until the
    ''' final stripping pass. For example, "A=1 // x" &amp; vbCrLf &amp; "AND B=2" becomes "A=1 AND
    ''' B=2". A marker with no CRLF after it discards the rest of the string. An empty result is
    ''' replaced by " 1=1 ", a condition that is always true.
    ''' </summary>
    Public Function QuitarComentarios(ByVal cadena As String, Optional ByVal cadenaEliminar As String = "//") As String
        Dim resultado1, resultado2, versolo As String
        Dim cadenaFin As String

        Try

            resultado1 = cadena
            resultado2 = cadena
            While resultado1.IndexOf(cadenaEliminar) >= 0
                Dim pos1 = resultado1.IndexOf(cadenaEliminar)
                If pos1 > 0 Then
                    versolo = resultado1.Substring(0, pos1)
                Else
                    versolo = ""
                End If

                Dim pos2 = resultado1.IndexOf(vbCrLf, pos1)
                If pos2 > 0 Then
                    resultado2 = resultado1.Substring(pos2 + 1)
                Else
                    resultado2 = ""
                End If
                resultado1 = versolo & resultado2
            End While

            cadenaFin = resultado1
            cadenaFin = cadenaFin.Replace(vbCrLf, "")
            cadenaFin = cadenaFin.Replace(vbLf, "")
            cadenaFin = cadenaFin.Replace(vbCr, "")

            If cadenaFin.Length = 0 Then
                cadenaFin = " 1=1 "
            End If
            Return cadenaFin

        Catch ex As Exception
            Gestiona_Error("ObvaTor.QuitarComentarios", ex, True, True, False)
            Return cadena
        End Try

    End Function

    ''' <summary>
    ''' Devuelve la configuración para enviar un correo asociado al empleado. Si no se cumple alguno de los pasos, devolvemos la configuración general de envio.
    ''' </summary>
    ''' <param name="aIdEmpleado">Identificador del empleado.</param>
    ''' <param name="aServidorCorreo">Servidor de correo</param>
    ''' <param name="aUsuarioCorreo">Usuario del correo</param>
    ''' <param name="aPasswordCorreo">Contraseña de la cuenta de correo</param>
    ''' <param name="aCuentaCorreo">Cuenta de correo</param>
    ''' <param name="aTipoSSL">Tipo de SSL para el correo</param>
    Private Sub ObtenerConfiguracionEnvioEmpleado(ByVal aIdEmpleado As Integer, ByRef aServidorCorreo As String, ByRef aUsuarioCorreo As String, ByRef aPasswordCorreo As String, ByRef aCuentaCorreo As String, ByRef aTipoSSL As Integer)
        ' When Envio_Cuenta_Empleado is off, the ByRef values are left exactly as the caller
        ' passed them. When no row is found, or on any error, they are cleared to empty and 0,
        ' which callers must treat as "use the general account". If several rows match, the last
        ' one wins. The password is decrypted with a key built from that employee's IdDoc.
        Dim dt As DataTable = Nothing
        Dim mError As String = ""

        Try

            If Envio_Cuenta_Empleado Then
                dt = pCn.OpenDataTable(String.Format("SELECT EME.ServidorCorreo, EME.UsuarioCorreo, EME.PasswordCorreo, EME.CuentaCorreo, EME.TipoSSL, ED.IdDoc FROM Envios_Mail_Empleados EME INNER JOIN Empleados_Datos ED ON ED.IdEmpleado = EME.IdEmpleado WHERE EME.IdEmpleado = {0}", aIdEmpleado), mError)
                If dt Is Nothing OrElse dt.Rows.Count = 0 Then
                    aServidorCorreo = ""
                    aUsuarioCorreo = ""
                    aCuentaCorreo = ""
                    aPasswordCorreo = ""
                    aTipoSSL = 0
                Else
                    For Each dr As DataRow In dt.Rows
                        aServidorCorreo = dr("ServidorCorreo").ToString
                        aUsuarioCorreo = dr("UsuarioCorreo").ToString
                        aCuentaCorreo = dr("CuentaCorreo").ToString
                        aTipoSSL = Integer.Parse(dr("TipoSSL").ToString)
                        aPasswordCorreo = Decodificar(dr("PasswordCorreo").ToString, Integer.Parse(dr("IdDoc").ToString))
                    Next
                End If
            End If

        Catch ex As Exception
            Gestiona_Error("ObvaTor.ObtenerConfiguracionEnvioEmpleado", ex, True, True, False)
            aServidorCorreo = ""
            aUsuarioCorreo = ""
            aCuentaCorreo = ""
            aPasswordCorreo = ""
            aTipoSSL = 0
        Finally
            dt = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' An empty cipher text returns an empty string without calling the decryptor. A failed
    ''' decryption throws the decryptor's error text, which is reported, and "" is returned.
    ''' </summary>
    Private Function Decodificar(ByVal aCifrado As String, ByVal aIdDocEmpleado As Integer) As String
        Dim Cifr As New LORNEVANCifrado
        Try
            Dim StrClaro As String = ""
            Dim StrError As String = ""

            If aCifrado.Length > 0 Then
                If Not Cifr.LORNEVANDescifrar(aCifrado, DameClaveCifrado(aIdDocEmpleado), StrClaro, False, StrError) Then
                    Throw New Exception(StrError)
                End If
            End If

            Decodificar = StrClaro
        Catch ex As Exception
            Gestiona_Error("ObvaTor.Decodificar", ex, True, True, False)
            Return ""
        Finally
            Cifr = Nothing
        End Try
    End Function

    ''' <summary>
    ''' The key is a fixed prefix, "#", the employee's IdDoc, "]" and a fixed suffix. Decodificar
    ''' depends on this exact layout, so changing any part changes the key used for every stored
    ''' password.
    ''' </summary>
    Private Function DameClaveCifrado(ByVal aIdDocEmpleado As Integer) As String
        Dim StrMen As String = ""
        Try

            StrMen = "LORNEVAN_"
            StrMen &= "#"
            StrMen &= aIdDocEmpleado.ToString
            StrMen &= "]"
            StrMen &= "CLAVE_SECRETA_PLACEHOLDER"

        Catch ex As Exception
            Gestiona_Error("ObvaTor.DameClaveCifrado", ex, True, True, False)
            StrMen = ""
        Finally

            DameClaveCifrado = StrMen

        End Try

    End Function

    ''' <summary>
    ''' Unlike the overload with aIdError, this one logs first and stores second. Type 0 stores
    ''' through GuardaError and throttles against Envios_Mail_Pendientes_Errores. Type 1 stores
    ''' through the FACe pending-errors procedure and throttles against FACe_Pendientes_Errores.
    ''' Type 2 uses the query-errors procedure and never mails. Any other value stores nothing and
    ''' never mails. Nothing here catches exceptions, so a null aRow or a missing TipoDocumento or
    ''' TipoEnvio column reaches the caller when mailing.
    ''' </summary>
    Public Sub Gestiona_Error(ByVal aTipoServicio As Integer, ByVal aProceso As String, ByVal err As String, ByVal aCritico As Boolean, ByVal aAviso_Empleado As Boolean, ByVal aSoloPantalla As Boolean, ByVal aRow As DataRow, ByVal aIdError As String, ByVal aDescripError As String)
        Dim TablaPendientes As String = ""

        'Llamamos la rutina vieja (si le asigno algo a un DR no llamo a la siguiente porque de saltaria la grabación del mailError)
        Gestiona_Error(aProceso, err, aCritico, aAviso_Empleado, aSoloPantalla, Nothing)

        'Guarda el Error para que el empleado lo vea por pantalla web (si hay aIdError se debe enviar aRow)
        Select Case aTipoServicio
            Case 0
                GuardaError(aRow, aIdError, aDescripError)
                TablaPendientes = "Envios_Mail_Pendientes_Errores"
            Case 1
                Guarda_ErrorFACe(aRow, aIdError, aDescripError)
                TablaPendientes = "FACe_Pendientes_Errores"
            Case 2
                Guarda_ErrorFACe(2, aRow, aIdError, aDescripError)
                TablaPendientes = ""
        End Select

        If aAviso_Empleado And EsServicio And Not General.IsBlank(Mail_Incidencias) AndAlso TablaPendientes.Length > 0 Then

            Dim sql As String = "SELECT ISNULL(MAX(Numero),0) FROM " & TablaPendientes & " WHERE Objeto=" & SharedUtils.SQLString(aRow("Objeto")) & " AND IdDocObjeto = " & aRow("IdDocObjeto").ToString & " AND IdEmpresa = " & aRow("IdEmpresa").ToString & _
                                                               " AND IdDelegacion = " & aRow("IdDelegacion").ToString & " AND TipoDocumento =" & aRow("TipoDocumento").ToString & " AND TipoEnvio = " & aRow("TipoEnvio").ToString & " AND IdError =" & SharedUtils.SQLString(aIdError)
            Dim Contador As Integer = pCn.DameValorCampo(sql, "")

            Dim MaxErrorAviso As Integer = pCn.DameValorParametro("ENVIO_CORREO_AUTOMATIVO_MAXERROR_AVISO")
            If MaxErrorAviso = 0 OrElse Contador < MaxErrorAviso Then

                SendMail(Mail_Incidencias, "", "", "Error factura electrónica", "Error gestionando factura electrónica, por favor revise el sistema: " & vbNewLine & err, Servidor_Correo, Cuenta_Correo, Usuario_Correo, Contraseña_Correo, TipoSMTP, Nothing, aDescripError, Nothing, False)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Invalid Base64 throws FormatException. The bytes are read as UTF-8, which matches
    ''' EncodeStrToBase64, so the two round-trip.
    ''' </summary>
    Public Shared Function DecodeBase64ToString(ByVal valor As String) As String
        Dim decodedBytes As Byte() = Convert.FromBase64String(valor)
        Return System.Text.Encoding.UTF8.GetString(decodedBytes)
    End Function
    Public Shared Function EncodeStrToBase64(ByVal valor As String) As String
        Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(valor)
        Return Convert.ToBase64String(byteArray)
    End Function


    ''' <summary>
    ''' Records the error for the row's IdDoc through a stored procedure, reconnecting pCn first if
    ''' it is not open. aRow("IdDoc") must convert to Integer. Failures are reported with
    ''' notification off, so this path sends no mail of its own.
    ''' </summary>
    Public Sub Guarda_ErrorFACe(ByVal aRow As DataRow, ByVal aIdError As String, ByVal aDescripError As String)

        Dim sql As String = ""
        Try
            Dim Resultado As Integer

            Dim p(3) As System.Data.SqlClient.SqlParameter

            Resultado = aRow("IdDoc")
            p(1) = New System.Data.SqlClient.SqlParameter("@IdDoc", Resultado)
            p(2) = New System.Data.SqlClient.SqlParameter("@IdError", aIdError)
            p(3) = New System.Data.SqlClient.SqlParameter("@DescripError", aDescripError)


            If pCn.Estado <> ConnectionState.Open Then
                pCn.Conectar("")
            End If

            pCn.EjecutaStoredProcedure("pFACe_enviosPendientes_errores", p, sql)


        Catch ex As Exception
            Gestiona_Error("ObvaTor.Guarda_ErrorFACe", ex, True, False, False)

        End Try

    End Sub

    ''' <summary>
    ''' Same steps as the overload above, but it calls the invoice-query error procedure. This is
    ''' the one the aTipoServicio overload uses for type 2.
    ''' </summary>
    Public Sub Guarda_ErrorFACe(ByVal aServicio As Integer, ByVal aRow As DataRow, ByVal aIdError As String, ByVal aDescripError As String)

        Dim sql As String = ""
        Try
            Dim Resultado As Integer

            Dim p(3) As System.Data.SqlClient.SqlParameter

            Resultado = aRow("IdDoc")
            p(1) = New System.Data.SqlClient.SqlParameter("@IdDoc", Resultado)
            p(2) = New System.Data.SqlClient.SqlParameter("@IdError", aIdError)
            p(3) = New System.Data.SqlClient.SqlParameter("@DescripError", aDescripError)


            If pCn.Estado <> ConnectionState.Open Then
                pCn.Conectar("")
            End If

            pCn.EjecutaStoredProcedure("pFACe_consultarFacturas_errores", p, sql)


        Catch ex As Exception
            Gestiona_Error("ObvaTor.Guarda_ErrorFACe", ex, True, False, False)

        End Try

    End Sub

    ''' <summary>
    ''' A bare file name gives an empty directory name, and CreateDirectory then throws
    ''' ArgumentException, which is reported here. An empty aFichero is skipped entirely.
    ''' </summary>
    Public Sub CrearDirectoriosFichero(ByVal aFichero As String)

        Try

            If aFichero.Length > 0 Then
                Dim aPath As String = Path.GetDirectoryName(aFichero)

                Directory.CreateDirectory(aPath)
            End If

        Catch ex As Exception
            Gestiona_Error("ObvaTor.CrearDirectoriosFichero", ex, True, True, False)
        End Try

    End Sub
#End Region

    ''' <summary>
    ''' Sends a fixed test message through the API, with empty origin and destination, and confirms
    ''' with a message box. Errors go to Gestiona_Error as critical.
    ''' </summary>
    Public Sub EnviarMailAPITest()
        Dim Mail As New MailParams

        Try

            Mail.CorreoOrigen = ""
            Mail.CorreoDestino = ""
            Mail.GuardarEnEnviados = False
            Mail.CC = ""
            Mail.CCO = ""
            Mail.Asunto = "Prueba API"
            Mail.Mensaje = "Cuerpo de prueba" & Environment.NewLine & "BORRAR ESTE CORREO"
            EnviarMailAPI(Mail)
            MsgBox("Enviado con éxito")

        Catch ex As Exception
            Gestiona_Error("EnviarMailAPITest", ex, True, True, False)
        End Try
    End Sub

    'GESTION BASE DE DATOS
    Public Sub CreaConexionSiNecesario()
        ' Only creates pCn when it is Nothing. An existing but closed connection is not reopened
        ' here, which is why Guarda_ErrorFACe checks Estado itself. On failure, _pError holds the
        ' text used in the exception.
        If pCn Is Nothing Then
            pCn = New AhoraConexion(Server, BBDD, User, Password)
            If Not pCn.Conectar(_pError) Then Throw New Exception("Error creando conexión: " & _pError)
        End If
    End Sub


#Region "Correo por API"

    ''' <summary>
    ''' Converts a MimeKit message into MailParams: each address list is joined with ";", only
    ''' HtmlBody is copied as the body, and each MimePart attachment is decoded and re-encoded as
    ''' Base64 with its file name. pCn.IdEmpresa is read before EnviarMailAPI creates the
    ''' connection, so pCn must already exist. Any error is rethrown to the caller.
    ''' </summary>
    Public Sub EnviaCorreoClasicoPorOAuth2(ByVal mensaje As MimeKit.MimeMessage)

        Try

            Dim mailParams As New MailParams
            mailParams.IdEmpresa = pCn.IdEmpresa
            ' A message with no From mailbox gives Nothing here instead of throwing.
            mailParams.CorreoOrigen = mensaje.From.Mailboxes.FirstOrDefault()?.Address
            mailParams.CorreoDestino = String.Join(";", mensaje.To.Mailboxes.Select(Function(m As MailboxAddress) m.Address))
            mailParams.CC = String.Join(";", mensaje.Cc.Mailboxes.Select(Function(m As MailboxAddress) m.Address))
            mailParams.CCO = String.Join(";", mensaje.Bcc.Mailboxes.Select(Function(m As MailboxAddress) m.Address))
            mailParams.Asunto = mensaje.Subject
            mailParams.Mensaje = mensaje.HtmlBody
            mailParams.GuardarEnEnviados = True

            mailParams.Adjuntos = New List(Of Registro)
            For Each item In mensaje.Attachments
                If TypeOf (item) Is MimePart Then
                    Dim aPart As MimePart = CType(item, MimePart)

                    Using stream As New System.IO.MemoryStream
                        aPart.Content.DecodeTo(stream)
                        Dim base64 As String = Convert.ToBase64String(stream.ToArray)
                        mailParams.Adjuntos.Add(New Registro() With {.FicheroDocumento = base64, .Descrip = aPart.FileName})
                    End Using
                End If
            Next

            EnviarMailAPI(mailParams)

        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Ensures the database connection, checks that the API answers, and then gets a token. The
    ''' first call in the process uses PUT "token", and later calls use POST "token/refresh" with
    ''' the stored pAPIToken. The parameters are sent as JSON. The call blocks on .Result, and any
    ''' non-success status becomes an exception carrying the status, reason and response body.
    ''' </summary>
    Public Sub EnviarMailAPI(ByVal DatosMail As MailParams)

        Dim token As CancellationToken = New CancellationTokenSource().Token

        Try

            CreaConexionSiNecesario()

            If Not APIOnline(token) Then Throw New Exception("API no encontrada: ")

            'Token
            If String.IsNullOrEmpty(pAPIToken) Then
                pAPIToken = ObtenerAhoraToken(HttpMethod.Put, "token")
            Else
                pAPIToken = ObtenerAhoraToken(HttpMethod.Post, "token/refresh")
            End If

            Dim requestLORNEVAN As HttpRequestMessage = GetRequestHeader(HttpMethod.Post, pAPIURL & "mail/EnviaEMailOAuth2", pAPIToken)
            requestLORNEVAN.Content = New StringContent(JsonConvert.SerializeObject(DatosMail), Encoding.UTF8, "application/json")
            Dim handler As New HttpClientHandler() With {
                    .ClientCertificateOptions = ClientCertificateOption.Manual
                }

            Using client As New HttpClient(handler)
                ' ServicePointManager.SecurityProtocol is process-wide, so this forces TLS 1.2 for
                ' every connection the process opens afterwards, not just this one.
                System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

                Using response As HttpResponseMessage = client.SendAsync(requestLORNEVAN).Result  'Mensaje
                    Using content As HttpContent = response.Content
                        Dim resultCEISI As String = content.ReadAsStringAsync().Result 'Respuesta API
                        If Not response.IsSuccessStatusCode Then
                            Throw New Exception(response.StatusCode.ToString & ": " & response.ReasonPhrase & ". " & resultCEISI)
                        End If
                    End Using
                End Using
            End Using

        Catch ex As Exception
            Throw
        End Try
    End Sub

#End Region


End Class
