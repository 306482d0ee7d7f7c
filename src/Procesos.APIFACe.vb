' Moves one e-invoicing record a single step through a state machine by calling a REST API that
' uses a bearer token. The one async method reads its credentials, flags and identifiers from the
' DataRow. It reuses the token kept in pTokenABH_Einvoicing until that token is about to expire,
' then branches on IdEstado. Each branch first writes an in-progress state for the record, then
' mostly builds the final UPDATE in Status, which runs once after the Select. An exception writes
' an error state instead, choosing the table by whether the record came from FACe_Pendientes or
' FACe_Consultar_FacturasAPI.
#Region "Imports"

Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Data.SqlClient
Imports System.Text
Imports Newtonsoft.Json
Imports Impresion_Ahora.General.Enumerados
#End Region

Partial Public Class Procesos

#Region "Peticion a la API de FACes"

	'' <summary>
	'' Realiza una petición a la API de FACes
	'' </summary>
	'' <param name="aRow">Fila que contiene los datos al proceso</param>
	'' <remarks></remarks>
	Public Async Sub Peticion_APIFACeAsync(ByVal aRow As DataRow)
		Dim Sql As String = ""
		Dim sqlEstado As String = ""
		Dim Status As String = ""
		' Template for every FACe_Pendientes state change. {0} takes the target state and {1}
		' takes IdDoc, and both processing dates are stamped with the server time.
		Dim sqlUpdate As String = "UPDATE F SET IdEstado = {0},FechaInsertUpdate=GETDATE(),FechaProcesado=GETDATE() FROM FACe_Pendientes F WHERE IdDoc={1}"
		Dim infoCliente As String = ""
		Dim infoCompleto As String = ""
		Dim mensErrorBBDD As String = ""
		Dim infoFactura As String = ""
		' The Pendiente branch fills this array from index 1 to 7. Indexes 1 to 3 are inputs to
		' pFACe_APIestableceFactura_JSON and 4 to 7 are its outputs.
		Dim paramSal(7) As SqlParameter
		Dim numeroFacturaAPI As String = ""
		Dim listado As String = ""
		Dim ficheroFacturaFirmado As String = ""
		' A fixed name handed to both GeneraDocumento and ImprimirGenerarPDF when the invoice PDF
		' is produced.
		Dim ficheroAPI As String = "Fichero API"
		Dim ficheroAdjuntosZip As String = ""
		Dim paramSal2(5) As SqlParameter
		' Same shape as sqlUpdate but targets FACe_Consultar_FacturasAPI. The
		' Pase_Estado/Getting_Data branch uses it and can replace it with a join-based statement.
		Dim sqlUpdateFacturasAPI As String = "UPDATE F SET IdEstado = {0},FechaInsertUpdate=GETDATE(),FechaProcesado=GETDATE() FROM FACe_Consultar_FacturasAPI F WHERE IdDoc={1}"
		' Set only by the Pase_Estado/Getting_Data branch. The catch block reads it to decide
		' which table receives the error state and which level the log uses.
		Dim Update_Consultar_FacturasAPI As Boolean = False
		Dim ErrorAdicional As String = ""
		' Declared outside Try so the catch block can still build its UPDATE. If reading the row
		' throws before this is assigned, the value stays 0.
		Dim IdDoc As Integer

		Try
			' Only the Pendiente_Adjuntos branch uses this, as the root folder for the report
			' layout file.
			Dim pathListados As String = pCn.DameValorParametro("PATHLISTADOS")
			Dim IdEstado As Integer = aRow("IdEstado")
			Dim IdDocObjeto As Integer = aRow("IdDocObjeto")
			IdDoc = aRow("IdDoc")
			Dim AdjuntarFicheroFactura As Boolean = aRow("B2BAdjuntarFactura")
			Dim AdjuntarDocumentacion As Boolean = aRow("B2BAdjuntarGesDocu")
			Dim jsonBodyFactura As String = ""
			' Each connection setting is read with an empty-string fallback, so a missing value
			' shows up later as a failed token request rather than a cast error.
			Dim clientId As String = IsNull(aRow("ClientId"), "")
			Dim clientSecret As String = IsNull(aRow("ClientSecret"), "")
			Dim scope As String = IsNull(aRow("Scope"), "")
			Dim tenantId As String = IsNull(aRow("TenantId"), "")
			Dim endPointEntorno As String = IsNull(aRow("EndPointEntorno"), "")
			Dim endPointToken As String = IsNull(aRow("EndPointLogin"), "")


			' The token is shared across calls. It is renewed when there is none, when it is
			' blank, or when its computed expiry has passed.
			If IsNothing(pTokenABH_Einvoicing) OrElse IsBlank(pTokenABH_Einvoicing.access_token) OrElse pTokenABH_Einvoicing.fecha_caducidad < Now Then
				pTokenABH_Einvoicing = Await ObtenerToken(endPointToken, tenantId, clientId, clientSecret, scope)
				If pTokenABH_Einvoicing IsNot Nothing Then
					pTokenABH_Einvoicing.fecha_caducidad = Date.Now
					' Expiry is now plus expires_in minus 50 seconds. For example, expires_in 3600
					' gives 3550 seconds, so the token is replaced shortly before the server would
					' reject it.
					pTokenABH_Einvoicing.fecha_caducidad = pTokenABH_Einvoicing.fecha_caducidad.AddSeconds(pTokenABH_Einvoicing.expires_in - 50)
				Else
					' Thrown inside Try, so the catch block marks the record as Error in
					' FACe_Pendientes and logs the exception.
					Throw New Exception("Error obteniendo el token de autorización. Revise los parámetros de configuración.")
				End If
			End If

			' Hecho el login
			Dim accessToken As String = pTokenABH_Einvoicing.access_token
			' Built in each branch as base URL, then tenantId, then the operation path.
			Dim urlParameters As String
			' Holds the text logged when a call returns outside the success range.
			Dim codigoHttpResponse As String

			' Guarantees exactly one separator before tenantId. A base ending in "api" becomes
			' "api/" before "tenant/api/v1/..." is appended.
			If Not endPointEntorno.EndsWith("/") Then endPointEntorno &= "/"

			' Each call moves the record one step through the states: Pendiente creates the
			' invoice, Pendiente_Adjuntos attaches files, Enviado checks the total, Error re-queries the
			' platform, and Pase_Estado or Getting_Data read the platform state. Any other
			' IdEstado leaves Status empty, so nothing is written.
			Select Case IdEstado
				Case Estado_B2B.Pendiente
					'--------------------------------------------------------
					'------------------- DOCUMENTO PENDIENTE ----------------
					'--------------------------------------------------------
					'''--------------------------------------------------------
					'''----------------- GENERANDO FICHERO JSON----------------
					'''--------------------------------------------------------
					sqlEstado = String.Format(sqlUpdate, Estado_B2B.Yendo, IdDoc)
					' Written immediately, before the procedure and HTTP call, so the table shows
					' the record as in progress. The final state comes from Status after the
					' Select.
					pCn.ExecuteSql(sqlEstado)

					' Inputs to the JSON procedure: the invoice id, an empty B2Brouter client id
					' and 1 for @FacturaCliente.
					paramSal(1) = New SqlParameter("@IdFactura", CInt(aRow("IdFactura")))
					paramSal(2) = New SqlParameter("@IdCliente_API_B2Brouter", "")
					paramSal(3) = New SqlParameter("@FacturaCliente", 1)
					' JSON PARA ENVIAR FACTURA.
					paramSal(4) = New SqlParameter("@JSON_Factura", SqlDbType.VarChar, -1, ParameterDirection.Output, True, 0, 0, "", DataRowVersion.Current, jsonBodyFactura)
					' The output parameters use size -1 so the procedure can return JSON of any
					' length. Their initial values are the empty local strings.
					paramSal(5) = New SqlParameter("@JSON_Cliente", SqlDbType.VarChar, -1, ParameterDirection.Output, True, 0, 0, "", DataRowVersion.Current, infoCliente)

					'JSON PARA GUARDAR TODOS LOS DATOS DEL CLIENTE
					paramSal(6) = New SqlParameter("@JSON_Completo", SqlDbType.VarChar, -1, ParameterDirection.Output, True, 0, 0, "", DataRowVersion.Current, infoCompleto)
					paramSal(7) = New SqlParameter("@ErrorSalida", SqlDbType.VarChar, -1, ParameterDirection.Output, True, 0, 0, "", DataRowVersion.Current, mensErrorBBDD)

					' On failure the procedure call returns False and leaves its message in
					' infoFactura. Line breaks are turned into ". " so the logged text stays on
					' one line.
					If Not pCn.EjecutaStoredProcedure("pFACe_APIestableceFactura_JSON", paramSal, infoFactura) Then
						Status = String.Format(sqlUpdate, Estado_B2B.Error, IdDoc)
						mensErrorBBDD = infoFactura.Replace(vbCrLf, ". ")
						Gestiona_Error(1, "Impresion_Ahora._APIFACe.Peticion_APIFACeAsync", "Error generando JSON", True, False, False, aRow, "Error generando JSON", mensErrorBBDD)
					Else
						' The outputs are read only after success. Only jsonBodyFactura is sent;
						' infoCliente and infoCompleto are read but not passed on here.
						jsonBodyFactura = paramSal(4).Value.ToString()
						infoCliente = paramSal(5).Value.ToString()
						infoCompleto = paramSal(6).Value.ToString()

						' --------------- Preparar cliente para enviar la petición de creación de documento ---------------
						Using clienteHttp As HttpClient = New HttpClient()
							'Preparar petición generación y envío de documento
							'-------------------------------------
							clienteHttp.DefaultRequestHeaders.Add("Authorization", "Bearer " & accessToken)

							' Tabs and CRLF pairs are stripped from the JSON before posting, and
							' the body is encoded as UTF-8.
							Using contenidoJson As StringContent = New StringContent(jsonBodyFactura.Replace(vbTab, String.Empty).Replace(vbCrLf, String.Empty), Encoding.UTF8)
								' The content type comes from TipoEncabezado.JSON instead of the
								' default text/plain that StringContent sets.
								contenidoJson.Headers.ContentType = New Headers.MediaTypeHeaderValue(TipoEncabezado.JSON)
								' For base "x/" and tenant "t", the URL becomes
								' "x/t/api/v1/Einvoicing/CreateInvoice".
								urlParameters = endPointEntorno & tenantId & "/api/v1/Einvoicing/CreateInvoice"

								'Ejecutamos la petición de creación y envío
								'------------------------------------------

								' Creamos un objeto HttpResponseMessage que contiene la respuesta recibida
								Using httpResponse As HttpResponseMessage = Await clienteHttp.PostAsync(urlParameters, contenidoJson)

									' Obtenemos el código de estado de la respuesta para validar que no hubo error
									Dim statusCode As Int32 = httpResponse.StatusCode

									' Any 2xx counts as created. When a PDF or documents must be
									' attached, the record stops at Pendiente_Adjuntos so the next call
									' uploads them. Otherwise it goes straight to Enviado.
									If statusCode >= 200 AndAlso statusCode <= 299 Then
										' Both operands are Booleans, so the non-short-circuit Or
										' gives the same result as OrElse.
										If AdjuntarFicheroFactura Or AdjuntarDocumentacion Then
											Status = String.Format(sqlUpdate, Estado_B2B.Pendiente_Adjuntos, IdDoc)
											ErrorAdicional = "El registro pasa a estado " & Estado_B2B.Pendiente_Adjuntos
										Else
											Status = String.Format(sqlUpdate, Estado_B2B.Enviado, IdDoc)
											ErrorAdicional = "El registro pasa a estado " & Estado_B2B.Enviado
										End If
										' Gestiona_Error also records successes. In this method
										' its fourth argument is False on success paths and True
										' on error paths.
										Gestiona_Error(1, "Impresion_Ahora._APIFACe.Peticion_APIFACeAsync", "Respuesta correcta gestionando petición a la API", False, False, False, aRow, "Respuesta correcta de la API", ErrorAdicional)

									Else
										' Código de estado fuera del rango 2xx
										If httpResponse.StatusCode = HttpStatusCode.NotFound Then
											' A 404 sends the record back to Pendiente so the next
											' pass retries the creation. The log text points to
											' the configuration that builds the URL.
											Status = String.Format(sqlUpdate, Estado_B2B.Pendiente, IdDoc)
											codigoHttpResponse = "Error 404 - url no encontrada. Revise que el campo FACe_API_Valores.EmpresaAPI es correcto y el valor del parámetro 'FACe_URLAPI'"
										Else
											' Any other non-2xx marks the record as Error. The log
											' gets the status name followed by the response body,
											' for example "BadRequest" followed by the JSON error.
											Status = String.Format(sqlUpdate, Estado_B2B.Error, IdDoc)
											codigoHttpResponse = httpResponse.StatusCode.ToString()
											codigoHttpResponse &= httpResponse.Content.ReadAsStringAsync().Result
										End If
										Gestiona_Error(1, "Impresion_Ahora._APIFACe.Peticion_APIFACeAsync", "Error gestionando petición a la API", True, False, False, aRow, "Error gestionando petición a la API", codigoHttpResponse)
									End If
								End Using
							End Using
						End Using
					End If 'Fin generando JSON

				' Reached after a successful creation when a PDF or documentation has to be
				' attached. It looks the invoice up, builds a ZIP and uploads it.
				Case Estado_B2B.Pendiente_Adjuntos
					'--------------------------------------------------------
					'----------------- DOCUMENTO ENVIADO --------------------
					'--------------------------------------------------------
					sqlEstado = String.Format(sqlUpdate, Estado_B2B.Consultando_Estado, IdDoc)

					' Marks the record as Consultando_Estado while the lookup and upload run.
					pCn.ExecuteSql(sqlEstado)
					'Comprobamos que el registro tiene identificador en la API.
					numeroFacturaAPI = pCn.DameValorCampo("SELECT * FROM funTblFACe_API_getNumber(" & aRow("IdFactura") & ")", "Number")
					'búsqueda de factura
					urlParameters = endPointEntorno & tenantId & "/api/v1/Einvoicing/GetInformationInvoice?idFactura=" & numeroFacturaAPI

					' --------------- Preparar cliente para buscar factura por identificador ---------------
					Using clienteHttp As HttpClient = New HttpClient()

						' Introducimos campos de autorización en la cabecera
						'-------------------------------------------------
						clienteHttp.DefaultRequestHeaders.Add("Authorization", "Bearer " & accessToken)

						' Creamos un objeto HttpResponseMessage que contiene la respuesta recibida
						Using httpResponse As HttpResponseMessage = Await clienteHttp.GetAsync(urlParameters)

							' Si no hubo error verificamos la respuesta recibida
							'--------------------------------------------------
							If httpResponse.StatusCode = HttpStatusCode.OK Then
								' The response is deserialized into DatosFacturaAPI.
								' Invoices(0).Id is what the attachment URL uses later.
								Dim información As String = Await httpResponse.Content.ReadAsStringAsync()

								Dim factura As DatosFacturaAPI = JsonConvert.DeserializeObject(Of DatosFacturaAPI)(información)
								' Listado names the report layout. An empty value skips PDF
								' generation even when AdjuntarFicheroFactura is set.
								listado = aRow("Listado").ToString

								'si se ha marcado la casilla "Adjuntar fichero factura" procedemos a generar la Factura directamente
								If (AdjuntarFicheroFactura AndAlso listado.Length > 0) And CInt(aRow("IdEstado")) = Estado_B2B.Pendiente_Adjuntos Then
									' The layout's file path is looked up in CEESI_Listados.
									' SQLString formats the name for the query.
									Dim sqlListado As String = "SELECT Fichero FROM CEESI_Listados WHERE Listado=" & SQLString(listado)
									Dim pathFactura As String = pCn.DameValorCampo(sqlListado, "").ToString

									' Joins the path with exactly one backslash. pathListados
									' "D:\L" and Fichero "\fac" give "D:\L\fac", and pathListados
									' "D:\L\" gives the same result.
									If Left(pathFactura, 1) = "\" Then pathFactura = Right(pathFactura, Len(pathFactura) - 1)
									If pathListados.EndsWith("\") Then
										pathFactura = pathListados & pathFactura
									Else
										pathFactura = pathListados & "\" & pathFactura
									End If

									'Llamada para guardar el documento generado
									Dim IdDocum As Integer
									' Registers the PDF document. The IdDocum and
									' ficheroFacturaFirmado values it sets are what the failure
									' path below deletes.
									GeneraDocumento("Factura", IdDocObjeto, "Fichero", 0, ficheroAPI, ficheroFacturaFirmado, "", 1, 1, infoFactura, IdDocum)
									Dim Where_List As String = aRow("Where_Listado").ToString

									' Renders the layout with the row's Where_Listado filter into
									' ficheroFacturaFirmado. On failure the document row and the
									' file are both removed, so a retry starts clean.
									If Not ImprimirGenerarPDF(ficheroAPI, "Factura", Where_List, pathFactura, ficheroFacturaFirmado, _pError) Then
										Status = String.Format(sqlUpdate, Estado_B2B.Error, IdDoc)
										Sql = "DELETE FROM Documentos_CEESI WHERE Id=" & IdDocum
										pCn.ExecuteSql(Sql)
										BorraFichero(ficheroFacturaFirmado)
										Gestiona_Error(1, "Impresion_Ahora._APIFACe.ImprimirGenerarPDF", "Error generando PDF", True, False, False, aRow, "Error Generando PDF", _pError)
										' Leaves the Select without attaching anything. The Error
										' already in Status is still executed after the Select.
										Exit Select
									End If
									' Cleared so a later ZIP error message does not carry text
									' left over from GeneraDocumento.
									infoFactura = ""
								Else
									' When neither attachment flag is set, Status is set to
									' Enviado. Because ficheroFacturaFirmado stays empty, the
									' direct Enviado update further down also runs.
									If Not AdjuntarDocumentacion Then Status = String.Format(sqlUpdate, Estado_B2B.Enviado, IdDoc)
								End If

								'============================================================================
								'=============SI HAY GESTION DOCUMENTAL ENTONCES ACTUALIZAMOS====================
								Dim oTableGestionDocumental As DataTable
								If AdjuntarDocumentacion Then
									' Single quotes in Objeto are doubled before being embedded in
									' the query. The table lists the documents to pack with the
									' PDF.
									oTableGestionDocumental = pCn.OpenDataTable("SELECT * FROM funTbl_FACE_getGestionDocumental('" & Replace(CStr(aRow("Objeto")), "'", "''") & "'," & IdDocObjeto & ")", _pError)
								Else
									oTableGestionDocumental = Nothing
								End If
								' A ZIP is built if at least one document row exists or a PDF was
								' produced.
								If (oTableGestionDocumental IsNot Nothing AndAlso oTableGestionDocumental.Rows.Count > 0) OrElse ficheroFacturaFirmado.Length > 0 Then
									'Generamos el fichero empaquetado
									ficheroAdjuntosZip = ficheroFacturaFirmado.Replace(".pdf", ".zip")
									' Reset so that only ComprimirFicheros' message goes into the
									' ZIP error text.
									infoFactura = ""
									' ----------- Generamos el fichero ZIP con los adjuntos para adjuntar al envío ------------
									If ComprimirFicheros(oTableGestionDocumental, IdDocObjeto, ficheroFacturaFirmado, ficheroAdjuntosZip, infoFactura) Then
										' The upload targets the platform's own invoice Id from
										' the lookup, not the number that was used to search for
										' it.
										Dim id As String = factura.Invoices(0).Id.ToString()
										Dim uriParametrosGestionDocumental As String = endPointEntorno & tenantId & "/api/v1/Einvoicing/AttachmentFiletoInvoice?idFacturaAPI=" & id

										' --------------- Preparar cliente para enviar la petición de incorporar ficheros a la invoice ---------------
										'-------------------------------------
										Dim httpClientGestionDocumental As HttpClient = New HttpClient()

										' Introducimos campos de autorización en la cabecera
										'-------------------------------------------------
										httpClientGestionDocumental.DefaultRequestHeaders.Add("Authorization", "Bearer " & accessToken)

										' Introducimos campos de cabecera asociados con el fichero a adjuntar
										'--------------------------------------------------------------------
										' Preparamos y enviamos el fichero cargado desde disco
										Dim fileContent As ByteArrayContent = New ByteArrayContent(IO.File.ReadAllBytes(ficheroAdjuntosZip))
										' The file part's content type is parsed from
										' TipoEncabezado.Fichero.
										fileContent.Headers.ContentType = Headers.MediaTypeHeaderValue.Parse(TipoEncabezado.Fichero)

										' A fresh GUID serves as the multipart boundary, so it
										' cannot collide with the ZIP bytes.
										Dim multiPartContent As MultipartFormDataContent = New MultipartFormDataContent(Guid.NewGuid().ToString())
										' The file is sent under the form field
										' API_NOMBRE_PARAMETRO_FICHERO, with the full ZIP path as
										' its file name.
										multiPartContent.Add(fileContent, API_NOMBRE_PARAMETRO_FICHERO, ficheroAdjuntosZip)

										Using httpResponseGestionDocumental As HttpResponseMessage = Await httpClientGestionDocumental.PostAsync(uriParametrosGestionDocumental, multiPartContent)
											Dim statusCodeGestionDocumental As Integer = httpResponseGestionDocumental.StatusCode

											' Any 2xx completes the attachment step, and the
											' record moves on to Enviado for the total check.
											If statusCodeGestionDocumental >= 200 AndAlso statusCodeGestionDocumental <= 299 Then
												Status = String.Format(sqlUpdate, Estado_B2B.Enviado, IdDoc)
												ErrorAdicional = "El registro pasa a estado " & Estado_B2B.Enviado

												Gestiona_Error(1, "Impresion_Ahora._APIFACe.Peticion_APIFACeAsync", "Respuesta correcta gestionando petición a la API", False, False, False, aRow, "Respuesta correcta de la API", ErrorAdicional)

											Else
												Status = String.Format(sqlUpdate, Estado_B2B.Error, IdDoc)

												Gestiona_Error(1, "Impresion_Ahora._APIFACe.Peticion_APIFACeAsync", "Error gestionando petición a la API", True, False, False, aRow, "Error gestionando petición a la API", httpResponseGestionDocumental.Content.ReadAsStringAsync().Result)
											End If
										End Using
									Else
										' If packing fails, the record goes to Error. The Error
										' case then re-queries the platform and returns the record
										' to Pendiente_Adjuntos.
										Status = String.Format(sqlUpdate, Estado_B2B.Error, IdDoc)
										Gestiona_Error(1, "Impresion_Ahora._APIFACe.Peticion_APIFACeAsync", "Error generando ZIP en la API", True, False, False, aRow, "Error gestionando petición a la API", "Error al generar el ZIP." & infoFactura)
									End If
								Else
									'Aqui no hay factura y no hay gestión documental, o si la hay está ya gestionada
									'Ponemos el estado como ENVIADO
									sqlEstado = String.Format(sqlUpdate, Estado_B2B.Enviado, IdDoc)
									' Executed directly rather than through Status, so Enviado is
									' written even when Status is still empty.
									pCn.ExecuteSql(sqlEstado)
									ErrorAdicional = "El registro pasa a estado " & Estado_B2B.Enviado
									Gestiona_Error(1, "Impresion_Ahora._APIFACe.Peticion_APIFACeAsync", "Respuesta correcta gestionando petición a la API", False, False, False, aRow, "Respuesta correcta de la API", ErrorAdicional)
								End If

							Else
								' HTTPStatusCode no es 200 OK
								Status = String.Format(sqlUpdate, Estado_B2B.Error, IdDoc)
								' A failed lookup marks the record as Error and logs only the
								' status name.
								Gestiona_Error(1, "Impresion_Ahora._APIFACe.Peticion_APIFACeAsync", "Error gestionando petición a la API", True, False, False, aRow, "Error gestionando petición a la API", httpResponse.StatusCode.ToString())
							End If
						End Using
					End Using

				' Compares the ERP total with the total the platform stored for the invoice.
				Case Estado_B2B.Enviado
					'--------------------------------------------------------
					'----------------- OBTENIENDO FACTURA --------------------
					'--------------------------------------------------------
					sqlEstado = String.Format(sqlUpdate, Estado_B2B.Obteniendo_Factura, IdDoc)

					' Marks the record as Obteniendo_Factura during the lookup.
					pCn.ExecuteSql(sqlEstado)
					'recuperamos el identificador asignado por la API de FACe___________________________________________________
					numeroFacturaAPI = pCn.DameValorCampo("SELECT * FROM funTblFACe_API_getNumber(" & aRow("IdFactura") & ")", "Number")

					' The same lookup URL as in the attachment step, built from the number
					' funTblFACe_API_getNumber returns.
					urlParameters = endPointEntorno & tenantId & "/api/v1/Einvoicing/GetInformationInvoice?idFactura=" & numeroFacturaAPI

					Using clienteHttp As HttpClient = New HttpClient()

						' Introducimos campos de autorización en la cabecera
						'-------------------------------------------------
						clienteHttp.DefaultRequestHeaders.Add("Authorization", "Bearer " & accessToken)

						'Ejecutamos la petición de búsqueda
						Using httpResponse As HttpResponseMessage = Await clienteHttp.GetAsync(urlParameters)

							' Si no hubo error verificamos la respuesta recibida
							If httpResponse.StatusCode = HttpStatusCode.OK Then
								Dim información As String = Await httpResponse.Content.ReadAsStringAsync()
								' The totals are compared on Invoices(0), the first invoice the
								' lookup returns.
								Dim factura As DatosFacturaAPI = JsonConvert.DeserializeObject(Of DatosFacturaAPI)(información)

								'verificamos importe.
								Dim importeFactura As Double = pCn.DameValorCampo("SELECT * FROM funTblFACe_API_getNumber(" & aRow("IdFactura") & ")", "TotalEuros")
								' Exact Double equality. An ERP total of 121.0 against an API
								' total of 121.0 passes, while 121.0 against 121.01 goes to Error.
								If importeFactura = factura.Invoices(0).Total Then
									' A match sends the record to Pase_Estado, which the next call
									' handles by reading the platform state.
									Status = String.Format(sqlUpdate, Estado_B2B.Pase_Estado, IdDoc)
									ErrorAdicional = "El registro pasa a estado " & Estado_B2B.Pase_Estado
									Gestiona_Error(1, "Impresion_Ahora._APIFACe.Peticion_APIFACeAsync", "Respuesta correcta gestionando petición a la API", False, False, False, aRow, "Respuesta correcta de la API", ErrorAdicional)
								Else
									Status = String.Format(sqlUpdate, Estado_B2B.Error, IdDoc)
									' The logged message carries both amounts so the mismatch can
									' be checked by hand.
									infoFactura = "El importe en la API (" & factura.Invoices(0).Total.ToString & ") es distinto al importe en el ERP (" & importeFactura.ToString & ")"
									Gestiona_Error(1, "Impresion_Ahora._APIFACe.Peticion_APIFACeAsync", "Error NO COINCIDEN IMPORTES", True, False, False, aRow, "Error NO COINCIDEN IMPORTES", infoFactura)
								End If

							Else
								' A non-200 lookup marks the record as Error and logs the response
								' body.
								Status = String.Format(sqlUpdate, Estado_B2B.Error, IdDoc)
								Gestiona_Error(1, "Impresion_Ahora._APIFACe.Peticion_APIFACeAsync", "Error gestionando petición a la API", True, False, False, aRow, "Error gestionando petición a la API", httpResponse.Content.ReadAsStringAsync().Result)
							End If
						End Using
					End Using

				' Error records are retried automatically. If the platform has no invoice, the
				' record goes back to Pendiente to be created again. If it has one, the record
				' resumes at Pendiente_Adjuntos or Enviado according to the attachment flags.
				Case Estado_B2B.Error
					'--------------------------------------------------------
					'------------------ CAMBIANDO ESTADO -------------------
					'--------------------------------------------------------
					sqlEstado = String.Format(sqlUpdate, Estado_B2B.Cambiando_Estado, IdDoc)

					' Marks the record as Cambiando_Estado while the platform is queried.
					pCn.ExecuteSql(sqlEstado)
					'recuperamos el identificador asignado por la API de FACe___________________________________________________
					numeroFacturaAPI = pCn.DameValorCampo("SELECT * FROM funTblFACe_API_getNumber(" & aRow("IdFactura") & ")", "Number")
					'búsqueda de factura
					urlParameters = endPointEntorno & tenantId & "/api/v1/Einvoicing/GetInformationInvoice?idFactura=" & numeroFacturaAPI

					' --------------- Preparar cliente para buscar factura ---------------
					Using clienteHttp As HttpClient = New HttpClient()

						' Introducimos campos de autorización en la cabecera
						'-------------------------------------------------
						clienteHttp.DefaultRequestHeaders.Add("Authorization", "Bearer " & accessToken)
						'Ejecutamos la petición de búsqueda por identificador
						Using httpResponse As HttpResponseMessage = Await clienteHttp.GetAsync(urlParameters)

							' Si no hubo error verificamos la respuesta recibida
							If httpResponse.StatusCode = HttpStatusCode.OK Then
								Dim información As String = Await httpResponse.Content.ReadAsStringAsync()
								Dim factura As DatosFacturaAPI = JsonConvert.DeserializeObject(Of DatosFacturaAPI)(información)

								If factura.Invoices.Count = 0 Then
									Status = String.Format(sqlUpdate, Estado_B2B.Pendiente, IdDoc)
									ErrorAdicional = "El registro pasa a estado " & Estado_B2B.Pendiente
								Else
									If AdjuntarFicheroFactura Or AdjuntarDocumentacion Then
										Status = String.Format(sqlUpdate, Estado_B2B.Pendiente_Adjuntos, IdDoc)
										ErrorAdicional = "El registro pasa a estado " & Estado_B2B.Pendiente_Adjuntos
									Else
										Status = String.Format(sqlUpdate, Estado_B2B.Enviado, IdDoc)
										ErrorAdicional = "El registro pasa a estado " & Estado_B2B.Enviado
									End If
								End If

								' Logged as a success whichever of the three resume states was
								' chosen.
								Gestiona_Error(1, "Impresion_Ahora._APIFACe.Peticion_APIFACeAsync", "Respuesta correcta gestionando petición a la API", False, False, False, aRow, "Respuesta correcta de la API", ErrorAdicional)

							Else
								' Estado de la repuesta diferente de 200
								If httpResponse.StatusCode = HttpStatusCode.NotFound Then
									' As in creation, a 404 returns the record to Pendiente and
									' logs a hint about the URL settings.
									Status = String.Format(sqlUpdate, Estado_B2B.Pendiente, IdDoc)
									codigoHttpResponse = "Error 404 - url no encontrada. Revise que el campo FACe_API_Valores.EmpresaAPI es correcto y el valor del parámetro 'FACe_URLAPI'"
								Else
									Status = String.Format(sqlUpdate, Estado_B2B.Error, IdDoc)
									codigoHttpResponse = httpResponse.StatusCode.ToString()
									codigoHttpResponse &= httpResponse.Content.ReadAsStringAsync().Result
								End If

								Gestiona_Error(1, "Impresion_Ahora._APIFACe.Peticion_APIFACeAsync", "Error gestionando petición a la API", True, False, False, aRow, "Error gestionando petición a la API", codigoHttpResponse)
							End If
						End Using
					End Using

				' Works on FACe_Consultar_FacturasAPI records. It reads the platform state and
				' stores it through pFACE_SRV_actualizarEstado.
				Case Estado_B2B.Pase_Estado, Estado_B2B.Getting_Data
					'--------------------------------------------------------
					'------------ CONSUMIENDO DATOS --------------------
					'--------------------------------------------------------
					Update_Consultar_FacturasAPI = True

					'CAMBIANDO ESTADO
					sqlEstado = String.Format(sqlUpdateFacturasAPI, Estado_B2B.Enviando_GestionDocumental, IdDoc)
					' Marks the query record as Enviando_GestionDocumental in
					' FACe_Consultar_FacturasAPI.
					pCn.ExecuteSql(sqlEstado)

					numeroFacturaAPI = pCn.DameValorCampo("SELECT * FROM funTblFACe_API_getNumber(" & aRow("IdFactura") & ")", "Number")
					'búsqueda de factura
					urlParameters = endPointEntorno & tenantId & "/api/v1/Einvoicing/GetInformationInvoice?idFactura=" & numeroFacturaAPI

					' --------------- Preparar cliente para buscar factura ---------------
					Using clienteHttp As HttpClient = New HttpClient()

						' Introducimos campos de autorización en la cabecera
						'-------------------------------------------------
						clienteHttp.DefaultRequestHeaders.Add("Authorization", "Bearer " & accessToken)
						'Ejecutamos la petición de búsqueda por identificador
						Using httpResponse As HttpResponseMessage = Await clienteHttp.GetAsync(urlParameters)

							' Si no hubo error verificamos la respuesta recibida
							If httpResponse.StatusCode = HttpStatusCode.OK Then
								Dim información As String = Await httpResponse.Content.ReadAsStringAsync()
								Dim factura As DatosFacturaAPI = JsonConvert.DeserializeObject(Of DatosFacturaAPI)(información)

								' --------- Actualizamos el estado en función de lo informado por la API ---------
								If factura.Invoices.Count = 0 Then
									' When the platform returns no invoice, this outcome uses
									' sqlUpdate on FACe_Pendientes, while every other outcome here
									' uses the query table.
									Status = String.Format(sqlUpdate, Estado_B2B.Pendiente, IdDoc)
								Else
									'actualizamos el registro a estado final.
									paramSal2(1) = New SqlParameter("@IdFactura", CInt(aRow("IdFactura")))
									' The platform number, state, registry number and state date
									' are passed as text to the update procedure.
									paramSal2(2) = New SqlParameter("@NumberAPI", factura.Invoices(0).Number.ToString())
									paramSal2(3) = New SqlParameter("@State", factura.Invoices(0).State.ToString())
									' NumeroRegistro can be absent, and in that case @ToNetId is
									' sent as an empty string.
									If IsNothing(factura.Invoices(0).NumeroRegistro) Then
										paramSal2(4) = New SqlParameter("@ToNetId", "")
									Else
										paramSal2(4) = New SqlParameter("@ToNetId", factura.Invoices(0).NumeroRegistro.ToString())
									End If

									paramSal2(5) = New SqlParameter("@FechaCambioEstado", factura.Invoices(0).FechaActualizacionEstado.ToString())

									If Not pCn.EjecutaStoredProcedure("pFACE_SRV_actualizarEstado", paramSal2, infoFactura) Then
										' If the procedure fails, the query record is set back to
										' Pase_Estado so the next pass repeats the read. The log
										' uses level 2.
										Status = String.Format(sqlUpdateFacturasAPI, Estado_B2B.Pase_Estado, IdDoc)
										mensErrorBBDD = infoFactura
										Gestiona_Error(2, "Impresion_Ahora._APIFACe.Peticion_APIFACeAsync", "Error consultando estado ", True, False, False, aRow, "Error consultando estado ", mensErrorBBDD)
									Else
										' Maps the platform state to a closing IdEstado through
										' FACe_Estados_B2B: 9 when EstadoFinal is 1, otherwise 8.
										' A state missing from that table still gets 8 because the
										' LEFT JOIN yields NULL.
										sqlUpdateFacturasAPI = "UPDATE F SET F.IdEstado = CASE WHEN E.EstadoFinal = 1 THEN 9 ELSE 8 END,F.DescripError = NULL,F.FechaProcesado = GETDATE() " &
										"FROM  FACe_Consultar_FacturasAPI F LEFT JOIN FACe_Estados_B2B E ON E.State = '{0}'  WHERE F.IdDoc = {1}"
										' Single quotes in the state are doubled before it is
										' placed inside the quoted literal.
										Status = String.Format(sqlUpdateFacturasAPI, factura.Invoices(0).State.ToString().Replace("'", "''"), IdDoc)
										ErrorAdicional = "El registro pasa a estado " & factura.Invoices(0).State.ToString()
										Gestiona_Error(1, "Impresion_Ahora._APIFACe.Peticion_APIFACeAsync", "Respuesta correcta consultando registro en la API", False, False, False, aRow, "Respuesta correcta de la API", ErrorAdicional)
									End If
								End If

							Else
								' A failed read marks the query record as Error_Consulta in
								' FACe_Consultar_FacturasAPI.
								Status = String.Format(sqlUpdateFacturasAPI, Estado_B2B.Error_Consulta, IdDoc)
								Gestiona_Error(2, "Impresion_Ahora._APIFACe.Peticion_APIFACeAsync", "Error gestionando petición a la API", True, False, False, aRow, "Error gestionando petición a la API", httpResponse.Content.ReadAsStringAsync().Result)
							End If
						End Using
					End Using
			End Select
			' Status is empty for any IdEstado not handled above. The connection is reopened if it
			' was closed during the awaited calls.
			If Status.Length > 0 Then
				If pCn.Estado = ConnectionState.Closed Then pCn.Conectar("")
				pCn.ExecuteSql(Status)
			End If
		Catch ex As Exception
			' The table of the error update follows the flag, so query records get Error_Consulta
			' and pending records get Error.
			If Update_Consultar_FacturasAPI Then
				Status = String.Format(sqlUpdateFacturasAPI, Estado_B2B.Error_Consulta, IdDoc)
			Else
				Status = String.Format(sqlUpdate, Estado_B2B.Error, IdDoc)
			End If

			pCn.ExecuteSql(Status)
			' The log's first argument is 2 for query-table records and 1 for pending records,
			' matching the branch that raised the exception.
			If Update_Consultar_FacturasAPI Then
				Gestiona_Error(2, "Impresion_Ahora._APIFACe.Peticion_APIFACeAsync", "Error gestionando petición a la API", True, False, False, aRow, "Error gestionando petición a la API", ex.ToString())
			Else
				Gestiona_Error(1, "Impresion_Ahora._APIFACe.Peticion_APIFACeAsync", "Error gestionando petición a la API", True, False, False, aRow, "Error gestionando petición a la API", ex.ToString())
			End If
		End Try
	End Sub

#End Region

End Class
