' Downloads Wopen orders from two REST endpoints and merges them into one list. It drops orders
' whose IDs are already stored as documents and, under a START license, orders in an unsupported
' currency. For the orders left, it creates or refreshes the matching catalog products and
' categories before passing the orders to ProcesarOrdenes. Orders that were already stored are
' instead passed to SincronizarFacturasConWopen for another invoice sync attempt. The cached
' WopenUrl and LicenseType fields are shared with the rest of clsMain. Failures are reported
' through the eError event rather than thrown to the caller.
Imports System.IdentityModel.Tokens.Jwt
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Security.Policy
Imports System.Web.Script.Serialization
Imports System.Xml.Serialization
Imports Konnector.KnBase
Imports MarketplaceSchemas
Imports MarketplaceSchemas.Order
Imports MarketplaceSchemas.Product
Imports MarketplaceSchemas.Product.Attributes
Imports SDKPro.ML
Imports SDKPro.Properties
Imports SDKPro.WopenConfiguration
Imports SDKPro.Xengine.XEngine


Partial Public Class clsMain
    Implements IDisposable

#Region "Metodos Publicos"
    ''' <summary>
    ''' Public entry point. Every exception raised inside is caught at the end and raised as eError,
    ''' so the caller never receives one.
    ''' </summary>
    Public Sub DescargarProcesarYSincronizarOrdenesWopen()
        Dim oJavaScript As New JavaScriptSerializer()
        Dim strUrlResponse As String = String.Empty
        Dim ordenesPorProcesar As New List(Of OrderModel)

        Try

            ' ObtenerLicencia must fill LicenseType before the currency and license checks below;
            ' an empty value stops the run before any request is made.
            ObtenerLicencia()
            If String.IsNullOrEmpty(LicenseType) Then
                Throw New Exception("No fue posible recuperar el tipo de licencia, asegurese de tener instalado y actualizado el servidor de licencias.")
            End If

            'Recuperamos la url de WopenAPI desde los datos empresariales (orgCatalog)
            If String.IsNullOrEmpty(WopenUrl) Then WopenUrl = LookUp("URL", "orgWopen", "BusinessEntityID=" & Xengine.OwnedBusinessEntityID)
            ' WopenUrl is looked up in orgWopen only while the field is empty, so later calls
            ' reuse the cached value; if it is still empty, nothing is downloaded.
            If String.IsNullOrEmpty(WopenUrl) Then Throw New Exception("No se encontro la URL de la tienda Wopen, favor de configurar en opciones") With {.Source = "SDKPro.DescargarProcesarYSincronizarOrdenesWopen"}

            'Dejamos la url de WopenAPI en formato API por si el usuario la ingresa con el formato web (tienda/admin)
            If WopenUrl.Last = "/" Then WopenUrl = WopenUrl.Substring(0, WopenUrl.Count - 1)

            ' The two endpoints are queried independently. A failure on one is only reported, and
            ' orders from the other endpoint are still processed.
            RaiseEvent eMessage("Descargando ordenes de Wopen...")

            If Not GetRequest(WopenUrl & "/api/v1/orders", strUrlResponse) Then
                RaiseEvent eError(New Exception("No fue posible obtener las ordenes desde Wopen") With {.Source = "SDKPro.ObtenerOrdenesWopen"})
            Else
                ' An empty body is turned into an empty JSON array so deserialization yields an
                ' empty list.
                If strUrlResponse = "" Then strUrlResponse = "[]"
                Dim orders As List(Of OrderModel) = oJavaScript.Deserialize(Of List(Of OrderModel))(strUrlResponse)
                ordenesPorProcesar.AddRange(orders)
            End If


            ' The same response variable is reused for the CFDI endpoint; orders from both
            ' endpoints are appended to one list.
            If Not GetRequest(WopenUrl & "/api/v1/cfdi-orders", strUrlResponse) Then
                RaiseEvent eError(New Exception("No fue posible obtener las ordenes cfdi desde Wopen") With {.Source = "SDKPro.ObtenerOrdenesCFDIWopen"})
            Else
                If strUrlResponse = "" Then strUrlResponse = "[]"
                Dim ordenes As List(Of OrderModel) = oJavaScript.Deserialize(Of List(Of OrderModel))(strUrlResponse)
                ordenesPorProcesar.AddRange(ordenes)
            End If

            ' Reaching zero orders ends the run through the catch block, so the CFDI retry for
            ' existing orders below is also skipped.
            If ordenesPorProcesar.Count = 0 Then Throw New Exception("No hay ninguna orden por descargar de Wopen") With {.Source = "SDK.DescargarProcesarYSincronizarOrdenesWopen"}

            ' IDs are compared as strings because the AltID values read back from docDocument are
            ' converted with ToString.
            Dim ordenesWopenIdentificadores As IEnumerable(Of String) = ordenesPorProcesar.Select(Function(order) order.Id.ToString())

            'Dejamos en identificadores las que no estan procesadas
            Dim sqlExitentes = "select AltID from docDocument where AltSystem='Wopen' AND AltID in(" & ListaSqlNumerica(ordenesWopenIdentificadores) & ") and DeletedOn is null "
            ' Returns the fetched IDs already stored as non-deleted Wopen documents. For example,
            ' fetched IDs 101, 102 and 103 with 102 in the table give existing {102} and remaining
            ' {101, 103}.
            Dim ordenesExistentes As IEnumerable(Of String) = From row In GetDataTable(sqlExitentes) Select AltID = row("AltID").ToString()
            If ordenesExistentes.Count > 0 Then
                RaiseEvent eMessage("Algunas ordenes ya existen en el sistema y no se pueden volver a procesar IDs '" & String.Join(",", ordenesExistentes) & "'")
            End If
            ' Except also collapses repeated IDs into one entry.
            ordenesWopenIdentificadores = ordenesWopenIdentificadores.Except(ordenesExistentes)

            ' Rebuilds the list of order objects whose ID survived the filter above.
            Dim ordenesNoProcesadas As List(Of OrderModel) = ordenesPorProcesar.Where(Function(orden) ordenesWopenIdentificadores.Contains(orden.Id.ToString())).ToList()

            'Solo maneja monedas mxn, usd, eur (USD Y EUR en ambientes con tipo de cambio)
            If LicenseType.ToLower = "start" Then
                ' The currency comparison is case-insensitive: "MXN" is kept, while "CAD" is
                ' removed and reported below.
                Dim ordenesWopenPorFiltrarPorTipoMoneda = ordenesNoProcesadas.Where(Function(orden) orden.OrderInfo.CurrencyCode.ToLower <> "mxn" And orden.OrderInfo.CurrencyCode.ToLower <> "usd" And orden.OrderInfo.CurrencyCode.ToLower <> "eur").ToList()
                For Each nope In ordenesWopenPorFiltrarPorTipoMoneda
                    ' Removes the first order carrying the rejected ID from the working list.
                    ordenesNoProcesadas.Remove(ordenesNoProcesadas.Where(Function(op) op.Id = nope.Id).FirstOrDefault)
                    RaiseEvent eMessage(String.Format("La orden '{0}' no puede ser procesada porque el tipo de moneda es: '{1}' y solo se permite MXN,USD y EUR para licencia START", nope.Id, nope.OrderInfo.CurrencyCode))
                Next
            ElseIf LicenseType.ToLower <> "pro" And LicenseType.ToLower <> "bypass" Then
                ' Only "pro" or "bypass" pass without currency filtering; any other license value
                ' aborts the whole run here.
                Throw New Exception("Error de licenciamiento, no fue posible recuperar la información de licencia asegurese de utilizar una licencia START o PRO")
            End If
            'Aquí se muestra que sólo se descargarán las pendientes de procesar(si es que hay ordenes existentes)
            'que no tengan el tipo de moneda que se menciona en la licencia start
            If ordenesNoProcesadas.Count > 0 Then

                ' Products are synchronized before the orders are processed. Errors in that step
                ' are raised inside it and do not stop ProcesarOrdenes from running.
                ActualizarProductosDesdeOrdenesWopen(ordenesNoProcesadas)
                Xengine.TriggerAnalytics("SincronizacionConWOpen.html")
                RaiseEvent eMessage("Procesando Ordenes...")
                ProcesarOrdenes(ordenesNoProcesadas)
            Else
                RaiseEvent eMessage("No hay ninguna orden para procesar")
            End If

            'Reintentamos las que ya existian
            If ordenesExistentes.Count > 0 Then
                RaiseEvent eMessage("Reintento de sincronización CFDIs Wopen...")
                ' Orders that already existed are retried for invoice sync, even when there were
                ' no new orders to process.
                SincronizarFacturasConWopen(ordenesExistentes.ToList())
            End If

        Catch ex As Exception
            RaiseEvent eError(ex)
        End Try
    End Sub

#End Region


#Region "Metodos Privados"

    ''' <summary>
    ''' Builds a comma-separated list for a SQL IN clause. Each value is kept only if it parses as a
    ''' Long under the invariant culture, and it is then re-formatted. For example, "101", " 7" and
    ''' "abc" give "101,7". An empty input gives an empty string.
    ''' </summary>
    Private Shared Function ListaSqlNumerica(valores As IEnumerable(Of String)) As String
        Dim numeros As New List(Of String)
        For Each valor As String In valores
            Dim numero As Long
            If Long.TryParse(valor, System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, numero) Then
                numeros.Add(numero.ToString(System.Globalization.CultureInfo.InvariantCulture))
            End If
        Next
        Return String.Join(",", numeros)
    End Function

    ''' <summary>
    ''' For each distinct product in the orders, this finds the catalog product by Wopen ID, then by
    ''' SKU, or else creates it. It fills a new product from the order line and then from the Wopen
    ''' product detail, links it to categories, and refreshes identifiers on products that already
    ''' exist.
    ''' </summary>
    Private Sub ActualizarProductosDesdeOrdenesWopen(Ordenes As List(Of OrderModel))

        Dim response As String = String.Empty
        ' Company-level default SAT keys, used when an order line carries none.
        Dim ClaveProdServ As String = LookUp("ClaveProdServ", "orgWopen", "BusinessEntityID=" & Xengine.OwnedBusinessEntityID)
        Dim ClaveUnidad As String = LookUp("ClaveUnidad", "orgWopen", "BusinessEntityID=" & Xengine.OwnedBusinessEntityID)
        Try

            RaiseEvent eMessage("Actualizando Productos y Categorias")

            'Obtenmos los productos de cada orden wopen y sus IDs
            Dim productosDetalle As IEnumerable(Of OrderModelProduct) = Ordenes.SelectMany(Function(orden) orden.OrderProducts) _
                                                                            .GroupBy(Function(p) p.ProductId) _
                                                                            .Select(Function(group) group.First())

            ' Grouping by ProductId above keeps only the first order line per product, so a
            ' product ordered several times is handled once.
            For Each productoKnet As OrderModelProduct In productosDetalle

                ' Matching by Wopen ID first, then by SKU, lets products created elsewhere be
                ' linked to Wopen instead of duplicated.
                Dim Producto As Product = ObtenerProductoPorAltID(productoKnet.ProductId)

                If Producto Is Nothing Then
                    Producto = ObtenerProductoPorCodigo(productoKnet.ProductSku)
                End If

                If Producto Is Nothing Then

                    ' New products start as type 1 and are flagged for sale, purchase and internet
                    ' sale.
                    Producto = CrearProducto()

                    With Producto
                        .AltID = productoKnet.ProductId
                        ' SKU and key are truncated to 50 characters, and names to 255.
                        .SKUCode = Left(productoKnet.ProductSku, 50)
                        .ProductKey = Left(productoKnet.ProductSku, 50)
                        .ProductName = Left(productoKnet.ProductName, 255)
                        .ProductShortName = Left(productoKnet.ProductShortDescription, 255)
                        .ProductTypeID = 1

                        ' Maps Wopen tax rate IDs to local tax types by name, e.g. 6 gives "IVA
                        ' 16%". Any unlisted rate falls back to the tax type marked as default.
                        Select Case productoKnet.TaxRateId
                            Case 0
                                .TaxTypeID = LookUpValue("TaxTypeID", "engTaxType", "TaxTypeName='IVA Exento'")
                            Case 6
                                .TaxTypeID = LookUpValue("TaxTypeID", "engTaxType", "TaxTypeName='IVA 16%'")
                            Case 7
                                .TaxTypeID = LookUpValue("TaxTypeID", "engTaxType", "TaxTypeName='IVA 8%'")
                            Case 8
                                .TaxTypeID = LookUpValue("TaxTypeID", "engTaxType", "TaxTypeName='IVA 0%'")
                            Case Else
                                .TaxTypeID = LookUpValue("TaxTypeID", "engTaxType", "DefaultTax<>0")
                        End Select

                        .SaleProductOnInternet = True
                        .ProductSale = True
                        .ProductBuy = True
                        If String.IsNullOrEmpty(productoKnet.ProductSat) Then
                            ' When the company default is also empty, the key is set to Nothing
                            ' instead of an empty string.
                            .ClaveProdServ = IIf(String.IsNullOrEmpty(ClaveProdServ), Nothing, ClaveProdServ)
                        Else
                            .ClaveProdServ = productoKnet.ProductSat
                        End If

                        'ClaveUnidad
                        If String.IsNullOrEmpty(productoKnet.UnitWeightMeasureSat) OrElse productoKnet.UnitWeightMeasureSat = "0" Then
                            .ClaveUnidad = IIf(String.IsNullOrEmpty(ClaveUnidad), Nothing, ClaveUnidad)
                        Else
                            .ClaveUnidad = productoKnet.UnitWeightMeasureSat
                        End If

                        .ProductDescription = If(productoKnet.ProductShortDescription, "").Replace("'", "''")
                        ' The shipping SKU ENVIOS_MX is stored as product type 4 instead of 1.
                        If .SKUCode = "ENVIOS_MX" Then
                            .ProductTypeID = 4
                        End If
                        ' The product is inserted before the Wopen detail request, so it stays in
                        ' the catalog even if that request fails; only a warning is raised then.
                        .Insert()
                    End With

                    ' Fetches the full Wopen product by SKU. The raw response text is kept so it
                    ' can be shown in the warning.
                    Dim Producto_V2 As MarketplaceSchemas.Product.ProductModel = ObtenerProductoWopen(productoKnet.ProductSku, response)
                    If Producto_V2 Is Nothing Then
                        RaiseEvent eWarning("Respuesta Wopen " & response)
                    Else

                        ' The description falls back from the full description to the short one,
                        ' then to the name.
                        Dim sDescripcion = String.Empty
                        sDescripcion = Producto_V2.FullDescription
                        If String.IsNullOrEmpty(sDescripcion) Then
                            sDescripcion = Producto_V2.ShortDescription
                            If String.IsNullOrEmpty(sDescripcion) Then
                                sDescripcion = Producto_V2.Name
                            End If
                        End If

                        With Producto

                            ' Paragraph tags are stripped and single quotes doubled before the
                            ' second write, which adds price, dimensions and the shipping flag.
                            .ProductDescription = sDescripcion.Replace("<p>", "").Replace("</p>", "").Replace("'", "''")
                            .PriceList = Convert.ToDouble(Producto_V2.Price)
                            .ProductHeight = Convert.ToDouble(Producto_V2.ProductDimensions.Height)
                            .ProductWidth = Convert.ToDouble(Producto_V2.ProductDimensions.Width)
                            .ProductWeight = Convert.ToDouble(Producto_V2.ProductDimensions.Weight)
                            .ProductLength = Convert.ToDouble(Producto_V2.ProductDimensions.Length)
                            .ProductShortName = Left(Producto_V2.ShortDescription, 255)
                            .UseShipping = Producto_V2.IsShipping
                            .Update()

                        End With

                        ' The creation message is only raised when the Wopen detail was retrieved.
                        RaiseEvent eMessage("Nuevo Producto '" & Producto.ProductName & "' creado")

                        'Preparar los IDs el producto v3 trae un array de IDs de categoria
                        Dim IDs As IEnumerable(Of String) = Producto_V2.Categories.Select(Function(categoria) categoria.Id.ToString())

                        ' Category linking happens only for newly created products whose Wopen
                        ' detail was found.
                        If IDs.Count > 0 Then
                            'Dejamos en identificadores las que no estan procesadas
                            Dim sqlExistentes = "select AltID from orgCategory where AltID in(" & ListaSqlNumerica(IDs) & ") and DeletedOn is null"
                            Dim identificadoresExistentes As IEnumerable(Of String) = (From row In GetDataTable(sqlExistentes) Select AltID = row("AltID").ToString())
                            IDs = IDs.Except(identificadoresExistentes)

                            Dim Categorias As List(Of Categories) = Producto_V2.Categories.Where(Function(categoria) IDs.Contains(categoria.Id)).ToList()

                            For Each categoriaAltNueva In Categorias
                                'Actualizamos el AltID de la categoria existente
                                Dim Categoria As Category = K.GetCatalogItem(Of Category)("CategoryName='" & Trim(categoriaAltNueva.Name).Replace("'", "''") & "'")

                                If Categoria IsNot Nothing Then
                                    With Categoria
                                        .AltID = categoriaAltNueva.Id
                                        .Update()
                                    End With

                                Else
                                    Categoria = CrearCategoria()
                                    With Categoria
                                        .AltID = categoriaAltNueva.Id
                                        .CategoryName = categoriaAltNueva.Name
                                        .CreatedOn = Now()
                                        ' The product-category link is inserted only after the new
                                        ' category passes validation and is inserted.
                                        If .IsValidData() Then
                                            .Insert()
                                            RaiseEvent eMessage("Nueva categoria creada '" & categoriaAltNueva.Name & "'")

                                            Dim New_ProductCategoryItem As ProductCategoryItem = CrearProductoCategoriaElemento()
                                            With New_ProductCategoryItem
                                                .ProductID = Producto.ProductID
                                                .CategoryID = Categoria.ID
                                                If .IsValidData() Then
                                                    .Insert()
                                                Else
                                                    RaiseEvent eError(.ExceptionValidation)
                                                End If

                                            End With

                                        Else
                                            RaiseEvent eError(.ExceptionValidation)
                                        End If
                                    End With

                                End If

                            Next

                            'Actualizar el ProductCategoryItem
                            If identificadoresExistentes.Count > 0 Then
                                ' For categories already known by AltID, a link is added only if
                                ' this product is not linked to it yet; the local CategoryID is
                                ' looked up by AltID.
                                For Each nuevoAltCategoria In identificadoresExistentes
                                    Dim ProductCategoryItem As ProductCategoryItem = ObtenerProductoCategoriaElementoPorIds(Producto.ProductID, nuevoAltCategoria)
                                    If ProductCategoryItem Is Nothing Then
                                        ProductCategoryItem = CrearProductoCategoriaElemento()
                                        With ProductCategoryItem
                                            .ProductID = Producto.ProductID
                                            .CategoryID = LookUpValue("CategoryID", "orgCategory", "AltID=" & nuevoAltCategoria)
                                            If .IsValidData() Then
                                                .Insert()
                                            Else
                                                RaiseEvent eError(.ExceptionValidation)
                                            End If
                                        End With
                                    End If
                                Next

                            End If

                        End If

                    End If

                Else
                    'Actualizamos AltID del producto
                    Producto.AltID = productoKnet.ProductId
                    ' Existing products get their Wopen ID, SKU, key and names refreshed. Tax
                    ' type, prices and dimensions are left as they are.
                    Producto.SKUCode = Left(productoKnet.ProductSku, 50)
                    Producto.ProductKey = Left(productoKnet.ProductSku, 50)
                    Producto.ProductShortName = Left(If(productoKnet.ProductShortDescription, "").Replace("'", "''"), 255)
                    Producto.ProductName = Left(If(productoKnet.ProductName, "").Replace("'", "''"), 255)

                    ' The company default replaces ClaveProdServ only when it is blank, and
                    ' ClaveUnidad only when it equals "0".
                    If String.IsNullOrEmpty(Producto.ClaveProdServ) Then
                        Producto.ClaveProdServ = LookUp("ClaveProdServ", "orgWopen", "BusinessEntityID=" & Xengine.OwnedBusinessEntityID).Trim()
                    End If

                    If Producto.ClaveUnidad = "0" Then
                        Producto.ClaveUnidad = LookUp("ClaveUnidad", "orgWopen", "BusinessEntityID=" & Xengine.OwnedBusinessEntityID).Trim()
                    End If

                    Producto.Update()
                    ' Each updated product is reported by name.
                    RaiseEvent eMessage("Producto '" & Producto.ProductName & "' actualizado")

                End If

            Next

            RaiseEvent eMessage("Fin del proceso")
        Catch ex As Exception
            ' An exception here stops the remaining products but is only raised as eError, so the
            ' caller continues to order processing.
            RaiseEvent eError(ex)
        End Try
    End Sub

#End Region


End Class
