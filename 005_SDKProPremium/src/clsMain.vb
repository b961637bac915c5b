' Wraps a Global.SDKPro.clsMain instance behind a flat, record-cursor style API for customers and
' suppliers, addresses, documents, movements and products. Most public functions return 0 on
' success and a nonzero code on failure, and report exceptions through eError rather than throwing
' them. Lookup and positioning functions load records into private fields. Later fLeeDato*,
' fSetDato*, fGuarda* and fPos* calls read, change, save or step through those fields, so a lookup
' must come first. Creation functions fill model objects, pass them to SDK Crear* or factory
' calls, and return new IDs ByRef. The SDK's own events are re-raised unchanged.
Imports SDKPro
Imports ORM
Public Class clsMain
    ''' <summary>
    ''' _BusinessEntity, _BusinessEntityMainInfo, _Customer and _Supplier hold the currently loaded
    ''' customer/supplier. fBuscaCteProv and fBuscaIdCteProv fill all four together, fSetDatoCteProv
    ''' edits them, fGuardaCteProv writes them and fBorraCteProv clears them.
    ''' </summary>
    Dim _BusinessEntity As BusinessEntity = Nothing
    ''' <summary>
    ''' Each _bUpdated* flag marks its paired record as changed by fSetDatoCteProv. fGuardaCteProv
    ''' writes only the records whose flag is set, then clears the flags.
    ''' </summary>
    Dim _bUpdatedBusinessEntity As Boolean
    Dim _BusinessEntityMainInfo As orgBusinessEntityMainInfo = Nothing
    Dim _bUpdatedBusinessEntityMainInfo As Boolean
    Dim _Customer As Customer = Nothing
    Dim _bUpdatedCustomer As Boolean
    Dim _Supplier As Supplier = Nothing
    Dim _bUpdatedSupplier As Boolean
    ''' <summary>
    ''' Address detail loaded by fBuscaDireccionCteProv. fGuardaDireccion, fLeeDatoDireccion and
    ''' fSetDatoDireccion all work on this object, and fGuardaDireccion fails with -1 while it is
    ''' Nothing.
    ''' </summary>
    Dim _DetalleDireccion As orgAddressDetail = Nothing

    ''' <summary>
    ''' Current document cursor. fAltaDocumento, fBuscarIdDocumento, fBuscarDocumento,
    ''' fDocumentoUUID and the fPos*Documento functions replace it. fGuardaDocumento saves and then
    ''' clears it, fBorraDocumento clears it without saving, and fSiguienteFolio passes its ID to
    ''' the folio query.
    ''' </summary>
    Dim _DocumentoTmp As Document = Nothing


    ''' <summary>
    ''' Raised both by this class's own catch blocks and by the forwarding handlers below, so a
    ''' caller sees SDK-side errors and wrapper errors on the same event.
    ''' </summary>
    Event eError(ByVal excepcion As Exception)
    Event eMessage(ByVal msg As String)
    Event eWarning(ByVal msg As String)
    ''' <summary>
    ''' Progress notifications come only from the SDK's eProgress event; no function in this class
    ''' raises eProgress on its own.
    ''' </summary>
    Event eProgress(ByVal title As String, ByVal current As Long, ByVal max As Long)

    ''' <summary>
    ''' _DocumentItem is the current movement and _DocumentItems is the list loaded by
    ''' fSetFiltroMovimiento. The fPos*Movimiento functions move _DocumentItem through that list by
    ''' index, while fBuscarIdMovimiento sets _DocumentItem on its own.
    ''' </summary>
    Dim _DocumentItem As DocumentItem = Nothing
    Dim _DocumentItems As List(Of DocumentItem) = Nothing

    ''' <summary>
    ''' Current product. It is set by fBuscaProducto, fBuscaIdProducto and the fPos*Producto
    ''' functions, and read or written by fLeeDatoProducto, fSetDatoProducto, fGuardaProducto and
    ''' fRecuperaTipoProducto.
    ''' </summary>
    Dim _Product As Product = Nothing
    ''' <summary>
    ''' The field has the same name as the imported SDKPro namespace, so the type is written as
    ''' Global.SDKPro.clsMain to resolve to the namespace and not to this field.
    ''' </summary>
    Dim SDKPro As Global.SDKPro.clsMain = Nothing
    ''' <summary>
    ''' Declared As Object, so the OwnedBusinessEntityID and DecryptString members used in
    ''' fEmitirDocumento are resolved at run time by late binding. A missing member fails only when
    ''' that line runs.
    ''' </summary>
    Dim Xengine As Object = Nothing

    ''' <summary>
    ''' Exposes the wrapped SDK instance so callers can reach SDK functions this class does not
    ''' wrap. Its events are already forwarded through this class's own events.
    ''' </summary>
    Public ReadOnly Property SDKComercialPro As Global.SDKPro.clsMain
        Get
            Return SDKPro
        End Get
    End Property

    Public Sub New()
        Try
            ' The SDK instance is created and its four events are hooked before gXengine is read.
            ' If any step throws, both fields are reset to Nothing and the exception is thrown
            ' again, so the constructor either completes with SDKPro set or fails outright.
            SDKPro = New Global.SDKPro.clsMain
            AddHandler SDKPro.eError, AddressOf ErrorHandler
            AddHandler SDKPro.eMessage, AddressOf MessageHandler
            AddHandler SDKPro.eWarning, AddressOf WarningHandler
            AddHandler SDKPro.eProgress, AddressOf ProgressHandler

            Xengine = SDKPro.gXengine
        Catch ex As Exception
            SDKPro = Nothing
            Xengine = Nothing
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' These four handlers re-raise SDK events with the same arguments under this class's events,
    ''' so callers subscribe once to the wrapper instead of to the inner SDK object.
    ''' </summary>
    Private Sub ErrorHandler(ByVal ex As Exception)
        RaiseEvent eError(ex)
    End Sub

    Private Sub MessageHandler(ByVal msg As String)
        RaiseEvent eMessage(msg)
    End Sub

    Private Sub WarningHandler(ByVal msg As String)
        RaiseEvent eWarning(msg)
    End Sub

    Private Sub ProgressHandler(ByVal title As String, ByVal current As Long, ByVal max As Long)
        RaiseEvent eProgress(title, current, max)
    End Sub

#Region "Interface ProPremium"
#Region "Metodos Públicos Cliente Proveedor"
    ''' <summary>
    ''' Permite dar de alta un cliente/proveedor con los datos proporcionados
    ''' </summary>
    ''' <param name="aIdCteProv"></param>
    ''' <param name="astCteProv"></param>
    ''' <returns>
    ''' 0 Si el proceso es exitoso
    ''' -1 si ocurre un error al dar de alta al cliente/provedor 
    ''' </returns>
    ''' <remarks></remarks>
    Public Function fAltaCteProv(ByRef aIdCteProv As Long, ByRef astCteProv As Models.ProPremium.ClienteProveedor) As Integer
        Dim Resp As Integer = 0
        Try
            ' cTipoCliente picks the creation path: 1 creates a customer, 2 a combined
            ' customer-supplier and 3 a supplier. Any other value, for example 0, raises eError
            ' and returns -1. The private helpers catch their own exceptions and raise eError
            ' themselves, so a failure inside them reaches the caller as -1 without a second event
            ' here. The new entity ID comes back through aIdCteProv, which is passed ByRef down to
            ' the SDK call.
            Select Case astCteProv.cTipoCliente
                Case 1
                    Resp = CrearCliente(aIdCteProv, astCteProv)
                Case 2
                    Resp = CrearClienteProveedor(aIdCteProv, astCteProv)
                Case 3
                    Resp = CrearProveedor(aIdCteProv, astCteProv)
                Case Else
                    Throw New Exception("El tipo cliente no es valido") With {.Source = "SDKProPremium.fAltaCteProv"}
            End Select
        Catch ex As Exception
            Resp = -1
            RaiseEvent eError(ex)
        End Try
        Return Resp
    End Function

    ''' <summary>
    ''' Permite buscar el cliente o cliente/proveedor en la base de datos por su codigo
    ''' </summary>
    ''' <param name="aCodCteProv"></param>
    ''' <returns>
    ''' 0 Si el proceso es exitoso
    ''' -1 si ocurre un error al buscar al cliente/provedor  
    ''' </returns>
    ''' <remarks></remarks>
    Public Function fBuscaCteProv(ByVal aCodCteProv As String) As Integer
        Dim Resp As Integer = 0
        Try
            Dim EmpresaID As Long

            ' The code is first turned into an ID, and the entity is then fetched by that ID. Only
            ' the entity is required; main info, customer and supplier are stored as returned,
            ' with no Nothing check. If the entity is not found, _BusinessEntity is left Nothing
            ' while the other three fields keep what the previous lookup stored.
            EmpresaID = SDKPro.ObtenerIDEmpresaPorCodigo(aCodCteProv)
            _BusinessEntity = SDKPro.ObtenerEmpresaPorID(EmpresaID)
            If _BusinessEntity Is Nothing Then
                Throw New Exception("No se encontro la empresa con el código '" + aCodCteProv + "'") With {.Source = "SDKProPremium.fBuscaCteProv"}
            End If
            _BusinessEntityMainInfo = SDKPro.ObtenerInformacionPrincipalPorIDEmpresa(EmpresaID)
            _Customer = SDKPro.ObtenerClientePorIdEmpresa(EmpresaID)
            _Supplier = SDKPro.ObtenerProveedorPorIdEmpresa(EmpresaID)
        Catch ex As Exception
            Resp = -1
            RaiseEvent eError(ex)
        End Try
        Return Resp
    End Function

    Public Function fLeeDatoCteProv(ByVal aCampo As String, ByRef aValor As String, ByVal aLen As Integer) As Long
        Dim Resp As Integer = 0
        Try
            ' When no entity is loaded, the aLen argument is used as the entity ID. For example, a
            ' call with aLen = 25 and nothing loaded fetches entity 25 and keeps it in
            ' _BusinessEntity for later calls. Once an entity is loaded, aLen is ignored. Only
            ' _BusinessEntity is read here, never the main info, customer or supplier records.
            If _BusinessEntity Is Nothing Then
                _BusinessEntity = SDKPro.ObtenerEmpresaPorID(aLen)
                If _BusinessEntity Is Nothing Then
                    Throw New Exception("No fue posible recuperar la empresa con el ID#" + CStr(aLen) + " asegurese que el ID sea el correcto") With {.Source = "SDKProPremium.fLeeDatoCteProv"}
                End If
            End If
            Resp = SDKPro.LeeDato(aCampo, aValor, _BusinessEntity)
        Catch ex As Exception
            Resp = -1
            RaiseEvent eError(ex)
        End Try
        Return Resp
    End Function

    Public Function fSetDatoCteProv(ByVal aCampo As String, ByRef aValor As Object) As Integer
        Dim Resp As Integer = 0
        Try
            ' The field name is tried against the entity, main info, customer and supplier in that
            ' order, and the first SetDato that returns 0 wins and flags only that record. For
            ' example, a name the entity lacks but the customer has sets _bUpdatedCustomer. If all
            ' four return nonzero, the call fails with -1. Nothing reaches the database until
            ' fGuardaCteProv runs.
            Resp = SDKPro.SetDato(aCampo, aValor, _BusinessEntity)
            If Resp <> 0 Then
                Resp = SDKPro.SetDato(aCampo, aValor, _BusinessEntityMainInfo)
                If Resp <> 0 Then
                    Resp = SDKPro.SetDato(aCampo, aValor, _Customer)
                    If Resp <> 0 Then
                        Resp = SDKPro.SetDato(aCampo, aValor, _Supplier)
                        If Resp <> 0 Then
                            Throw New Exception("No se encontro el nombre del campo '" + aCampo + "'") With {.Source = "SDKProPremium.fSetDatoCteProv"}
                        End If
                        _bUpdatedSupplier = True
                    Else
                        _bUpdatedCustomer = True
                    End If
                Else
                    _bUpdatedBusinessEntityMainInfo = True
                End If
            Else
                _bUpdatedBusinessEntity = True
            End If
        Catch ex As Exception
            Resp = -1
            RaiseEvent eError(ex)
        End Try
        Return Resp
    End Function


    ''' <summary>
    ''' Permite eliminar un cliente  a partir de su ID
    ''' </summary>
    ''' <param name="aCodigoCteProv">ID o clave del cliente</param>
    ''' <returns>Valor entero positivo indicando el éxito de la operación, de lo contrario levanta un evento de tipo Error, retornando un valor negativo</returns>
    ''' <remarks></remarks>
    Public Function fEliminarCteProv(ByVal aCodigoCteProv As Long) As Long
        Dim Res As Short = 0
        Try
            Dim aEmpresa As BusinessEntity = SDKPro.ObtenerEmpresaPorID(aCodigoCteProv)
            ' Deletion only stamps DeletedOn with the current time on the entity and on whichever
            ' customer, supplier and identification records are found for it. Each Update is a
            ' separate write with no transaction here, so a failure part-way leaves the earlier
            ' records stamped. An unknown ID leaves aEmpresa Nothing, which fails on the next line
            ' and returns -1; success returns 0.
            aEmpresa.DeletedOn = Now
            aEmpresa.Update()

            Dim aCliente As Customer = SDKPro.ObtenerClientePorIdEmpresa(aEmpresa.ID)
            If Not aCliente Is Nothing Then
                aCliente.DeletedOn = Now
                aCliente.Update()
            End If

            Dim aProveedor As Supplier = SDKPro.ObtenerProveedorPorIdEmpresa(aEmpresa.ID)
            If Not aProveedor Is Nothing Then
                aProveedor.DeletedOn = Now
                aProveedor.Update()
            End If

            Dim aIdentificacion As OrgIdentificationKey = SDKPro.ObtenerIdentificacionPorIDEmpresa(aEmpresa.ID)
            If Not aIdentificacion Is Nothing Then
                aIdentificacion.DeletedOn = Now
                aIdentificacion.Update()
            End If
        Catch ex As Exception
            Res = -1
            RaiseEvent eError(ex)
        End Try

        Return Res
    End Function

    ''' <summary>
    ''' Esta función permite actualizar a un Cliente/Proveedor según su ID
    ''' </summary>
    ''' <param name="aCodigoCteProv"></param>
    ''' <param name="objCteProv"></param>
    ''' <returns>Valor positivo si hubo exito, de lo contario un valor negativo con la información del error lanzado en el evento eError </returns>
    ''' <remarks></remarks>
    Public Function fActualizaCteProv(ByVal aCodigoCteProv As String, ByVal objCteProv As Models.ProPremium.ClienteProveedor) As Long
        Dim Resp As Short = 0
        Try
            Dim clsCteProv As New Models.ProPremium.ClienteProveedor
            ' fBuscaCteProv both confirms the code exists and reloads the shared cursor fields,
            ' replacing whatever record they held. The writes then run in one SDK transaction:
            ' code and official name on the entity, RFC on the identification record, and the
            ' separate credit limits on the customer and supplier records that exist. Because
            ' aCodigoCteProv finds the record and cCodigoCliente is written as its key, passing a
            ' different cCodigoCliente renames the entity. Any exception rolls back and returns
            ' -1.
            Resp = fBuscaCteProv(aCodigoCteProv)
            If Resp = 0 Then
                clsCteProv = objCteProv
                SDKPro.IniciarTransaccion()
                Dim aEmpresa As BusinessEntity = SDKPro.ObtenerEmpresaPorCodigo(aCodigoCteProv)
                If Not aEmpresa Is Nothing Then
                    With aEmpresa
                        .BusinessEntityKey = clsCteProv.cCodigoCliente
                        .OfficialName = clsCteProv.cRazonSocial

                        .Update()
                    End With
                    Dim aIdentificacion As OrgIdentificationKey = SDKPro.ObtenerIdentificacionPorIDEmpresa(aEmpresa.BusinessEntityID)
                    If Not aIdentificacion Is Nothing Then
                        With aIdentificacion
                            .IdentificationValue = clsCteProv.cRFC

                            .Update()
                        End With
                    End If
                    Dim aCliente As Customer = SDKPro.ObtenerClientePorIdEmpresa(aEmpresa.BusinessEntityID)
                    If Not aCliente Is Nothing Then
                        With aCliente
                            .CreditLimit = clsCteProv.cLimiteCreditoCliente

                            .Update()
                        End With
                    End If
                    Dim aProveedor As Supplier = SDKPro.ObtenerProveedorPorIdEmpresa(aEmpresa.BusinessEntityID)
                    If Not aProveedor Is Nothing Then
                        With aProveedor
                            .CreditLimit = clsCteProv.cLimiteCreditoProveedor

                            .Update()
                        End With
                    End If
                    SDKPro.TerminarTransaccion()
                Else
                    Throw New Exception("No se encontro al Cliente/Proveedor ") With {.Source = "SDKProPremium.fActualizaCteProv"}
                End If
            Else
                Throw New Exception("No se encontro al Cliente/Proveedor ") With {.Source = "SDKProPremium.fActualizaCteProv"}
            End If

        Catch ex As Exception
            SDKPro.RollbackTransaccion()
            Resp = -1
            RaiseEvent eError(ex)
        End Try

        Return Resp
    End Function

#Region "Funciones Privadas Cliente Proveedor"
    ''' <summary>
    ''' Permite dar de alta un cliente solamente
    ''' </summary>
    ''' <param name="CteProv">ByRef datos del cliente/proveedor</param>
    ''' <param name="BusinessEntityID">ByRef ID de la empresa</param>
    ''' <returns>Integer Cero cuando finaliza exitósamente, de lo contrario -1</returns>
    ''' <remarks></remarks>
    Private Function CrearCliente(ByRef BusinessEntityID As Long, ByRef CteProv As Models.ProPremium.ClienteProveedor) As Integer
        ' The three Crear* helpers build the same Models.Pro.BusinessEntity from the same fields,
        ' with a fixed company type name, and differ only in which SDK creation function they
        ' call. The SDK fills BusinessEntityID through the ByRef chain. A False result becomes -1
        ' without an event, while an exception raises eError.
        Dim Resp As Integer = 0
        Try
            Dim BusinessEntity As Models.Pro.BusinessEntity = New Models.Pro.BusinessEntity
            With BusinessEntity
                .BusinessEntityKey = CteProv.cCodigoCliente
                .CompanyTypeName = "601 - General de Ley Personas Morales"
                .CreditLimit = CteProv.cLimiteCreditoCliente
                .OfficialName = CteProv.cRazonSocial
                .OfficialNumber = CteProv.cRFC
            End With
            Dim Res As Boolean = SDKPro.CrearCliente(BusinessEntity, BusinessEntityID)
            If Not Res Then
                Resp = -1
            End If
        Catch ex As Exception
            Resp = -1
            RaiseEvent eError(ex)
        End Try
        Return Resp
    End Function

    ''' <summary>
    ''' Permite dar de alta un proveedor solamente
    ''' </summary>
    ''' <returns>Integer Cero cuando finaliza exitósamente, de lo contrario -1</returns>
    ''' <remarks></remarks>
    Private Function CrearProveedor(ByRef BusinessEntityID As Long, ByRef CteProv As Models.ProPremium.ClienteProveedor) As Integer
        Dim Resp As Integer = 0
        Try
            Dim BusinessEntity As Models.Pro.BusinessEntity = New Models.Pro.BusinessEntity
            With BusinessEntity
                .BusinessEntityKey = CteProv.cCodigoCliente
                .CompanyTypeName = "601 - General de Ley Personas Morales"
                .CreditLimit = CteProv.cLimiteCreditoCliente
                .OfficialName = CteProv.cRazonSocial
                .OfficialNumber = CteProv.cRFC
            End With
            Dim Res As Boolean = SDKPro.CrearProveedor(BusinessEntity, BusinessEntityID)
            If Not Res Then
                Resp = -1
            End If

        Catch ex As Exception
            Resp = -1
            RaiseEvent eError(ex)
        End Try
        Return Resp
    End Function

    ''' <summary>
    ''' Permite dar de alta un cliente-proveedor 
    ''' </summary>
    ''' <returns>Integer Cero cuando finaliza exitósamente, de lo contrario -1</returns>
    ''' <remarks></remarks>
    Private Function CrearClienteProveedor(ByRef BusinessEntityID As Long, ByRef CteProv As Models.ProPremium.ClienteProveedor)
        ' No As clause is given, so this function returns Object. The boxed Integer inside is
        ' converted back to Integer when fAltaCteProv assigns it to Resp.
        Dim Resp As Integer = 0
        Try
            Dim BusinessEntity As Models.Pro.BusinessEntity = New Models.Pro.BusinessEntity
            With BusinessEntity
                .BusinessEntityKey = CteProv.cCodigoCliente
                .CompanyTypeName = "601 - General de Ley Personas Morales"
                .CreditLimit = CteProv.cLimiteCreditoCliente
                .OfficialName = CteProv.cRazonSocial
                .OfficialNumber = CteProv.cRFC
            End With
            Dim Res As Boolean = SDKPro.CrearClienteYProveedor(BusinessEntity, BusinessEntityID)
            If Not Res Then
                Resp = -1
            End If

        Catch ex As Exception
            Resp = -1
            RaiseEvent eError(ex)
        End Try
        Return Resp
    End Function

#End Region '-> fin de las funciones privadas

#Region "Metodos de Recordset Cliente Proveedor"
    ''' <summary>
    ''' Loads the four records the same way fBuscaCteProv does, but starts from the ID directly.
    ''' fAltaDireccion calls it to resolve an address owner, which also replaces the cursor fields.
    ''' </summary>
    Public Function fBuscaIdCteProv(ByVal aIdCteProv As Long) As Integer
        Dim Resp As Integer = 0
        Try
            _BusinessEntity = SDKPro.ObtenerEmpresaPorID(aIdCteProv)
            If _BusinessEntity Is Nothing Then
                Throw New Exception("No se pudo recuperar la empresa con el ID#" + CStr(aIdCteProv)) With {.Source = "SDKProPremium.fBuscaIdCteProv"}
            End If
            _BusinessEntityMainInfo = SDKPro.ObtenerInformacionPrincipalPorIDEmpresa(aIdCteProv)
            _Customer = SDKPro.ObtenerClientePorIdEmpresa(aIdCteProv)
            _Supplier = SDKPro.ObtenerProveedorPorIdEmpresa(aIdCteProv)
        Catch ex As Exception
            Resp = -1
            RaiseEvent eError(ex)
        End Try
        Return Resp
    End Function

    Public Function fGuardaCteProv() As Integer
        Dim Resp As Integer = 0
        Dim bActualiza As Boolean = False
        Try
            ' Each record is written only when it is loaded and flagged, and IsValidData gates the
            ' Update. A failed validation throws that record's ExceptionValidation and stops
            ' before the later records, so earlier ones may already be saved. If validation fails
            ' and ExceptionValidation is Nothing, the record is passed over without being written.
            If Not _BusinessEntity Is Nothing And _bUpdatedBusinessEntity Then
                With _BusinessEntity
                    If .IsValidData Then
                        .Update()
                    Else
                        If Not .ExceptionValidation Is Nothing Then
                            Throw .ExceptionValidation
                        End If
                    End If
                End With
            End If
            If Not _BusinessEntityMainInfo Is Nothing And _bUpdatedBusinessEntityMainInfo Then
                With _BusinessEntityMainInfo
                    If .IsValidData Then
                        .Update()
                    Else
                        If Not .ExceptionValidation Is Nothing Then
                            Throw .ExceptionValidation
                        End If
                    End If
                End With
            End If
            If Not _Customer Is Nothing And _bUpdatedCustomer Then
                With _Customer
                    If .IsValidData Then
                        .Update()
                    Else
                        If Not .ExceptionValidation Is Nothing Then
                            Throw .ExceptionValidation
                        End If
                    End If
                End With
            End If
            If Not _Supplier Is Nothing And _bUpdatedSupplier Then
                With _Supplier
                    If .IsValidData Then
                        .Update()
                    Else
                        If Not .ExceptionValidation Is Nothing Then
                            Throw .ExceptionValidation
                        End If
                    End If
                End With
            End If
            ' The flags are cleared only after all four blocks finish without throwing. If an
            ' exception occurs they stay set, so a later fGuardaCteProv tries the same records
            ' again.
            _bUpdatedBusinessEntity = False
            _bUpdatedBusinessEntityMainInfo = False
            _bUpdatedCustomer = False
            _bUpdatedSupplier = False
        Catch ex As Exception
            Resp = -1
            RaiseEvent eError(ex)
        End Try
        Return Resp
    End Function

    ''' <summary>
    ''' Drops the loaded records without saving them. The _bUpdated flags are left as they are, so
    ''' they still apply to whatever record is loaded next.
    ''' </summary>
    Public Sub fBorraCteProv()
        _BusinessEntity = Nothing
        _BusinessEntityMainInfo = Nothing
        _Customer = Nothing
        _Supplier = Nothing
    End Sub
#End Region '-> finaliza metodos de Recordset

#Region "Metodos públicos de Direcciones"
    ''' <summary>
    ''' Permite dar de alta una dirección a la empresa proporcionada
    ''' </summary>
    ''' <param name="aIdDireccion">(ByRef) id de la Dirección creada</param>
    ''' <param name="astDireccion">Estructura sclDireccion donde se encuentran definidos todos los campos de la Direccion</param>
    ''' <returns>
    ''' False (0) si hubo exito, de lo contario devuelve True (-1) y se levanta el evento eError 
    ''' </returns>
    ''' <remarks>EVALIDAR El codigo del cliente no existe</remarks>
    Public Function fAltaDireccion(ByRef aIdDireccion As Long, ByRef astDireccion As Models.ProPremium.Direccion) As Boolean
        ' Res starts at -1, so a code matching neither path stays nonzero and raises the not-found
        ' error. The code is first looked up as an entity code. If that gives no positive ID and
        ' the text parses as a number, the number is used as the ID, for example "37" with no
        ' entity coded "37" loads entity 37. fBuscaIdCteProv raises its own eError for an unknown
        ' ID, so that case reports two events.
        Dim Res As Short = -1
        Dim aCodCteProv As Long = 0

        Try
            aCodCteProv = SDKPro.ObtenerIDEmpresaPorCodigo(astDireccion.cCodCteProv)
            If aCodCteProv > 0 Then
                Res = fBuscaIdCteProv(aCodCteProv)

            Else
                If Long.TryParse(astDireccion.cCodCteProv, aCodCteProv) Then
                    Res = fBuscaIdCteProv(aCodCteProv)
                End If
            End If
            If Res <> 0 Then
                Throw New Exception("No se pudo encontra la empresa con el código " + astDireccion.cCodCteProv) With {.Source = "SDKProPremium.fAltaDireccion"}
            End If
            ' Only the fields listed here are copied from astDireccion. Every address created here
            ' is marked as the main address and is tied to the resolved ID through
            ' BusinessEntityID.
            Dim aDireccion As Models.Pro.Address = New Models.Pro.Address
            With aDireccion
                .AddressTypeID = astDireccion.cTipoDireccion
                .BusinessEntityID = aCodCteProv
                .Colony = astDireccion.cColonia
                .Email = astDireccion.cEmail
                .ExtNumber = astDireccion.cNumeroExterior
                .IntNumber = astDireccion.cNumeroInterior
                .IsMainAddress = True
                .PhoneNumber = astDireccion.cTelefono1
                .Street = astDireccion.cNombreCalle
                .WebPage = astDireccion.cDireccionWeb
                .ZipCode = astDireccion.cCodigoPostal
            End With
            If Not SDKPro.CrearDireccion(aDireccion, aIdDireccion) Then
                Throw New Exception("Error al crear la dirección con la información proporcionada") With {.Source = "SDKProPremium.fAltaDireccion"}
            End If
        Catch ex As Exception
            SDKPro.RollbackTransaccion()
            Res = -1
            RaiseEvent eError(ex)
        End Try

        ' The Boolean result inverts the usual convention: False means success (Res = 0) and True
        ' means failure (Res = -1).
        Return (Res <> 0)
    End Function

    ''' <summary>
    ''' Permite actualizar los datos de la direccion
    ''' </summary>
    ''' <param name="astDireccion"></param>
    ''' <returns>Valor positivo si hubo exito, de lo contario un valor negativo </returns>
    ''' <remarks></remarks>
    Public Function fActualizaDireccion(ByVal astDireccion As Models.ProPremium.Direccion) As Long
        Dim Resp As Short = 0
        Dim aDireccion As OrgAddress = Nothing
        Try
            ' The entity is resolved from the code, and the first address in its list is taken
            ' whatever its type. If that address's type differs from cTipoDireccion, the type is
            ' changed, and the name becomes the fiscal-address label for type 1 or the delivery
            ' label for any other type.
            Dim IDEmpresa As Long = SDKPro.ObtenerIDEmpresaPorCodigo(astDireccion.cCodCteProv)
            Dim Res As BusinessEntity
            Res = SDKPro.ObtenerEmpresaPorID(IDEmpresa)
            If Not Res Is Nothing Then
                Dim Direcciones As List(Of OrgAddress)
                Direcciones = SDKPro.ObtenerListaDireccion("BusinessEntityID=" & IDEmpresa)
                If Not Direcciones Is Nothing Then
                    For Each Direc As OrgAddress In Direcciones
                        aDireccion = Direc
                        Exit For
                    Next
                End If
                If Not aDireccion Is Nothing Then
                    Dim DireccionD As orgAddressDetail
                    With aDireccion
                        If Not .AddressTypeID = astDireccion.cTipoDireccion Then
                            .AddressName = IIf(astDireccion.cTipoDireccion = 1, "Dirección Fiscal", "Entrega")
                            .AddressTypeID = astDireccion.cTipoDireccion
                            .Update()
                        End If
                    End With
                    ' The detail record holds the postal data. City receives cColonia, which
                    ' matches fBuscaDireccionCteProv reading City back into cColonia.
                    DireccionD = SDKPro.ObtenerDetalleDireccionPorIDDireccion(aDireccion.AddressDetailID)
                    If Not DireccionD Is Nothing Then
                        ' Single quotes in the postal code are doubled because the value is
                        ' embedded in filter text; for example, O'1 becomes O''1 inside
                        ' ZipCode='...'. The state, city and municipality codes and the
                        ' municipality name are each looked up in engRefCountryAddress by that
                        ' postal code. CountryID is fixed, and the country code is looked up from
                        ' it. The unescaped postal code is the one stored in ZipCode.
                        Dim aCodigoPostal As String = Replace(astDireccion.cCodigoPostal, "'", "''")
                        With DireccionD
                            .CountryID = 412
                            .StateProvince = astDireccion.cEstado
                            .City = astDireccion.cColonia
                            .ZipCode = astDireccion.cCodigoPostal
                            .Street = astDireccion.cNombreCalle
                            .CountryCode = SDKPro.LookUp("CountryCode", "engRefCountryAddress", "CountryID=" & .CountryID)
                            .StateProvinceCode = SDKPro.LookUp("StateCode", "engRefCountryAddress", "ZipCode='" & aCodigoPostal & "'")
                            .CityCode = SDKPro.LookUp("CityCode", "engRefCountryAddress", "ZipCode='" & aCodigoPostal & "'")
                            .MunicipalityCode = SDKPro.LookUp("MunicipalityCode", "engRefCountryAddress", "ZipCode='" & aCodigoPostal & "'")
                            .Municipality = SDKPro.LookUp("Municipality", "engRefCountryAddress", "ZipCode='" & aCodigoPostal & "'")
                            .ExtNumber = astDireccion.cNumeroExterior
                            .Update()
                        End With
                    Else
                        ' These three failure branches raise eError directly instead of throwing,
                        ' so they return -1 without reaching the outer catch.
                        RaiseEvent eError(New Exception("No fue posible recuperar la direccion detalle de la empresa") With {.Source = "fModificaDireccion"})
                        Resp = -1
                    End If
                Else
                    RaiseEvent eError(New Exception("No fue posible recuperar la direccion de la empresa") With {.Source = "fModificaDireccion"})
                    Resp = -1
                End If
            Else
                RaiseEvent eError(New Exception("No fue posible recuperar la empresa") With {.Source = "fModificaDireccion"})
                Resp = -1
            End If

        Catch ex As Exception
            Resp = -1
            RaiseEvent eError(ex)
        End Try

        Return Resp
    End Function

    ''' <summary>
    ''' Permite recuperar el recordset una dirección según su Codigo de Empresa y Tipo de Direccion 
    ''' </summary>
    ''' <param name="aCodCteProv">Código de la Empresa </param>
    ''' <param name="aTipoDireccion">Tipo de dirección ( 1 fiscal 2 entrega) para validar cual obtener</param>
    ''' <param name="cDireccion">ByRef Direccion a recuperar </param>
    ''' <returns>Valor positivo si hubo exito, de lo contario un valor negativo con la informacion del error lanzado en el evento eError</returns>
    ''' <remarks></remarks>
    Public Function fBuscaDireccionCteProv(ByVal aCodCteProv As String, ByVal aTipoDireccion As Integer, ByRef cDireccion As Models.ProPremium.Direccion) As Long
        ' Unlike fActualizaDireccion, this takes the first address whose AddressTypeID equals
        ' aTipoDireccion, and fails with -1 if none matches. The detail is kept in
        ' _DetalleDireccion so fLeeDatoDireccion, fSetDatoDireccion and fGuardaDireccion can work
        ' on it afterwards, and its fields are also copied into cDireccion.
        Dim Res As Short = 0
        Dim aDireccion As OrgAddress = Nothing
        Try
            Dim IDEmpresa As Long = SDKPro.ObtenerIDEmpresaPorCodigo(aCodCteProv)
            Dim BusinessEntity As BusinessEntity
            BusinessEntity = SDKPro.ObtenerEmpresaPorID(IDEmpresa)
            If Not BusinessEntity Is Nothing Then
                Dim Direcciones As List(Of OrgAddress)
                Direcciones = SDKPro.ObtenerListaDireccion("BusinessEntityID=" & IDEmpresa)
                If Not Direcciones Is Nothing Then
                    For Each Direc As OrgAddress In Direcciones
                        If Direc.AddressTypeID = aTipoDireccion Then
                            aDireccion = Direc
                            Exit For
                        End If
                    Next
                End If
                If Not aDireccion Is Nothing Then

                    _DetalleDireccion = SDKPro.ObtenerDetalleDireccionPorIDDireccion(aDireccion.AddressDetailID)
                    If Not _DetalleDireccion Is Nothing Then
                        With cDireccion
                            ' cCiudad is filled from Municipality and cColonia from City,
                            ' mirroring how fActualizaDireccion stores cColonia in City. Fields of
                            ' cDireccion not listed here keep the values they already had.
                            .cEstado = _DetalleDireccion.StateProvince
                            .cCiudad = _DetalleDireccion.Municipality
                            .cCodigoPostal = _DetalleDireccion.ZipCode
                            .cColonia = _DetalleDireccion.City
                            .cNombreCalle = _DetalleDireccion.Street
                            .cNumeroExterior = _DetalleDireccion.ExtNumber
                            .cNumeroInterior = _DetalleDireccion.IntNumber
                        End With
                    Else
                        Res = -1
                        RaiseEvent eError(New Exception("No se pudo recpuerar el detalle de la dirección") With {.Source = "fBuscaDireccionCteProv"})
                    End If
                Else
                    Res = -1
                    RaiseEvent eError(New Exception("No se pudo recuperar la dirección de la empresa con el ID= " + CStr(IDEmpresa)) With {.Source = "fBuscaDireccionCteProv"})
                End If
            Else
                Res = -1
                RaiseEvent eError(New Exception("No se pudo recuperar la empresa con el ID= " + CStr(IDEmpresa)) With {.Source = "fBuscaDireccionCteProv"})
            End If

        Catch ex As Exception
            Res = -1
            RaiseEvent eError(ex)
        End Try

        Return Res
    End Function

#End Region '-> fin de los metodos de direcciones

#Region "Metodos de Recordset de DireccionDetalle"
    ''' <summary>
    ''' Requires a prior successful fBuscaDireccionCteProv; with no detail loaded, the With block
    ''' fails and -1 is returned. A failed validation throws ExceptionValidation, and the record
    ''' stays loaded so it can be corrected and saved again.
    ''' </summary>
    Public Function fGuardaDireccion() As Integer
        Dim Resp As Integer = 0
        Try
            With _DetalleDireccion
                If .IsValidData Then
                    .Update()
                Else
                    Throw .ExceptionValidation
                End If
            End With
        Catch ex As Exception
            Resp = -1
            RaiseEvent eError(ex)
        End Try
        Return Resp
    End Function

    ''' <summary>
    ''' The SDK's LeeDato result is passed straight through, so -1 here comes only from an exception
    ''' and any other nonzero value comes from the SDK.
    ''' </summary>
    Public Function fLeeDatoDireccion(ByVal aCampo As String, ByRef aValor As Object) As Integer
        Dim Resp As Integer = 0
        Try
            Resp = SDKPro.LeeDato(aCampo, aValor, _DetalleDireccion)
        Catch ex As Exception
            Resp = -1
            RaiseEvent eError(ex)
        End Try
        Return Resp
    End Function

    ''' <summary>
    ''' Changes made through SetDato stay on _DetalleDireccion in memory until fGuardaDireccion is
    ''' called.
    ''' </summary>
    Public Function fSetDatoDireccion(ByVal aCampo As String, ByVal aValor As Object) As Integer
        Dim Resp As Integer = 0
        Try
            Resp = SDKPro.SetDato(aCampo, aValor, _DetalleDireccion)
        Catch ex As Exception
            Resp = -1
            RaiseEvent eError(ex)
        End Try
        Return Resp
    End Function
#End Region

#Region "Metodos Publicos de Documentos"
    ''' <summary>
    ''' Builds a document from the model and lets the SDK insert it. On success, the new ID comes
    ''' back through aIdDocumento and the document is reloaded into _DocumentoTmp, so later
    ''' fSetDatoDocumento or fGuardaDocumento calls act on it. A False result from CrearDocumento
    ''' clears the cursor and returns -1 without raising eError.
    ''' </summary>
    Public Function fAltaDocumento(ByRef aIdDocumento As Long, ByVal astDocumento As Models.ProPremium.Documento) As Integer
        Dim Resp As Integer = 0
        Try
            Dim aNewDocumento As Models.Pro.Document = New Models.Pro.Document
            With aNewDocumento
                .ModuleID = astDocumento.aCodConcepto
                .BusinessEntityKey = astDocumento.aCodigoCteProv
                .Comments = astDocumento.aReferencia
                .CurrencyID = astDocumento.aNumMoneda
                .Rate = astDocumento.aTipoCambio
                .FolioPrefix = astDocumento.aSerie
                .Folio = astDocumento.aFolio
            End With
            If Not SDKPro.CrearDocumento(aNewDocumento, aIdDocumento) Then
                _DocumentoTmp = Nothing
                Resp = -1
            Else
                _DocumentoTmp = SDKPro.ObtenerDocumento(aIdDocumento)
            End If
        Catch ex As Exception
            Resp = -1
            RaiseEvent eError(ex)
        End Try
        Return Resp
    End Function

    Public Function fSiguienteFolio(ByVal aCodigoConcepto As String, ByVal aIdAlmacen As Long, ByVal aSerie As String, ByRef aFolio As Double) As Integer
        Dim fFolio As Integer = 0
        Dim aNvoFolio As Double = 0
        Dim aCadError As String = String.Empty
        Dim aIdDocumento As Long = 0

        Try
            ' GetNextFolio receives the loaded document's ID, or 0 when none is loaded, along with
            ' the concept, series and warehouse. The folio goes back through aFolio, and the
            ' function returns only 0 or -1.
            If _DocumentoTmp Is Nothing Then
                aIdDocumento = 0
            Else
                aIdDocumento = _DocumentoTmp.ID
            End If
            aNvoFolio = SDKPro.GetNextFolio(aCodigoConcepto, aSerie, aIdDocumento, aIdAlmacen)
            aFolio = aNvoFolio
        Catch ex As Exception
            fFolio = -1
            RaiseEvent eError(ex)
        End Try
        Return fFolio
    End Function


    ''' <summary>
    ''' There is no Try block here, so an exception from ObtenerDocumento reaches the caller instead
    ''' of eError. Only a Nothing result becomes -1.
    ''' </summary>
    Public Function fBuscarIdDocumento(ByVal aIdDocumento As Long) As Integer
        _DocumentoTmp = SDKPro.ObtenerDocumento(aIdDocumento)
        If _DocumentoTmp Is Nothing Then
            Return -1
        Else
            Return 0
        End If
    End Function


    ''' <summary>
    ''' Changes stay on _DocumentoTmp in memory until fGuardaDocumento saves them.
    ''' </summary>
    Public Function fSetDatoDocumento(ByVal aCampo As String, ByVal aValor As Object) As Integer
        Dim Resp As Integer = 0
        Try
            Resp = SDKPro.SetDato(aCampo, aValor, _DocumentoTmp)
        Catch ex As Exception
            Resp = -1
            RaiseEvent eError(ex)
        End Try
        Return Resp
    End Function

    Public Function fLeeDatoDocumento(ByVal aCampo As String, ByRef aValor As Object) As Integer
        Dim Resp As Integer = 0
        Try
            Resp = SDKPro.LeeDato(aCampo, aValor, _DocumentoTmp)
        Catch ex As Exception
            Resp = -1
            RaiseEvent eError(ex)
        End Try
        Return Resp
    End Function

    Public Function fGuardaDocumento() As Integer
        Dim Resp As Integer = 0
        Try
            ' After saving, the cursor is cleared, so the document must be looked up again before
            ' further fSetDatoDocumento calls. With no document loaded, Update fails and -1 is
            ' returned.
            _DocumentoTmp.Update()
            _DocumentoTmp = Nothing
        Catch ex As Exception
            Resp = -1
            RaiseEvent eError(ex)
        End Try
        Return Resp
    End Function

    Public Function fBorraDocumento() As Integer
        Dim Resp As Integer = 0
        Try
            ' Discards pending changes by dropping the reference; nothing is removed from the
            ' database.
            _DocumentoTmp = Nothing
        Catch ex As Exception
            Resp = -1
            RaiseEvent eError(ex)
        End Try
        Return Resp
    End Function

    Public Function fBuscarDocumento(ByVal aCodConcepto As String, ByVal aSerie As String, ByVal aFolio As String) As Integer
        Dim Resp As Integer = 0
        Try
            ' A failed search sets _DocumentoTmp to Nothing, which clears whatever document was
            ' loaded before.
            _DocumentoTmp = SDKPro.ObtenerDocumento(aCodConcepto, aSerie, aFolio)
            If _DocumentoTmp Is Nothing Then
                Resp = -1
                Throw New Exception("No se pudo encontrar el documento con la información proporcionada") With {.Source = "SDKProPremium.fBuscarDocumento"}
            End If
        Catch ex As Exception
            Resp = -1
            RaiseEvent eError(ex)
        End Try
        Return Resp
    End Function

    Public Function fDocumentoUUID(ByVal aCodConcepto As String, ByVal aSerie As String, ByVal aFolio As String, ByVal atPtrCFDIUUID As String) As Integer
        Dim Resp As Integer = 0
        Try
            ' The document is found by its CFDI UUID alone. On a miss, the cursor is cleared and
            ' -1 is returned.
            _DocumentoTmp = SDKPro.ObtenerDocumento(atPtrCFDIUUID)
            If _DocumentoTmp Is Nothing Then
                Resp = -1
                Throw New Exception("No fue posible recuperar el documento con el UUID '" + atPtrCFDIUUID + "'") With {.Source = "SDKProPreimum.fDocumentoUUID"}
            End If
        Catch ex As Exception
            Resp = -1
            RaiseEvent eError(ex)
        End Try
        Return Resp
    End Function

    Public Function fPosPrimerDocumento() As Integer
        Dim Resp As Integer = 0
        Dim aPrimerID As Long = 0
        Try
            ' ObtenerPrimerID returning 0 is treated as an empty table.
            aPrimerID = SDKPro.ObtenerPrimerID("DocDocument", "DocumentID")
            If aPrimerID = 0 Then
                Throw New Exception("No hay registros en la base de datos") With {.Source = "SDKPro.fPosPrimerDocumento"}
            End If
            _DocumentoTmp = SDKPro.ObtenerDocumento(aPrimerID)
            If _DocumentoTmp Is Nothing Then
                Throw New Exception("No se pudo recupera el documento con ID#" & aPrimerID) With {.Source = "SDKPro.fPosPrimerDocumento"}
            End If
        Catch ex As Exception
            Resp = -1
            RaiseEvent eError(ex)
        End Try
        Return Resp
    End Function

    Public Function fPosUltimoDocumento() As Integer
        Dim Resp As Integer = 0
        Dim aUltimoID As Long = 0
        Try
            aUltimoID = SDKPro.ObtenerUltimoID("DocDocument", "DocumentID")
            If aUltimoID = 0 Then
                Throw New Exception("No hay registros en la base de datos") With {.Source = "SDKPro.fPosPrimerDocumento"}
            End If
            _DocumentoTmp = SDKPro.ObtenerDocumento(aUltimoID)
            If _DocumentoTmp Is Nothing Then
                Throw New Exception("No se pudo recupera el documento con ID#" & aUltimoID) With {.Source = "SDKPro.fPosPrimerDocumento"}
            End If
        Catch ex As Exception
            Resp = -1
            RaiseEvent eError(ex)
        End Try
        Return Resp
    End Function

    Public Function fPosSiguienteDocumento() As Integer
        Dim Resp As Integer = 0
        Dim aUltimoID As Long = 0
        ' aNvoID is Static, so it keeps its value between calls on this instance and is separate
        ' from the counter in fPosAnteriorDocumento. The walk adds one to the ID rather than
        ' querying the next row. With IDs 1, 2 and 4 and document 2 loaded, the next call asks for
        ' 3, fails, and leaves the cursor Nothing with aNvoID at 3; the call after that loads 4.
        ' EOF is raised once aNvoID reaches the highest ID.
        Static aNvoID As Long = 0
        Try
            aUltimoID = SDKPro.ObtenerUltimoID("DocDocument", "DocumentID")
            If aUltimoID = 0 Then
                Throw New Exception("No hay registros en la base de datos") With {.Source = "SDKPro.fPosSiguienteDocumento"}
            End If

            If Not _DocumentoTmp Is Nothing Then
                aNvoID = _DocumentoTmp.ID
            End If

            If aNvoID < aUltimoID Then
                aNvoID += 1
            Else
                Throw New Exception("EOF") With {.Source = "SDKPro.fPosSiguienteDocumento"}
            End If

            _DocumentoTmp = SDKPro.ObtenerDocumento(aNvoID)
            If _DocumentoTmp Is Nothing Then
                Throw New Exception("No se pudo recupera el documento con ID#" & aNvoID) With {.Source = "SDKPro.fPosSiguienteDocumento"}
            End If
        Catch ex As Exception
            Resp = -1
            RaiseEvent eError(ex)
        End Try
        Return Resp
    End Function

    Public Function fPosAnteriorDocumento() As Integer
        Dim Resp As Integer = 0
        Dim aPrimerID As Long = 0
        ' Works like fPosSiguienteDocumento in the other direction, with its own Static counter.
        ' The lower limit is 0, not the first ID, which only detects an empty table. Stepping back
        ' from ID 1 asks for ID 0 and fails with -1, and the next call raises BOF. On a fresh
        ' instance with nothing loaded, the first call raises BOF at once.
        Static aNvoID As Long = 0
        Try
            aPrimerID = SDKPro.ObtenerPrimerID("DocDocument", "DocumentID")
            If aPrimerID = 0 Then
                Throw New Exception("No hay registros en la base de datos") With {.Source = "SDKPro.fPosAnteriorDocumento"}
            End If

            If Not _DocumentoTmp Is Nothing Then
                aNvoID = _DocumentoTmp.ID
            End If
            If aNvoID > 0 Then
                aNvoID -= 1
            Else
                Throw New Exception("BOF") With {.Source = "SDKPro.fPosAnteriorDocumento"}
            End If

            _DocumentoTmp = SDKPro.ObtenerDocumento(aNvoID)
            If _DocumentoTmp Is Nothing Then
                Throw New Exception("No se pudo recupera el documento con ID#" & aNvoID) With {.Source = "SDKPro.fPosAnteriorDocumento"}
            End If
        Catch ex As Exception
            Resp = -1
            RaiseEvent eError(ex)
        End Try
        Return Resp
    End Function

    Public Function fAfectaDocto(ByVal aIdDocumento As Long) As Integer
        Dim Resp As Integer = 0
        Try
            ' Passes the document ID to AfectaDocumento with both flags True. The SDK's return
            ' value is not read, so only an exception produces -1.
            SDKPro.AfectaDocumento(aIdDocumento, True, True)
        Catch ex As Exception
            Resp = -1
            RaiseEvent eError(ex)
        End Try
        Return Resp
    End Function

    Public Function fEmitirDocumento(ByVal aCodConcepto As String, ByVal aSerie As String, ByVal aFolio As Double, ByVal aPassword As String, ByVal aArchivoAdicional As String) As Integer
        Dim Ret As Integer = 0

        Try
            Dim strQry As String

            Dim id_cpt As Double

            ' Val reads the leading number of aCodConcepto, so "4A" gives 4 and "A4" gives 0. The
            ' concept is only checked for existence in engModule.
            id_cpt = SDKPro.LookUpValue("ModuleID", "engModule", "ModuleID=" & Val(aCodConcepto))

            If id_cpt = 0 Then
                Throw New System.Exception("No se encontró el 'ModuleID' especificado") With {.Source = "SDKProPremium.fEmitirDocumento"}
            End If

            Dim docto As Document

            ' CLng rounds the folio to the nearest whole number and sends halves to the even
            ' neighbour, so 12.5 becomes 12 and 13.5 becomes 14.
            docto = SDKPro.ObtenerDocumento(aSerie, CLng(aFolio))

            If docto Is Nothing Then
                Throw New System.Exception("No se encontró el documento con serie '" & aSerie & "' folio '" & aFolio & "'") With {.Source = "SDKProPremium.fEmitirDocumento"}
            End If

            ' The stored certificate password for the engine's owned business entity is decrypted
            ' through the late-bound engine and compared with aPassword. A mismatch stops the call
            ' before any stamping.
            strQry = SDKPro.LookUp("CSDPassword", "orgBusinessEntityCFD", "BusinessEntityID=" & Xengine.OwnedBusinessEntityID)
            If Not aPassword = Xengine.DecryptString(strQry) Then
                Throw New System.Exception("El password de él certificado es incorrecto ") With {.Source = "SDKProPremium.fEmitirDocumento"}
            End If

            ' A document counts as already stamped when docDocumentCFD has a non-empty
            ' CFDIFolioFiscal for it with CFDStatusID above 0; such a document is refused.
            If SDKPro.LookUp("CFDIFolioFiscal", "docDocumentCFD", "DocumentID=" & docto.ID & " AND CFDStatusID>0") <> "" Then
                Throw New System.Exception("el documento con serie '" & aSerie & "' folio '" & aFolio & "' ya ha sido timbrado!.") With {.Source = "SDKProPremium.fEmitirDocumento"}
            End If

            ' TimbrarDocumentos takes the ID as text. This function reports failure as 1, not -1.
            If Not SDKPro.TimbrarDocumentos(docto.ID.ToString(), aPassword) Then
                Throw New System.Exception("Error al timbra el documento con id#" & docto.ID) With {.Source = "SDKProPremium.fEmitirDocumento"}
            End If
        Catch ex As Exception
            Ret = 1
            RaiseEvent eError(ex)
        End Try

        Return Ret
    End Function

    Public Function fEntregaEnDiscoXML(ByVal aCodConcepto As String, ByVal aSerie As String, ByVal aFolio As Double, ByVal aFormato As Integer, ByVal aFormatoAmig As String) As Integer
        Dim Ret As Integer = 0

        Try

        Catch ex As Exception
            Ret = 1
            RaiseEvent eError(ex)
        End Try
        Return Ret
    End Function
#End Region

#Region "Metodos Publicos de Movimientos"
    Public Function fAltaMovimiento(ByVal aIdDocumento As Long, ByRef aIdMovimiento As Long, ByVal astMovimiento As Models.ProPremium.Movimiento) As Integer
        Dim Resp As Integer = 0
        Dim aIdModule As Long = 0
        Try
            Dim aDocumento As Document = SDKPro.ObtenerDocumento(aIdDocumento)
            If aDocumento Is Nothing Then
                Resp = -1
                Throw New Exception("No se pudo localizar el documento con id#" & aIdDocumento) With {.Source = "SDKPro.CrearMovimiento-Obteniendo el documento"}
            End If
            ' If the document has no warehouse yet (DepotID 0) and aCodAlmacen converts to a
            ' positive number, the document takes that warehouse and is saved at once, before the
            ' item is validated. That change stays even if the item insert later fails. A
            ' non-numeric aCodAlmacen makes CInt throw, and the call returns -1.
            If aDocumento.DepotID = 0 And CInt(astMovimiento.aCodAlmacen) > 0 Then
                aDocumento.DepotID = CInt(astMovimiento.aCodAlmacen)
                aDocumento.Update()
            End If
            Dim aProducto As Product = SDKPro.ObtenerProductoPorCodigo(astMovimiento.aCodProdSer)
            If aProducto Is Nothing Then
                Throw New Exception("No se pudo encontrar el Producto con el código proporcionado") With {.Source = "SDKProPremium.fAltaMovimiento"}
            End If
            Dim AItem As DocumentItem = SDKPro.CrearDocumentItem()

            With AItem
                .DocumentID = aIdDocumento
                .DepotID = CLng(astMovimiento.aCodAlmacen)
                .ProductID = aProducto.ProductID
                .UnitPrice = astMovimiento.aPrecio
                .CostPrice = astMovimiento.aCosto
                .Quantity = astMovimiento.aUnidades
                .Comments = astMovimiento.aReferencia
                ' The total is unit price times quantity with no discount or tax, for example 12.5
                ' × 4 = 50. The item is inserted only if IsValidData passes, and its new ID is
                ' returned through aIdMovimiento.
                .Total = .UnitPrice * .Quantity
                .Description = aProducto.ProductName
                .DateItem = Now
                If .IsValidData Then
                    .Insert()
                Else
                    Throw .ExceptionValidation
                End If
            End With
            aIdMovimiento = AItem.ID
        Catch ex As Exception
            RaiseEvent eError(ex)
            Resp = -1
        End Try
        Return Resp
    End Function

    Public Function fAltaMovimientoCDesct(ByVal aIdDocumento As Long, ByRef aIdMovimiento As Long, ByVal astMovimiento As Models.ProPremium.MovimientoCDESCTOS) As Integer
        Dim Resp As Integer = 0
        Dim aModuleID As Long = 0
        Try
            ' The document's ModuleID serves as an existence check, where 0 means no document with
            ' that ID. Unlike fAltaMovimiento, this path leaves DepotID and Total unset and
            ' instead sets the product key, discount percentage, tax type and tax percentage on
            ' the item.
            aModuleID = SDKPro.LookUpValue("ModuleID", "docDocument", "DocumentID=" & aIdDocumento)
            If aModuleID = 0 Then
                Throw New Exception("No se pudo crear el nuevo movimiento ") With {.Source = "SDKPro.CrearMovimiento-Recuperando el ModuleID"}
            End If

            Dim aProducto As Product = SDKPro.ObtenerProductoPorCodigo(astMovimiento.aCodProdSer)
            If aProducto Is Nothing Then
                Throw New Exception("No se pudo encontrar el Producto con el código proporcionado") With {.Source = "SDKProPremium.fAltaMovimiento"}
            End If
            Dim AItem As DocumentItem = SDKPro.CrearDocumentItem()

            With AItem
                .DocumentID = aIdDocumento
                .ProductID = aProducto.ProductID
                .UnitPrice = astMovimiento.aPrecio
                .CostPrice = astMovimiento.aCosto
                .Quantity = astMovimiento.aUnidades
                .Comments = astMovimiento.aReferencia
                .Description = aProducto.ProductName
                .DateItem = Now
                .ProductKey = aProducto.ProductKey
                .DiscountPerc = astMovimiento.aPorcDescto1
                .TaxTypeID = astMovimiento.TaxTypeID
                .TaxPerc = astMovimiento.TaxPerc

                If .IsValidData Then
                    .Insert()
                Else
                    Throw .ExceptionValidation
                End If
            End With
            aIdMovimiento = AItem.ID
        Catch ex As Exception
            Resp = -1
            RaiseEvent eError(ex)
        End Try
        Return Resp
    End Function

    Public Function fSetFiltroMovimiento(ByVal aIdDocumento As Long) As Integer
        Dim Resp As Integer = 0
        Try
            ' The document must exist before its movements are loaded. The list replaces
            ' _DocumentItems but does not set _DocumentItem, so fPosPrimerMovimiento or
            ' fPosUltimoMovimiento must run before the step functions can move.
            Dim aIdDoc As Double = SDKPro.LookUpValue("DocumentID", "docDocument", "DocumentID=" & aIdDocumento)
            If aIdDoc = 0 Then
                Throw New Exception("No se encontro ningún documento con el id#" & aIdDocumento) With {.Source = "SDKProPremium.fSetFiltroMovimiento"}
            End If
            _DocumentItems = SDKPro.ObtenerListaMovimientos(aIdDocumento)
            If _DocumentItems Is Nothing Then
                Throw New Exception("No se encontro ningún movimiento del documento id#" & aIdDocumento) With {.Source = "SDKProPremium.fSetFiltroMovimiento"}
            End If
        Catch ex As Exception
            Resp = -1
            RaiseEvent eError(ex)
        End Try
        Return Resp
    End Function

    Private Function fAltaMovimientoSeriesCapas_Param(ByVal aIdMovimiento As String, ByVal aUnidades As String, ByVal aTipoCambio As String, ByVal aSeries As String, ByVal aPedimento As String, ByVal aAgencia As String, ByVal aFechaPedimento As String, ByVal aNumeroLote As String, ByVal aFechaFabricacion As String, ByVal aFechaCaducidad As String) As Integer
        Return 0
    End Function

    Public Function fAltaMovimientoSeriesCapas(ByRef aIdMovimiento As Long, ByRef aSeriesCapas As Models.ProPremium.SeriesCapas) As Integer
        Dim Resp As Integer = 0
        Dim HayNumerodeSeries As Boolean
        Dim HayNumerodeLote As Boolean
        Dim HayPedimento As Boolean
        Dim aIdPedimento As Long = 0

        Try
            ' Series, lot and pedimento are each optional, and each is switched on by a non-empty
            ' string. Every record is written inside one SDK transaction, which is rolled back on
            ' any exception.
            If aSeriesCapas.aSeries <> "" Then
                HayNumerodeSeries = True
            End If
            If aSeriesCapas.aNumeroLote <> "" Then
                HayNumerodeLote = True
            End If
            If aSeriesCapas.aPedimento <> "" Then
                HayPedimento = True
            End If
            SDKPro.IniciarTransaccion()
            Dim aMovimiento As DocumentItem = SDKPro.ObtenerMovimiento(aIdMovimiento)
            If aMovimiento Is Nothing Then
                Resp = -1
                Throw New Exception("No se pudo recuperar el movimiento con el id#" + CStr(aIdMovimiento)) With {.Source = "SDKProPremium.fAltaMovimientoSeriesCapas"}
            End If
            If HayPedimento Then
                ' The pedimento number must already exist in docProductImport. Quotes are doubled
                ' for the filter text, and an ID of 0 stops the call.
                aIdPedimento = SDKPro.LookUpValue("ProductImportNumerID", "docProductImport", "ProductImportNumber='" & Replace(aSeriesCapas.aPedimento, "'", "''") + "'")
                If aIdPedimento = 0 Then
                    Resp = -1
                    Throw New Exception("No fue posible recuperar el IDPedimento para el número de pedimento '" & aSeriesCapas.aPedimento & "'") With {.Source = "SDKProPremium.fAltaMovimientoSeriesCapas"}
                End If
            End If

            ' aFecha keeps Date's default value unless a lot is given. When there is a lot,
            ' aFechaCaducidad must parse with Date.TryParse, which follows the current culture's
            ' formats, and the parsed date becomes the expiration date on both the lot and serial
            ' records.
            Dim aFecha As Date = Nothing
            If HayNumerodeLote Then
                ' A lot number must not already be in use for the same product on another
                ' non-deleted movement. The current movement is left out of the check by its
                ' DocumentItemID.
                If SDKPro.LookUp("Lot", "docDocumentLot", "DeletedOn is null AND Lot='" & Replace(aSeriesCapas.aNumeroLote, "'", "''") & "' AND DocumentItemID<>" & aIdMovimiento & " AND ProductID=" & aMovimiento.ProductID) <> "" Then
                    Resp = -1
                    Throw New Exception("El número de lote #'" & aSeriesCapas.aNumeroLote & "' ya existe y no se puede duplicar ") With {.Source = "SDKProPremium.fAltaMovimientoSeriesCapas"}
                End If

                'convertimos las fechas

                If Not Date.TryParse(aSeriesCapas.aFechaCaducidad, aFecha) Then
                    Resp = -1
                    Throw New Exception("La fecha de caducidad '" & aSeriesCapas.aFechaCaducidad & "' no tiene un formato valido (yyyy-MM-dd) ") With {.Source = "SDKProPremium.fAltaMovimientoSeriesCapas"}
                End If

            End If

            If HayNumerodeSeries Then
                ' Serial numbers are checked against every other non-deleted movement of any
                ' product, not only the same product.
                If SDKPro.LookUp("SerialNumber", "docDocumentSerialNumber", "DeletedOn is null AND SerialNumber='" & Replace(aSeriesCapas.aSeries, "'", "''") & "' AND DocumentItemID<>" & aIdMovimiento) <> "" Then
                    Resp = -1
                    Throw New Exception("El número de serie #'" & aSeriesCapas.aSeries & "' ya existe y no se puede duplicar ") With {.Source = "SDKProPremium.fAltaMovimientoSeriesCapas"}
                End If
                ' A serial record always counts one unit, and it also carries the lot and
                ' expiration date or the pedimento ID when those were given. The lot and pedimento
                ' records below take the movement's full quantity instead.
                Dim DocumentSerialNumber As DocumentSerialNumber = SDKPro.CrearMovimientoConSerie()
                With DocumentSerialNumber
                    .DocumentID = aMovimiento.DocumentID
                    .Quantity = 1
                    .ProductID = aMovimiento.ProductID
                    .SerialNumber = aSeriesCapas.aSeries
                    .DepotID = aMovimiento.DepotID
                    .CreatedOn = Now
                    .DocumentItemID = aMovimiento.DocumentItemID
                    If HayNumerodeLote Then
                        .LotNumber = aSeriesCapas.aNumeroLote
                        .ExpirationDate = aFecha
                    End If
                    If HayPedimento Then
                        .ProductImportID = aIdPedimento
                    End If

                    If .IsValidData Then
                        .Insert()
                    Else
                        Throw .ExceptionValidation
                    End If
                End With
            End If
            If HayNumerodeLote Then
                Dim aMoveLote As DocumentLot = SDKPro.CrearMovimientoConLote()
                With aMoveLote
                    .DocumentID = aMovimiento.DocumentID
                    .Quantity = aMovimiento.Quantity
                    .ProductID = aMovimiento.ProductID
                    .Lot = aSeriesCapas.aNumeroLote
                    .ExpirationDate = aFecha
                    .DepotID = aMovimiento.DepotID
                    .CreatedOn = Now
                    .DocumentItemID = aMovimiento.DocumentItemID
                    .Unit = aMovimiento.Unit

                    If .IsValidData Then
                        .Insert()
                    Else
                        Throw .ExceptionValidation
                    End If
                End With
            End If
            If HayPedimento Then
                Dim DocumentProductImport As DocumentProductImport = SDKPro.CrearMovimientoConPedimento()
                With DocumentProductImport
                    .DocumentID = aMovimiento.DocumentID
                    .DocumentItemID = aMovimiento.DocumentItemID
                    .ProductID = aMovimiento.ProductID
                    .DepotID = aMovimiento.DepotID
                    .ProductImportID = aIdPedimento
                    .Quantity = aMovimiento.Quantity
                    .CreatedOn = Now
                    .Unit = aMovimiento.Unit

                    If .IsValidData Then
                        .Insert()
                    Else
                        Throw .ExceptionValidation
                    End If
                End With
            End If
            ' The transaction commits only after all requested inserts have succeeded.
            SDKPro.TerminarTransaccion()

        Catch ex As Exception
            SDKPro.RollbackTransaccion()
            Resp = -1
            RaiseEvent eError(ex)
        End Try
        Return Resp
    End Function

#Region "Colección de movimientos"
    ''' <summary>
    ''' The movement is found by both document and movement ID, so an ID belonging to another
    ''' document is rejected. Deletion only stamps DeletedOn.
    ''' </summary>
    Public Function fBorraMovimiento(ByVal aIdDocumento As Long, ByVal aIdMovimiento As Long) As Integer
        Dim Resp As Integer = 0
        Try
            Dim aAItem As DocumentItem = SDKPro.ObtenerMovimiento(aIdDocumento, aIdMovimiento)
            If aAItem Is Nothing Then
                Throw New Exception("No se pudo recuperar el movimiento con la información proporcionada, asegurese que aIdDocumento y aIdMovimiento existan en la base de datos") With {.Source = "SDKProPremium.fBorraMovimiento"}
            End If
            'se Da de baja el movimiento
            aAItem.DeletedOn = Now
            aAItem.Update()
        Catch ex As Exception
            Resp = -1
            RaiseEvent eError(ex)
        End Try

        Return Resp
    End Function

    ''' <summary>
    ''' Loads a movement into _DocumentItem for fLeeDatoMovimiento, fSetDatoMovimiento and
    ''' fGuardaMovimiento. A miss raises eError directly, with an empty Source, instead of throwing.
    ''' This item is not taken from _DocumentItems, so the step functions find it there only if
    ''' IndexOf treats the two objects as equal.
    ''' </summary>
    Public Function fBuscarIdMovimiento(ByVal aIdMovimiento As Long) As Integer
        Dim Resp As Integer = 0
        Try
            _DocumentItem = SDKPro.ObtenerMovimiento(aIdMovimiento)
            If _DocumentItem Is Nothing Then
                Resp = -1
                RaiseEvent eError(New Exception("No se pudo recuperar el idMovimiento#" & aIdMovimiento) With {.Source = ""})
            End If
        Catch ex As Exception
            Resp = -1
            RaiseEvent eError(ex)
        End Try
        Return Resp
    End Function

    ''' <summary>
    ''' Changes stay on _DocumentItem in memory until fGuardaMovimiento saves them.
    ''' </summary>
    Public Function fSetDatoMovimiento(ByVal aCampo As String, ByVal aValor As Object) As Integer
        Dim Resp As Integer = 0
        Try
            Resp = SDKPro.SetDato(aCampo, aValor, _DocumentItem)
        Catch ex As Exception
            Resp = -1
            RaiseEvent eError(ex)
        End Try
        Return Resp
    End Function

    Public Function fLeeDatoMovimiento(ByVal aCampo As String, ByRef aValor As Object) As Integer
        Dim Resp As Integer = 0
        Try
            Resp = SDKPro.LeeDato(aCampo, aValor, _DocumentItem)
        Catch ex As Exception
            Resp = -1
            RaiseEvent eError(ex)
        End Try
        Return Resp
    End Function

    ''' <summary>
    ''' A failed validation throws ExceptionValidation and returns -1 with the item still loaded, so
    ''' it can be corrected and saved again.
    ''' </summary>
    Public Function fGuardaMovimiento() As Integer
        Dim Resp As Integer = 0
        Try
            With _DocumentItem
                If .IsValidData Then
                    .Update()
                Else
                    Throw .ExceptionValidation
                End If
            End With
        Catch ex As Exception
            Resp = -1
            RaiseEvent eError(ex)
        End Try
        Return Resp
    End Function

#Region "Metodos POS Movimientos"
    ''' <summary>
    ''' First and Last throw on an empty list, which is reported as -1 through eError. A Nothing
    ''' list is rejected before that point.
    ''' </summary>
    Public Function fPosPrimerMovimiento() As Integer
        Dim Resp As Integer = 0
        Try
            If _DocumentItems Is Nothing Then
                Throw New Exception("No hay elementos en la colección") With {.Source = "SDKProPremium.fPosPrimerMovimiento"}
            End If
            _DocumentItem = _DocumentItems.First
        Catch ex As Exception
            Resp = -1
            RaiseEvent eError(ex)
        End Try
        Return Resp
    End Function

    Public Function fPosUltimoMovimiento() As Integer
        Dim Resp As Integer = 0
        Try
            If _DocumentItems Is Nothing Then
                Throw New Exception("No hay elementos en la colección") With {.Source = "SDKProPremium.fPosPrimerMovimiento"}
            End If
            _DocumentItem = _DocumentItems.Last
        Catch ex As Exception
            Resp = -1
            RaiseEvent eError(ex)
        End Try
        Return Resp
    End Function

    Public Function fPosSiguienteMovimiento() As Integer
        Dim Resp As Integer = 0
        Try
            If _DocumentItems Is Nothing Then
                Throw New Exception("La colección esta vacia") With {.Source = "SDKProPremium.fPosSiguienteMovimiento"}
            End If
            If _DocumentItem Is Nothing Then
                Throw New Exception("No hay nigún movimiento cargado en memoria") With {.Source = "SDKProPremium.fPosSiguienteMovimiento"}
            End If
            ' The position is found with IndexOf on every call. With three items and the current
            ' one at index 1, the next call moves to index 2, and the call after that raises EOF.
            ' If the current item is not in the list, IndexOf gives -1, nothing moves and 0 is
            ' returned.
            Dim aIndice As Integer = _DocumentItems.Count - 1
            Dim aElement As Integer = _DocumentItems.IndexOf(_DocumentItem)
            If aElement <> -1 Then
                If aElement < aIndice Then
                    aElement += 1
                    _DocumentItem = _DocumentItems.Item(aElement)
                Else
                    If aElement = aIndice Then
                        Throw New Exception("EOF") With {.Source = "SDKProPremium.fPosSiguienteMovimiento"}
                    End If
                End If
            End If
        Catch ex As Exception
            Resp = -1
            RaiseEvent eError(ex)
        End Try
        Return Resp
    End Function

    Public Function fPosAnteriorMovimiento() As Integer
        Dim Resp As Integer = 0
        Try
            If _DocumentItems Is Nothing Then
                Throw New Exception("La colección esta vacia") With {.Source = "SDKProPremium.fPosAnteriorMovimiento"}
            End If
            If _DocumentItem Is Nothing Then
                Throw New Exception("No hay nigún movimiento cargado en memoria") With {.Source = "SDKProPremium.fPosAnteriorMovimiento"}
            End If
            ' The reverse of fPosSiguienteMovimiento: index 0 raises BOF, and an item that is not
            ' in the list leaves the cursor where it is with a 0 result.
            Dim aIndice As Integer = _DocumentItems.Count - 1
            Dim aElement As Integer = _DocumentItems.IndexOf(_DocumentItem)
            If aElement <> -1 Then
                If aElement > 0 Then
                    aElement -= 1
                    _DocumentItem = _DocumentItems.Item(aElement)
                Else
                    If aElement = 0 Then
                        Throw New Exception("BOF") With {.Source = "SDKProPremium.fPosAnteriorMovimiento"}
                    End If
                End If
            End If
        Catch ex As Exception
            Resp = -1
            RaiseEvent eError(ex)
        End Try
        Return Resp
    End Function

    Public Function fPosMovimientoBOF() As Integer
        Dim Resp As Integer = 0
        ' aIdBOF is Static and works as a latch. At any index above 0 the result is -1 and the
        ' latch resets to 0. At index 0, the first call sets the latch to -1 and still returns -1,
        ' and a second call at index 0 returns 0. An item not in the list matches neither branch
        ' and returns 0.
        Static aIdBOF As Integer = 0
        Try
            If _DocumentItems Is Nothing Then
                Throw New Exception("La colección esta vacia") With {.Source = "SDKProPremium.fPosMovimientoBOF"}
            End If
            If _DocumentItem Is Nothing Then
                Throw New Exception("No hay nigún movimiento cargado en memoria") With {.Source = "SDKProPremium.fPosMovimientoBOF"}
            End If

            Dim aElement As Integer = _DocumentItems.IndexOf(_DocumentItem)
            If aElement > 0 Then
                If aIdBOF < 0 Then
                    aIdBOF = 0
                End If
                Resp = -1
            ElseIf aElement = 0 Then
                If aIdBOF = 0 Then
                    aIdBOF = -1
                    Resp = -1
                End If
            End If
        Catch ex As Exception
            Resp = -1
            RaiseEvent eError(ex)
        End Try
        Return Resp
    End Function

    Public Function fPosMovimientoEOF() As Integer
        Dim Resp As Integer = 0
        ' Uses the same latch at the end of the list. Any index other than the last returns -1 and
        ' resets aIdEOF. The first call at the last index returns -1 and sets the latch, and the
        ' next call there returns 0. An item missing from the list counts as not at the end,
        ' except when the list is empty, where Count - 1 is also -1.
        Static aIdEOF As Integer = 0
        Try
            If _DocumentItems Is Nothing Then
                Throw New Exception("La colección esta vacia") With {.Source = "SDKProPremium.fPosMovimientoEOF"}
            End If
            If _DocumentItem Is Nothing Then
                Throw New Exception("No hay nigún movimiento cargado en memoria") With {.Source = "SDKProPremium.fPosMovimientoEOF"}
            End If
            Dim aIndice As Integer = _DocumentItems.Count - 1
            Dim aElement As Integer = _DocumentItems.IndexOf(_DocumentItem)
            If aElement <> aIndice Then
                If aIdEOF < 0 Then
                    aIdEOF = 0
                End If
                Resp = -1
            ElseIf aElement = aIndice Then
                If aIdEOF = 0 Then
                    aIdEOF -= 1
                    Resp = -1
                End If
            End If
        Catch ex As Exception
            Resp = -1
            RaiseEvent eError(ex)
        End Try
        Return Resp
    End Function

#End Region

#End Region
#End Region
#End Region

#Region "Metodos Publicos de Productos"
    Public Function fAltaProducto(ByRef aIdProducto As Long, ByVal astProducto As Models.ProPremium.Producto) As Integer
        Dim Resp As Integer = 0
        Try
            Dim objProd As Product
            ' The product code must be unused; if a product with that code exists, the call stops
            ' before anything is created.
            objProd = SDKPro.ObtenerProductoPorCodigo(astProducto.cCodigoProducto)
            If Not objProd Is Nothing Then
                Resp = -1
                Throw New Exception("El producto con el código #'" & astProducto.cCodigoProducto & "' ya existe intente con otra clave de producto ") With {.Source = "SDKProPremium.fAltaProducto"}
            End If
            ' The product type, tax type and sale flag are fixed here, and the currency comes from
            ' the SDK's default CurrencyID parameter. The creation date is converted from text by
            ' CDate using the current culture, so an unparseable date fails the call with -1. The
            ' new ID is returned through aIdProducto, and _Product is left unchanged.
            Dim aProducto = SDKPro.CrearProducto()
            With aProducto
                .ProductKey = astProducto.cCodigoProducto
                .ProductName = astProducto.cNombreProducto
                .ProductDescription = astProducto.cDescripcionProducto
                .ProductCategoryID = astProducto.cTipoProducto
                .ProductTypeID = 1 'será default
                .CurrencyID = CLng(SDKPro.GetDefaultParameter("CurrencyID"))
                .TaxTypeID = 5
                .TaxPerc = astProducto.cImpuesto1
                .Unit = astProducto.cCodigoUnidadBase
                .CreatedOn = CDate(astProducto.cFechaAltaProducto)
                .ProductSale = True
                .UseLot = astProducto.UsaLote
                .UseSerialNumber = astProducto.UsaSerie
                .UseProductImport = astProducto.UsePedimento
                If .IsValidData Then
                    .Insert()
                Else
                    Throw .ExceptionValidation
                End If
            End With
            aIdProducto = aProducto.ID
        Catch ex As Exception
            Resp = -1
            RaiseEvent eError(ex)
        End Try
        Return Resp
    End Function

    Public Function fGuardaProducto() As Integer
        Dim Resp As Integer = 0
        Try
            ' Saves the product loaded by fBuscaProducto, fBuscaIdProducto or a fPos*Producto
            ' call. If none is loaded, the With block fails and -1 is returned.
            With _Product
                If .IsValidData Then
                    .Update()
                Else
                    Throw .ExceptionValidation
                End If
            End With
        Catch ex As Exception
            Resp = -1
            RaiseEvent eError(ex)
        End Try
        Return Resp
    End Function

    Public Function fBuscaProducto(ByVal aCodProducto As String) As Integer
        Dim Resp As Integer = 0
        Try
            _Product = SDKPro.ObtenerProductoPorCodigo(aCodProducto)
            If _Product Is Nothing Then
                Throw New Exception("No se pudo encontrar el producto con el código :'" & aCodProducto & "'") With {.Source = "SDKProPremium.fBuscaProducto"}
            End If
        Catch ex As Exception
            Resp = -1
            RaiseEvent eError(ex)
        End Try
        Return Resp
    End Function

    Public Function fRecuperaTipoProducto(ByRef aUnidades As Boolean, ByRef aSerie As Boolean, ByRef aLote As Boolean, ByRef aPedimento As Boolean, ByRef aCaracteristicas As Boolean) As Integer
        Dim Resp As Integer = 0
        Try
            ' Reports the loaded product's flags through the ByRef arguments. aUnidades is True
            ' when Unit is non-empty, and because VB string comparison treats Nothing as equal to
            ' an empty string, a Nothing unit also gives False.
            If _Product Is Nothing Then
                Throw New Exception("No se encuentra el producto favor de buscarlo previamente con fBuscaProducto") With {.Source = "SDKProPremium.fBuscaProducto"}
            End If
            aUnidades = _Product.Unit <> ""
            aSerie = _Product.UseSerialNumber
            aLote = _Product.UseLot
            aPedimento = _Product.UseProductImport
            aCaracteristicas = _Product.ProductIsMatrix
        Catch ex As Exception
            Resp = -1
            RaiseEvent eError(ex)
        End Try
        Return Resp
    End Function

    Public Function fBuscaIdProducto(ByVal aIdProducto As Long) As Integer
        Dim Resp As Integer = 0
        Try
            _Product = SDKPro.ObtenerProductoPorID(aIdProducto)
            If _Product Is Nothing Then
                Throw New Exception("No se pudo encontrar el producto con el Id#'" & aIdProducto & "'") With {.Source = "SDKProPremium.fBuscaProducto"}
            End If
        Catch ex As Exception
            Resp = -1
            RaiseEvent eError(ex)
        End Try
        Return Resp
    End Function

    Public Function fRegresaExistencia(ByVal aCodigoProducto As String, ByVal aCodigoAlmacen As String, ByVal aAnio As String, ByVal aMes As String, ByVal aDia As String, ByRef aExistencia As Double) As Integer
        Dim Resp As Integer = 0
        Try
            ' Year, month and day arrive as text and are converted to numbers for the Date
            ' constructor, so a month of "13" or a non-numeric day fails and returns -1. The stock
            ' is then requested by product code and that date.
            Dim FechaValidacion As Date = New Date(aAnio, aMes, aDia)
            aExistencia = SDKPro.RegresaExistencia(aCodigoProducto, FechaValidacion)

        Catch ex As Exception
            Resp = -1
            RaiseEvent eError(ex)
        End Try
        Return Resp
    End Function
    ''' <summary>
    ''' The value is returned as text through aValor, unlike the document, movement and address
    ''' readers, which return an Object.
    ''' </summary>
    Public Function fLeeDatoProducto(ByVal aCampo As String, ByRef aValor As String) As Integer
        Dim Resp As Integer = 0
        Try
            Resp = SDKPro.LeeDato(aCampo, aValor, _Product)
        Catch ex As Exception
            Resp = -1
            RaiseEvent eError(ex)
        End Try
        Return Resp
    End Function

    ''' <summary>
    ''' Changes stay on _Product in memory until fGuardaProducto saves them.
    ''' </summary>
    Public Function fSetDatoProducto(ByVal aCampo As String, ByVal aValor As Object) As Integer
        Dim Resp As Integer = 0
        Try
            Resp = SDKPro.SetDato(aCampo, aValor, _Product)
        Catch ex As Exception
            Resp = -1
            RaiseEvent eError(ex)
        End Try
        Return Resp
    End Function

#Region "Metodos POS PRODUCTOS"
    ''' <summary>
    ''' Uses the same cursor scheme as the document functions, over orgProduct.ProductID, where 0
    ''' from ObtenerPrimerID means an empty table.
    ''' </summary>
    Public Function fPosPrimerProducto() As Integer
        Dim Resp As Integer = 0
        Dim aPrimerID As Long = 0
        Try
            aPrimerID = SDKPro.ObtenerPrimerID("orgProduct", "ProductID")
            If aPrimerID = 0 Then
                Throw New Exception("No hay registros en la base de datos") With {.Source = "SDKPro.fPosPrimerProducto"}
            End If
            _Product = SDKPro.ObtenerProductoPorID(aPrimerID)
            If _Product Is Nothing Then
                Throw New Exception("No se pudo recupera el producto con ID#" & aPrimerID) With {.Source = "SDKPro.fPosPrimerProducto"}
            End If
        Catch ex As Exception
            Resp = -1
            RaiseEvent eError(ex)
        End Try
        Return Resp
    End Function

    Public Function fPosUltimoProducto() As Integer
        Dim Resp As Integer = 0
        Dim aUltimoID As Long = 0
        Try
            aUltimoID = SDKPro.ObtenerUltimoID("orgProduct", "ProductID")
            If aUltimoID = 0 Then
                Throw New Exception("No hay registros en la base de datos") With {.Source = "SDKPro.fPosUltimoProducto"}
            End If
            _Product = SDKPro.ObtenerProductoPorID(aUltimoID)
            If _Product Is Nothing Then
                Throw New Exception("No se pudo recupera el producto con ID#" & aUltimoID) With {.Source = "SDKPro.fPosUltimoProducto"}
            End If
        Catch ex As Exception
            Resp = -1
            RaiseEvent eError(ex)
        End Try
        Return Resp
    End Function

    Public Function fPosSiguienteProducto() As Integer
        Dim Resp As Integer = 0
        Dim aUltimoID As Long = 0
        ' Static counter as in fPosSiguienteDocumento: IDs are stepped one at a time, a missing ID
        ' fails the call and leaves _Product Nothing, and the next call continues from that ID. On
        ' a fresh instance with no product loaded, the first call tries ID 1.
        Static aNvoID As Long = 0
        Try
            aUltimoID = SDKPro.ObtenerUltimoID("orgProduct", "ProductID")
            If aUltimoID = 0 Then
                Throw New Exception("No hay registros en la base de datos") With {.Source = "SDKPro.fPosSiguienteProducto"}
            End If

            If Not _Product Is Nothing Then
                aNvoID = _Product.ID
            End If

            If aNvoID < aUltimoID Then
                aNvoID += 1
            Else
                Throw New Exception("EOF") With {.Source = "SDKPro.fPosSiguienteProducto"}
            End If

            _Product = SDKPro.ObtenerProductoPorID(aNvoID)
            If _Product Is Nothing Then
                Throw New Exception("No se pudo recupera el producto con ID#" & aNvoID) With {.Source = "SDKPro.fPosSiguienteProducto"}
            End If
        Catch ex As Exception
            Resp = -1
            RaiseEvent eError(ex)
        End Try
        Return Resp
    End Function
    Public Function fPosAnteriorProducto() As Integer
        Dim Resp As Integer = 0
        Dim aPrimerID As Long = 0
        ' Stepping down stops with BOF only at 0; the first ID only tells whether the table is
        ' empty, so stepping back from ID 1 asks for ID 0 and fails with -1.
        Static aNvoID As Long = 0
        Try
            aPrimerID = SDKPro.ObtenerPrimerID("orgProduct", "ProductID")
            If aPrimerID = 0 Then
                Throw New Exception("No hay registros en la base de datos") With {.Source = "SDKPro.fPosAnteriorProducto"}
            End If

            If Not _Product Is Nothing Then
                aNvoID = _Product.ID
            End If
            If aNvoID > 0 Then
                aNvoID -= 1
            Else
                Throw New Exception("BOF") With {.Source = "SDKPro.fPosAnteriorProducto"}
            End If

            _Product = SDKPro.ObtenerProductoPorID(aNvoID)
            If _Product Is Nothing Then
                Throw New Exception("No se pudo recupera el producto con ID#" & aNvoID) With {.Source = "SDKPro.fPosAnteriorProducto"}
            End If
        Catch ex As Exception
            Resp = -1
            RaiseEvent eError(ex)
        End Try
        Return Resp
    End Function
#End Region

#End Region

#End Region

End Class
