' Wraps K's generic create and catalog-query calls for cloud-accounting records, communication
' channels, cost centers, currencies, customers, CFD records, document items, lots and import
' records, building each filter as a text expression in which quotes inside string values are
' doubled with Replace. Two methods do real work. CrearCliente(BusinessEntity, …) opens a K
' transaction, rejects duplicates by key and by name, calls CrearEmpresa and then inserts a
' Customer. CrearDocumento(Document, …) reads the module's document type and recipient from
' vwLBSDocumentMainParameters and builds the concrete class through the DocumentTypeID/RecipientID
' switch, then inserts it, may assign a folio and adds a DocumentCFD row. Both roll back and raise
' eError on any exception.
Imports System.Math
Imports Microsoft.VisualBasic.Strings
Imports System.IO


Imports SDKPro.Models.Pro
Imports SDKPro.Models.Xpluss

Partial Public Class clsMain
    Implements IDisposable


#Region "Core"

#End Region


#Region "Finance"



#End Region



#Region "Productos"

#End Region

#Region "Tareas"


#End Region

#Region "Clientes"


    ''' <summary>
    ''' Regresa un objeto con la informacion de Internet de la empresa, por su RFC
    ''' </summary>
    ''' <param name="RFC">RFC que se desea buscar</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <history>13/10/2016</history>
    Public Function ObtenerCloudAccountingByRFC(ByVal RFC As String) As orgCloudAccounting
        ' The owning entity from Xengine scopes the filter, so the same RFC under another owner is
        ' not matched. Quotes are doubled, so an RFC of AB'C becomes the literal 'AB''C'.
        Return K.GetCatalogItem(Of orgCloudAccounting)("BusinessEntityID=" & Xengine.OwnedBusinessEntityID & " AND RFC='" & Replace(RFC, "'", "''") & "'")
    End Function

    ''' <summary>
    ''' Same owner scoping as the RFC lookup, with InstanceId matched as a quoted string.
    ''' </summary>
    Public Function ObtenerCloudAccountingByInstanceId(ByVal InstanceId As String) As orgCloudAccounting
        Return K.GetCatalogItem(Of orgCloudAccounting)("BusinessEntityID=" & Xengine.OwnedBusinessEntityID & " AND InstanceId='" & Replace(InstanceId, "'", "''") & "'")
    End Function

#End Region

#Region "Canal de comunicación"
    ''' <summary>
    ''' Obtiene la lista de canales de comunicación activa
    ''' </summary>
    ''' <param name="Filtros">Los filtros usados para obtener los datos</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ObtenerListaCanalComunicacion(ByVal Filtros As String) As List(Of OrgCommunicationChannel)
        ' Filtros is passed through unchanged, so the caller must supply a complete filter
        ' expression. Unlike ObtenerListaCostCenter, an empty filter is not rejected here.
        Return K.GetCatalogList(Of OrgCommunicationChannel)(Filtros)
    End Function

    Public Function ObtenerCanalComunicacionPrincipalPorBusinessEntityID(ByVal BusinessEntityID As Long, ByVal ChannelTypeID As Integer, ByVal ChannelName As String) As OrgCommunicationChannel
        ' Only a row flagged IsMainChannel=1 for this entity, channel type and name can match. The
        ' entity ID is taken as given and not tied to Xengine's owning entity.
        Return K.GetCatalogItem(Of OrgCommunicationChannel)("BusinessEntityID=" & BusinessEntityID & " AND ChannelTypeId=" & ChannelTypeID & " AND ChannelName='" & Replace(ChannelName, "'", "''") & "' AND IsMainChannel=1")
    End Function

    Public Function CrearCommunicationChannel() As OrgCommunicationChannel
        Return K.Create(Of OrgCommunicationChannel)
    End Function
#End Region


#Region "Centro de Costos"
    Public Function CrearCostCenter() As CostCenter
        Return K.Create(Of CostCenter)
    End Function
    Public Function ObtenerCostCenterPorSegmento(ByVal Segmento As String) As CostCenter
        ' The segment lookup is not scoped by owning entity, unlike the cloud-accounting lookups.
        Return K.GetCatalogItem(Of CostCenter)("Segmento='" & Replace(Segmento, "'", "''") & "'")
    End Function


    ''' <summary>
    ''' Obtiene la lista centro de costos
    ''' </summary>
    ''' <param name="Filtros">Los filtros obligatorios a aplicar</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ObtenerListaCostCenter(ByVal Filtros As String) As List(Of CostCenter)
        Dim ListaReturn As List(Of CostCenter) = Nothing

        ' An empty or Nothing filter throws before any query, so this method never asks for an
        ' unfiltered cost-center list.
        If String.IsNullOrEmpty(Filtros) Then Throw New Exception("El parámetro 'Filtros' es obligatorio")

        ' Any failure inside the query is swallowed and reported as Nothing, so callers must test
        ' the result for Nothing rather than catch an exception.
        Try

            ListaReturn = K.GetCatalogList(Of CostCenter)(Filtros)

        Catch ex As Exception
            ListaReturn = Nothing
        End Try

        Return ListaReturn
    End Function

#End Region

#Region "Moneda"
    Public Function CrearMoneda() As Currency
        Return K.Create(Of Currency)
    End Function

    Public Function ObtenerMonedaPorId(ByVal IdMoneda As Long) As Currency
        ' The numeric ID is concatenated without quotes, e.g. CurrencyID=2.
        Return K.GetCatalogItem(Of Currency)("CurrencyID=" & IdMoneda)
    End Function

    Public Function ObtenerMonedaPorSimbolo(ByVal Simbolo As String) As Currency
        ' Currencies are matched by IntlSymbol as a quoted string.
        Return K.GetCatalogItem(Of Currency)("IntlSymbol='" & Replace(Simbolo, "'", "''") & "'")
    End Function
#End Region

#Region "Cliente"
    ''' <summary>
    ''' Crear un nuevo Customer
    ''' </summary>
    ''' <remarks></remarks>
    ''' <history>12/06/2015</history>
    Public Function CrearCliente() As Customer
        Return K.Create(Of Customer)
    End Function

    ''' <summary>
    ''' Returns True when the transaction commits. On any exception it returns False and fills
    ''' sError instead of rethrowing. IDEmpresa is overwritten by each lookup and then passed to
    ''' CrearEmpresa, so its final value is whatever that call leaves in it.
    ''' </summary>
    Public Function CrearCliente(ByVal objEmpresa As Models.Pro.BusinessEntity, ByRef IDEmpresa As Long, Optional ByRef sError As String = "") As Boolean
        Dim Resultado As Boolean = True

        Try

            ' The transaction opens before the duplicate checks, so the lookups, the entity
            ' creation and the customer insert commit or roll back as one unit.
            K.BeginTransaction()

            IDEmpresa = ObtenerIDEmpresaPorCodigo(objEmpresa.BusinessEntityKey)

            ' A duplicate is reported when the key is found and the key is not empty.
            If IDEmpresa > 0 And objEmpresa.BusinessEntityKey <> "" Then

                Throw New Exception("La empresa con el código: " & objEmpresa.BusinessEntityKey & " ya existe en el sistema!") With {.Source = "SDKPro.CrearCliente"}
            End If

            ' The name check reuses IDEmpresa. When BusinessEntityKey is empty, neither check
            ' throws, and a name match leaves the found ID in IDEmpresa when CrearEmpresa is
            ' called.
            IDEmpresa = BuscarBusinessEntityPorNombre(objEmpresa.OfficialName)

            If IDEmpresa > 0 And objEmpresa.BusinessEntityKey <> "" Then
                Throw New Exception("La empresa con el nombre: '" & objEmpresa.OfficialName & "' ya existe en el sistema!") With {.Source = "SDKPro.CrearCliente"}
            End If

            ' The customer is only built when CrearEmpresa reports success. A False result skips
            ' it without raising, and the commit below still runs.
            If CrearEmpresa(objEmpresa, IDEmpresa) Then

                ' The parameterless overload returns a fresh Customer, which the With block fills
                ' and inserts.
                With CrearCliente()
                    .OwnedBusinessEntityID = Xengine.OwnedBusinessEntityID
                    .BusinessEntityID = IDEmpresa
                    .CustomerTypeID = 1
                    ' The currency comes from the default parameter, not from objEmpresa.
                    .CurrencyID = GetDefaultParameter("CurrencyID")
                    .CreatedBy = 1
                    .TaxTypeID = 5
                    .CreatedOn = Now()
                    .SalesUp = True
                    .CreatedOn = Now()
                    ' CreditLimit is the only value copied from objEmpresa. The other fields are
                    ' fixed values or defaults.
                    .CreditLimit = objEmpresa.CreditLimit
                    ' Only when OfficialNumber equals this exact value are CFDI use, payment
                    ' method and payment form preset. Otherwise they keep whatever Create
                    ' produced.
                    If objEmpresa.OfficialNumber = "XAXX010101000" Then
                        .ReceptorUsoCFDI = "P01"
                        .MetodoPago = "PUE"
                        .FormaPago = "01"
                    End If



                    ' A validation failure throws ExceptionValidation into the catch, which rolls
                    ' back the whole transaction.
                    If .IsValidData Then
                        .Insert()
                    Else
                        Throw .ExceptionValidation
                    End If

                End With

            End If

            K.CommitTransaction()
        Catch ex As Exception
            K.RollBackTransaction()

            Resultado = False
            ' sError takes the message, a line break, then Source, e.g. the duplicate-key text
            ' followed by SDKPro.CrearCliente.
            sError = ex.Message & vbNewLine & ex.Source

            ' eError fires after the rollback. The caller still receives False rather than the
            ' exception.
            RaiseEvent eError(ex)
        End Try

        Return Resultado
    End Function
#End Region


#Region "Documentos"
    ''' <summary>
    ''' Crear un nuevo DocumentCFD
    ''' </summary>
    ''' <remarks></remarks>
    ''' <history>28/08/2015-06/10/2015</history>
    Public Function CrearDocumentCFD() As DocumentCFD
        Return K.Create(Of DocumentCFD)
    End Function


    Public Function ObtenerListaDocumentosCFD(ByVal Filtros As String) As List(Of DocumentCFD)
        Return K.GetCatalogList(Of DocumentCFD)(Filtros)
    End Function
#End Region

#Region "Movimientos"
    ''' <summary>
    ''' Crear un nuevo DocumentItem
    ''' </summary>
    ''' <remarks></remarks>
    ''' <history>28/08/2015-06/10/2015</history>
    Public Function CrearDocumentItem() As DocumentItem
        Return K.Create(Of DocumentItem)
    End Function

    Public Function ObtenerListaMovimientos(ByVal DocumentID As Long) As List(Of DocumentItem)
        ' Returns every item whose DocumentID matches. The ID is concatenated unquoted.
        Return K.GetCatalogList(Of DocumentItem)("DocumentID=" & DocumentID)
    End Function

    Public Function ObtenerMovimiento(ByVal DocumentItemID As Long) As DocumentItem
        Return K.GetCatalogItem(Of DocumentItem)("DocumentItemID=" & DocumentItemID)
    End Function

    Public Function ObtenerMovimiento(ByVal DocumentID As Long, ByVal DocumentItemID As Long) As DocumentItem
        ' Both IDs must match, so an item ID that belongs to another document finds nothing.
        Return K.GetCatalogItem(Of DocumentItem)("DocumentID=" & DocumentID & " AND DocumentItemID=" & DocumentItemID)
    End Function
#End Region
#Region "Lotes y Series"
    Public Function CrearMovimientoConLote() As DocumentLot
        Return K.Create(Of DocumentLot)
    End Function

#End Region
#Region "Pedimentos"
    Public Function CrearMovimientoConPedimento() As DocumentProductImport
        Return K.Create(Of DocumentProductImport)
    End Function


#End Region

#Region "Creacion de Documentos"
    ''' Modificado: 20/09/2013

    ''' <summary>
    ''' Crear una nueva instancia de Documento dado su Tipo.
    ''' </summary>
    ''' <param name="DocumentTypeID">Tipo de documento a crear.</param>
    ''' <param name="RecipientID">Parametro opcional y obligatorio para algunos documentos y su valor depende de estos últimos. Por ejemplo, el parámetro RecipientID es obligatorio para crear documentos del tipo: Entrega/Recepcion; Devolucion; NotadeCredito; NotadeCargo; RecibodeHonorarios; Factura.</param>
    ''' <returns>Objeto Document</returns>
    ''' <remarks></remarks>
    ''' <history>11/10/2014</history>
    Public Function CrearDocumento(Of T As {Document, New})() As T
        ' Generic overload for callers that already know the concrete class. The New constraint
        ' lets K build it directly.
        Return K.Create(Of T)()
    End Function

    ''' <summary>
    ''' Maps a document type, plus RecipientID for paired types, to a concrete class. RecipientID 1
    ''' picks the first class of each pair and 2 the second, e.g. Factura gives FacturaCliente for 1
    ''' and FacturaCompra for 2. Cotizacion only accepts 1, and unpaired types ignore the value.
    ''' </summary>
    Public Function CrearDocumento(ByVal DocumentTypeID As Enumeraciones.TipoDocumento, Optional ByVal RecipientID As Integer = 1) As Document
        Dim objReturn As Document = Nothing

        Select Case DocumentTypeID
            Case Enumeraciones.TipoDocumento.Cotizacion
                If RecipientID = 1 Then
                    objReturn = K.Create(Of Cotizacion)
                End If
            Case Enumeraciones.TipoDocumento.Venta
                objReturn = K.Create(Of Venta)
            Case Enumeraciones.TipoDocumento.EntregaRecepcion
                If RecipientID = 1 Then
                    objReturn = K.Create(Of Entrega)
                ElseIf RecipientID = 2 Then
                    objReturn = K.Create(Of RecepcionCompra)
                End If

            Case Enumeraciones.TipoDocumento.Devolucion
                If RecipientID = 1 Then
                    objReturn = K.Create(Of DevolucionVenta)
                ElseIf RecipientID = 2 Then
                    objReturn = K.Create(Of DevolucionCompra)
                End If

            Case Enumeraciones.TipoDocumento.Factura
                If RecipientID = 1 Then
                    objReturn = K.Create(Of FacturaCliente)
                ElseIf RecipientID = 2 Then
                    objReturn = K.Create(Of FacturaCompra)
                End If

            Case Enumeraciones.TipoDocumento.NotadeCredito
                If RecipientID = 1 Then
                    objReturn = K.Create(Of NotaCreditoCliente)
                ElseIf RecipientID = 2 Then
                    objReturn = K.Create(Of NotaCreditoProveedor)
                End If

            Case Enumeraciones.TipoDocumento.NotadeCargo
                If RecipientID = 1 Then
                    objReturn = K.Create(Of NotaCargoCliente)
                ElseIf RecipientID = 2 Then
                    objReturn = K.Create(Of NotaCargoProveedor)
                End If

            Case Enumeraciones.TipoDocumento.RecibodeHonorarios
                If RecipientID = 1 Then
                    objReturn = K.Create(Of RecibosHonorarios)
                ElseIf RecipientID = 2 Then
                    objReturn = K.Create(Of ReciboHonorariosProveedor)
                End If

            Case Enumeraciones.TipoDocumento.Gasto
                objReturn = K.Create(Of Gasto)

            Case Enumeraciones.TipoDocumento.CompraActivo
                objReturn = K.Create(Of CompraActivo)

            ' Types with an empty case fall through with objReturn still Nothing. The same happens
            ' for any RecipientID other than 1 or 2 on paired types.
            Case Enumeraciones.TipoDocumento.CompraVentaDeDivisas

            Case Enumeraciones.TipoDocumento.RecibodeDonativo
                objReturn = K.Create(Of ReciboDonativo)

            Case Enumeraciones.TipoDocumento.RecibodeArrendamiento
                objReturn = K.Create(Of ReciboArrendamiento)

            Case Enumeraciones.TipoDocumento.VentaActivo

            Case Enumeraciones.TipoDocumento.Ordendeservicio
                objReturn = K.Create(Of OrdenServicio)

            Case Enumeraciones.TipoDocumento.EntradaAlmacen
                objReturn = K.Create(Of EntradaAlmacen)

            Case Enumeraciones.TipoDocumento.SalidaAlmacen
                objReturn = K.Create(Of SalidaAlmacen)

            Case Enumeraciones.TipoDocumento.TraspasoAlmacen
                objReturn = K.Create(Of TraspasoAlmacen)

            Case Enumeraciones.TipoDocumento.AjusteInventario
                objReturn = K.Create(Of Ajusteinventario)

            Case Enumeraciones.TipoDocumento.TomaInventario
                objReturn = K.Create(Of TomaInventario)

            Case Enumeraciones.TipoDocumento.PedidoConsignacion
                objReturn = K.Create(Of PedidoConsignacion)

            Case Enumeraciones.TipoDocumento.EntregaConsignacion
                objReturn = K.Create(Of EntregaConsignacion)

            Case Enumeraciones.TipoDocumento.DevolucionConsignacion
                objReturn = K.Create(Of DevolucionConsignacion)

            Case Enumeraciones.TipoDocumento.SalidaInsumos
                objReturn = K.Create(Of SalidaInsumo)

            Case Enumeraciones.TipoDocumento.EntradaProductosTerminados
                objReturn = K.Create(Of EntradaProductoTerminado)

            Case Enumeraciones.TipoDocumento.PrestamoRecibido
                objReturn = K.Create(Of PrestamoRecibido)

            Case Enumeraciones.TipoDocumento.AportacionRetirodeCapital

            Case Enumeraciones.TipoDocumento.TransferenciaentreCuentas

            Case Enumeraciones.TipoDocumento.GastoFinanciero
                objReturn = K.Create(Of GastoFinanciero)

            Case Enumeraciones.TipoDocumento.GastodeCajachica

            Case Enumeraciones.TipoDocumento.CobroyDevolucionCliente

            Case Enumeraciones.TipoDocumento.PagoProveedor

            Case Enumeraciones.TipoDocumento.PrestamoOtorgado
                objReturn = K.Create(Of PagarePrestamoOtorgado)

            Case Enumeraciones.TipoDocumento.PrevisiondeVentas
                objReturn = K.Create(Of PrevisionVenta)

            Case Enumeraciones.TipoDocumento.InteresesyProductosFinanciero

            Case Enumeraciones.TipoDocumento.Oportunidad

            Case Enumeraciones.TipoDocumento.PagodeNomina

            Case Enumeraciones.TipoDocumento.Fianza

            Case Enumeraciones.TipoDocumento.Gastoporcomprobar
                objReturn = K.Create(Of GastoTerceros)

            Case Enumeraciones.TipoDocumento.PedidoOrdendecompra
                If RecipientID = 1 Then
                    objReturn = K.Create(Of Pedido)
                ElseIf RecipientID = 2 Then
                    objReturn = K.Create(Of OrdenCompra)
                End If

            Case Enumeraciones.TipoDocumento.Comisiondeventa
                objReturn = K.Create(Of ComisionVenta)

            Case Enumeraciones.TipoDocumento.PagoEmpleado
                objReturn = K.Create(Of PagoEmpleado)

            Case Enumeraciones.TipoDocumento.CambiodeMercancia
                objReturn = K.Create(Of CambioMercancia)

            Case Enumeraciones.TipoDocumento.CartaPorte
                objReturn = K.Create(Of CartaPorte)

            Case Enumeraciones.TipoDocumento.PagodeImpuestos
                objReturn = K.Create(Of PagoImpuestos)

            Case Enumeraciones.TipoDocumento.Ordendeproduccion
                objReturn = K.Create(Of OrdenProduccion)

            Case Enumeraciones.TipoDocumento.DevoluciondeImpuestos
                objReturn = K.Create(Of DevolucionImpuestos)

            Case Enumeraciones.TipoDocumento.Solicituddecompra
                objReturn = K.Create(Of SolicitudCompra)

            Case Enumeraciones.TipoDocumento.Documentoperiodico

            Case Enumeraciones.TipoDocumento.PagoAcreedor

            Case Enumeraciones.TipoDocumento.PagoDeudor

            Case Enumeraciones.TipoDocumento.Preparaciondecarga

            Case Enumeraciones.TipoDocumento.Carga

            Case Enumeraciones.TipoDocumento.Descarga

            Case Enumeraciones.TipoDocumento.RecibodeNomina
                objReturn = K.Create(Of ReciboNomina)

            Case Enumeraciones.TipoDocumento.GastoFinancieroporinteresbancario

            Case Enumeraciones.TipoDocumento.Comprobaciondegastos
                objReturn = K.Create(Of ComprobacionGasto)

            Case Enumeraciones.TipoDocumento.Dispersiondenomina
                objReturn = K.Create(Of DispersionNomina)

            Case Enumeraciones.TipoDocumento.Reintegro
                objReturn = K.Create(Of Reintegro)

            Case Enumeraciones.TipoDocumento.PagodePrestamootorgado
                objReturn = K.Create(Of CobroPagarePrestamoOtorgado)

            Case Enumeraciones.TipoDocumento.PagodePrestamorecibido
                objReturn = K.Create(Of PagoPagarePrestamoRecibido)

            Case Enumeraciones.TipoDocumento.OtrosIngresos

            Case Enumeraciones.TipoDocumento.OtrosEgresos

            Case Enumeraciones.TipoDocumento.FacturaGlobalpornota
                objReturn = K.Create(Of FacturaGlobal)

        End Select

        ' Nothing means no class is mapped for this type and recipient combination. The
        ' document-creating overload below turns that into an exception.
        Return objReturn
    End Function

    ''' <summary>
    ''' Crear un Documento
    ''' </summary>
    ''' <returns>True si no hubo errores, False si hubo errores</returns>
    ''' <param name="IDDocumento">Identificador del Documento creado</param>
    ''' <remarks></remarks>
    Public Function CrearDocumento(ByVal objDocumento As SDKPro.Models.Pro.Document, ByRef IDDocumento As Long) As Boolean
        ' objDocumento only carries input values. A new object of the module's concrete class is
        ' created, filled and inserted, and its ID is returned through IDDocumento. Failures are
        ' rethrown after rollback, so callers see an exception rather than False.
        Dim Resultado As Boolean = True
        Dim DocumentTypeID As Integer = 0
        Dim DocRecipientID As Integer = 0
        Dim StockAffectation As Integer = 0

        Try
            If objDocumento Is Nothing Then
                Throw New ArgumentException("El parametro objDocumento no debe estar vació") With {.Source = "SDKPro.CrearDocumento"}
            End If

            K.BeginTransaction()

            ' The module's parameter row decides the document type and recipient. Only the first
            ' row is read, and no row at all aborts the call.
            Dim dt As DataTable = GetDataTable("select DocumentTypeID,DocRecipient,StockAffectation from vwLBSDocumentMainParameters where ModuleID=" & objDocumento.ModuleID)

            If dt.Rows.Count = 0 Then
                Throw New Exception("Información del módulo no encontrada, asegurese que el módulo exista") With {.Source = "SDKPro.CrearDocumento-Obteniendo información del modulo"}
            End If

            ' The DataRow values are converted implicitly to the Integer locals.
            DocumentTypeID = dt.Rows(0)("DocumentTypeID")
            DocRecipientID = dt.Rows(0)("DocRecipient")
            StockAffectation = dt.Rows(0)("StockAffectation")


            ' The type and recipient from the module row select the class, e.g. a Factura module
            ' whose row has DocRecipient 2 yields a FacturaCompra.
            Dim objDocument As Document = CrearDocumento(DocumentTypeID, DocRecipientID)

            If objDocument Is Nothing Then
                Throw New Exception("No se pudo crear el nuevo documento ") With {.Source = "SDKPro.CrearDocumento-Creando Nuevo Documento"}
            End If

            ' The entity is resolved by key first and by the passed ID as a fallback. A zero
            ' result from LookUpValue counts as not found in both lookups.
            Dim BusinessEntityID As Double = LookUpValue("BusinessEntityID", "orgBusinessEntity", "BusinessEntityKey='" & Replace(objDocumento.BusinessEntityKey, "'", "''") & "'")

            If BusinessEntityID = 0 Then
                BusinessEntityID = LookUpValue("BusinessEntityID", "orgBusinessEntity", "BusinessEntityID=" & objDocumento.BusinessEntityID)

                If BusinessEntityID = 0 Then
                    Throw New Exception("No se pudo recuperar el ID de la empresa ") With {.Source = "SDKPro.CrearDocumento-Buscando Empresa"}
                End If
            End If

            '****************************************************************************************************************************************
            With objDocument
                ' Only these fields come from the input. Dates are stamped with Now, and the
                ' creator comes from Xengine.UserID.
                .AltID = objDocumento.AltID
                .AltSystem = objDocumento.AltSystem
                .ModuleID = objDocumento.ModuleID
                .DocumentTypeID = DocumentTypeID
                .DocRecipientID = DocRecipientID
                .OwnedBusinessEntityID = Xengine.OwnedBusinessEntityID
                .BusinessEntityID = BusinessEntityID
                .DepotID = objDocumento.DepotID
                .FolioPrefix = objDocumento.FolioPrefix  'Prefijo de la serie con la que se identificará la serie de folios en el documento.
                .Folio = objDocumento.Folio
                .DateDocument = Now()
                .Title = objDocumento.Title
                .CreatedOn = Now()
                .CreatedBy = Xengine.UserID
                .DateFrom = Now()
                .LanguageID = GetDefaultParameter("LanguageID")
                ' IIf evaluates both branches, so the default currency parameter is read even when
                ' a CurrencyID is supplied.
                .CurrencyID = IIf(objDocumento.CurrencyID = 0, GetDefaultParameter("CurrencyID"), objDocumento.CurrencyID)
                ' A zero rate becomes 1. For example, 0 is stored as 1 and 18.5 stays 18.5.
                .Rate = IIf(objDocumento.Rate = 0, 1, objDocumento.Rate)
                .StatusDeliveryID = 3 'Para obtener este valor puede usarse el método que regresa el ID de un catálogo [GetWkFGuide(ID As Long, EntityID As Integer)], donde ID será el valor deseado y el 'EntityID' es ID de la entidad del catálogo que se está considerando. Sirve para obtener el Guide.
                .StatusPaidID = 3
                .MustBeSynchronized = True
                .DateTo = Now()
                .DateCost = Now()
                .Comments = objDocumento.Comments
                .ExportID = 1

                ' An invalid document throws ExceptionValidation, which rolls back and is rethrown
                ' from the catch.
                If .IsValidData Then
                    .Insert()
                Else
                    Throw .ExceptionValidation
                End If
            End With

            'SOLUCION PARA CASO PREVISION TKT 7218
            'Se requiere validar si el folio se calcula al crear(Predefinido) o al autorizar por 
            'ejemplo en documentos que no afectan inventario como por ejemplo Cotizaciones, Ordenes de Venta,
            'Pedidos, Ordenes de Compra, Solicitud de Compras, etc. 
            '"Folio: Con base en la fecha" <-- Este si es predeterminado
            '"Folio: Al crear documento" <-- Si se genera el folio
            '"Folio: Al Autorizar" <-- "Al autorizar genera el Folio no debe hacer nada
            Dim GenerateFolioOnCreate As Double = LookUpValue("[Value]", "engModuleParameter", "ParameterKey = 'FolioMandatory' And ModuleID=" & objDocument.ModuleID)

            ' The folio is assigned after Insert because GetNextFolio receives the new document's
            ' ID. Any parameter value above zero counts as generating the folio at creation.
            If GenerateFolioOnCreate > 0 Then
                ' A caller-supplied prefix is kept. Otherwise the depot's prefix is used when
                ' there is a depot, and the module-level prefix (depot 0) when there is not.
                If String.IsNullOrEmpty(objDocument.FolioPrefix) Then
                    If objDocument.DepotID > 0 Then
                        objDocument.FolioPrefix = GetFolioPrefix(objDocument.ModuleID, objDocument.DepotID)
                    Else
                        objDocument.FolioPrefix = GetFolioPrefix(objDocument.ModuleID, 0) + ""
                    End If
                End If

                ' The next folio is requested per depot, using 0 when the document has none.
                If objDocument.DepotID = 0 Then
                    objDocument.Folio = GetNextFolio(objDocument.ModuleID, objDocument.FolioPrefix, objDocument.ID, 0)
                Else
                    objDocument.Folio = GetNextFolio(objDocument.ModuleID, objDocument.FolioPrefix, objDocument.ID, objDocument.DepotID)
                End If

                ' A returned folio of 0 is stored as Nothing rather than zero.
                If objDocument.Folio = 0 Then objDocument.Folio = Nothing

                ' A still-empty prefix is saved as a single space.
                If String.IsNullOrEmpty(objDocument.FolioPrefix) Then
                    objDocument.FolioPrefix = " "
                End If
                ' Update writes the folio and prefix onto the row that was already inserted.
                objDocument.Update()
            End If

            ' The customer is looked up by entity so that its CFDI payment fields can be copied.
            ' The result may be Nothing, and the fallbacks below handle that case.
            Dim Cliente As Customer = ObtenerClientePorIdEmpresa(BusinessEntityID)

            Dim IVAAnexo20 As String = GetDefaultParameter("CFDIAnexo20")

            ' CFDIAnexo20 is parsed as Decimal, so "3.3" or "4.0" creates the CFD row and "3.2"
            ' does not. A value that cannot be parsed throws and rolls back the whole document.
            If (Convert.ToDouble(Decimal.Parse(IVAAnexo20)) >= 3.3) Then
                Dim DocumentCFD As DocumentCFD = CrearDocumentCFD()

                With DocumentCFD
                    .DocumentID = objDocument.ID
                    .FinancialOperationID = 0
                    .CFDFormOfPayment = "No Identificado"
                    .CFDMetodoDePago = "No Identificado"
                    .CFDBankAccounts = "No Identificado"
                    .Anexo20Ver = IVAAnexo20

                    ' Without a customer, fixed payment codes are used and ReceptorUsoCFDI is left
                    ' unset.
                    If Not Cliente Is Nothing Then
                        .FormaPago = Cliente.FormaPago
                        .MetodoPago = Cliente.MetodoPago
                        .ReceptorUsoCFDI = Cliente.ReceptorUsoCFDI
                    Else
                        .FormaPago = "99"
                        .MetodoPago = "PUE"
                    End If

                    ' The CFD row is inserted inside the same transaction as the document.
                    .Insert()

                End With
            End If

            ' IDDocumento is set only after every step has succeeded. On failure it keeps the
            ' caller's value.
            IDDocumento = objDocument.ID

            K.CommitTransaction()
        Catch ex As Exception
            K.RollBackTransaction()
            Resultado = False

            RaiseEvent eError(ex)

            Throw ex
        End Try

        Return Resultado
    End Function
#End Region

    ''' <summary>
    ''' Plain pass-through to _wopenUrl with no checks. No method in this file reads it.
    ''' </summary>
    Public Property WopenUrl As String
        Get
            Return _wopenUrl
        End Get
        Set(value As String)
            _wopenUrl = value
        End Set
    End Property

End Class
