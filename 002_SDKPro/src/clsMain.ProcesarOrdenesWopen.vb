' Turns a batch of marketplace orders into order documents and, for orders that carry both a
' client code and a CFDI use, into a linked invoice document as well. It then reports the results
' back to the Wopen web API. ProcesarOrdenes drives the flow. For each order it resolves the
' customer, currency, documents and line items, posts them with AfectaDocumento and records IDs in
' three lists. After the loop it can stamp the collected invoices, then calls
' SincronizarPedidosConWopen and SincronizarFacturasConWopen, which both send through
' SubirOrdenesProcesadasAWopen. Outcomes surface only through the eError, eWarning, eMessage and
' eProgress events; the remaining members are K.Create factories plus product-category and stock
' lookups.
Imports SDKPro.Models.Pro
Imports System.IO
Imports System.Web.Script.Serialization
Imports System.Xml.Serialization

Partial Public Class clsMain
    Implements IDisposable

#Region "Metodos Sync"
    ''' <summary>
    ''' Procesar lista de ordenes de wopen
    ''' </summary>
    ''' <param name="Ordenes"></param>
    Private Sub ProcesarOrdenes(Ordenes As List(Of MarketplaceSchemas.Order.OrderModel))
        ' One-based position of the current order, passed to eProgress together with
        ' Ordenes.Count.
        Dim indice As Integer = 0
        Dim msModuleId As Long = 0
        ' Declared outside the loop, so it keeps its last value between orders; it is only read in
        ' the invoice branch, which reassigns it first.
        Dim msFacturasModuleId As Long = 0
        ' DocIDsFacturas holds invoice DocumentIDs for stamping, FacturaIdsPedidosPagados the
        ' marketplace order IDs that got an invoice, and PedidosIdsEntregadosAlCliente the order
        ' IDs without one.
        Dim DocIDsFacturas As New List(Of String)
        Dim FacturaIdsPedidosPagados As New List(Of String)
        Dim PedidosIdsEntregadosAlCliente As New List(Of String)
        Dim responseString = String.Empty
        Dim JSSerializer As New JavaScriptSerializer
        For Each orden In Ordenes
            ' Reset for every order so a skipped order cannot carry IDs into the next one;
            ' DocIDFactura = 0 later means no invoice lines are written.
            Dim CustomerId As Long = 0
            Dim InvoiceCustomerId As Long = 0
            Dim DocIDPedido As Long = 0
            Dim DocIDFactura As Long = 0
            'Incrementar indice
            indice += 1
            'Obtener el ModuleID para el pedido
            msModuleId = LookUpValue("ModuleIDOrder", "orgWopen", "BusinessEntityID=" & Xengine.OwnedBusinessEntityID)
            ' The warehouse comes from the same orgWopen configuration row as the module IDs,
            ' keyed by the owned business entity.
            Dim DepotID As Long = LookUpValue("DepotID", "orgWopen", "BusinessEntityID=" & Xengine.OwnedBusinessEntityID)
            'Crear el cliente si es requerido generar factura
            If orden.CustomerInfo.ClientCode IsNot Nothing And orden.OrderInfo.CfdiUse <> "" Then
                'Si hay cliente configurar el moduleId para facturas
                msFacturasModuleId = LookUpValue("ModuleIDInvoice", "orgWopen", "BusinessEntityID=" & Xengine.OwnedBusinessEntityID)
                'Crear el cliente si requerido si este no existe
                CustomerId = ObtenerIDEmpresaPorCodigo(orden.CustomerInfo.ClientCode)
                ' Second lookup by tax ID (RFC), independent of the client-code lookup above.
                InvoiceCustomerId = ObtenerIDEmpresaPorRFC(orden.CustomerInfo.Rfc)
                ' A new customer is asked for when either lookup finds nothing, even if the other
                ' one matched. CrearCliente refuses a client code that already exists, and the
                ' order is then skipped.
                If CustomerId = 0 Or InvoiceCustomerId = 0 Then
                    Dim Customer As New Models.Pro.BusinessEntity With {
                         .BusinessEntityKey = orden.CustomerInfo.ClientCode,
                         .OfficialName = orden.CustomerInfo.Fullname,
                         .OfficialNumber = orden.CustomerInfo.Rfc,
                         .CompanyTypeName = ObtenerRegimenFiscal(orden.OrderInfo.FiscalRegime)
                    }
                    ' A creation failure skips the order before any document or progress event
                    ' exists for it.
                    If CrearCliente(Customer, CustomerId, "") = False Then
                        RaiseEvent eError(New Exception(String.Format("No fue posible crear la empresa '{0}'", orden.CustomerInfo.Fullname)) With {.Source = "SDKPro.SincronizarOrdenesCFDIWopen"})
                        Continue For
                    End If
                End If
                ' When the RFC lookup matched, that entity wins over the one found or created by
                ' client code, so the address and documents go to the entity holding the tax ID.
                If InvoiceCustomerId > 0 Then
                    CustomerId = InvoiceCustomerId
                End If
                'Crear direccion
                Dim CreateAddress = New Models.Pro.Address() With {
                    .AddressTypeID = 1,
                    .BusinessEntityID = CustomerId,
                    .Colony = orden.CustomerInfo.Colony,
                    .ExtNumber = If(String.IsNullOrEmpty(orden.CustomerInfo.ExternalNumber), 0, orden.CustomerInfo.ExternalNumber),
                    .IntNumber = If(String.IsNullOrEmpty(orden.CustomerInfo.InteriorNumber), 0, orden.CustomerInfo.InteriorNumber),
                    .Street = orden.CustomerInfo.Street,
                    .ZipCode = orden.CustomerInfo.PostalCode,
                    .Email = orden.CustomerInfo.Email,
                    .IsMainAddress = True,
                    .PhoneNumber = orden.CustomerInfo.Phone
                }
                ' The address is created for every invoiced order, even when the customer already
                ' existed; empty exterior or interior numbers are stored as 0.
                If CrearDireccion(CreateAddress, 0) = False Then
                    RaiseEvent eError(New Exception(String.Format("No fue posible crear la dirección para el cliente '{0}'", orden.CustomerInfo.Fullname)) With {.Source = "SDKPro.SincronizarOrdenesCFDIWopen"})
                    Continue For
                End If
            Else
                ' Orders without a client code or without a CFDI use go to the general-public
                ' entity and get no invoice.
                CustomerId = ObtenerIDPublicoEnGeneral()
            End If
            ' Raised only after the customer step, so orders skipped above produce no progress
            ' event.
            RaiseEvent eProgress("Procesando orden de Wopen ID" & orden.Id.ToString, indice, Ordenes.Count)
            ' Any exception from here on is raised as eError, the loop moves to the next order,
            ' and that order is added to none of the sync lists.
            Try
                'Obtener el CurrencyID buscandolo por el IntlSymbol, si no existe la moneda generar el registro nuevo
                Dim CurrencyID = LookUpValue("CurrencyID", "engRefCurrency", "IntlSymbol='" & Replace(orden.OrderInfo.CurrencyCode, "'", "''") & "' And DeletedOn is null")
                ' Unknown currency code: a new currency is built from it, e.g. "USD" gives
                ' IntlSymbol "USD" and Symbol "USD$"; its name comes from vwcboAnexo20v33_Moneda
                ' by Clave and also fills MoneyLetter.
                If CurrencyID = 0 Then
                    Dim CurrencyWithoutID = CrearMoneda()
                    With CurrencyWithoutID
                        .IntlSymbol = orden.OrderInfo.CurrencyCode
                        .Symbol = .IntlSymbol & "$"
                        .Alignment = "L"
                        .Currency = LookUp("[Value]", "vwcboAnexo20v33_Moneda", "Clave='" & Replace(orden.OrderInfo.CurrencyCode, "'", "''") & "'")
                        .Rate = orden.OrderInfo.CurrencyRate
                        .MoneyLetter = .Currency
                        .CreatedOn = Now
                        If .IsValidData Then
                            .Insert()
                        Else
                            ' Invalid currency data aborts this order through the outer Catch.
                            Throw .ExceptionValidation
                        End If
                    End With
                    ' The inserted record's ID becomes the currency used by both documents.
                    CurrencyID = CurrencyWithoutID.ID
                End If
                'Crear el documento
                Dim document As New Models.Pro.Document With {
                             .AltID = orden.Id,
                             .ModuleID = msModuleId,
                             .AltSystem = "Wopen",
                             .DepotID = DepotID,
                             .BusinessEntityID = CustomerId,
                             .Title = "Wopen #" & orden.Id,
                             .CurrencyID = CurrencyID,
                             .Rate = orden.OrderInfo.CurrencyRate,
                             .DateDocument = orden.OrderInfo.Created
                         }
                'Crear documento pedido
                If CrearDocumento(document, DocIDPedido) Then
                    'Crear documento factura
                    If orden.CustomerInfo.ClientCode IsNot Nothing And orden.OrderInfo.CfdiUse <> "" Then
                        ' The invoice reuses the same Document object with only ModuleID changed,
                        ' so it copies customer, depot, currency, rate, date, title and AltID.
                        document.ModuleID = msFacturasModuleId
                        If CrearDocumento(document, DocIDFactura) Then
                            'Asignar la factura al pedido
                            K.ExecuteNonQuery("update docDocument set SourceDocumentID=" & DocIDPedido & " where DocumentID=" & DocIDFactura)
                            ' After linking the invoice to its order via SourceDocumentID, the
                            ' invoice's CFD row receives the CFDI use and payment method; single
                            ' quotes are doubled before being placed in the SQL text.
                            K.ExecuteNonQuery("update docDocumentCFD set ReceptorUsoCFDI='" & Replace(orden.OrderInfo.CfdiUse, "'", "''") & "',FormaPago='" & Replace(orden.OrderInfo.PaymentMethodId, "'", "''") & "'  where DocumentID=" & DocIDFactura)
                        Else
                            ' The order document created just before is left without items and is
                            ' not posted by this code.
                            RaiseEvent eWarning("No fue posible crear el documento de factura para la orden Wopen ID#" & orden.Id & " " & JSSerializer.Serialize(document))
                            Continue For
                        End If
                    End If

                    For Each OrderItem As MarketplaceSchemas.Order.OrderModelProduct In orden.OrderProducts

                        Dim TaxRate As String = OrderItem.TaxRate

                        ' Items without a tax-rate ID are treated as the tax type named "IVA
                        ' Exento"; otherwise the TaxRate text itself is used as the tax type name.
                        If OrderItem.TaxRateId = Nothing Then
                            TaxRate = "IVA Exento"
                        End If
                        Dim TaxTypeID As Double = LookUpValue("TaxTypeID", "engTaxType", "TaxTypeName='" & Replace(TaxRate, "'", "''") & "'")
                        ' TaxPerc is stored as a percentage and converted to a ratio, e.g. 16
                        ' becomes 0.16.
                        Dim TaxRatioDecimal As Double = (LookUpValue("TaxPerc", "engTaxTypeItem", "TaxTypeID=" & TaxTypeID & "") / 100)
                        ' Adds the per-unit discount back to the unit price: Discount 20, Quantity
                        ' 2, UnitPrice 90 gives 10 + 90 = 100, and DiscountPerc = 10 / 100 = 0.1.
                        Dim PriceWithoutTax As Double = (OrderItem.Discount / OrderItem.Quantity) + OrderItem.UnitPrice
                        Dim DiscountPerc As Double = ((OrderItem.Discount / OrderItem.Quantity) / PriceWithoutTax)

                        Dim item = CrearDocumentItem()

                        ' A product matches on either SKUCode or ProductKey among non-deleted
                        ' products; a miss skips only this line, and the document is still posted.
                        Dim ProductId As Long = LookUpValue("ProductID", "orgProduct", "(SKUCode='" & Replace(OrderItem.ProductSku, "'", "''") & "' OR ProductKey='" & Replace(OrderItem.ProductSku, "'", "''") & "') AND DeletedOn is null")
                        If ProductId = 0 Then
                            RaiseEvent eError(New Exception("No fue posible crear la partida del documento para el producto '" & Left(OrderItem.ProductName, 255) & "' asegúrese de que el producto exista en la base de datos y que no este eliminado") With {.Source = "SDKProWopenDocuments.ProcesarOrdenes"})
                            Continue For
                        End If
                        With item
                            .DocumentID = DocIDPedido
                            .ProductKey = OrderItem.ProductSku
                            .ProductID = ProductId
                            .Description = Left(OrderItem.ProductName, 255)
                            .DiscountPerc = DiscountPerc
                            .Quantity = OrderItem.Quantity
                            .UnitPrice = PriceWithoutTax
                            ' Gross line amount before discount and tax: with the numbers above, 2
                            ' × 100 = 200.
                            .Total = .Quantity * .UnitPrice
                            .TaxPerc = TaxRatioDecimal
                            .TaxTypeID = TaxTypeID
                            .DateItem = Now
                            .ClaveUnidad = Trim(LookUp("ClaveUnidad", "orgProduct", "ProductID = " & ProductId))

                            ' Every line except the SKU "ENVIOS_MX" is flagged for delivery; for
                            ' that SKU the flag is left at whatever CrearDocumentItem set.
                            If OrderItem.ProductSku <> "ENVIOS_MX" Then
                                .MustBeDelivered = True
                            End If

                            If .IsValidData() Then
                                .Insert()
                                'en la factura
                                If DocIDFactura > 0 Then
                                    ' The same item values are inserted a second time for the
                                    ' invoice, with DocumentItemID cleared and DocumentID switched
                                    ' to the invoice.
                                    .DocumentItemID = 0
                                    .DocumentID = DocIDFactura
                                    .Insert()
                                End If
                            Else
                                ' An invalid line aborts the rest of this order's lines and its
                                ' posting through the outer Catch.
                                Throw .ExceptionValidation
                            End If
                        End With
                    Next
                Else
                    RaiseEvent eWarning("No fue posible crear el documento de pedido de la orden Wopen ID#" & orden.Id)
                    Continue For
                End If
                'Afectar pedido
                AfectaDocumento(DocIDPedido, True, True)
                ' Reached only after the order document was posted on the line above.
                RaiseEvent eMessage("Documento de pedido con ID#" & DocIDPedido & " procesado con éxito, Wopen ID#" & orden.Id)
                'Afectar factura
                If orden.CustomerInfo.ClientCode IsNot Nothing And orden.OrderInfo.CfdiUse <> "" Then
                    ' The invoice ID and the order ID are queued before the invoice is posted, so
                    ' they stay queued even if that posting throws.
                    DocIDsFacturas.Add(DocIDFactura.ToString)
                    FacturaIdsPedidosPagados.Add(orden.Id.ToString)
                    AfectaDocumento(DocIDFactura, True, True)
                    RaiseEvent eMessage("Documento de factura con ID#" & DocIDFactura & " procesado con éxito, Wopen ID#" & orden.Id)
                Else
                    ' Orders without an invoice are reported later as processed orders.
                    PedidosIdsEntregadosAlCliente.Add(orden.Id.ToString)
                End If

            Catch ex As Exception
                RaiseEvent eError(ex)
            End Try
        Next

        'Timbrado de facturas
        If LookUpValue("AutoInvoiceStamping", "orgWOpen", "BusinessEntityID=" & Xengine.OwnedBusinessEntityID) <> 0 And
            DocIDsFacturas.Count > 0 Then
            ' Stamping runs only when the AutoInvoiceStamping setting is non-zero and at least one
            ' invoice was queued; the IDs are sent comma-joined, e.g. "101,102".
            RaiseEvent eMessage("Timbrando documento(s) ...")
            ' The CSD password is stored encrypted for the owned business entity and is decrypted
            ' just before use.
            Dim PasswordCSD = Xengine.DecryptString(LookUp("CSDPassword", "orgBusinessEntityCFD", "BusinessEntityID=" & Xengine.OwnedBusinessEntityID))
            TimbrarDocumentos(String.Join(",", DocIDsFacturas), PasswordCSD)
        End If

        'Sincronizar los estatus con wopen
        SincronizarPedidosConWopen(PedidosIdsEntregadosAlCliente)
        ' Orders are synced before invoices; each method returns at once when its list is empty.
        SincronizarFacturasConWopen(FacturaIdsPedidosPagados)
    End Sub

    ''' <summary>
    ''' Looks up the invoices whose AltID is one of the given marketplace order IDs and sends one
    ''' update request per invoice, with its XML file contents; rows without an RFC or without a
    ''' readable XML are skipped.
    ''' </summary>
    Private Sub SincronizarFacturasConWopen(FacturasIDs As List(Of String))
        Try

            If FacturasIDs.Count = 0 Then Return

            RaiseEvent eMessage("Sincronizando el estatus de las facturas con Wopen...")

            Dim serializer As New JavaScriptSerializer
            Dim msg As String = String.Empty
            Dim cmd As String = String.Empty
            Dim error_out As String = String.Empty
            Dim doc_id As String = String.Empty
            'Formatear los id en forma de string1, string2, string3 ...
            For Each id In FacturasIDs
                ' Builds "A,B,C" with a trailing comma, which is removed below; the IDs go
                ' unquoted into the SQL IN list.
                doc_id &= id & ","
            Next
            'Eliminar la última coma de la lista
            If Not String.IsNullOrEmpty(doc_id) Then
                If doc_id.Last = "," Then doc_id = doc_id.Substring(0, doc_id.Length - 1)
            End If

            cmd = "select DocDocumentCFD.CFDIFoliofiscal as [UUID],DocDocumentCFD.DocumentID,DocDocumentCFD.RFC, "
            cmd &= "DocDocumentCFD.Serie,DocDocumentCFD.Folio,DocDocumentCFD.CFDIFechaExpedicion, "
            cmd &= "docDocument.AltID,DocDocumentCFD.CFDFileXml "
            cmd &= "from docDocument inner join DocDocumentCFD on docDocumentCFD.DocumentID = docDocument.DocumentID "
            ' Only non-deleted documents of one document type are selected, joined to their CFD
            ' data.
            cmd &= "where docDocument.AltID in (" & doc_id & ") and docDocument.DeletedOn is null and docDocument.DocumentTypeID=5"

            Dim datatable = GetDataTable(cmd)

            ' With no rows only this message is raised; the loop below does nothing.
            If datatable.Rows.Count = 0 Then
                RaiseEvent eMessage("Ningún CFDI por sincronizar")
            End If

            For Each row As DataRow In datatable.Rows

                Dim xml As String = String.Empty
                Dim UUID As String = String.Empty

                If IsDBNull(row("RFC")) Then
                    RaiseEvent eMessage("No fue posible recuperar el RFC receptor para la orden#" & row("AltID") & "" & " y no se puede sincronizar con Wopen")
                    Continue For
                End If

                ' When no UUID is stored, a fixed UUID string is sent, so the field is never null
                ' in the request.
                If IsDBNull(row("UUID")) Then
                    UUID = "00000000-0000-0000-0000-000000000000"
                Else
                    UUID = row("UUID")
                End If

                ' CFDFileXml holds a file path that is read as UTF-8; a null path or a missing
                ' file leaves xml empty and the row is skipped.
                If Not IsDBNull(row("CFDFileXml")) Then
                    If File.Exists(row("CFDFileXml")) Then
                        xml = File.ReadAllText(row("CFDFileXml"), System.Text.Encoding.UTF8)
                    End If
                Else
                    xml = ""
                End If

                If xml = "" Then
                    RaiseEvent eMessage("No fue posible obtener el xml para la orden#" & row("AltID") & "" & " y no se puede sincronizar con Wopen")
                    Continue For
                End If

                ' Concatenating "" turns a missing RFC of the owned entity into an empty string.
                Dim emitter_rfc As String = LookUp("OfficialNumber", "OrgBusinessEntityMainInfo", "BusinessEntityID=" & Xengine.OwnedBusinessEntityID) & ""
                ' Without a Serie, document_number becomes "ID" plus DocumentID, e.g. "ID101";
                ' otherwise it is the Folio. stamp_date is the current time, not the CFDI issue
                ' date.
                Dim request As String = serializer.Serialize(New With {
                .stamp_date = String.Format("{0:yyyy-MM-ddTHH:mm:ss}", Now),
                .document_number = If(row("Serie") & "" = "", "ID" & row("DocumentID") & "", row("Folio") & ""),
                .document_type = row("Serie") & "",
                .order_id = row("AltID"),
                .emitter_rfc = emitter_rfc,
                .receptor_rfc = row("RFC") & "",
                .uuid = UUID,
                .xml = xml,
                .imported_massively = True,
                .pdf = Nothing
            })

                RaiseEvent eMessage("Request:" & request)
                Dim response_err = String.Empty

                ' A failure for one invoice is reported and the remaining rows are still sent; msg
                ' is cleared so its text does not carry into a later error.
                If SubirOrdenesProcesadasAWopen(WopenUrl & "/api/v1/cfdi-orders/update", request, response_err, msg) Then
                    RaiseEvent eMessage("Respuesta de Wopen en Facturas:" & response_err & "")
                Else
                    RaiseEvent eError(New Exception("Ocurrio un error al subir las facturas a wopen: " & msg & "") With {.Source = "SDKPro.SubirOrdenesProcesadasAWopen"})
                    msg = ""
                End If
            Next
        Catch ex As Exception
            RaiseEvent eError(ex)
        End Try
    End Sub

    Private Sub SincronizarPedidosConWopen(PedidosIDs As List(Of String))

        If PedidosIDs.Count = 0 Then Return

        RaiseEvent eMessage("Sincronizando el estatus de las ordenes con Wopen...")

        Dim serializer As New JavaScriptSerializer
        ' All order IDs go in a single request as {"orders":[...]}, with duplicates removed.
        Dim request As String = serializer.Serialize(New With {.orders = PedidosIDs.Distinct()})
        Dim responseString As String = String.Empty
        Dim msg As String = String.Empty

        If SubirOrdenesProcesadasAWopen(WopenUrl & "/api/v1/orders/processed", request, responseString, msg) Then
            RaiseEvent eMessage("Respuesta Wopen en Pedidos:" & responseString)
        Else
            RaiseEvent eError(New Exception("Ocurrio un error al subir los pedidos a wopen: " & msg) With {.Source = "SDKPro.SubirOrdenesProcesadasAWopen"})
            msg = ""
        End If

    End Sub

    ''' <summary>
    ''' Sends PUTData through PUTRequest and returns its outcome; on failure the response text is
    ''' copied into OutError, so both ByRef outputs hold the same text.
    ''' </summary>
    Private Function SubirOrdenesProcesadasAWopen(Uri As String, PUTData As String, Optional ByRef OutResponse As String = "", Optional ByRef OutError As String = "") As Boolean

        Dim serializer As New JavaScriptSerializer
        Dim bResult As Boolean = True

        If Not PUTRequest(Uri, PUTData, OutResponse) Then
            bResult = False
            OutError = OutResponse
        End If

        Return bResult

    End Function

#End Region

#Region "Serial Documents"
    ''' <summary>
    ''' Create a new Document Serial Numbers
    ''' </summary>
    ''' <returns></returns>
    Public Function CrearMovimientoConSerie() As DocumentSerialNumber
        ' Returns a new record from K without saving it; the caller fills and inserts it.
        Dim record = K.Create(Of DocumentSerialNumber)
        Return record
    End Function
#End Region

#Region "Bitacora"
    Private Function CrearEntradaEvento() As EventLog
        Return K.Create(Of EventLog)
    End Function
#End Region

    ''' <summary>
    ''' Writes one event-log entry stamped with the current time; an entry that fails validation is
    ''' silently not inserted, and exceptions are raised as eError instead of reaching the caller.
    ''' </summary>
    Public Sub RegistrarEventoEnBitacora(processName As String, eventDescription As String, eventType As Integer, Optional eventId As Long = 0)
        Try
            Dim record = CrearEntradaEvento()
            With record
                .EventDescription = eventDescription
                .EventID = eventId
                .EventDate = DateTime.Now
                .EventTypeID = eventType
                .SourceProcessName = processName
                If .IsValidData() Then
                    .Insert()
                End If
            End With
        Catch ex As Exception
            RaiseEvent eError(ex)
        End Try
    End Sub


#Region "ProductoCategoriaElemento"
    ''' <summary>
    ''' Crea un nuevo registro asignando la fecha del sistema como fecha de creación
    ''' </summary>
    ''' <returns></returns>
    Public Function CrearProductoCategoriaElemento() As ProductCategoryItem
        Return K.Create(Of ProductCategoryItem)
    End Function


    ''' <summary> Retorna la lista de componentes del elemento </summary>
    ''' <param name="Filtros">*Obligatorio: Indica que filtros se usaran para la lista de componentese. Filtros a partir del objeto 'ProductCategoryItem'</param>
    ''' <returns></returns>
    Public Function ObtenerListaProductosCategorias(Filtros As String) As List(Of ProductCategoryItem)

        Dim result As List(Of ProductCategoryItem) = Nothing

        ' Thrown before the Try, so an empty filter reaches the caller, while query errors are
        ' caught, raised as eError and give Nothing.
        If String.IsNullOrEmpty(Filtros) Then Throw New Exception("El parámetro 'Filtros' es obligatorio")

        Try
            result = K.GetCatalogList(Of ProductCategoryItem)(Filtros)
        Catch ex As Exception
            result = Nothing
            RaiseEvent eError(ex)
        End Try

        Return result

    End Function

    Public Function ObtenerProductoCategoriaElementoPorIds(productID As Long, categoryID As Long) As ProductCategoryItem
        ' Returns the single link between a product and a category, filtered by both IDs.
        Return K.GetCatalogItem(Of ProductCategoryItem)($"ProductID = {productID} AND CategoryID = {categoryID}")
    End Function

#End Region
    Public Function CrearIdentificacion() As OrgIdentificationKey
        Dim record = K.Create(Of OrgIdentificationKey)
        Return record
    End Function

#Region "ProductKardex"
    ''' <summary>
    ''' Crea un nuevo movimiento de kardex
    ''' </summary>
    ''' <returns></returns>
    Public Function CrearProductKardex() As ProductKardex
        Dim record = K.Create(Of ProductKardex)
        Return record
    End Function

    ''' <summary>
    ''' Returns the stock on hand at a date: the sum of kardex quantities dated on or before Fecha,
    ''' e.g. +10 and −3 before Fecha plus +5 after it gives 7.
    ''' </summary>
    Public Function RegresaExistencia(ByVal ClaveIDProducto As String, ByVal Fecha As Date) As Double
        Dim Existencia As Double = 0
        Try
            Dim aProductID As Long = LookUpValue("ProductID", "orgProduct", "ProductKey='" & Replace(ClaveIDProducto, "'", "''") & "'")
            If aProductID = 0 Then
                ' The key is tried first as ProductKey, then, if numeric, as a ProductID.
                If IsNumeric(ClaveIDProducto) Then aProductID = LookUpValue("ProductID", "orgProduct", "ProductID=" & CLng(ClaveIDProducto))
                If aProductID = 0 Then
                    Throw New Exception("No se pudo obtener el ID de producto con la información proporcionada en el parametro 'aCodigoProducto'") With {.Source = "SDKPro.fRegresaExistencia"}
                End If
            End If
            ' All kardex rows of the product are loaded, then filtered by date and summed in
            ' memory.
            Existencia = K.GetRecordSet(Of ProductKardex)("select * from orgProductKardex where ProductID=" & aProductID).Where(Function(pk) pk.DateTransaction <= Fecha).Sum(Function(pk) pk.Quantity)
        Catch ex As Exception
            Existencia = 0
            ' Errors reach the caller; the 0 set above is not returned.
            Throw ex
        End Try

        Return Existencia

    End Function

#End Region

#Region "Product"
    Public Function CrearProducto() As Product
        Dim record = K.Create(Of Product)
        Return record
    End Function
#End Region

End Class
