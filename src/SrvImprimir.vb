Imports System.IO
Imports DevExpress.DataAccess.Sql
Imports System.Configuration

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Public Class SrvImprimir
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Event IDs passed to LogServicio.WriteEntry so entries can be told apart by kind: 1 marks
    ''' errors, 2 marks starts and received commands, and 3 marks stops.
    ''' </summary>
    Private Const LOG_ERROR As Integer = 1
    Private Const LOG_INICIO As Integer = 2
    Private Const LOG_FIN As Integer = 3

    ''' <summary>
    ''' Report application object, created on the first call to ImprimirEnviarObjeto and then reused
    ''' for every later report the service prints.
    ''' </summary>
    Private pCrApp As CRAXDDRT.Application
    ''' <summary>
    ''' Polling timer. Each callback disposes it before working and _inicializaTodo creates a new
    ''' one at the end, so Frecuencia acts as the pause between the end of one run and the start of
    ''' the next, not as a fixed schedule.
    ''' </summary>
    Private _timer As Threading.Timer
    ''' <summary>
    ''' Error text passed ByRef to connection and report calls. It keeps whatever the last failing
    ''' call wrote, and both the pipe thread and the timer callback write to it.
    ''' </summary>
    Private _pError As String = ""

    Private Shared pLog As String = "Impresión Ahora"
    ''' <summary>
    ''' Current pipe instance, replaced on each loop iteration. It is kept in a field so OnStop can
    ''' reach it.
    ''' </summary>
    Private pPipeServer As System.IO.Pipes.NamedPipeServerStream
    ''' <summary>
    ''' Schema object carried between pipe requests. It is copied into each new Procesos before the
    ''' job and copied back afterwards, so later requests can reuse what an earlier one loaded.
    ''' </summary>
    Private pDBSchemaCacheado As DBSchema

    Protected Overrides Sub OnStart(ByVal args() As String)


        Try

            ' Creación de log
            Me.CreaEventLog()
            ' CreaEventLog must run before this first entry, because it sets the Source and Log
            ' that WriteEntry depends on.
            Me.LogServicio.WriteEntry("Servicio iniciado", EventLogEntryType.Information, LOG_INICIO)

            ' Starts the timer for the periodic jobs before the pipe listener exists, so scheduled
            ' work runs even if no client ever connects.
            Me.Inicializa()

            ' The pipe loop blocks in WaitForConnection, so it gets its own thread. As a
            ' background thread it does not keep the process alive once the service stops.
            Dim serverThread As Threading.Thread = New Threading.Thread(AddressOf StartNamedPipeServer)
            serverThread.IsBackground = True
            serverThread.Start()

        Catch ex As Exception
            ' Any startup failure is only logged, so the service controller still sees the start
            ' as successful.
            Me.LogServicio.WriteEntry("Error iniciando servicio: " & ex.Message, EventLogEntryType.Error, LOG_ERROR)
        End Try

    End Sub
    ''' <summary>
    ''' Serves commands over a named pipe whose name is the ServiceName app setting, reading one
    ''' line per connection. "SEND" runs the pending-mail job, and a line containing "TEST " sends a
    ''' test mail. A line containing "FRECUENCY" plus a number stores a new timer period. An
    ''' exception anywhere ends the loop, and no more commands are read until the service restarts.
    ''' </summary>
    Private Sub StartNamedPipeServer()

        Dim pPipeName As String = ConfigurationManager.AppSettings("ServiceName")

        Try
            ' The ACL grants read/write to everyone and full control to the account the service
            ' runs as. It denies the network logon SID, which blocks clients that connect through
            ' a network logon.
            Dim pipeAcl As New System.IO.Pipes.PipeSecurity()
            Dim pipeSd As System.Security.Principal.SecurityIdentifier = New System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.WorldSid, Nothing)
            Dim pipeAce As System.IO.Pipes.PipeAccessRule = New System.IO.Pipes.PipeAccessRule(pipeSd, Pipes.PipeAccessRights.ReadWrite, System.Security.AccessControl.AccessControlType.Allow)
            pipeAcl.AddAccessRule(pipeAce)
            Dim pipeOwnerSd As System.Security.Principal.SecurityIdentifier = System.Security.Principal.WindowsIdentity.GetCurrent().User
            pipeAcl.AddAccessRule(New System.IO.Pipes.PipeAccessRule(pipeOwnerSd, Pipes.PipeAccessRights.FullControl, System.Security.AccessControl.AccessControlType.Allow))
            Dim pipeNetworkSd As System.Security.Principal.SecurityIdentifier = New System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.NetworkSid, Nothing)
            pipeAcl.AddAccessRule(New System.IO.Pipes.PipeAccessRule(pipeNetworkSd, Pipes.PipeAccessRights.FullControl, System.Security.AccessControl.AccessControlType.Deny))

            While True
                ' Up to 10 instances may share the name, but the loop creates only one at a time.
                ' A second client waits until the current connection is closed at the end of the
                ' iteration. Zero buffer sizes let the system pick them.
                pPipeServer = New Pipes.NamedPipeServerStream(pPipeName, System.IO.Pipes.PipeDirection.InOut, 10, Pipes.PipeTransmissionMode.Byte, Pipes.PipeOptions.None, 0, 0, pipeAcl)

                pPipeServer.WaitForConnection()
                Using pReader = New StreamReader(pPipeServer)
                    ' Only the first line is read. A client that disconnects without sending
                    ' anything yields Nothing, which becomes "" so none of the three command
                    ' checks match.
                    Dim pRecibido = If(pReader.ReadLine(), "")
                    ' The three command checks are separate Ifs, not ElseIf, so one line could in
                    ' principle trigger more than one block. "SEND" needs an exact match.
                    If pRecibido = "SEND" Then

                        LogServicio.WriteEntry("Impresion_Ahora.StartNamePipeServer: Recibido SEND, iniciando envío...", EventLogEntryType.Information, LOG_INICIO)
                        EventLog.WriteEntry("")


                        Dim pProcesos As New Procesos
                        pProcesos.EsServicio = True
                        pProcesos.BBDD = My.Settings.BBDD
                        pProcesos.Server = My.Settings.Server
                        pProcesos.User = My.Settings.User
                        pProcesos.Password = ConviertePswd(My.Settings.Password)
                        If pDBSchemaCacheado IsNot Nothing Then
                            pProcesos.DBSchemaCacheado = pDBSchemaCacheado
                        End If

                        If Not pProcesos._MandaEmail() Then
                            LogServicio.WriteEntry("Impresion_Ahora._ejecutaAcciones._MandaEmail: " & _pError, EventLogEntryType.Error, LOG_ERROR)
                        End If
                        If pProcesos.DBSchemaCacheado IsNot Nothing Then
                            Me.pDBSchemaCacheado = pProcesos.DBSchemaCacheado
                        End If

                    End If
                    ' Matched with Contains. The address is the whole line with every "TEST "
                    ' removed, so "TEST abc" gives "abc".
                    If pRecibido.Contains("TEST ") Then
                        LogServicio.WriteEntry("Impresion_Ahora.StartNamePipeServer: Recibido TEST, iniciando envío de prueba...", EventLogEntryType.Information, LOG_INICIO)
                        EventLog.WriteEntry("")

                        Dim pProcesos As New Procesos
                        Dim pAddresTest = pRecibido.Replace("TEST ", "")
                        ' If only spaces follow the prefix, no mail is sent, but the schema is
                        ' still copied back below.
                        If Not String.IsNullOrEmpty(pAddresTest.Trim) Then
                            pProcesos.EsServicio = True
                            pProcesos.BBDD = My.Settings.BBDD
                            pProcesos.Server = My.Settings.Server
                            pProcesos.User = My.Settings.User
                            pProcesos.Password = ConviertePswd(My.Settings.Password)
                            If pDBSchemaCacheado IsNot Nothing Then
                                pProcesos.DBSchemaCacheado = pDBSchemaCacheado
                            End If

                            Dim pConx As New AhoraConexion(pProcesos.Server, pProcesos.BBDD, pProcesos.User, pProcesos.Password)
                            ' If the connection fails, the request is dropped and the loop goes
                            ' straight to waiting for the next client; the reason is left in
                            ' _pError.
                            If Not pConx.Conectar(Me._pError) Then
                                Continue While
                            End If

                            ' Mail settings come from the database parameter table through the
                            ' connection opened just above.
                            Dim pServidorCorreo = pConx.DameValorParametro("SERVIDOR_CORREO")
                            Dim pCuentaCorreo = pConx.DameValorParametro("CUENTA_CORREO")
                            Dim pUsuarioCorreo = pConx.DameValorParametro("USUARIO_CORREO")
                            Dim pPasswordCorreo = pConx.DameValorParametro("PASSWORD_CORREO")
                            ' Integer.Parse throws on an empty or non-numeric SMTP_TIPO_CORREO
                            ' value. The outer Catch then ends the whole pipe loop.
                            Dim pTipoSMTP As Integer = Integer.Parse(pConx.DameValorParametro("SMTP_TIPO_CORREO"))
                            ' The recipient is the address from the command. Empty strings and an
                            ' empty Registro list fill the remaining content arguments.
                            pProcesos.SendMail(pAddresTest, "", "", "Prueba Envío desde Ahora ERP", "Este es un mensaje automático generado por el asistente de verificación de conectividad. Puede eliminarlo.", pServidorCorreo, pCuentaCorreo, pUsuarioCorreo, pPasswordCorreo, pTipoSMTP, New List(Of Registro)(), "", pConx, True)
                            pConx.Desconectar(Me._pError)

                        End If

                        If pProcesos.DBSchemaCacheado IsNot Nothing Then
                            Me.pDBSchemaCacheado = pProcesos.DBSchemaCacheado
                        End If

                    End If
                    ' The number is in milliseconds, because _inicializaTodo passes it directly to
                    ' Threading.Timer, so "FRECUENCY 60000" means one minute between runs. The
                    ' running timer is not changed here. The new value is read the next time
                    ' _inicializaTodo reloads settings after a timer run. If the timer is
                    ' currently stopped (Frecuencia below 1), the value only takes effect after a
                    ' restart.
                    If pRecibido.Contains("FRECUENCY") Then

                        LogServicio.WriteEntry("Impresion_Ahora.StartNamePipeServer: Recibido message, modificando frecuencia...", EventLogEntryType.Information, LOG_INICIO)
                        EventLog.WriteEntry("")

                        ' If the text is not numeric, the iteration is skipped. "FRECUENCY5" with
                        ' no space fails here because the Replace leaves it unchanged.
                        If Not IsNumeric(pRecibido.Replace("FRECUENCY ", "")) Then Continue While
                        Dim pFrecuencia As Integer = CInt(pRecibido.Replace("FRECUENCY ", ""))
                        ' Saves to the user-scope settings first, then also writes the value into
                        ' the executable's own .config file.
                        My.Settings.Frecuencia = pFrecuencia
                        My.Settings.Save()

                        Dim pLocation As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetEntryAssembly.Location)
                        ' The config path is built from the entry assembly's folder plus the
                        ' AppDomain friendly name, which for an executable is its file name;
                        ' ".config" is added to that.
                        Dim pFichConfiguracion As String = pLocation & "\" & AppDomain.CurrentDomain.FriendlyName & ".config"

                        Dim pXmlDoc As New Xml.XmlDocument()
                        pXmlDoc.Load(pFichConfiguracion)

                        ' XPath to the Frecuencia value inside userSettings. If the node is absent
                        ' the file is left unchanged and only a console message is written.
                        Dim pFrecuenciaNode As System.Xml.XmlNode = pXmlDoc.SelectSingleNode("/configuration/userSettings/My.MySettings/setting[@name='Frecuencia']/value")
                        If pFrecuenciaNode IsNot Nothing Then
                            pFrecuenciaNode.InnerText = pFrecuencia.ToString()
                            pXmlDoc.Save(pFichConfiguracion)
                            Console.WriteLine("El valor de Frecuencia se ha modificado y guardado.")
                        Else
                            Console.WriteLine("No se encontró el nodo 'Frecuencia' en la sección 'userSettings/My.MySettings'.")
                        End If

                    End If
                End Using

                pPipeServer.Close()
            End While
        Catch ex As Exception
            ' The Catch is outside the While, so any exception stops command handling while the
            ' timer keeps running.
            EventLog.WriteEntry("Error en el servidor de named pipe: " & ex.Message)

        End Try
    End Sub
    ''' <summary>
    ''' Removes line breaks from the stored password. "\n" in a VB string is a literal backslash
    ''' followed by n, so that two-character sequence is removed too: "ab\ncd" becomes "abcd". A
    ''' whitespace-only result becomes "", but other spaces are kept, so " ab " stays as it is. The
    ''' function never returns Nothing.
    ''' </summary>
    Friend Function ConviertePswd(pswd As String) As String
        If pswd Is Nothing Then
            pswd = ""
        End If
        pswd = pswd.Replace("\n", "")
        pswd = pswd.Replace(vbCrLf, "")
        pswd = pswd.Replace(vbCr, "")
        pswd = pswd.Replace(vbLf, "")
        pswd = pswd.Replace(vbNewLine, "")

        If Len(pswd.Trim) = 0 Or pswd.ToString() = vbNewLine Or Len(pswd) = 0 Then
            pswd = ""
        End If
        Return pswd


    End Function
    ''' <summary>
    ''' Reads appSettings from the configuration file of the assembly that contains
    ''' ProjectInstaller, not from the running process's config. A missing key makes Settings(key)
    ''' Nothing, so .Value throws before the check. A key that is present but empty raises
    ''' IndexOutOfRangeException.
    ''' </summary>
    Friend Function GetConfigurationValue(ByVal key As String) _
        As String
        Dim assembly As System.Reflection.Assembly = System.Reflection.Assembly.GetAssembly(GetType(ProjectInstaller))
        Dim config As Configuration = ConfigurationManager.OpenExeConfiguration(assembly.Location)
        Dim pDir As String = config.AppSettings.Settings(key).Value
        If String.IsNullOrEmpty(pDir) Then
            Throw New IndexOutOfRangeException _
            (String.Format("Settings collection does not contain the requested key:[{0}]", key))
        End If
        Return pDir
    End Function
    Protected Overrides Sub OnStop()
        Try

            Me.LogServicio.WriteEntry("Servicio detenido", EventLogEntryType.Information, LOG_FIN)

            ' The pipe is closed only while a client is connected. A thread waiting in
            ' WaitForConnection is left alone and ends with the process because it is a background
            ' thread.
            If pPipeServer IsNot Nothing AndAlso pPipeServer.IsConnected Then
                pPipeServer.Close()
                pPipeServer = Nothing
                Me.LogServicio.WriteEntry("PipeServer de servicio detenido", EventLogEntryType.Information, LOG_FIN)
            End If

        Catch ex As Exception
            Me.LogServicio.WriteEntry("Error deteniendo el servicio: " & ex.Message, EventLogEntryType.Error, LOG_ERROR)
        End Try

    End Sub
    ''' <summary>
    ''' Public entry point that logs any failure instead of passing it on. OnStart calls it once,
    ''' and each timer run ends by calling _inicializaTodo directly.
    ''' </summary>
    Public Sub Inicializa()
        Try

            _inicializaTodo()

        Catch ex As Exception
            Me.LogServicio.WriteEntry("Error inicializando tareas: " & ex.Message, EventLogEntryType.Error, LOG_ERROR)
        End Try
    End Sub
    ''' <summary>
    ''' Replaces the timer with a new one whose due time and period both equal Frecuencia in
    ''' milliseconds. For example, 30000 gives a first run 30 seconds later. Settings are reloaded
    ''' first so a value saved from the pipe thread is picked up.
    ''' </summary>
    Private Sub _inicializaTodo()
        Try
            ' A Timer's ToString is never empty, so IsBlank works here only as a Nothing check.
            If Not IsBlank(Me._timer) Then
                Me._timer.Dispose()
            End If
            My.Settings.Reload()

            Dim pCallback As Threading.TimerCallback
            pCallback = AddressOf _ejecutaTodasAcciones

            Dim pFrecuencia As Integer = My.Settings.Frecuencia

            ' Con Frecuencia menor que 1 el temporizador se crea parado y no salta nunca.
            Dim pEspera As Integer = If(pFrecuencia < 1, Threading.Timeout.Infinite, pFrecuencia)
            Me._timer = New Threading.Timer(pCallback, Nothing, pEspera, pEspera)
            If Me._timer IsNot Nothing Then
                If pFrecuencia < 1 Then
                    Me._timer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                End If
            End If

            GC.Collect()

        Catch ex As Exception
            ' On failure the timer is stopped, so no scheduled runs happen until the next call to
            ' Inicializa.
            If Not IsBlank(Me._timer) Then
                Me._timer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
            End If

            Me.LogServicio.WriteEntry("Impresion_Ahora._inicializaTodo: " & ex.Message, EventLogEntryType.Error, LOG_ERROR)
        End Try
    End Sub

    ''' <summary>
    ''' Timer callback. It disposes the timer first so no new tick starts while the jobs run. It
    ''' then runs the three jobs and recreates the timer.
    ''' </summary>
    Private Sub _ejecutaTodasAcciones(state As Object)
        Try

            If Not IsBlank(Me._timer) Then
                Me._timer.Dispose()
                Me._timer = Nothing
            End If
            ' The jobs run in a fixed order: e-invoice mail, then printing, then FACe. Each opens
            ' and closes its own connection and catches its own exceptions, so a failure in one
            ' does not skip the others.
            Me._ejecutaAccionesEFactura()
            Me._ejecutaAccionesImpresion()
            Me._ejecutaAccionesFACe()

            Me._inicializaTodo()

        Catch ex As Exception
            Me.LogServicio.WriteEntry("Impresion_Ahora._ejecutaTodasAcciones: " & ex.Message, EventLogEntryType.Error, LOG_ERROR)
        End Try
    End Sub

    ''' <summary>
    ''' Calls the FACe API step only when either pending view has rows. It waits on the task, so the
    ''' timer is not recreated until the call finishes.
    ''' </summary>
    Private Sub _ejecutaAccionesFACe()
        Dim pConx As AhoraConexion

        Try
            Dim pPass As String = ConviertePswd(My.Settings.Password)

            pConx = New AhoraConexion(My.Settings.Server, My.Settings.BBDD, My.Settings.User, pPass)
            If Not pConx.Conectar(Me._pError) Then
                Me.LogServicio.WriteEntry("Impresion_Ahora._ejecutaAccionesFACe.Conexion: " & Me._pError, EventLogEntryType.Error, LOG_ERROR)
                Exit Sub
            End If
            ' `Or` runs both COUNT queries even when the first is already positive. GetInt turns a
            ' null or non-numeric result into 0.
            If GetInt(pConx.DameValorCampo("SELECT COUNT(1) FROM vFACe_Pendientes", "")) > 0 Or GetInt(pConx.DameValorCampo("SELECT COUNT(1) FROM vFACe_Registrar_Facturas", "")) > 0 Then
                Dim pProcesos As New Procesos()

                pProcesos.EsServicio = True
                pProcesos.BBDD = My.Settings.BBDD
                pProcesos.Server = My.Settings.Server
                pProcesos.User = My.Settings.User
                pProcesos.Password = pPass

                Using lTarea As Task(Of Boolean) = pProcesos._APIFACe()
                    lTarea.Wait()
                End Using

            End If

            pConx.Desconectar(Me._pError)

        Catch ex As Exception
            Me.LogServicio.WriteEntry("Impresion_Ahora._ejecutaAccionesFACe:" & ex.Message, EventLogEntryType.Error, LOG_ERROR)
        End Try


    End Sub

    ''' <summary>
    ''' Runs the stored procedure that checks for objects to send. It starts the mail job only if
    ''' Envios_Mail_Pendientes then has rows. If the procedure fails, the connection is closed and
    ''' the job stops.
    ''' </summary>
    Private Sub _ejecutaAccionesEFactura()
        Dim pConx As AhoraConexion

        Try

            Dim pPass As String = ConviertePswd(My.Settings.Password)

            pConx = New AhoraConexion(My.Settings.Server, My.Settings.BBDD, My.Settings.User, pPass)
            If Not pConx.Conectar(Me._pError) Then
                Me.LogServicio.WriteEntry("Impresion_Ahora._ejecutaAcciones.Conexion: " & Me._pError, EventLogEntryType.Error, LOG_ERROR)
                Exit Sub
            End If

            Dim pParametros(0) As System.Data.SqlClient.SqlParameter

            If Not pConx.EjecutaStoredProcedure("pObjetos_Envios_Electronicos_Comprobar", pParametros, Me._pError) Then
                Me.LogServicio.WriteEntry("Impresion_Ahora._ejecutaAcciones.Error comprobando objetos a enviar: " & Me._pError, EventLogEntryType.Error, LOG_ERROR)
                pConx.Desconectar(Me._pError)
                Exit Sub
            End If

            If GetInt(pConx.DameValorCampo("SELECT Count(1) FROM Envios_Mail_Pendientes", "")) > 0 Then

                Dim pProcesos As New Procesos()

                pProcesos.EsServicio = True
                pProcesos.BBDD = My.Settings.BBDD
                pProcesos.Server = My.Settings.Server
                pProcesos.User = My.Settings.User
                pProcesos.Password = pPass

                If Not pProcesos._MandaEmail() Then
                    Me.LogServicio.WriteEntry("Impresion_Ahora._ejecutaAcciones._MandaEmail: " & Me._pError, EventLogEntryType.Error, LOG_ERROR)
                End If

                pProcesos = Nothing
            End If

            pConx.Desconectar(Me._pError)

        Catch ex As Exception
            Me.LogServicio.WriteEntry("Impresion_Ahora._ejecutaAcciones:" & ex.Message, EventLogEntryType.Error, LOG_ERROR)
        End Try
    End Sub

    ''' <summary>
    ''' Processes the active rows of Ahora_Servicio_Impresion in Prioridad order and prints a row's
    ''' report when its check query says so. An exception on any row ends the loop for the rows
    ''' after it, because the Catch is outside the For Each.
    ''' </summary>
    Private Sub _ejecutaAccionesImpresion()
        Dim pConx As AhoraConexion
        Dim pDT As DataTable

        Dim pPreEjecucion As String = ""
        Dim pPostEjecucion As String = ""
        Dim pComprobacionEjecucion As String = ""
        Dim pEjecutar As Boolean = False


        Try
            pConx = New AhoraConexion(My.Settings.Server, My.Settings.BBDD, My.Settings.User, ConviertePswd(My.Settings.Password))
            If Not pConx.Conectar(Me._pError) Then
                Me.LogServicio.WriteEntry("Impresion_Ahora._ejecutaAcciones.Conexion:" & Me._pError, EventLogEntryType.Error, LOG_ERROR)
                Exit Sub
            End If

            pDT = pConx.OpenDataTable("SELECT IdListado, Preejecucion, PostEjecucion, Comprobacion, Objeto, cWhere, Impresora, Informe, Copias FROM Ahora_Servicio_Impresion WHERE Activo <> 0 ORDER BY Prioridad", Me._pError)

            If pDT IsNot Nothing Then
                For Each pRow As DataRow In pDT.Rows
                    ' A row prints only when its Comprobacion query returns a positive integer.
                    ' PreEjecucion, if present, runs first. If it fails and the check returns 3,
                    ' the row prints. If it returns 0, the check runs again below and the row
                    ' still does not print. A row with no Comprobacion never prints.
                    pEjecutar = False

                    pPreEjecucion = pRow("PreEjecucion").ToString

                    pPostEjecucion = pRow("PostEjecucion").ToString
                    pComprobacionEjecucion = pRow("Comprobacion").ToString

                    If Not Me.IsBlank(pPreEjecucion) Then
                        If Not pConx.ExecuteSql(pPreEjecucion, Me._pError) Then
                            If Len(pComprobacionEjecucion) > 0 Then
                                If Me.GetInt(pConx.DameValorCampo(pComprobacionEjecucion, "")) > 0 Then
                                    pEjecutar = True
                                End If
                            Else
                                Me.LogServicio.WriteEntry("Impresion_Ahora._ejecutaAcciones.Comprobacion (Listado " & pRow("IdListado").ToString & "): Debe de existir condición de comprobación", EventLogEntryType.Error, LOG_ERROR)
                            End If
                        End If
                    End If

                    If Not pEjecutar Then
                        If Len(pComprobacionEjecucion) > 0 Then
                            If Me.GetInt(pConx.DameValorCampo(pComprobacionEjecucion, "")) > 0 Then
                                pEjecutar = True
                            End If
                        End If
                    End If

                    If pEjecutar Then
                        ' Copias goes through GetInt, so a null or non-numeric value becomes 0.
                        ' PostEjecucion runs only after a successful print, and its failure is
                        ' logged only when _pError has text.
                        If Me.ImprimirEnviarObjeto(CInt(pRow("IdListado")), pRow("Objeto").ToString, pRow("cWhere").ToString, pRow("Informe").ToString, pRow("Impresora").ToString, Me.GetInt(pRow("Copias")), Me._pError) Then
                            If Not Me.IsBlank(pPostEjecucion) Then
                                If Not pConx.ExecuteSql(pPostEjecucion, Me._pError) Then
                                    If Len(Me._pError) > 0 Then
                                        Me.LogServicio.WriteEntry("Impresion_Ahora._ejecutaAcciones.PostEjecucion (Listado " & pRow("IdListado").ToString & "):" & Me._pError, EventLogEntryType.Error, LOG_ERROR)
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            End If
            pDT = Nothing

            pConx.Desconectar(Me._pError)

        Catch ex As Exception
            Me.LogServicio.WriteEntry("Impresion_Ahora._ejecutaAcciones:" & ex.Message, EventLogEntryType.Error, LOG_ERROR)
        End Try
    End Sub

    ''' <summary>
    ''' True for DBNull, Nothing, or any value whose ToString is empty. A string of spaces is not
    ''' blank.
    ''' </summary>
    Public Function IsBlank(ByVal aValue As Object) As Boolean
        If IsDBNull(aValue) OrElse IsNothing(aValue) OrElse (aValue.ToString() = "") Then
            Return True
        End If

        Return False
    End Function
    ''' <summary>
    ''' Returns 0 for blank or non-numeric values. Otherwise CInt rounds half to even, so "2.5"
    ''' gives 2 and "3.5" gives 4. Numeric values outside the Integer range throw OverflowException.
    ''' </summary>
    Public Function GetInt(aValue As Object) As Integer
        If Me.IsBlank(aValue) Then
            Return 0
        End If
        If Not IsNumeric(aValue) Then
            Return 0
        End If

        Return CInt(aValue)
    End Function

    ''' <summary>
    ''' Opens the report file, points every table of the report and its subreports at the configured
    ''' server, merges the selection filter, and prints. Returns True on success. On an exception it
    ''' logs the error, copies the message into aError, and returns False.
    ''' </summary>
    Public Function ImprimirEnviarObjeto(aIdListado As Integer, aObjeto As String, aWhereInforme As String, aInforme As String, aImpresora As String, aCopias As Integer, ByRef aError As String) As Boolean
        Try

            If Me.pCrApp Is Nothing Then
                Me.pCrApp = New CRAXDDRT.Application
            End If

            Dim pCRReport As CRAXDDRT.Report
            pCRReport = Me.pCrApp.OpenReport(aInforme, CRAXDDRT.CROpenReportMethod.crOpenReportByTempCopy)
            ' Discarding saved data makes the report query the database when printed instead of
            ' using data stored in the file.
            pCRReport.DiscardSavedData()

            Dim pCRDatabaseTable As CRAXDDRT.DatabaseTable
            Dim pConnectionProperties As CRAXDDRT.ConnectionProperties
            'Pasamos las actuales conexiones del informe al Objeto Informe
            For Each pCRDatabaseTable In pCRReport.Database.Tables()
                With pCRDatabaseTable
                    pConnectionProperties = .ConnectionProperties
                    With pConnectionProperties
                        ' All stored connection properties are cleared and replaced with the same
                        ' server, database and credentials the service itself uses.
                        .DeleteAll()

                        .Add("Provider", "SQLOLEDB")
                        .Add("Data Source", My.Settings.Server)
                        .Add("Initial Catalog", My.Settings.BBDD)
                        .Add("User ID", My.Settings.User)
                        .Add("Password", ConviertePswd(My.Settings.Password))
                    End With

                    ' For locations not starting with "proc" (case-insensitive), everything up to
                    ' and including the first dot is removed. "A.dbo.T" becomes "dbo.T", and
                    ' "dbo.T" becomes "T".
                    If Not .Location.ToLower.StartsWith("proc") Then
                        If .Location.IndexOf(".") > -1 Then
                            .Location = .Location.Substring(.Location.IndexOf(".") + 1)
                        End If
                    End If

                End With
            Next

            Dim pCRSection As CRAXDDRT.Section
            Dim pCRReportObject As Object
            Dim pCRSubReportObject As CRAXDDRT.SubreportObject
            Dim pCRSubReport As CRAXDDRT.Report

            ' Subreports keep their own table connections, so every subreport object in every
            ' section gets the same connection and location rewrite.
            For Each pCRSection In pCRReport.Sections
                For Each pCRReportObject In pCRSection.ReportObjects
                    If TypeOf pCRReportObject Is CRAXDDRT.SubreportObject Then
                        pCRSubReportObject = pCRReportObject
                        If pCRSubReportObject.Kind = CRAXDDRT.CRObjectKind.crSubreportObject Then
                            pCRSubReport = pCRReport.OpenSubreport(pCRSubReportObject.SubreportName)

                            For Each pCRDatabaseTable In pCRSubReport.Database.Tables()
                                With pCRDatabaseTable
                                    pConnectionProperties = .ConnectionProperties
                                    With pConnectionProperties
                                        .DeleteAll()

                                        .Add("Provider", "SQLOLEDB")
                                        .Add("Data Source", My.Settings.Server)
                                        .Add("Initial Catalog", My.Settings.BBDD)
                                        .Add("User ID", My.Settings.User)
                                        .Add("Password", ConviertePswd(My.Settings.Password))
                                    End With

                                    If Not .Location.ToLower.StartsWith("proc") Then
                                        If .Location.IndexOf(".") > -1 Then
                                            .Location = .Location.Substring(.Location.IndexOf(".") + 1)
                                        End If
                                    End If
                                End With
                            Next
                        End If
                    End If
                Next
            Next

            ' An empty formula, or one starting with "//", is replaced by aWhereInforme. Otherwise
            ' a non-blank aWhereInforme is ANDed in: "{T.A} = 1" plus "{T.B} > 0" gives "({T.A} =
            ' 1) AND ({T.B} > 0)". A blank aWhereInforme leaves the existing formula as it is.
            If pCRReport.RecordSelectionFormula Is Nothing OrElse pCRReport.RecordSelectionFormula.Length = 0 Then
                pCRReport.RecordSelectionFormula = aWhereInforme
            ElseIf pCRReport.RecordSelectionFormula.StartsWith("//") Then
                pCRReport.RecordSelectionFormula = aWhereInforme
            ElseIf Len(Trim(aWhereInforme)) > 0 Then
                pCRReport.RecordSelectionFormula = "(" & pCRReport.RecordSelectionFormula & ") AND (" & aWhereInforme & ")"
            End If

            ' The printer is chosen by name only, with empty driver and port. PrintOut is called
            ' with False for the prompt and the copy count from the row.
            pCRReport.SelectPrinter("", aImpresora, "")
            pCRReport.PrintOut(False, aCopias)

            pCRReport = Nothing

            Return True

        Catch ex As Exception
            Me.LogServicio.WriteEntry("Impresion_Ahora.ImprimirEnviarObjeto (Listado " & aIdListado & "):" & ex.Message, EventLogEntryType.Error, LOG_ERROR)
            aError = ex.Message
            Return False
        End Try
    End Function


    Public Sub New()
        Try
            ' El diseñador de componentes requiere esta llamada.
            InitializeComponent()
        Catch ex As Exception
            ' Constructor errors are written through LogServicio, which InitializeComponent
            ' creates; its Source is not set until CreaEventLog runs in OnStart.
            Me.LogServicio.WriteEntry("Impresion_Ahora.DameTipoEfecto Error: " & ex.Message, EventLogEntryType.Error, LOG_ERROR)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the event source name as the hex hash code of the ServiceName setting, a space, and
    ''' the name itself. With a hash of "1A2B" and name "X" this gives "1A2B X". A missing setting
    ''' gives the fixed name instead. A new source is registered in a log of the same name. An
    ''' existing source keeps the log it already belongs to.
    ''' </summary>
    Private Sub CreaEventLog()
        Try
            Dim eventLogsName As String = ""
            Dim item = If(ConfigurationManager.AppSettings("ServiceName"), "")

            Dim hashCode = String.Format("{0:X}", item.GetHashCode())
            If item = "" Then
                item = "AHORA IMP"
            Else
                item = hashCode & " " & item
            End If

            If (Not System.Diagnostics.EventLog.SourceExists(item)) Then
                eventLogsName = item
                Dim sourceData = New EventSourceCreationData(item, eventLogsName)
                System.Diagnostics.EventLog.CreateEventSource(sourceData)
            Else
                eventLogsName = System.Diagnostics.EventLog.LogNameFromSourceName(item, ".")
            End If

            ' From here on every LogServicio.WriteEntry goes to this source and log.
            Me.LogServicio.Source = item
            Me.LogServicio.Log = eventLogsName
        Catch ex As Exception
            ' The relative path resolves against the process's current directory. This is the
            ' fallback when the event log cannot be set up.
            Dim filePath As String = "Log.txt"

            Using sw As StreamWriter = New StreamWriter(File.Open(filePath, FileMode.Append))
                sw.WriteLine(Date.Now & ex.Message)
            End Using

        End Try
    End Sub
    'El servicio sobrecarga a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Releases designer components only on an explicit Dispose. The base class is always
            ' disposed, even if that step throws.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requerido por el Diseñador de componentes
    Private components As System.ComponentModel.IContainer


    ' Punto de entrada principal del proceso
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        ' Registers a single SrvImprimir with the service controller. ServiceBase.Run blocks until
        ' the service stops.
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' Dentro de un mismo proceso, se puede ejecutar un número arbitrario de servicios  
        ' Windows NT.
        '
        ' NOTE: se requiere un servicio nuevo en el archivo de configuración 
        ' de servicio para que se inicie desde el Administrador de control de servicios (SC.exe) o
        ' desde el panel de herramientas administrativas.

        ServicesToRun = New System.ServiceProcess.ServiceBase() {New SrvImprimir}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Requerido por el Diseñador de componentes
    ' Se puede modificar mediante el Diseñador de componentes. 
    ' No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.LogServicio = New System.Diagnostics.EventLog()
        CType(Me.LogServicio, System.ComponentModel.ISupportInitialize).BeginInit()
        'SrvImprimir
        Me.ServiceName = "LorvaLio"
        CType(Me.LogServicio, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub


    Public WithEvents LogServicio As System.Diagnostics.EventLog

End Class
