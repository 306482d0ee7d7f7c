' Sends pending documents by e-mail in one batch run, driven by configuration parameters and the
' pending rows of vEnvios_Mail_Automatico. After connecting and checking that sending is enabled
' and that the needed directories and mail settings exist, the pending rows are split into groups
' by the columns in Agrupacion_Correo. Each row is handled in one of three ways: it is passed to
' EnviarMail, it is rendered as a PDF from a listing (optionally signed), or it is written as XML
' (optionally signed) and then sent or copied. Every generated document gets a Documentos_CEESI
' row, and on failure that row and the files are removed. PDFs collect as Registro entries in a
' list that is mailed through enviarYaEmail, either per document or once per group, and
' Num_Fac_Envio caps the total across groups.
Imports System.Data.SqlClient
Imports SecureBlackbox
Imports System.IO
Imports System.Drawing.Imaging

Partial Public Class Procesos

    ''' <summary>
    ''' Returns True when the run finishes or nothing is pending. Returns False when sending is
    ''' disabled, the e-invoice directory or listing path is missing, the incident mail settings are
    ''' incomplete, the grouping query fails, or an exception escapes. Failures on single rows are
    ''' only reported through Gestiona_Error and do not change the result.
    ''' </summary>
    Public Function _MandaEmail() As Boolean
        Dim driConf As DataTable = Nothing
        Dim driFiltros As DataTable = Nothing
        Dim sql As String = ""
        Dim sFrom As String = ""
        Dim sTo As String = ""
        Dim sCC As String = ""
        Dim sCCO As String = ""
        Dim sWhere As String = ""
        Dim dr As DataRow = Nothing
        Dim iCount As Integer = 0
        Dim IdClasificacion As Integer = 0
        Dim sDescrip As String = ""
        Dim sTipo As String
        Dim sError As String = ""
        Dim FicheroDocumento As String = ""
        Dim idDocObjeto As Integer = 0
        Dim MailBody As String = ""
        Dim idInforme As Integer
        Dim TextoAsunto As String = ""
        Dim Listado As String = ""
        Dim Fichero_Listado As String = ""
        Dim pFichero As String = ""
        Dim FicheroMail As String = ""
        Dim IdDocumentoGenerado As Integer
        Dim IdFactura As Integer
        Dim Tipo_Factura As Integer = 0
        Dim TipoEnvio As Integer = 0
        Dim id_Empresa As Integer
        Dim IdDoc As Integer
        Dim idEmpleado As Integer

        Dim _Servidor As String = ""
        Dim _Contacto As String = ""
        Dim _Cuenta As String = ""
        Dim _Password As String = ""
        Dim _TipoSMTP As Integer = 0

        Dim idDelegacion As Integer = My.Settings.IdEmpresa
        Dim Mail_Firma As String = ""
        Dim Mail_TextoEntrada As String = ""
        Dim Mail_TextoPie As String = ""
        Dim Enviar_Registro As Registro = Nothing
        ' Holds the Registro entries waiting to be mailed. It lives across groups and rows and is
        ' cleared after every enviarYaEmail call, so one mail never carries files from an earlier
        ' send.
        Dim Lista_Registros_Individual As New List(Of Registro)
        ' Set for each row from vEnvios_Mail_Objetos_TipoEnvio. It chooses between the EnviarMail
        ' path and the generate-and-attach path.
        Dim esPdfFirmado As Boolean = False
        Dim esSensei As Boolean = False

        Try
            ' The connection is created inside the Try, so the Finally below closes it on every
            ' exit, including the early returns.
            pCn = New AhoraConexion(Server, BBDD, User, Password)

            ' Called before the database connection is opened, so it cannot depend on any
            ' parameter read below.
            Call Inicializar_Firma()

            ' If the connection fails, the error text from Conectar is passed both as the message
            ' and as the detail, and nothing else runs.
            If Not pCn.Conectar(_pError) Then
                Call Gestiona_Error("Impresion_Ahora._ManedaEmail", _pError, True, False, False, Nothing, "Error conectando con la base de datos", _pError)
                Return False
            End If

            ' The value must be exactly "ON". Unlike EFACTURA_CORREO_USUARIO further down, no
            ' ToUpper is applied here, so "on" disables sending.
            If pCn.DameValorParametro("ENVIO_CORREO_AUTOMATICO") <> "ON" Then
                Call Gestiona_Error("Impresion_Ahora._MandaMail", "Parámetros ENVIO_CORREO_AUTOMATICO no habilitado", True, True, False, Nothing)
                Return False
            End If

            ' These values are assigned to members declared outside this method, so the helpers
            ' called later (signing, XML, attachments, sending) can read the same configuration.
            Servidor_Correo = pCn.DameValorParametro("SERVIDOR_CORREO")
            Cuenta_Correo = pCn.DameValorParametro("CUENTA_CORREO")
            Usuario_Correo = pCn.DameValorParametro("USUARIO_CORREO")
            Contraseña_Correo = pCn.DameValorParametro("PASSWORD_CORREO")
            Agrupacion_Correo = pCn.DameValorParametro("ENVIO_CORREO_AUTOMATICO_AGRUPACION_CAMPOS")
            ' Integer.Parse throws if SMTP_TIPO_CORREO is empty or not numeric. The outer Catch
            ' then logs the message and the function returns False.
            TipoSMTP = Integer.Parse(pCn.DameValorParametro("SMTP_TIPO_CORREO"))
            Mail_Incidencias = pCn.DameValorParametro("MAIL_INCIDENCIAS")
            ' Num_Fac_Envio sets the cap on documents per run. Zero means no cap: the TOP clause
            ' below is added only when it is positive, and the stop checks only apply when it is
            ' non-zero. It is parsed the same way as SMTP_TIPO_CORREO.
            Num_Fac_Envio = Integer.Parse(pCn.DameValorParametro("NUM_FAC_ENVIO"))
            http_Timestamp = pCn.DameValorParametro("HTTP_TIMESTAMP")
            Doc_Politica_firma = pCn.DameValorParametro("DOC_POLITICA_FIRMA")
            DirectorioeFactura = pCn.DameValorParametro("DIRECTORIO_EFACTURA")
            PathListados = pCn.DameValorParametro("PATHLISTADOS")
            '--------------------------------------------'
            ' correo de envío por cuenta de los empleados'
            '--------------------------------------------'
            Envio_Cuenta_Empleado = pCn.DameValorParametro("EFACTURA_CORREO_USUARIO").ToUpper = "ON"

            '--------------------------------------------------------------------------------'
            ' Procedemos a leer los disitintos datos para verificar si existe el parámetro  '
            ' activador del envío por correo certificado por SENSEI' y obtener el valor     '
            '--------------------------------------------------------------------------------'
            esSensei = False
            ' The row's existence is checked first, so an installation without SENSEI_ACTIVO keeps
            ' esSensei False instead of reading a parameter that is absent.
            If pCn.DameValorCampo("SELECT COUNT(1) FROM Ceesi_Configuracion  WHERE Parametro='SENSEI_ACTIVO'", "").ToString <> "0" Then
                esSensei = pCn.DameValorParametro("SENSEI_ACTIVO").ToUpper = "ON"
            End If


            ' The e-invoice directory must already exist. It is checked once per run, before any
            ' row is read.
            If Not System.IO.Directory.Exists(DirectorioeFactura) Then
                Call Gestiona_Error("Impresion_Ahora._MandaEmail", "Directorio de EFactura no existente (" & DirectorioeFactura & ")", True, True, False, Nothing)
                Return False
            End If

            ' A blank listing path stops the run, because listing files are later resolved as
            ' PathListados plus a relative name.
            If IsBlank(PathListados) Then
                Call Gestiona_Error("Impresion_Ahora._MandaEmail", "PATH de Listados no configurado", True, True, False, Nothing)
                Return False
            End If

            ' Ensures a trailing backslash so names can be appended directly, for example
            ' "D:\List" becomes "D:\List\".
            If Right(PathListados, 1) <> "\" Then
                PathListados = PathListados & "\"
            End If

            ' En caso de que HAYA contacto de incidencias, debemos tener todos los datos del servidor de correo
            If Not IsBlank(Mail_Incidencias) And (IsBlank(Servidor_Correo) Or IsBlank(Cuenta_Correo)) Then
                ' An incident contact is only usable if the general server and account are both
                ' set. The And/Or operators evaluate every IsBlank call, and the result is the
                ' same either way.
                Call Gestiona_Error("Impresion_Ahora._MandaMail", "Se deben configurar los parámetros de correo electrónico para poder avisar al contacto de incidencias", True, False, False, Nothing)
                Return False
            End If

            '--------------------------------------------------------------------------------------------------
            ' Generamos los correos automáticos para las facturas (sólo se efectuan para el tipo documento 1)
            '--------------------------------------------------------------------------------------------------
            sql = "SELECT ISNULL(COUNT(1),0) FROM vEnvios_Mail_Automatico" & If(My.Settings.IdEmpresa = -1, "", " WHERE IdEmpresa = " & My.Settings.IdEmpresa)
            ' With no pending rows for the configured company (or for all companies when IdEmpresa
            ' is -1), the run ends successfully before any grouping work.
            If CInt(pCn.DameValorCampo(sql, "")) = 0 Then Return True

            '--------------------------------------------------------------
            ' Generamos los filtros propios para la empresa y delegación
            '--------------------------------------------------------------
            Dim fEmpresaDelegacion As String = ""
            ' Builds the company/delegation filter. For example, IdEmpresa 3 and IdDelegacion 5
            ' give "IdEmpresa = 3 AND IdDelegacion = 5", IdEmpresa -1 and IdDelegacion 5 give
            ' "IdDelegacion = 5", and -1 for both leaves the filter empty.
            If My.Settings.IdEmpresa <> -1 Then fEmpresaDelegacion = "IdEmpresa = " & My.Settings.IdEmpresa
            If My.Settings.IdDelegacion <> -1 Then
                If fEmpresaDelegacion.Length > 0 Then
                    fEmpresaDelegacion &= " AND IdDelegacion = " & My.Settings.IdDelegacion
                Else
                    fEmpresaDelegacion = "IdDelegacion = " & My.Settings.IdDelegacion
                End If
            End If
            '--------------------------------------------------------------


            '----------------------------------------------------------------------
            'Se comprueba si se utiliza la autenticacion mediante OAUth2 o no    '
            'si es así se carga la información necesario para la conexión OAuth2 '
            '----------------------------------------------------------------------
            Try
                ' Any exception while loading OAuth2 data is swallowed and pOAuth2 is forced to
                ' False, so sending falls back to the account and password settings.
                Call CargaDatosOAuth2()
            Catch
                pOAuth2 = False
            End Try

            '---------------------------------------------------------------------------------------------
            ' correo de envío por cuenta de los empleados se agrupan los envíos por idEmpleado
            ' en caso de que el parámetro no esté informado
            '----------------------------------------------------------------------------------------------
            If Envio_Cuenta_Empleado Then
                ' Contains is a plain substring test on the configured column list. When employee
                ' accounts are used, IdEmpleado is added so each group has a single sender; for
                ' example "IdCliente" becomes "IdCliente, IdEmpleado".
                If Not Agrupacion_Correo.Contains("IdEmpleado") Then
                    ' When nothing was configured, the grouping becomes exactly "IdEmpleado". This
                    ' value later selects the per-document send path, not the per-group one.
                    If IsBlank(Agrupacion_Correo) Then
                        Agrupacion_Correo = "IdEmpleado"
                    Else
                        Agrupacion_Correo = Agrupacion_Correo & ", IdEmpleado"
                    End If
                End If
            End If

            Try
                If IsBlank(Agrupacion_Correo) Then
                    ' With no grouping, "SELECT NULL" yields a single row, so the outer loop runs
                    ' once and the inner query uses only the company/delegation filter.
                    driConf = pCn.OpenDataTable("SELECT NULL", _pError)
                Else
                    ' The configured column list is placed directly into SELECT DISTINCT. Each
                    ' distinct combination of values becomes one group, and each group is one
                    ' batch of mails.
                    driConf = pCn.OpenDataTable("SELECT DISTINCT " & Agrupacion_Correo & " FROM vEnvios_Mail_Automatico" & If(fEmpresaDelegacion.Length = 0, "", " WHERE " & fEmpresaDelegacion), _pError)
                End If

            Catch ex As Exception
                ' An unparseable column list raises an exception here. The run is then stopped
                ' before any row is processed.
                Call Gestiona_Error("Impresion_Ahora._MandaEmail", "Error al parsear la configuración de agrupación de campos.", True, True, False, Nothing)
                Return False
            End Try

            iCount = 0

            ' driConf.Columns matches the grouping columns, so each column/value pair of drConf
            ' becomes one equality condition in the inner query.
            For Each drConf As DataRow In driConf.Rows
                Dim sSelect As String = "SELECT * FROM vEnvios_Mail_Automatico"
                If Num_Fac_Envio > 0 Then
                    ' TOP limits each group's query to Num_Fac_Envio rows. The overall cap is
                    ' still enforced through iCount across groups.
                    sSelect = "SELECT TOP " & Num_Fac_Envio & " * FROM vEnvios_Mail_Automatico"
                End If

                If IsBlank(Agrupacion_Correo) Then
                    driFiltros = pCn.OpenDataTable(sSelect & If(fEmpresaDelegacion.Length = 0, "", " WHERE " & fEmpresaDelegacion), _pError)
                Else
                    Dim wParam As String = ""
                    For Each dc As DataColumn In driConf.Columns
                        ' Null group values need IS NULL, because "= NULL" matches no row. String
                        ' values are written with SQLString and other types with CStr.
                        If IsDBNull(drConf(dc.ColumnName)) Then
                            wParam &= " AND " & dc.ColumnName & " IS NULL"
                        ElseIf dc.DataType Is GetType(String) Then
                            wParam &= " AND " & dc.ColumnName & " = " & SQLString(drConf(dc.ColumnName))
                        Else
                            wParam &= " AND " & dc.ColumnName & " = " & CStr(drConf(dc.ColumnName))
                        End If
                    Next
                    ' Substring(5) removes the leading " AND " (five characters). For example, "
                    ' AND IdEmpleado = 7 AND Serie IS NULL" becomes " WHERE IdEmpleado = 7 AND
                    ' Serie IS NULL".
                    wParam = " WHERE " & wParam.Substring(5)
                    If fEmpresaDelegacion.Length > 0 Then
                        wParam &= " AND " & fEmpresaDelegacion
                    End If

                    driFiltros = pCn.OpenDataTable(sSelect & wParam, _pError)
                End If


                ' MailBody collects the TextoPie footers of the documents that go into one mail,
                ' joined with "<br/>". It is reset for each group.
                MailBody = ""
                '----------------------------------------------------------
                ' Leemos cada uno de los objetos y documentos pendientes
                '----------------------------------------------------------
                For Each dr In driFiltros.Rows
                    ' These per-document outputs are reset for each row, so a failed row cannot
                    ' pass the file names or Id of the previous row to the cleanup or attachment
                    ' code.
                    sTipo = ""
                    sError = ""
                    FicheroDocumento = ""
                    FicheroMail = ""
                    pFichero = ""
                    Listado = ""
                    Fichero_Listado = ""
                    IdDocumentoGenerado = 0
                    idEmpleado = -1

                    idDelegacion = CInt(dr("IdDelegacion"))
                    ' The company is taken from the row's delegation, not from My.Settings, and it
                    ' is then passed to the signing and EnviarMail calls.
                    id_Empresa = CInt(pCn.DameValorCampo("SELECT IdEmpresa FROM Delegaciones WHERE IdDelegacion = " & idDelegacion, ""))


                    '----------------------------------------------
                    ' Inicializamos los parámetros de generación
                    '----------------------------------------------
                    sFrom = dr("Objeto").ToString
                    ' CInt throws on a null value. A null in any of these columns ends the whole
                    ' run through the outer Catch instead of skipping only this row.
                    idDocObjeto = CInt(dr("IdDocObjeto"))
                    IdDoc = CInt(dr("IdDoc"))
                    Tipo_Factura = CInt(dr("Tipo_Factura"))
                    TipoEnvio = CInt(dr("Tipo_Envio"))

                    '-----------------------------------------------
                    ' Sólo tratamos el mensaje si tiene clasificación
                    '-----------------------------------------------
                    If dr("IdClasificacion").Equals(DBNull.Value) Then
                        sError = "No se ha definido la clasificación del documento a generar"
                        ' The row is logged with its data and skipped. Later rows in the group are
                        ' still processed.
                        Call Gestiona_Error("Impresion_Ahora._MandaEmail.EnviaXML", sError, True, False, False, dr, "Registro sin clasificación", sError)
                        Continue For
                    End If

                    IdClasificacion = CInt(dr("IdClasificacion"))

                    sDescrip = dr("Descrip").ToString

                    ' A description is required because it is passed to document generation and
                    ' used to build the attachment name.
                    If IsBlank(sDescrip) Then
                        Call Gestiona_Error("Impresion_Ahora._MandaEmail", "Error: No hay descripción establecida.", True, False, False, dr, "Error al procesar registro", "No hay descripción establecida")
                        Continue For
                    End If

                    idEmpleado = CInt(dr("IdEmpleado"))

                    'comprobamos si se envia el correo por cuenta de los empleados
                    If Envio_Cuenta_Empleado Then
                        'enviamos el correo de la cuenta del botonero
                        Call ObtenerConfiguracionEnvioEmpleado(idEmpleado, _Servidor, _Contacto, _Password, _Cuenta, _TipoSMTP)

                        If Not pOAuth2 Then
                            ' Without OAuth2, a partial employee configuration is replaced
                            ' completely by the general settings, so server, account, contact,
                            ' password and SMTP type always come from one source. With OAuth2,
                            ' only a missing account falls back.
                            If _Servidor = "" OrElse _Contacto = "" OrElse _Cuenta = "" Then
                                _Servidor = Servidor_Correo
                                _Cuenta = Cuenta_Correo
                                _Contacto = Usuario_Correo
                                _Password = Contraseña_Correo
                                _TipoSMTP = TipoSMTP
                            End If
                        Else
                            If _Cuenta = "" Then _Cuenta = Cuenta_Correo
                        End If

                    Else

                        ' Without employee accounts, every row uses the general settings read at
                        ' the start.
                        _Servidor = Servidor_Correo
                        _Cuenta = Cuenta_Correo
                        _Contacto = Usuario_Correo
                        _Password = Contraseña_Correo
                        _TipoSMTP = TipoSMTP


                    End If

                    '-------------------------------------------------------
                    'validamos si el envio se hace en PDF o en xml 
                    '--------------------------------------------------------
                    If CInt(pCn.DameValorCampo("SELECT COUNT(1) FROM vEnvios_Mail_Objetos_TipoEnvio WHERE Objeto= " & SQLString(sFrom), "")) > 0 Then
                        esPdfFirmado = True
                    Else
                        esPdfFirmado = False
                    End If

                    '---------------------------------------------------------------------------------
                    ' Generación de envíos en formato XML
                    '----------------------------------------------------------------------------------
                    If esPdfFirmado Then

                        '-----------------------------------
                        ' validamos si esSensei esta activa
                        '-----------------------------------
                        If esSensei Then
                            ' When esSensei is active, EnviarMail always receives send type 2 for
                            ' these rows, whatever Tipo_Envio held.
                            TipoEnvio = 2
                            Tipo_Factura = 1
                        End If


                        '-------------------------
                        'Se obtiene el id_doc 
                        '-------------------------
                        Dim sError_AUX As String = ""
                        IdDoc = CInt(dr("IdDoc"))
                        ' The True argument and the row are passed to ValidarEnvioMail. A rejected
                        ' row is logged with the returned text and skipped without being marked as
                        ' sent.
                        If Not ValidarEnvioMail(dr, True, sError_AUX) Then
                            Call Gestiona_Error("Impresion_Ahora._MandaEmail", sError_AUX, True, False, False, dr, "Error al procesar registro", sError_AUX)
                            Continue For
                        End If


                        If EnviarMail(dr, TipoEnvio, id_Empresa) Then
                            ' Only a successful EnviarMail marks the pending row as sent and
                            ' counts toward Num_Fac_Envio. A failure is logged and leaves the row
                            ' unmarked.
                            pCn.ExecuteSql("UPDATE Envios_Mail_Pendientes SET Enviado = 1 WHERE IdDoc=" & IdDoc)
                            iCount += 1

                            If Num_Fac_Envio <> 0 Then
                                ' iCount runs across all groups and stops this group once it
                                ' reaches Num_Fac_Envio. The same test after the group ends the
                                ' outer loop.
                                If iCount >= Num_Fac_Envio Then
                                    Exit For
                                End If
                            End If
                        Else
                            Call Gestiona_Error("Impresion_Ahora._MandaEmail", "Error en el envío", True, False, False, dr, "Error al procesar registro", "Error en el envío")
                        End If

                    Else
                        '-------------------------------------------------
                        ' Generación de envíos a nivel de PDF y objeto
                        '------------------------------------------------
                        If Tipo_Factura = 1 Then

                            '--------------------------------------------
                            ' En este tipo tenemos que utilizar listado
                            '--------------------------------------------
                            TextoAsunto = dr("TextoCab").ToString
                            ' For listing-based documents, the mail subject comes from TextoCab. A
                            ' row without it is skipped before any file is generated.
                            If IsBlank(TextoAsunto) Then
                                Call Gestiona_Error("Impresion_Ahora._MandaEmail.EnviaXML", "Error: No hay texto de asunto establecido.", True, False, False, dr, "Error al procesar registro", "No hay texto de asunto establecido")
                                Continue For
                            End If


                            Mail_TextoPie = dr("TextoPie").ToString

                            ' The footer is required because it is the only per-document text
                            ' added to MailBody.
                            If IsBlank(Mail_TextoPie) Then
                                Call Gestiona_Error("Impresion_Ahora._MandaEmail.EnviaXML", "Error: No hay texto de mensaje establecido.", True, False, False, dr, "Error al procesar registro", "No hay texto de asunto establecido")
                                Continue For
                            End If


                            Mail_Firma = dr("TextoFirma").ToString
                            Mail_TextoEntrada = dr("TextoEntrada").ToString


                            ' This checks the general server and account even when an employee
                            ' account was chosen above.
                            If IsBlank(Servidor_Correo) Or IsBlank(Cuenta_Correo) Then
                                Call Gestiona_Error("Impresion_Ahora._MandaMail", "Se deben configurar los parámetros de correo electrónico de la aplicación para poder enviar el documento", True, True, False, dr, "Error de configuración", "Se deben configurar los parámetros de correo electrónico de la aplicación para poder enviar el documento")
                                Continue For
                            End If

                            sTo = dr("EMAIL").ToString.Replace(";", ",").Replace(" ", "")
                            sTo = sTo.Trim(",".ToCharArray)

                            If IsBlank(sTo) Then
                                sError = "Se debe añadir un email al contacto o al cliente como destinatario del correo"
                                Call Gestiona_Error("Impresion_Ahora._MandaEmail", "Error con el email de contacto: Se debe añadir un email al contacto o al cliente como destinatario de la factura", True, False, False, dr, "Error con el email de destino", sError)
                                Continue For
                            End If

                            ' Copy and blind-copy addresses are normalised the same way but may
                            ' stay empty.
                            sCC = dr("Email_CC").ToString.Replace(";", ",").Replace(" ", "")
                            sCC = sCC.Trim(",".ToCharArray)
                            sCCO = dr("Email_CCO").ToString.Replace(";", ",").Replace(" ", "")
                            sCCO = sCCO.Trim(",".ToCharArray)

                            Listado = dr("Listado").ToString

                            If Listado.Length = 0 Then
                                sError = "No se ha asignado un listado al objeto a enviar"
                                Call Gestiona_Error("Impresion_Ahora._MandaEmail", sError, True, False, False, dr, "Listado no informado", sError)
                                Continue For
                            End If

                            ' WHEREList is the record selection handed to ImprimirGenerarPDF. An
                            ' empty condition skips the row.
                            sWhere = dr("WHEREList").ToString

                            If sWhere.Length = 0 Then
                                sError = "No se ha asignado una condición de impresión al listado"
                                Call Gestiona_Error("Impresion_Ahora._MandaEmail", sError, True, False, False, dr, "Condición listado no informada", sError)
                                Continue For
                            End If

                            sTipo = "Acrobat"

                            ' The listing name is looked up in CEESI_Listados to get its file. A
                            ' listing without a file skips the row.
                            sql = "SELECT Fichero FROM CEESI_Listados WHERE Listado=" & SQLString(Listado)

                            Fichero_Listado = pCn.DameValorCampo(sql, "").ToString
                            If Len(Fichero_Listado) = 0 Then
                                sError = "No hay un fichero asignado al listado " & Listado
                                Call Gestiona_Error("Impresion_Ahora._MandaEmail", sError, True, False, False, dr, "Fichero no informado", sError)
                                Continue For
                            End If

                            ' A leading backslash is removed before joining. For example,
                            ' "\Fact\F1" with PathListados "D:\List\" gives "D:\List\Fact\F1".
                            If Left(Fichero_Listado, 1) = "\" Then
                                Fichero_Listado = Right(Fichero_Listado, Len(Fichero_Listado) - 1)
                            End If

                            Fichero_Listado = PathListados & Fichero_Listado
                        Else
                            '----------------------------------------------------------------------
                            ' En este tipo de envío tenemos que utilizar PDF para el objeto
                            '----------------------------------------------------------------------
                            sTipo = "Fichero"
                            ' Rows that are not type 1 need a report and its parameters. A missing
                            ' value is logged and the row skipped.
                            If dr("IdInforme").Equals(DBNull.Value) Then
                                Dim sError2 As String = "No se ha definido el informe para la generación del documento"
                                Call Gestiona_Error("Impresion_Ahora._MandaEmail.EnviaXML", sError2, True, True, False, dr, "Registro sin informe", sError2)
                                Continue For
                            End If

                            idInforme = CInt(dr("IdInforme"))

                            If IsBlank(dr("ParametrosInforme")) Then
                                Dim sError2 As String = "No se han definido los parametros para la generación del informe"
                                Call Gestiona_Error("Impresion_Ahora._MandaEmail.EnviaXML", sError2, True, True, False, dr, "Registro sin parámetros de informe", sError2)
                                Continue For
                            End If

                        End If

                        '-----------------------------------------------------------'
                        ' Generamos el PDF en el servidor CERTIFICANDO
                        '------------------------------------------------------------'
                        Dim sFromDocumento As String = sFrom
                        ' Invoices flagged as Deudor are generated under the "Facturas_Deudores"
                        ' object. sFrom itself stays "Facturas" for the later queries and the PDF
                        ' call.
                        If sFromDocumento = "Facturas" Then
                            If CBool(pCn.DameValorCampo($"SELECT Deudor FROM Facturas_Cli_Cab WHERE IdDoc={idDocObjeto}", "")) Then
                                sFromDocumento = "Facturas_Deudores"
                            End If
                        End If

                        ' GeneraDocumento receives the output variables for the document path,
                        ' mail file, error text and the new Documentos_CEESI Id. On failure the
                        ' row is only logged and does not count toward Num_Fac_Envio.
                        If Not GeneraDocumento(sFromDocumento, idDocObjeto, sTipo, IdClasificacion, sDescrip, FicheroDocumento, FicheroMail, Tipo_Factura, TipoEnvio, sError, IdDocumentoGenerado) Then
                            Call Gestiona_Error("Impresion_Ahora._MandaEmail.pGenerar_Documento_Mail", "Error generando documento", True, False, False, dr, "Error Generando Documento", sError)
                        Else
                            ' A new Registro is created for each document, because the list keeps
                            ' a reference to every entry added.
                            Enviar_Registro = New Registro
                            ' Tipo_Factura 1 follows the listing/PDF path. Any other value, which
                            ' comes from the report branch above, follows the XML path.
                            If Tipo_Factura = 1 Then '---------- GENERAR DOCUMENTO FIRMADO ---------------
                                If sFrom = "Facturas" Then
                                    IdFactura = CInt(pCn.DameValorCampo("SELECT IdFactura FROM Facturas_Cli_Cab WHERE IdDoc=" & idDocObjeto, ""))
                                End If

                                '-------------------------------
                                ' Se comprueba si se debe firmar
                                '------------------------------

                                If TipoEnvio = 1 Then
                                    ' When signing, the PDF is first rendered to a "_SF.PDF" name
                                    ' and the signed result is written to FicheroDocumento. The unsigned
                                    ' file is deleted afterwards. Example: "C:\Docs\F001.pdf"
                                    ' becomes "C:\Docs\F001_SF.PDF". The Left(..., Len-4) cut
                                    ' assumes a dot plus a three-letter extension.
                                    pFichero = Left(FicheroDocumento, Len(FicheroDocumento) - 4) & "_SF.PDF"
                                Else
                                    pFichero = FicheroDocumento
                                End If

                                If Not ValidaRutaCompleta(FicheroDocumento, _pError) Then
                                    ' IdDocumentoGenerado is the Id of the Documentos_CEESI row for this
                                    ' document. Every failure path below deletes that row and the
                                    ' files written so far, so a document that was not sent leaves
                                    ' no record and can be generated again on the next run.
                                    sql = "DELETE FROM Documentos_CEESI WHERE Id=" & IdDocumentoGenerado
                                    pCn.ExecuteSql(sql)
                                    ' When ValidaRutaCompleta gives no message, the document path
                                    ' itself is logged as the detail.
                                    If IsBlank(_pError) Then _pError = FicheroDocumento
                                    Call Gestiona_Error("Impresion_Ahora._MandaEmail.ValidaRutaCompleta", "Error Creando Directorio", True, False, False, dr, "Error Creando Directorio", _pError)
                                    Continue For
                                End If

                                '-----------------------------
                                ' Se genera el fichero PDF
                                '-----------------------------
                                If Not ImprimirGenerarPDF(sDescrip, sFrom, sWhere, Fichero_Listado, pFichero, _pError) Then
                                    sql = "DELETE FROM Documentos_CEESI WHERE Id=" & IdDocumentoGenerado
                                    pCn.ExecuteSql(sql)
                                    BorraFichero(FicheroMail)
                                    BorraFichero(pFichero)
                                    AmpliarMensajeError(_pError, sFrom, idDocObjeto)
                                    Call Gestiona_Error("Impresion_Ahora._MandaEmail.ImprimirGenerarPDF", "Error generando PDF", True, False, False, dr, "Error Generando PDF", _pError)
                                    Continue For
                                End If


                                If TipoEnvio = 1 Then
                                    '-----------------------------
                                    ' Se llama a firmar
                                    '-----------------------------
                                    If Not Firma_Documento(id_Empresa, pFichero, FicheroDocumento, dr, _pError) Then
                                        pCn.ExecuteSql("DELETE FROM Documentos_CEESI WHERE Id=" & IdDocumentoGenerado)
                                        BorraFichero(pFichero)
                                        Call AmpliarMensajeError(_pError, sFrom, idDocObjeto)
                                        Call Gestiona_Error("Impresion_Ahora._MandaEmail.Firma_Documento", "Error generando Firma Documento", True, True, False, dr, "Error Firmando Documento", _pError)
                                        Continue For
                                    Else
                                        Call BorraFichero(pFichero)
                                    End If
                                End If

                                ' Only PDFs that were fully generated, and signed when required,
                                ' reach the send list.
                                Enviar_Registro.FicheroEmail = FicheroMail
                                Enviar_Registro.IdDocumento = IdDocumentoGenerado
                                Enviar_Registro.IdDocObjeto = idDocObjeto
                                Enviar_Registro.FicheroDocumento = FicheroDocumento
                                Enviar_Registro.IdDoc = IdDoc

                                If Not IsBlank(sDescrip) AndAlso Not IsBlank(FicheroDocumento) Then
                                    Enviar_Registro.Descrip = Path.GetDirectoryName(FicheroDocumento) & "\"
                                    Enviar_Registro.Descrip &= QuitarCaracteresEspeciales(sDescrip, ":<>/*?\")
                                    Enviar_Registro.Descrip &= Path.GetExtension(FicheroDocumento)
                                End If

                                Enviar_Registro.Objeto = sFrom

                                ' Footers are joined per mail, so two documents with footers "A"
                                ' and "B" give "A<br/>B".
                                If MailBody = "" Then
                                    MailBody &= Mail_TextoPie
                                Else
                                    MailBody &= "<br/>" & Mail_TextoPie
                                End If

                                Lista_Registros_Individual.Add(Enviar_Registro)

                            Else '---------- GENERAR DOCUMENTO XML ---------------
                                ' The XML is written next to FicheroDocumento with the extension changed
                                ' to .xml.
                                pFichero = System.IO.Path.ChangeExtension(FicheroDocumento, "xml")
                                ' The XML path always looks up the invoice by the object's IdDoc,
                                ' whatever the object is.
                                IdFactura = CInt(pCn.DameValorCampo("SELECT IdFactura FROM Facturas_Cli_Cab WHERE IdDoc=" & idDocObjeto, ""))

                                ' If the path cannot be created, the document file is removed
                                ' along with its Documentos_CEESI row.
                                If Not ValidaRutaCompleta(FicheroDocumento, _pError) Then
                                    sql = "DELETE FROM Documentos_CEESI WHERE Id=" & IdDocumentoGenerado
                                    pCn.ExecuteSql(sql)
                                    BorraFichero(FicheroDocumento)
                                    Call Gestiona_Error("Impresion_Ahora._MandaEmail.ValidaRutaCompleta", "Error Creando Directorio", True, True, False, dr, "Error Creando Directorio", _pError)
                                    Continue For
                                End If

                                ' The XML is built from the pending row's IdDoc and written to the
                                ' .xml path.
                                If Not GeneraXML(pFichero, IdDoc, _pError) Then
                                    sql = "DELETE FROM Documentos_CEESI WHERE Id=" & IdDocumentoGenerado
                                    pCn.ExecuteSql(sql)
                                    BorraFichero(pFichero)
                                    Call AmpliarMensajeError(_pError, sFrom, idDocObjeto)
                                    Call Gestiona_Error("Impresion_Ahora._MandaEmail.GeneraXML", "Error generando fichero XML", True, True, False, dr, "Error Generando XML", _pError)
                                    Continue For
                                End If

                                ' Only Tipo_Factura 2 goes through FirmaXML. On failure, both the
                                ' XML and the document file are removed.
                                If Tipo_Factura = 2 Then
                                    If Not FirmaXML(FicheroDocumento, pFichero, id_Empresa, _pError) Then
                                        sql = "DELETE FROM Documentos_CEESI WHERE Id=" & IdDocumentoGenerado
                                        pCn.ExecuteSql(sql)
                                        BorraFichero(pFichero)
                                        BorraFichero(FicheroDocumento)
                                        Call AmpliarMensajeError(_pError, sFrom, idDocObjeto)
                                        Call Gestiona_Error("Impresion_Ahora._MandaEmail.FirmaXML", "Error Firmando fichero XML", True, True, False, dr, "Error Firmando XML", _pError)
                                        Continue For
                                    End If

                                End If

                                '------------------------------
                                ' Se envía el fichero XML
                                '------------------------------
                                Select Case TipoEnvio
                                    ' Send types 0 and 2 go through EnviaXML, and types 1 and 3
                                    ' copy the file to a folder under sDescrip. Any other value
                                    ' runs neither branch and goes straight to marking the row as
                                    ' sent.
                                    Case 0, 2
                                        If Not EnviaXML(_pError) Then
                                            sql = "DELETE FROM Documentos_CEESI WHERE Id=" & IdDocumentoGenerado
                                            pCn.ExecuteSql(sql)
                                            BorraFichero(FicheroDocumento)
                                            Call AmpliarMensajeError(_pError, sFrom, idDocObjeto)
                                            Call Gestiona_Error("Impresion_Ahora._MandaEmail.EnviaXML", "Error enviando fichero XML", True, True, False, dr, "Error Enviando XML", _pError)
                                            Continue For
                                        End If

                                    Case 1, 3
                                        If Not CopiaXML(FicheroDocumento, sDescrip, _pError) Then
                                            ' For a failed copy, the Documentos_CEESI row and the
                                            ' file are only removed when IdDocumentoGenerado is positive.
                                            If IdDocumentoGenerado > 0 Then
                                                sql = "DELETE FROM Documentos_CEESI WHERE Id=" & IdDocumentoGenerado
                                                pCn.ExecuteSql(sql)
                                                BorraFichero(FicheroDocumento)
                                            End If

                                            Call AmpliarMensajeError(_pError, sFrom, idDocObjeto)
                                            Call Gestiona_Error("Impresion_Ahora._MandaEmail.EnviaXML", "Error copiando fichero XML a carpeta", True, True, False, dr, "Error copiando XML a carpeta", _pError)
                                            Continue For
                                        End If
                                End Select
                                ' The XML path marks the pending row as sent once sending or
                                ' copying succeeded. The PDF path does not update it here.
                                pCn.ExecuteSql("UPDATE Envios_Mail_Pendientes SET Enviado = 1 WHERE IdDoc=" & IdDoc)

                            End If
                            '-----------------------------------------------------
                            ' Se comprueba si se debe generar  y enviar el mail
                            '--------------------------------------------------


                            iCount += 1
                            '---------------------------
                            ' Generamos el mail o movemos el xml
                            '---------------------------

                            'Si es agrupa por empleado que mande los correos por lotes?(AGRUPADO)
                            If IsBlank(Agrupacion_Correo) OrElse Agrupacion_Correo = "IdEmpleado" Then
                                'Eñ correo se enviará directamente(SIN AGRUPAR)
                                If esSensei Then
                                    ' Per-document sending is used when there is no grouping or
                                    ' the grouping is only IdEmpleado. An attachment failure is
                                    ' logged but does not skip the send that follows.
                                    If Not SenseiArchivosAdjuntos(IdDoc, FicheroMail, dr, Lista_Registros_Individual, _pError) Then
                                        Call Gestiona_Error("Impresion_Ahora._MandaEmail.ArchivosAdjuntos", "Error adjuntando los archivos al correo", True, True, False, dr, "Error adjuntando los archivos al correo", _pError)
                                    End If
                                Else
                                    'Enviamos por login y password para el resguardo
                                    If Not EstandarArchivosAdjuntos(IdDoc, FicheroMail, dr, Lista_Registros_Individual, _pError) Then
                                        Call Gestiona_Error("Impresion_Ahora._MandaEmail.ArchivosAdjuntos", "Error adjuntando los archivos al correo", True, True, False, dr, "Error adjuntando los archivos al correo", _pError)
                                    End If
                                End If

                                ' A non-empty list means the attachments were prepared. Clearing
                                ' it and the body after sending keeps the next document from
                                ' resending the same files and footers.
                                If Lista_Registros_Individual.Count <> 0 Then
                                    'Se han adjuntado los archivos del envío correcto
                                    Call enviarYaEmail(sTo, sCC, sCCO, TextoAsunto, Mail_TextoEntrada & "<br>" & MailBody & "<br>" & Mail_Firma, _Servidor, _Cuenta, _Contacto, _Password, _TipoSMTP, Lista_Registros_Individual, dr, _pError)
                                    'Se envia el correo y se borra la lista por si es agrupado que no se repitan los mismos archivos
                                    Call Lista_Registros_Individual.Clear()
                                    MailBody = ""
                                End If

                                ' This Exit For leaves only the row loop. The same test after the
                                ' group then ends the group loop.
                                If Num_Fac_Envio <> 0 Then
                                    If iCount >= Num_Fac_Envio Then
                                        Exit For
                                    End If
                                End If
                            End If

                        End If
                    End If
                Next


                'Si la lista llego a cargar elementos es porque se les adjuntaron los archivos PDF
                If Lista_Registros_Individual.Count <> 0 Then
                    'Depende de si se envia por sensei o por el sistema actual
                    If esSensei Then
                        ' Documents collected over a whole group are sent in one mail. Recipients,
                        ' subject, IdDoc, FicheroMail and dr all come from the last row processed,
                        ' so every row in a group is taken to share them.
                        If Not SenseiArchivosAdjuntos(IdDoc, FicheroMail, dr, Lista_Registros_Individual, _pError) Then
                            Call Gestiona_Error("Impresion_Ahora._MandaEmail.ArchivosAdjuntos", "Error adjuntando los archivos al correo", True, True, False, dr, "Error adjuntando los archivos al correo", _pError)
                        End If

                    Else
                        'Las Facturas se envían con login y password normales
                        If Not EstandarArchivosAdjuntos(IdDoc, FicheroMail, dr, Lista_Registros_Individual, _pError) Then
                            Call Gestiona_Error("Impresion_Ahora._MandaEmail.ArchivosAdjuntos", "Error adjuntando los archivos al correo", True, True, False, dr, "Error adjuntando los archivos al correo", _pError)
                        End If
                    End If

                    '------------------------------------------------------------
                    'se envia el correo en caso de que sea agrupado y se borra
                    ' la lista por si hay más facturas que no se repitan los elementos
                    '-------------------------------------------------------------
                    Call enviarYaEmail(sTo, sCC, sCCO, TextoAsunto, Mail_TextoEntrada & "<br>" & MailBody & "<br>" & Mail_Firma, _Servidor, _Cuenta, _Contacto, _Password, _TipoSMTP, Lista_Registros_Individual, dr, _pError)

                    ' After the group mail, the file at each entry's Descrip path is removed.
                    ' File.Delete does not throw when that file does not exist.
                    For Each regEnviado As Registro In Lista_Registros_Individual
                        If Not IsBlank(regEnviado.Descrip) Then System.IO.File.Delete(regEnviado.Descrip)
                    Next

                    ' Clearing here keeps the next group from resending these entries.
                    Call Lista_Registros_Individual.Clear()

                End If

                ' Stops processing further groups once the global count has reached Num_Fac_Envio.
                If Num_Fac_Envio <> 0 Then
                    If iCount >= Num_Fac_Envio Then
                        Exit For
                    End If
                End If


            Next

            ' driFiltros only holds the table of the last group at this point.
            If driFiltros IsNot Nothing Then driFiltros.Dispose()
            driConf.Dispose()

            ' True is returned even if some rows failed, because those failures were only reported
            ' row by row.
            Return True

        Catch ex As Exception
            ' The exception text is logged, and the function ends without a Return, so it yields
            ' False.
            Call Gestiona_Error("Impresion_Ahora._MandaEmail", ex.Message, True, False, False, Nothing)
        Finally
            ' The connection is closed on every path, including the early returns and after an
            ' exception.
            pCn.Desconectar(_pError)
        End Try


    End Function

End Class
