' Downloads pending invoicing requests from a remote QR service through JSON POSTs. Each request
' becomes a customer, a sales document with one item and a status change sent back to the service.
' ExecuteProcessDownloadTicketsQR walks every configured database section and owning company whose
' sync interval has elapsed, builds a configured SDKProQR per company and forwards its events.
' DownloadTickets checks the configuration, logs in for a token, fetches requests, then calls
' CreateCustomer, writes and posts the document, and calls QRCambiarEstatus. SetVariables fills
' the configuration fields once in the constructor, and every service call reads them; the token
' from QRLogin must be passed to each later call.
Imports System.Web.Script.Serialization
Imports SDKPro.Models.QR
Imports SDKPro.Models.QR.Post
Imports SDKPro.Models.Pro
Imports KonnectorORM


Public Class SDKProQR
    Implements IDisposable

    ''' <summary>
    ''' Stored as AltSystem on every created document and used as the log process name; the
    ''' duplicate check in DownloadTickets filters on the literal 'QR', so both must stay equal.
    ''' </summary>
    Private Const PROCESS_NAME As String = "QR"


    ''' <summary>
    ''' Only ErrorHandler and MessageHandler read this field, writing to the event log when it is
    ''' set. Methods that declare a local SDKProMain in a Using block shadow it, so those locals
    ''' never reach this field.
    ''' </summary>
    Private WithEvents SDKProMain As clsMain = Nothing
    ''' <summary>
    ''' Shared by every instance. DownloadTicketsProcess skips the run while it is True, and
    ''' ExecuteProcessDownloadTicketsQR sets it on entry and clears it after its Try block,
    ''' including after a caught exception.
    ''' </summary>
    Public Shared IsBussy As Boolean = False

    Public Property ConnectionString As String = String.Empty
    ''' <summary>
    ''' Holds the entity ID returned by CreateCustomer for the current request; it is overwritten
    ''' for each request.
    ''' </summary>
    Private _UserID As Int64
    Public Property OwnedBusinessEntityID As Int64 = 0

    Private _AccessToken As String = String.Empty
    ''' <summary>
    ''' Service identity, user and decrypted password, read from the orgQRInvoice row of the owning
    ''' company and sent with login and request queries.
    ''' </summary>
    Private _QRIdentidad As String = String.Empty
    Private _QRUser As String = String.Empty
    Private _QRPwd As String = String.Empty
    Private _QRModuleID As Int64 = 0
    ''' <summary>
    ''' Module, warehouse, currency and fallback product used for every document created from a
    ''' request.
    ''' </summary>
    Private _QRDepotID As Int64 = 0
    Private _CurrencyID As Int64 = 0
    Private _QRProductID As Int64 = 0
    ''' <summary>
    ''' Zero selects the test placeholder when SetVariables formats _QREndpoint; any other value
    ''' leaves the placeholder empty.
    ''' </summary>
    Private _QREnvironment As Int32 = 0
    Private _QREndpoint As String = String.Empty

    ''' <summary>
    ''' A zero company ID is rejected before any database access. Otherwise the configuration is
    ''' loaded at once, so the service methods can be called right after construction.
    ''' </summary>
    Public Sub New(ConnectionString As String, OwnedBusinessEntityID As Int64)
        If OwnedBusinessEntityID = 0 Then
            Throw New Exception("Es necesario especificar el ID de la empresa emisora")
        End If

        Me.ConnectionString = ConnectionString
        Me.OwnedBusinessEntityID = OwnedBusinessEntityID
        SetVariables()

    End Sub

    ''' <summary>
    ''' Leaves the connection string and all configuration empty. Only the scheduler path works on
    ''' such an instance, because it builds its own configured SDKProQR per company.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Doubles single quotes so a value can sit inside a SQL string literal, for example O'Brien
    ''' becomes O''Brien; Nothing becomes an empty string.
    ''' </summary>
    Private Shared Function SqlTexto(ByVal value As String) As String
        If value Is Nothing Then Return String.Empty
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' The credential and product checks run only when the company has an orgQRInvoice row; without
    ''' a row the method returns True. The first missing setting throws, and its message is returned
    ''' through outError instead of being raised.
    ''' </summary>
    Private Function ValidData(ByRef outError As String) As Boolean
        Dim bRes As Boolean = True
        Try
            Using SDKProMain As New clsMain(Me.ConnectionString)
                SDKProMain.OwnedBusinessEntityID = Me.OwnedBusinessEntityID
                If SDKProMain.LookUpValue("count(1)", "orgQRInvoice", "BusinessEntityID = " & OwnedBusinessEntityID) > 0 Then
                    If String.IsNullOrEmpty(_QRUser) Then Throw New Exception("No se ha configurado ningún usuario en las opciones de configuración de QR")
                    If String.IsNullOrEmpty(_QRPwd) Then Throw New Exception("No se ha configurado el password en las opciones de configuración de QR")
                    If _QRProductID = 0 Then Throw New Exception("No se ha configurado ningún producto en las opciones de configuración de QR")
                End If
            End Using
        Catch ex As Exception
            bRes = False
            outError = ex.Message
        End Try
        Return bRes
    End Function

    ''' <summary>
    ''' Reads the endpoint template and environment from default parameters and the company's QR
    ''' settings from its orgQRInvoice row, all on one short-lived connection. A missing row leaves
    ''' the looked-up values at whatever LookUp returns.
    ''' </summary>
    Private Sub SetVariables()
        Dim strEnv As String = String.Empty
        Using SDKProMain As New clsMain(Me.ConnectionString)
            SDKProMain.OwnedBusinessEntityID = Me.OwnedBusinessEntityID
            With SDKProMain
                _QREndpoint = .GetDefaultParameter("QREndpoint")
                _QREnvironment = Xengine.GetValue(.GetDefaultParameter("QREnviroment"))
                _QRIdentidad = .LookUp("QRInvoiceBusinessID", "orgQRInvoice", String.Format("BusinessEntityID={0}", Me.OwnedBusinessEntityID))
                _QRUser = .LookUp("QRInvoiceUser", "orgQRInvoice", String.Format("BusinessEntityID={0}", Me.OwnedBusinessEntityID))
                ' The password is stored encrypted and decrypted here, so _QRPwd holds the value
                ' sent to the service.
                _QRPwd = SDKProMain.DecryptString(SDKProMain.LookUp("QRInvoicePassword", "orgQRInvoice", String.Format("BusinessEntityID={0}", Me.OwnedBusinessEntityID)))
                _QRModuleID = Xengine.GetValue(.LookUp("ModuleIDInvoice", "orgQRInvoice", String.Format("BusinessEntityID={0}", Me.OwnedBusinessEntityID)))
                _QRDepotID = Xengine.GetValue(.LookUp("DepotID", "orgQRInvoice", String.Format("BusinessEntityID={0}", Me.OwnedBusinessEntityID)))
                _CurrencyID = .GetDefaultParameter("CurrencyID")
                _QRProductID = Xengine.GetValue(.LookUp("ProductID", "orgQRInvoice", String.Format("BusinessEntityID={0}", Me.OwnedBusinessEntityID)))
            End With

            ' The endpoint parameter is a format template; with environment 0, "{0}" is replaced
            ' by "test", otherwise by an empty value. The substitution runs once, so calling
            ' SetVariables again would format an already formatted string.
            If _QREnvironment = 0 Then strEnv = "test"
            _QREndpoint = String.Format(_QREndpoint, strEnv)
        End Using
    End Sub

    ''' <summary>
    ''' Only clears the event-log field; the connections opened in other methods close through their
    ''' own Using blocks.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        SDKProMain = Nothing
    End Sub

    Public Event eError(excepcion As Exception)
    Public Event eDownloadComplete()
    ''' <summary>
    ''' Reports the 1-based request number and the total request count; duplicates that are skipped
    ''' still advance the counter.
    ''' </summary>
    Public Event eProgress(title As String, current As Integer, max As Integer)
    Public Event eMessage(message As String)

    ''' <summary>
    ''' Finds or creates the customer for a request inside one transaction on the caller's
    ''' connection, and commits before returning. It returns True when a business entity ID was
    ''' obtained. Any exception rolls back, fills outError and raises eError, so callers only need a
    ''' short message of their own.
    ''' </summary>
    Private Function CreateCustomer(SDKProMain As clsMain, UUID As String, ByVal RfcReceptor As String, ByVal RazonSocial As String, ByVal CodigoPostal As String, ByVal UsoCFDI As String, ByVal RegimenFiscal As String, Email As String, FormaPago As String, ByRef outBusinessEntityID As Int64, Optional ByRef outError As String = "") As Boolean

        Dim bRes As Boolean = True
        Dim outIDCliente As Int64 = 0

        Try
            SDKProMain.IniciarTransaccion()
            ' The RFC is the match key: an entity with the same RFC is updated, otherwise a new
            ' entity and customer are created.
            outBusinessEntityID = SDKProMain.ObtenerIDEmpresaPorRFC(RfcReceptor)

            If outBusinessEntityID > 0 Then
                'Actualizamos los datos del cliente
                Dim EmpresaObj As BusinessEntity = SDKProMain.ObtenerEmpresaPorID(outBusinessEntityID)

                With EmpresaObj
                    ' The regime text is looked up by its code in the regime catalog view and
                    ' stored as the company type name.
                    .CompanyTypeName = SDKProMain.LookUp("Value", "vwcboAnexo20v40_RegimenFiscal", String.Format("Clave='{0}'", SqlTexto(RegimenFiscal)))

                    If .IsValidData Then
                        .Update()
                    Else
                        Throw .ExceptionValidation
                    End If
                End With

                'Verificamos el canal de comunicación del email
                Dim CanalComunicacion As OrgCommunicationChannel = SDKProMain.ObtenerCanalComunicacionPrincipalPorBusinessEntityID(outBusinessEntityID, 1, "Email")

                If CanalComunicacion Is Nothing Then
                    CanalComunicacion = SDKProMain.CrearCommunicationChannel
                    With CanalComunicacion
                        .ChannelTypeID = 1
                        .ChannelName = "Email"
                        .IsMainChannel = True
                        .BusinessEntityID = outBusinessEntityID
                        .ContactID = 0
                        .ChannelValue = Email

                        If .IsValidData Then .Insert()
                    End With
                Else
                    With CanalComunicacion
                        .ChannelValue = Email
                        If .IsValidData Then
                            .Update()
                        End If
                    End With
                End If

                Dim EmpresaMainInfoOBJ As orgBusinessEntityMainInfo = SDKProMain.ObtenerEmpresaMainInfoPorID(outBusinessEntityID)
                With EmpresaMainInfoOBJ
                    .BusinessEntityEmail = Email
                    .AddressFiscalZipCode = CodigoPostal

                    If .IsValidData Then
                        .Update()
                    Else
                        Throw .ExceptionValidation
                    End If
                End With

                'Modificamos la dirección principal
                Dim DireccionOBJ As OrgAddress = SDKProMain.ObtenerDireccionPrincipalPorIDEmpresa(outBusinessEntityID)
                ' Only the postal code of the main address detail is changed; an entity without a
                ' main address keeps none here, and DownloadTickets creates one afterwards.
                If DireccionOBJ IsNot Nothing Then
                    Dim DetalleDireccionObj As orgAddressDetail = SDKProMain.ObtenerDetalleDireccionPorIDDireccion(DireccionOBJ.AddressDetailID)
                    With DetalleDireccionObj
                        .ZipCode = CodigoPostal
                        If .IsValidData Then
                            .Update()
                        Else
                            Throw .ExceptionValidation
                        End If
                    End With
                End If

                'Verificamos los datos del cliente
                Dim ClienteObj As Customer = SDKProMain.ObtenerClientePorIdEmpresa(outBusinessEntityID)

                With ClienteObj
                    .ReceptorUsoCFDI = UsoCFDI
                    ' Keeps the first two characters of the payment form, for example "03
                    ' Transferencia" becomes "03".
                    .FormaPago = Left(FormaPago, 2)
                    If .IsValidData Then
                        .Update()
                    Else
                        Throw .ExceptionValidation
                    End If
                End With

                SDKProMain.TerminarTransaccion()
            Else
                'Creamos al cliente en la BD
                Dim EmpresaObj As New SDKPro.Models.Pro.BusinessEntity
                EmpresaObj.CompanyTypeName = SDKProMain.LookUp("Value", "vwcboAnexo20v40_RegimenFiscal", String.Format("Clave='{0}'", SqlTexto(RegimenFiscal)))
                EmpresaObj.OfficialName = RazonSocial
                EmpresaObj.OfficialNumber = RfcReceptor
                EmpresaObj.PublicoEnGeneral = False
                EmpresaObj.BusinessEntityEmail = Email
                EmpresaObj.AddressFiscalZipCode = CodigoPostal

                ' The customer record is created only when CrearEmpresa succeeds; the transaction
                ' is committed in both cases, and the result then depends on whether an ID came
                ' back.
                If SDKProMain.CrearEmpresa(EmpresaObj, outBusinessEntityID) Then
                    Dim Cliente As Customer = SDKProMain.CrearCliente
                    With Cliente
                        .OwnedBusinessEntityID = Xengine.OwnedBusinessEntityID
                        .BusinessEntityID = outBusinessEntityID
                        .CustomerTypeID = 1
                        .CurrencyID = SDKProMain.GetDefaultParameter("CurrencyID")
                        .CreatedBy = 1
                        .TaxTypeID = 5
                        .CreatedOn = Now
                        .SalesUp = True
                        .CreatedOn = Now
                        .CreditLimit = EmpresaObj.CreditLimit

                        ' This fixed RFC value gets fixed usage, method and payment form codes
                        ' instead of the values sent in the request.
                        If EmpresaObj.OfficialNumber = "XAXX010101000" Then
                            .ReceptorUsoCFDI = "P01"
                            .MetodoPago = "PUE"
                            .FormaPago = "01"
                        Else
                            .ReceptorUsoCFDI = UsoCFDI
                            .MetodoPago = "PUE"
                            .FormaPago = Left(FormaPago, 2).Trim()
                        End If

                        If .IsValidData Then
                            .Insert()
                        Else
                            Throw .ExceptionValidation
                        End If
                    End With
                End If

                SDKProMain.TerminarTransaccion()
            End If

            ' A zero ID makes the call fail without raising an exception, so eError is not raised
            ' on that path.
            bRes = outBusinessEntityID > 0
        Catch ex As Exception
            ' Rollback is attempted only when the connection object exists; without one there is
            ' no transaction to undo.
            If SDKProMain.gKonnector IsNot Nothing Then
                SDKProMain.RollbackTransaccion()
            End If
            bRes = False
            outError = ex.Message
            RaiseEvent eError(ex)
        End Try

        Return bRes

    End Function

    ''' <summary>
    ''' Posts a login request built as an anonymous object, serialized as {peticion:{proceso,
    ''' datos:{usuario, identidad, password}, token}}. A reply is accepted only when its header is
    ''' present with codError "0", and the token is then read from that header. Failures set
    ''' outError and raise eError.
    ''' </summary>
    Public Function QRLogin(ByVal QRIdentidad As String, ByVal usuario As String, ByVal pwd As String, ByRef outAccessToken As String, Optional ByRef outError As String = "") As Boolean
        Dim bRes As Boolean = True
        Dim strResponse As String = String.Empty
        Dim ResLogin As ResponseLogin = Nothing
        Dim ErrorlResLogin As ErrorResponseLogin = Nothing

        Try

            If String.IsNullOrWhiteSpace(_QREndpoint) Then Throw New Exception("No se ha configurado el parametro QREndpoint")

            Dim JSSerializer As New System.Web.Script.Serialization.JavaScriptSerializer

            Dim ReqLogin = New With {.peticion = New With {.proceso = "FACTURAS_LOGIN_EMAIL", .datos = New With {.usuario = usuario, .identidad = QRIdentidad, .password = pwd}, .token = "Appcontrol"}}

            ' PostRequest returns False on transport failure and leaves the error text in
            ' strResponse, which becomes the exception message.
            If Not clsMain.PostRequest(_QREndpoint, Nothing, JSSerializer.Serialize(ReqLogin), strResponse, "application/json") Then
                Throw New Exception(strResponse)
            Else
                ResLogin = JSSerializer.Deserialize(Of ResponseLogin)(strResponse)
                If ResLogin.encabezadoResp Is Nothing OrElse ResLogin.encabezadoResp.codError <> "0" Then
                    ' A reply without a valid header is parsed again in the error layout to build
                    ' a message of the form "Error:code-description-record".
                    ErrorlResLogin = JSSerializer.Deserialize(Of ErrorResponseLogin)(strResponse)
                    If ErrorlResLogin IsNot Nothing Then
                        Throw New Exception("Error:" & ErrorlResLogin.codError & "-" & ErrorlResLogin.descError & "-" & ErrorlResLogin.numReg)
                    End If
                End If
            End If
            outAccessToken = ResLogin.encabezadoResp.token
        Catch ex As Exception
            bRes = False
            outError = ex.Message
            RaiseEvent eError(ex)
        End Try

        Return bRes
    End Function

    ''' <summary>
    ''' Asks for requests dated from 30 days before now up to now, formatted dd/MM/yyyy, page 1 and
    ''' type 1, for the configured identity. Failures come back only through outError and the
    ''' result, without raising eError.
    ''' </summary>
    Private Function QRObtenerSolicitudes(ByVal AccessToken As String, ByRef outSolicitudes As List(Of Solicitud), Optional ByRef outError As String = "") As Boolean

        Dim bRes As Boolean = True
        Dim ResString As String = String.Empty
        Dim ResSolicitudes As ResponseSolicitudes = Nothing
        Dim ErrorSolicitudes As ErrorResponseSolicitudes = Nothing
        Try
            Dim JString As New System.Web.Script.Serialization.JavaScriptSerializer

            Dim ReqSolicitud = New With {.peticion = New With {.proceso = "FACTURAS_CONSULTA_SOLICITUDES", .datos = New With {.fechaInicial = String.Format("{0:dd/MM/yyyy}", Now.AddDays(-30)), .fechaFinal = String.Format("{0:dd/MM/yyyy}", Now), .identidad = _QRIdentidad, .pagina = 1, .tipo = 1}, .token = AccessToken}}

            If Not clsMain.PostRequest(_QREndpoint, Nothing, JString.Serialize(ReqSolicitud), ResString, "application/json") Then
                Throw New Exception(ResString)
            Else
                ResSolicitudes = JString.Deserialize(Of ResponseSolicitudes)(ResString)
                ' A reply without a request list is parsed again in the error layout so the
                ' service's code and description reach the caller.
                If ResSolicitudes.Solicitudes Is Nothing Then
                    ErrorSolicitudes = JString.Deserialize(Of ErrorResponseSolicitudes)(ResString)
                    If ErrorSolicitudes IsNot Nothing Then
                        Throw New Exception("Error:" & ErrorSolicitudes.encabezadoResp.codError & "-" & ErrorSolicitudes.encabezadoResp.descError & "-" & ErrorSolicitudes.encabezadoResp.numReg)
                    End If
                End If
            End If
            outSolicitudes = ResSolicitudes.Solicitudes.ToList
        Catch ex As Exception
            outError = ex.Message
            bRes = False
        End Try

        Return bRes
    End Function

    ''' <summary>
    ''' Runs one full download for the configured company. Setup and login failures abort the run
    ''' through the outer Catch. A failure inside one request is caught per request, so the loop
    ''' goes on with the next request.
    ''' </summary>
    Public Sub DownloadTickets()
        Dim outError As String = String.Empty
        Dim AccessToken As String = String.Empty
        Dim RFCEmpresaPelrero As Int64
        Dim solicitudes As List(Of Solicitud) = Nothing
        Dim DocumentoID As Int64

        Try
            If Not ValidData(outError) Then Throw New Exception(outError)

            RaiseEvent eMessage("Iniciando sesion en Britevex QR...")
            ' Each step reuses outError and clears it before the next call so an old message
            ' cannot be mistaken for a new failure.
            If QRLogin(_QRIdentidad, _QRUser, _QRPwd, AccessToken, outError) Then
                RaiseEvent eMessage("Obteniendo solicitudes ...")
                outError = ""
                If QRObtenerSolicitudes(AccessToken, solicitudes, outError) Then
                    RaiseEvent eMessage(String.Format("{0} solicitudes encontradas", solicitudes.Count))

                    Using qrSDKProMain As New clsMain(Me.ConnectionString)
                        qrSDKProMain.OwnedBusinessEntityID = _OwnedBusinessEntityID
                        Dim strRegimenFiscal As String

                        ' The fallback product is loaded once before the loop; if it is missing
                        ' the whole run stops, since every document item depends on it.
                        Dim ProductoNoIDENTIFICADO As Product = qrSDKProMain.gKonnector.GetCatalogItem(Of Product)("ProductID=" & _QRProductID)

                        If ProductoNoIDENTIFICADO Is Nothing Then Throw New Exception("No existe ningún producto configurado en las opciones de QR")

                        Dim i As Integer = 0
                        For Each solicitud In solicitudes
                            Try
                                i += 1
                                ' A request counts as already imported when a non-deleted document
                                ' has its SolId as AltID with AltSystem 'QR'; such requests are
                                ' reported through eError and skipped without touching the
                                ' service.
                                If qrSDKProMain.LookUpValue("DocumentID", "docDocument", String.Format("AltID={0} AND AltSystem='QR' AND DeletedOn IS NULL", solicitud.SolId)) > 0 Then
                                    RaiseEvent eError(New Exception(String.Format("La solicitud #{0} ya existe en el sistema y no se puede procesar", solicitud.SolId)))
                                    Continue For
                                End If

                                RaiseEvent eProgress("Procesando solicitud #" & solicitud.SolId, i, solicitudes.Count)

                                ' CreateCustomer commits its own transaction. The customer, email
                                ' and address changes stay even if building the document below
                                ' fails. Its errors are raised through eError inside the call, so
                                ' only a short message is sent here.
                                If Not CreateCustomer(qrSDKProMain, _QRIdentidad, solicitud.RfcReceptor.ToUpper(), solicitud.RazonSocial, solicitud.CodigoPostal, solicitud.UsoCfdi, solicitud.RegimenFiscal, solicitud.EmailReceptor, solicitud.FormaPago, RFCEmpresaPelrero, outError) Then
                                    RaiseEvent eMessage("Error al crear el cliente")
                                    Continue For
                                End If

                                'Actualizamos la razón social
                                strRegimenFiscal = Left(solicitud.RegimenFiscal, 3)

                                Dim TipoEmpresa As Integer = 0

                                ' A catalog value of "M" sets the entity type to 1; anything else,
                                ' including a missing row, sets it to 2.
                                If qrSDKProMain.LookUp("FisicaMoral", "vwcboAnexo20v40_RegimenFiscal", String.Format("Clave='{0}'", SqlTexto(strRegimenFiscal.Trim))) = "M" Then
                                    TipoEmpresa = 1
                                Else
                                    TipoEmpresa = 2
                                End If
                                strRegimenFiscal = qrSDKProMain.ObtenerRegimenFiscal(strRegimenFiscal)

                                ' Overwrites the entity type, regime name and commercial name
                                ' after CreateCustomer so they follow the latest request even for
                                ' existing customers.
                                qrSDKProMain.gKonnector.ExecuteNonQuery(String.Format("UPDATE orgBusinessEntity SET BusinessEntityTypeID={0},CompanyTypeName='{1}',CommercialName='{2}' WHERE BusinessEntityID = {3}", TipoEmpresa, SqlTexto(strRegimenFiscal), SqlTexto(solicitud.RazonSocial), RFCEmpresaPelrero))

                                'Calculamos la dirección del cliente
                                Dim AddressDetailID As Int64 = qrSDKProMain.gKonnector.LookUpValue("AddressDetailID", "orgAddress", String.Format(" DeletedOn IS NULL AND BusinessEntityID={0} ORDER BY 1 DESC", RFCEmpresaPelrero))

                                If AddressDetailID = 0 Then
                                    Dim clsAddress As SDKPro.Models.Pro.Address = New SDKPro.Models.Pro.Address() With {.AddressTypeID = 1, .BusinessEntityID = RFCEmpresaPelrero, .ZipCode = solicitud.CodigoPostal, .Email = solicitud.EmailReceptor, .IsMainAddress = True, .PhoneNumber = solicitud.TelefonoReceptor}

                                    ' When the address cannot be created the request is skipped,
                                    ' but the customer changes already committed by CreateCustomer
                                    ' stay.
                                    If Not qrSDKProMain.CrearDireccion(clsAddress, AddressDetailID) Then
                                        RaiseEvent eError(New Exception(String.Format("No fue posible crear la dirección para el cliente '{0}'", solicitud.RazonSocial)) With {.Source = "SDKPro.SincronizarOrdenesCFDIDramelin"})
                                        Continue For
                                    End If
                                    ' Points every address row of the entity at the new detail
                                    ' record.
                                    qrSDKProMain.gKonnector.ExecuteNonQuery(String.Format("UPDATE orgAddress SET AddressDetailID={0} Where BusinessEntityID={1}", AddressDetailID, RFCEmpresaPelrero))
                                    RaiseEvent eMessage(String.Format("Se creó la dirección para el cliente '{0}', C.P. {1}", solicitud.RazonSocial, solicitud.CodigoPostal))
                                End If

                                'Creamos el documento en BD 
                                Dim Documento As New SDKPro.Models.Pro.Document() With {
                                    .AltID = solicitud.SolId,
                                    .AltSystem = PROCESS_NAME,
                                    .ModuleID = _QRModuleID,
                                    .DepotID = _QRDepotID,
                                    .BusinessEntityID = RFCEmpresaPelrero,
                                    .CurrencyID = _CurrencyID,
                                    .Rate = 1.0000000000,
                                    .DateDocument = DateTime.Parse(solicitud.FechaFactura)
                                }

                                If Not String.IsNullOrEmpty(solicitud.Ticket) Then
                                    Documento.Title = "Ticket #" & solicitud.Ticket
                                Else
                                    Documento.Title = "Ticket #"
                                End If
                                ' Everything from here on refers to DocumentoID, so a failed
                                ' creation aborts the request before any follow-up row is written.
                                If Not qrSDKProMain.CrearDocumento(Documento, DocumentoID) Then Throw New Exception("Ocurrio un error al crear el documento de la solicitud #" & solicitud.SolId)

                                ' The waiter's name must match a sales rep contact name exactly;
                                ' no match only logs an informational event and leaves the
                                ' document without a rep.
                                Dim SalesRepContactID As Int64 = qrSDKProMain.LookUpValue("ContactID", "vwSalesUpSalesRep", String.Format("ContactName='{0}'", SqlTexto(solicitud.Mesero)))
                                If SalesRepContactID = 0 Then
                                    qrSDKProMain.RegistrarEventoEnBitacora(PROCESS_NAME, "No se pudo localizar el nombre del mesero como contacto en el sistema comercial, ID Documento=" & DocumentoID, 1, 0)
                                Else
                                    qrSDKProMain.gKonnector.ExecuteNonQuery(String.Format("update docDocument SET SalesRepContactID = {0} WHERE DocumentID={1}", SalesRepContactID, DocumentoID))
                                End If

                                ' Stores the request UUID in the document's extension row, keyed
                                ' by the new document ID.
                                qrSDKProMain.gKonnector.ExecuteNonQuery(String.Format("INSERT INTO docDocumentExt (IDExtra,QR_UUID) VALUES ({0},'", DocumentoID) & SqlTexto(solicitud.Uuid) & "')")
                                ' Copies the request's usage code, trimmed at the end, and the
                                ' first two characters of its payment form onto the document's CFD
                                ' row.
                                qrSDKProMain.gKonnector.ExecuteNonQuery("update docDocumentCFD set ReceptorUsoCFDI='" & SqlTexto(solicitud.UsoCfdi.TrimEnd) & "',FormaPago='" & SqlTexto(Left(solicitud.FormaPago, 2)) & "' WHERE DocumentID=" & DocumentoID)


                                'Creamos las partidas del documento 
                                Dim Item As DocumentItem = qrSDKProMain.CrearDocumentItem()

                                With Item
                                    .DocumentID = DocumentoID
                                    .ProductKey = ProductoNoIDENTIFICADO.ProductKey
                                    .ProductID = ProductoNoIDENTIFICADO.ID
                                    .Description = Left(ProductoNoIDENTIFICADO.ProductName, 255)
                                    .DiscountPerc = 0.00000000
                                    .Quantity = 1.00000000
                                    ' The request amount is parsed after removing "$", for example
                                    ' "$116.00" gives 116.0, and ObtenerMontoSinImpuestos turns it
                                    ' into the unit price for the product's tax type.
                                    .UnitPrice = qrSDKProMain.ObtenerMontoSinImpuestos(Double.Parse(solicitud.Importe.Replace("$", "")), Decimal.Zero, ProductoNoIDENTIFICADO.TaxTypeID, 1, ProductoNoIDENTIFICADO.ProductID, ProductoNoIDENTIFICADO.UnitSale)
                                    ' With quantity fixed at 1 the line total equals the unit
                                    ' price.
                                    .Total = .Quantity * .UnitPrice
                                    ' The tax type's percentage is stored as a fraction, so a
                                    ' stored 16 becomes 0.16.
                                    .TaxPerc = qrSDKProMain.LookUpValue("TaxPerc", "engTaxTypeItem", "TaxTypeID=" & ProductoNoIDENTIFICADO.TaxTypeID) / 100
                                    .TaxTypeID = ProductoNoIDENTIFICADO.TaxTypeID
                                    .DateItem = Now
                                    .ClaveUnidad = Trim(ProductoNoIDENTIFICADO.ClaveUnidad)
                                    If .IsValidData Then
                                        .Insert()
                                    Else
                                        Throw .ExceptionValidation
                                    End If
                                End With

                                ' The service status changes only after the document has been
                                ' posted here; if QRCambiarEstatus then fails, the document stays
                                ' and the failure goes through the per-request Catch.
                                qrSDKProMain.AfectaDocumento(DocumentoID, True, True)
                                RaiseEvent eMessage("Documento creado con éxito! Id Documento=" & DocumentoID)

                                outError = ""
                                ' Status 4 is sent for the request's UUID; the message after it
                                ' reports the request as downloaded.
                                If Not QRCambiarEstatus(AccessToken, solicitud.Uuid, "4", outError) Then Throw New Exception(outError)
                                RaiseEvent eMessage("El documento fue marcado como con el estatus 'Descargado' en Britevex QR")
                            Catch ex2 As Exception
                                RaiseEvent eError(New Exception("Ocurrio un error al procesar la solicitud QR #" & solicitud.SolId & vbNewLine & ex2.Message))
                                ' Per-request failures are logged at level 3, the level used for
                                ' errors, while level 1 is used for informational events.
                                qrSDKProMain.RegistrarEventoEnBitacora(PROCESS_NAME, ex2.Message, 3, 0)
                            End Try
                        Next
                    End Using
                Else
                    Throw New Exception(outError)
                End If
            Else
                Throw New Exception(outError)
            End If

            ' Reached only when login and the request query both succeeded, even if single
            ' requests failed inside the loop.
            RaiseEvent eMessage("Descarga completa!")
            RaiseEvent eDownloadComplete()
        Catch ex As Exception
            RaiseEvent eError(ex)
            ' A fresh connection is opened just to log the failure, because the loop's connection
            ' is already closed or was never opened.
            Using qrSDKProMainExc As New clsMain(Me.ConnectionString)
                qrSDKProMainExc.RegistrarEventoEnBitacora(PROCESS_NAME, ex.Message, 3, 0)
            End Using
        End Try
    End Sub

    ''' <summary>
    ''' Entry point for scheduled runs; a run already marked by IsBussy makes this call return
    ''' without doing anything.
    ''' </summary>
    Public Sub DownloadTicketsProcess()
        If Not IsBussy Then

            ExecuteProcessDownloadTicketsQR()
        End If
    End Sub


    ''' <summary>
    ''' Walks every database section from the configuration file and every owning company in it. A
    ''' company is processed only when it has an orgQRInvoice row and its PeriodSync interval in
    ''' minutes has elapsed since LastTimeSync. Connection and missing-table problems are reported
    ''' and the next section is tried.
    ''' </summary>
    Private Sub ExecuteProcessDownloadTicketsQR()
        IsBussy = True
        Try
            MessageHandler("Ejecutando DownloadTicketsQR")

            MessageHandler("Instanciando SDKPro")

            Using SDKProMain As New clsMain
                For Each Seccion In SDKProMain.SeccionesDBIni
                    MessageHandler("Leyendo seccion...Data Source=" & Seccion.DataSource & " Catalog..." & Seccion.InitialCatalog & " DBEngine..." & Seccion.DbEngine)
                    If Not SDKProMain.InicializaSDK(Seccion) Then
                        ErrorHandler(New Exception("No fue posible establecer conexión con la base de datos..." & Seccion.DataSource & "," & Seccion.InitialCatalog))
                    Else
                        If Not SDKProMain.gXengine.TableExists("orgQRInvoice") Then
                            ErrorHandler(New Exception("No se encontró la tabla orgQRInvoice favor de verificar..."))
                        Else
                            For Each EmpresaPropietaria In SDKProMain.EmpresasPropietarias
                                MessageHandler("Leyendo empresas propietarias..." & EmpresaPropietaria.Key)

                                If SDKProMain.LookUpValue("count(1)", "orgQRInvoice", "BusinessEntityID = " & EmpresaPropietaria.Key) = 0 Then
                                    Continue For
                                End If

                                Dim strLastSync As String = SDKProMain.LookUp("LastTimeSync", "orgQRInvoice", "BusinessEntityID=" & EmpresaPropietaria.Key)
                                MessageHandler("Verificando última sincronización...")
                                ' A company never synced gets the current time stored and used, so
                                ' its first run waits a full period.
                                If String.IsNullOrEmpty(strLastSync) Then
                                    ' Engine 1 uses the Now function and other engines use
                                    ' GetDate(), so the timestamp is written in each engine's own
                                    ' SQL dialect.
                                    If SDKProMain.gXengine.DataLayer.DBEngine = 1 Then
                                        SDKProMain.gKonnector.ExecuteNonQuery("UPDATE orgQRInvoice SET LastTimeSync=Now WHERE BusinessEntityID = " & EmpresaPropietaria.Key.ToString)
                                    Else
                                        SDKProMain.gKonnector.ExecuteNonQuery("UPDATE orgQRInvoice SET LastTimeSync=GetDate() WHERE BusinessEntityID = " & EmpresaPropietaria.Key)
                                    End If

                                    strLastSync = Date.Now.ToString
                                End If
                                Dim datLastDateTime As DateTime = Date.Parse(strLastSync)
                                Dim datDiff As TimeSpan = Now.Subtract(datLastDateTime)
                                ' Minutes are rounded down: with LastTimeSync at 10:00 and
                                ' PeriodSync 15, a check at 10:14 gives 14 and skips, while one at
                                ' 10:15 gives 15 and runs.
                                Dim intMinutes As Int32 = CInt(Math.Floor(datDiff.TotalMinutes))
                                If intMinutes < SDKProMain.LookUpValue("PeriodSync", "orgQRInvoice", "BusinessEntityID = " & EmpresaPropietaria.Key) Then
                                    Continue For
                                Else
                                    ' The timestamp is stored before the download starts, so the
                                    ' next interval counts from the start of this run even if the
                                    ' run fails.
                                    If SDKProMain.gXengine.DataLayer.DBEngine = 1 Then
                                        SDKProMain.gKonnector.ExecuteNonQuery("UPDATE orgQRInvoice SET LastTimeSync=Now WHERE BusinessEntityID = " & EmpresaPropietaria.Key.ToString)
                                    Else
                                        SDKProMain.gKonnector.ExecuteNonQuery("UPDATE orgQRInvoice SET LastTimeSync=GetDate() WHERE BusinessEntityID = " & EmpresaPropietaria.Key)
                                    End If

                                    MessageHandler("Verificando Connectionstring...")
                                    Dim strSeparador As String = ";"
                                    Dim varSplit() As String = SDKProMain.gXengine.DataLayer.cn.connectionstring.ToString.Split(";")

                                    Dim strConnectionString As String = String.Join(strSeparador, (varSplit.Where(Function(s) s.ToLower.Contains("provider"))))
                                    strConnectionString += ";" & SDKProMain.gKonnector.MyInfo._Iconnection.ConnectionString
                                    'Create an instance of the class
                                    MessageHandler("Instanciando SDKProQR...")
                                    MessageHandler("Connectionstring..." & Seccion.DataSource & "," & Seccion.InitialCatalog)
                                    ' Each company gets its own instance, so its configuration is
                                    ' loaded from its own orgQRInvoice row; its events are
                                    ' forwarded through this instance's handlers.
                                    Dim objSDKProQR As New SDKProQR(SDKProMain.gXengine.DataLayer.FullConnectionString, EmpresaPropietaria.Key)
                                    MessageHandler("Finaliza instancia SDKProQR..")
                                    'Add handlers for the events
                                    AddHandler objSDKProQR.eError, New SDKProQR.eErrorEventHandler(AddressOf ErrorHandler)
                                    AddHandler objSDKProQR.eMessage, New SDKProQR.eMessageEventHandler(AddressOf MessageHandler)
                                    AddHandler objSDKProQR.eProgress, New SDKProQR.eProgressEventHandler(AddressOf ProgressHandler)

                                    MessageHandler(String.Format("Procesando Tickets de Britevex QR de la empresa '{0}'", EmpresaPropietaria.Value))
                                    objSDKProQR.DownloadTickets()
                                End If
                            Next
                        End If
                    End If
                Next

            End Using
        Catch ex As Exception
            RaiseEvent eError(ex)
            clsMain.WriteToLog(ex.Message)
        End Try
        IsBussy = False
    End Sub

    ''' <summary>
    ''' Writes to the file log, raises eError again to this instance's subscribers and, when the
    ''' event-log field is set, logs at level 3.
    ''' </summary>
    Sub ErrorHandler(ex As Exception)
        clsMain.WriteToLog(ex.Message)
        RaiseEvent eError(ex)
        If SDKProMain IsNot Nothing Then
            SDKProMain.RegistrarEventoEnBitacora(PROCESS_NAME, ex.Message, 3, 0)
        End If
    End Sub

    ''' <summary>
    ''' Same route as ErrorHandler for messages, logged at level 1.
    ''' </summary>
    Sub MessageHandler(msg As String)
        clsMain.WriteToLog(msg)
        RaiseEvent eMessage(msg)
        If SDKProMain IsNot Nothing Then
            SDKProMain.RegistrarEventoEnBitacora(PROCESS_NAME, msg, 1, 0)
        End If
    End Sub

    ''' <summary>
    ''' Progress goes to the file log by title only and is raised again; it never writes to the
    ''' event log.
    ''' </summary>
    Sub ProgressHandler(Title As String, Current As Integer, Total As Integer)
        clsMain.WriteToLog(Title)
        RaiseEvent eProgress(Title, Current, Total)
    End Sub

    ''' <summary>
    ''' Sends status EstatusID for one UUID as a single-item solicitudes array. A missing header is
    ''' read in the error layout; a header with Success False and listed errors joins them with
    ''' commas, for example "codError: E1, desc1,codError: E2, desc2", each followed by its numReg
    ''' when present. Errors return only through outError.
    ''' </summary>
    Public Function QRCambiarEstatus(ByVal AccessToken As String, ByVal UUID As String, ByVal EstatusID As Int32, Optional ByRef outError As String = "") As Boolean
        Dim bRes As Boolean = True
        Dim ResString As String = String.Empty
        Dim ResSolicitud As ResponseSolicitudEstatus = Nothing
        Dim ErrorSolicitudes As ErrorResponseSolicitudes = Nothing

        Try

            Dim JString As New System.Web.Script.Serialization.JavaScriptSerializer

            Dim ReqSolicitud = New With {.peticion = New With {.proceso = "FACTURAS_CAMBIA_ESTADO_SOLICITUD", .datos = New With {.solicitudes = New Object() {New With {.uuid = UUID, .estatus = EstatusID}}}, .token = AccessToken}}

            If Not clsMain.PostRequest(_QREndpoint, Nothing, JString.Serialize(ReqSolicitud), ResString, "application/json") Then
                Throw New Exception(ResString)
            Else
                ResSolicitud = JString.Deserialize(Of ResponseSolicitudEstatus)(ResString)
                If ResSolicitud.encabezadoResp Is Nothing Then
                    ErrorSolicitudes = JString.Deserialize(Of ErrorResponseSolicitudes)(ResString)
                    If ErrorSolicitudes IsNot Nothing Then
                        Throw New Exception("Error:" & ErrorSolicitudes.encabezadoResp.codError & "-" & ErrorSolicitudes.encabezadoResp.descError & "-" & ErrorSolicitudes.encabezadoResp.numReg)
                    End If
                Else
                    If ResSolicitud.Success = False AndAlso ResSolicitud.encabezadoResp.Errores.Count > 0 Then
                        Dim strErrores As String = String.Join(",", ResSolicitud.encabezadoResp.Errores.Select(Function(err) "codError: " & err.codError & ", " & err.descError & IIf(err.numReg IsNot Nothing, err.numReg.ToString, "")))
                        Throw New Exception(strErrores)
                    End If
                End If
            End If
        Catch ex As Exception
            outError = ex.Message
            bRes = False
        End Try

        Return bRes
    End Function

    ''' <summary>
    ''' Same request and reply handling as QRCambiarEstatus, with the invoice status process name
    ''' instead of the request status one.
    ''' </summary>
    Public Function QRCambiarEstatusFactura(ByVal AccessToken As String, ByVal UUID As String, ByVal EstatusID As Int32, Optional ByRef outError As String = "") As Boolean
        Dim bRes As Boolean = True
        Dim ResString As String = String.Empty
        Dim ResSolicitud As ResponseSolicitudEstatus = Nothing
        Dim ErrorSolicitudes As ErrorResponseSolicitudes = Nothing

        Try

            Dim JString As New System.Web.Script.Serialization.JavaScriptSerializer

            Dim ReqSolicitud = New With {.peticion = New With {.proceso = "FACTURAS_CAMBIA_ESTADO_FACTURA", .datos = New With {.solicitudes = New Object() {New With {.uuid = UUID, .estatus = EstatusID}}}, .token = AccessToken}}

            If Not clsMain.PostRequest(_QREndpoint, Nothing, JString.Serialize(ReqSolicitud), ResString, "application/json") Then
                Throw New Exception(ResString)
            Else
                ResSolicitud = JString.Deserialize(Of ResponseSolicitudEstatus)(ResString)
                If ResSolicitud.encabezadoResp Is Nothing Then
                    ErrorSolicitudes = JString.Deserialize(Of ErrorResponseSolicitudes)(ResString)
                    If ErrorSolicitudes IsNot Nothing Then
                        Throw New Exception("Error:" & ErrorSolicitudes.encabezadoResp.codError & "-" & ErrorSolicitudes.encabezadoResp.descError & "-" & ErrorSolicitudes.encabezadoResp.numReg)
                    End If
                Else
                    If ResSolicitud.Success = False AndAlso ResSolicitud.encabezadoResp.Errores.Count > 0 Then
                        Dim strErrores As String = String.Join(",", ResSolicitud.encabezadoResp.Errores.Select(Function(err) "codError: " & err.codError & ", " & err.descError & IIf(err.numReg IsNot Nothing, err.numReg.ToString, "")))
                        Throw New Exception(strErrores)
                    End If
                End If
            End If
        Catch ex As Exception
            outError = ex.Message
            bRes = False
        End Try

        Return bRes
    End Function
End Class
