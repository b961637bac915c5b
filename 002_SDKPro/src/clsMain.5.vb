' Uploads products marked for internet sale, with their categories, from the local database to the
' Wopen store through its REST API, and also holds this class's constructors, SDK initialisation,
' disposal and catalogue lookups made through the Konnector object K.
' CargarProductosCategoriasAWopen resolves the store URL and caches the remote category and
' product catalogs on the instance. It then builds a NewProductModel for each local product whose
' key is not yet a remote SKU, creating missing categories first, and posts the whole set in
' batches through PublicaProductosEnCatalogoWopen. The constructors connect Xengine first, then
' activate Konnector with its connection string, then load database sections from the ini file;
' any failure disposes the instance and rethrows. The lookup helpers build SQL filter text,
' doubling single quotes in string arguments.
Imports KonnectorORM
Imports SDKPro.Models.MarketPlace
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports MarketplaceSchemas.Category
Imports MarketplaceSchemas.TokenOauth
Imports MarketplaceSchemas.Product
Imports MarketplaceSchemas.Order
Imports System.IO
Imports SDKPro.Models.MarketPlace.Order
Imports SDKPro.Models.MarketPlace.Client
Imports MarketplaceSchemas.Client
Imports MarketplaceSchemas.Shipping
Imports System.Web.Script.Serialization
Imports System.Timers
Imports SDKPro.WopenConfiguration

Partial Public Class clsMain : Implements IDisposable

#Region "PROPIEDADES"
    ''' <summary>
    ''' Base URL that ObtenerProductoWopen puts before its product path; the upload routine uses
    ''' WopenUrl instead.
    ''' </summary>
    Private _urlWopen As String = String.Empty
    ''' <summary>
    ''' Runs in a fixed order: resolve the URL, load the remote and local catalogs, ensure each new
    ''' product's categories exist remotely, then post the new products. Problems are reported
    ''' through eError and eMessage, and nothing is thrown to the caller.
    ''' </summary>
    Public Sub CargarProductosCategoriasAWopen()
        Try
            If String.IsNullOrEmpty(WopenUrl) Then
                ' The lookup runs only while WopenUrl is empty, so a URL assigned earlier is kept.
                WopenUrl = LookUp("URL", "orgWopen", "BusinessEntityID=" & Xengine.OwnedBusinessEntityID)
            End If
            If String.IsNullOrEmpty(WopenUrl) Then
                Throw New Exception("No se encontro la URL de la tienda Wopen, favor de configurar en opciones") With {.Source = "SDKPro.CargarProductosCategoriasAWopen"}
            End If
            ' Removes a single trailing slash so the "{WopenUrl}/api/v1/..." paths built below
            ' have no double slash. A URL ending in two slashes keeps one of them.
            If WopenUrl.Last = "/" Then WopenUrl = WopenUrl.Substring(0, WopenUrl.Count - 1)

            RaiseEvent eMessage("Inicio de carga de categorías y productos de Comercial a Wopen.")

            '=============================================================================
            '++ OBTENER LOS CATALOGOS DE CATEGORIAS WOPEN Y COMERCIAL ++
            '==============================================================================
            Dim responseC As String = String.Empty

            ' Both catalogs are cached in instance fields and fetched only while they are Nothing.
            ' Later runs on the same instance reuse the first snapshot, to which only the categories
            ' created below are added, so products created by earlier runs are not in it.
            If wopenCategoriesCatalog Is Nothing And Not String.IsNullOrEmpty(WopenUrl) Then
                ' responseC receives the raw response body, and the variable is reused later for
                ' category creation responses.
                wopenCategoriesCatalog = ObtenerCatalogoCategoriasWopen($"{WopenUrl}/api/v1/categories", responseC)
            End If

            ' Local non-deleted categories, used to turn product-category links into category
            ' records that have a key and a name.
            Dim categoriasList = ObtenerListaCategorias("DeletedOn IS NULL")

            '=============================================================================
            '++++ OBTENER LOS CATALOGOS DE PRODUCTOS WOPEN Y COMERCIAL  ++++++++++++++++++
            '=============================================================================
            Dim responseP As String = String.Empty

            If wopenProductsCatalog Is Nothing And Not String.IsNullOrEmpty(WopenUrl) Then
                ' If the fetch fails, ObtenerCatalogoProductosWopen raises eError and returns
                ' Nothing. The field then stays Nothing, so the next run fetches again, and in
                ' this run every product counts as new.
                wopenProductsCatalog = ObtenerCatalogoProductosWopen($"{WopenUrl}/api/v1/products", responseP)
            End If

            ' Only non-deleted products with SaleProductOnInternet set to a non-zero value are
            ' candidates for upload.
            Dim productsList = ObtenerListaProductos("DeletedOn IS NULL AND SaleProductOnInternet <> 0")

            '====================================================================================================================================================
            '+++++++++++ CARGAR CATEGORIAS Y PRODUCTOS ++++++++++++++++++++++++++++++++++++++++++
            '====================================================================================================================================================
            Dim newProducts As List(Of NewProductModel) = New List(Of NewProductModel)
            For Each prd In productsList
                ' A product counts as existing when a remote SKU equals its ProductKey. Existing
                ' products are skipped entirely and get no price or stock update.
                If wopenProductsCatalog IsNot Nothing AndAlso wopenProductsCatalog.Exists(Function(p) p.Sku = prd.ProductKey) Then
                    '++ EL PRODUCTO YA EXISTE NO LO PUBLICAMOS DE NUEVO +++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++

                Else
                    '++ EL PRODUCTO AUN NO EXISTE EN EL CATALOGO WOPEN AGREGARLO +++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
                    Dim catprodList = ObtenerListaProductosCategorias($"ProductID = {prd.ProductID}")
                    ' A value of 0 means no remote category has been chosen yet. The first link in
                    ' catprodList that resolves to a remote id wins. If none resolves, the product
                    ' is sent with Category 0.
                    Dim categoryWopenID As Long = 0

                    '====================================================================================================================================================
                    '++++ SI EL PRODUCTO TIENE CATEGORIAS ANTES DE CARGAR EL PRODUCTO DEBEMOS CREARLAS EN SU CASO +++++++++++++++++++++++++++++++++++++
                    '====================================================================================================================================================
                    If catprodList.Count > 0 Then
                        '++++ TRATAR DE PUBLICAR EN WOPEN LA CATEGORIA DEL PRODUCTO QUE AUN NO EXISTA ++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++     
                        For Each cat In catprodList
                            ' Links to categories that are missing from categoriasList, for
                            ' example deleted ones, are ignored.
                            Dim categoria As Category = categoriasList.Find(Function(c) c.CategoryID = cat.CategoryID)
                            If categoria IsNot Nothing Then
                                ' ++++ VALIDAR SI LA CATEGORIA EXISTE EN WOPEN DECLARAR EL ALTID DE LA CRATEGORIA COMO EL ID DE LA CATEGORIA WOPEN +++++++++++++++++++++++
                                Dim catWopen As MarketplaceSchemas.Category.CategoryModel = Nothing
                                ' The first lookup matches the remote Sku against the local
                                ' CategoryKey.
                                If wopenCategoriesCatalog IsNot Nothing Then catWopen = wopenCategoriesCatalog.Find(Function(c) c.Sku = categoria.CategoryKey)
                                ' A key match takes the id only while no id has been chosen yet.
                                ' Without a key match, the name lookup and, failing that, the
                                ' creation branch below run instead.
                                If catWopen IsNot Nothing Then
                                    '++ SI LA CATEGORIA EXISTE EN WOPEN CON EL KEY IGUAL CAPTURAR SU ID WOPEN PARA ASIGNAR EL ALTID EN ESTA BASE +++++++++++++++++++++++++++++++++++++++++++++++++
                                    If categoryWopenID = 0 Then categoryWopenID = catWopen.Id
                                Else
                                    ' Name fallback, comparing the remote Name with the local
                                    ' CategoryName.
                                    If wopenCategoriesCatalog IsNot Nothing Then catWopen = wopenCategoriesCatalog.Find(Function(c) c.Name = categoria.CategoryName)
                                    If catWopen IsNot Nothing Then
                                        '++ SI LA CATEGORIA EXISTE EN WOPEN CON EL MISMO NOMBRE +++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
                                        If categoryWopenID = 0 Then categoryWopenID = catWopen.Id
                                        Xengine.DataLayer.ExecuteNonQuery($"UPDATE orgCategory SET AltID = {catWopen.Id} WHERE CategoryID = {categoria.CategoryID} AND DeletedOn IS NULL")
                                        categoria.AltID = catWopen.Id
                                        '++ SI LA CATEGORIA NO EXISTE EN WOPEN PUBLICARLA  ++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++   
                                    Else
                                        'Lista de categorias a publicar
                                        responseC = String.Empty
                                        ' Each missing category is sent in its own one-element
                                        ' list, so each creation is a separate POST.
                                        Dim CategoryList As List(Of NewCategoryModel) = New List(Of NewCategoryModel)
                                        Dim categoryWopen As NewCategoryModel = New NewCategoryModel()
                                        ' The local category has no description to send, so a
                                        ' fixed placeholder text is used.
                                        categoryWopen.Description = "Sin descripción"
                                        categoryWopen.Name = categoria.CategoryName
                                        categoryWopen.Published = True
                                        CategoryList.Add(categoryWopen)

                                        ' responseC was cleared just above, so after the call it
                                        ' holds only this request's response body, which is parsed
                                        ' below or included in the error message.
                                        If CrearCategoriasCatalogoWopen($"{WopenUrl}/api/v1/categories", CategoryList, responseC) Then
                                            Dim serializer As JavaScriptSerializer = New JavaScriptSerializer()
                                            ' The response body is read as a list of
                                            ' CategoryAdded, and each entry carries the new remote
                                            ' CategoryId.
                                            Dim resp As List(Of MarketplaceSchemas.Category.CategoryAdded) = serializer.Deserialize(Of List(Of MarketplaceSchemas.Category.CategoryAdded))(responseC)

                                            For Each c As MarketplaceSchemas.Category.CategoryAdded In resp
                                                ' Unlike the name-match update, this one writes
                                                ' AltID only when it is still NULL, so an id already
                                                ' stored is left untouched.
                                                Xengine.DataLayer.ExecuteNonQuery($"UPDATE orgCategory SET AltID = {c.CategoryId} WHERE CategoryID = {categoria.CategoryID} AND DeletedOn IS NULL AND AltID IS NULL")
                                                If categoryWopenID = 0 Then
                                                    categoryWopenID = c.CategoryId
                                                End If
                                                ' The cache entry gets an Id and a Name but no Sku.
                                                ' A later product in this run therefore finds the
                                                ' category through the name fallback, which also
                                                ' writes its AltID. When the cache is Nothing,
                                                ' nothing is recorded here, and a later product with
                                                ' the same category goes to the creation branch
                                                ' again.
                                                If wopenCategoriesCatalog IsNot Nothing Then wopenCategoriesCatalog.Add(New MarketplaceSchemas.Category.CategoryModel With {.Id = c.CategoryId, .Name = categoria.CategoryName})
                                            Next

                                        Else
                                            ' A failed creation is only reported. The loop goes
                                            ' on, and the product is still queued, possibly with
                                            ' Category 0.
                                            RaiseEvent eError(New Exception($"Error de creación de categoría: {responseC}") With {.Source = "SDKPro.CrearCategoriasCatalogoWopen"})
                                        End If

                                    End If
                                End If
                            End If
                        Next cat
                    End If
                    '++++ FIN DE CREACION DE CATEGORIAS +++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
                    '====================================================================================================================================================

                    Dim nP As NewProductModel = New NewProductModel() With {
                        .AllowComments = True,
                        .Category = categoryWopenID,
                        .FullDescription = prd.ProductDescription,
                        .ShortDescription = prd.ProductShortName,
                        .IsShipping = prd.UseShipping,
                        .Name = prd.ProductName,
                        .Price = prd.PriceList,
                        .StockQuantity = LookUpValue("QtyAvailable", "vwLBSProductQuantityList", "ProductID=" & prd.ProductID),
                    .ProductDimensions = New ProductDimensions With {
                        .Height = prd.ProductHeight,
                        .Length = prd.ProductLength,
                        .Weight = prd.ProductWeight,
                        .Width = prd.ProductWidth
                    },
                        .Publish = False,
                        .Sku = prd.ProductKey
                    }

                    '++ Agregar informacion de IVA
                    Select Case LookUp("TaxTypeName", "engTaxType", "TaxTypeID=" & prd.TaxTypeID)
                        ' Exact match on the tax type name. A name that matches no case falls to
                        ' Case Else and gets the same id as "IVA 16%".
                        Case "IVA 16%"
                            nP.TaxCategoryId = 6
                        Case "IVA 8%"
                            nP.TaxCategoryId = 7
                        Case "IVA 0%"
                            nP.TaxCategoryId = 8
                        Case "IVA Exento"
                            ' Exempt products are flagged with IsTaxExempt and sent with a
                            ' TaxCategoryId of 0.
                            nP.IsTaxExempt = True
                            nP.TaxCategoryId = 0
                        Case Else
                            nP.TaxCategoryId = 6
                    End Select

                    ' Products are collected here and posted together after the loop, not one by
                    ' one.
                    newProducts.Add(nP)

                End If
            Next

            Dim resProdResponseList = New List(Of String)
            ' When every candidate already exists remotely, no product request is made, and only
            ' the start and end messages are raised.
            If newProducts.Count > 0 Then
                ' On failure, resProdResponseList holds the responses of the batches that were
                ' accepted before the failing one, and those products stay published.
                If Not PublicaProductosEnCatalogoWopen($"{WopenUrl}/api/v1/products", newProducts, resProdResponseList) Then
                    RaiseEvent eError(New Exception($"Error en la creación de productos: {String.Join(" - ", resProdResponseList)}") With {.Source = "SDKPro.PublicaProductosEnCatalogoWopen"})
                Else
                    Dim msg As String = String.Empty
                    For Each resp As String In resProdResponseList
                        ' Builds the same " - " joined text as the error branch, putting a
                        ' separator only between entries.
                        msg = If(msg = String.Empty, resp, msg & " - " & resp)
                    Next

                    RaiseEvent eMessage($"Proceso de carga de productos: {msg}")
                End If
            End If

            RaiseEvent eMessage("Fin de carga de categorías y productos de Comercial a Wopen.")

        Catch ex As Exception
            ' Every exception in the run ends up here, including a missing URL, so callers learn
            ' of failures only through eError.
            RaiseEvent eError(ex)
        End Try
    End Sub

    '=====================================================================================================================
    ' FUNCIONES DE COMUNICACION CON WOPEN BASADOS EN POST, GET y PUT
    '=====================================================================================================================

    Private Function ObtenerCatalogoProductosWopen(Uri As String, ByRef response As String) As List(Of MarketplaceSchemas.Product.ProductModel)
        ' Stays Nothing unless both the GET and the deserialization succeed. Any failure is raised
        ' through eError and not thrown.
        Dim cats As List(Of MarketplaceSchemas.Product.ProductModel) = Nothing
        Try
            Dim serializer As JavaScriptSerializer = New JavaScriptSerializer()

            If Not GetRequest(Uri, response) Then
                Throw New Exception("No fue posible obtener catálogo de productos de Wopen") With {.Source = "SDKPro.ObtenerCatalogoProductos"}
            End If

            cats = serializer.Deserialize(Of List(Of MarketplaceSchemas.Product.ProductModel))(response)

        Catch ex As Exception
            RaiseEvent eError(ex)
        End Try

        Return cats
    End Function

    ''' <summary>
    ''' Posts the products as JSON arrays of up to 100 items each and adds every batch's response
    ''' body to responsesList, which the caller must supply as a non-Nothing list. It stops at the
    ''' first failed batch without undoing earlier ones, and returns True only when every batch was
    ''' posted.
    ''' </summary>
    Public Function PublicaProductosEnCatalogoWopen(Uri As String, productsList As List(Of NewProductModel), ByRef responsesList As List(Of String)) As Boolean
        Dim res As Boolean = False
        Try
            Dim serializer As JavaScriptSerializer = New JavaScriptSerializer()
            ' For example, 250 products give batches of 100, 100 and 50, sent in that order.
            Dim sChunk As List(Of List(Of NewProductModel)) = SplitIntoChunks(productsList, 100)
            Dim sCJson As List(Of String) = New List(Of String)

            For Each klist In sChunk
                ' The buffer is reused for each batch, so clearing it keeps the previous batch's
                ' items from being sent again.
                sCJson.Clear()
                For Each Item In klist
                    Dim jsonK = serializer.Serialize(Item)
                    sCJson.Add(jsonK)
                Next

                Dim jsonS = String.Join(",", sCJson)

                ' Each item is serialized on its own and the results are joined into a JSON array
                ' literal, for example "[{...},{...}]".
                jsonS = "[" & jsonS & "]"
                Dim response As String = String.Empty

                If Not PostRequest(Uri, jsonS, response) Then
                    Throw New Exception("No fue posible publicar productos en Wopen") With {.Source = "SDKPro.PublicaProductosEnCatalogoWopen"}
                End If

                ' One response entry is added per accepted batch, in posting order.
                responsesList.Add(response)
            Next

            res = True

        Catch ex As Exception
            RaiseEvent eError(ex)
        End Try

        Return res
    End Function

    Private Function SplitIntoChunks(keys As List(Of NewProductModel), chunkSize As Integer) As List(Of List(Of NewProductModel))
        ' Pairs each item with its position and groups by integer division. Positions 0 to 99 form
        ' group 0, 100 to 199 form group 1, and so on. GroupBy keeps groups in first-seen order,
        ' so the original order is preserved. An empty list gives no chunks, and a chunkSize of 0
        ' throws DivideByZeroException.
        Return keys.Select(Function(x, i) New With {Key .Index = i, Key .Value = x}).GroupBy(Function(x) x.Index \ chunkSize).Select(Function(x) x.Select(Function(v) v.Value).ToList()).ToList()
    End Function

    Private Function ObtenerProductoWopen(SKU As String, ByRef response As String) As MarketplaceSchemas.Product.ProductModel
        Dim cats As MarketplaceSchemas.Product.ProductModel = Nothing
        Try
            Dim serializer As JavaScriptSerializer = New JavaScriptSerializer()

            ' The SKU is appended to the path exactly as given, with no encoding.
            If Not GetRequest(_urlWopen & "/api/v1/products/" & SKU, response) Then
                Throw New Exception("No fue posible obtener el producto de Wopen") With {.Source = "SDKPro.ObtenerProductoWopen"}
            End If

            ' Returns Nothing after raising eError when the request or the deserialization fails.
            cats = serializer.Deserialize(Of MarketplaceSchemas.Product.ProductModel)(response)

        Catch ex As Exception
            RaiseEvent eError(ex)
        End Try

        Return cats
    End Function

    Public Function CrearRefCombo() As RefCombo
        ' Returns a new RefCombo created through Konnector, not yet saved.
        Dim refcombo As RefCombo = K.Create(Of RefCombo)()
        Return refcombo
    End Function

    Public Function ObtenerListaRefCombo(CboGroupName As String) As List(Of RefCombo)
        ' In Visual Basic, comparing Nothing with "" gives True, so a Nothing group name is
        ' rejected here too.
        If CboGroupName = "" Then
            Throw New Exception("El parametro CboGroupName es obligatorio")
        End If

        ' Single quotes in the group name are doubled before it goes into the filter. Results are
        ' limited to non-deleted rows and ordered by ItemData.
        Dim _RefCombo As List(Of RefCombo) = K.GetCatalogList(Of RefCombo)("CboGroupName='" & Replace(CboGroupName, "'", "''") & "' And DeletedOn Is Null order by ItemData")
        Return _RefCombo
    End Function

    Public Function ObtenerRefComboItem(filtros As String) As RefCombo
        Dim RefCombDB As RefCombo = Nothing
        If String.IsNullOrEmpty(filtros) Then
            Throw New Exception("El parametro 'filtros' no debe estar vacio")
        End If
        ' Any error in the lookup yields Nothing, so the caller cannot tell "not found" apart from
        ' a query failure.
        Try
            RefCombDB = K.GetCatalogItem(Of RefCombo)(filtros)
        Catch ex As Exception
            RefCombDB = Nothing
        End Try

        Return RefCombDB
    End Function

    ''' <summary>
    ''' The shared serializer is created on first read and the same instance is returned afterwards,
    ''' across all instances of the class.
    ''' </summary>
    Public Shared ReadOnly Property JSONSerializer As JavaScriptSerializer
        Get

            If _JSON Is Nothing Then
                _JSON = New JavaScriptSerializer
            End If

            Return _JSON
        End Get
    End Property

    Public ReadOnly Property gKonnector As Konnector
        Get
            Return K
        End Get
    End Property

    Public ReadOnly Property gXengine As Object
        Get
            Return Xengine
        End Get
    End Property

    Public ReadOnly Property SeccionesDBIni As List(Of DbSection)
        Get
            Return _DBSectionList
        End Get
    End Property

    ''' <summary>
    ''' The owned-company list is queried again on every read of this property.
    ''' </summary>
    Public ReadOnly Property EmpresasPropietarias As List(Of KeyValue)
        Get
            CargaEmpresasPropietarias()

            Return _Empresas
        End Get
    End Property

    ''' <summary>
    ''' Returns an empty string when the file version of the executing assembly cannot be read.
    ''' </summary>
    Public ReadOnly Property SDKVersion As String
        Get
            Dim version As String = ""
            Try
                Dim f As FileVersionInfo = FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly.Location)
                version = f.FileVersion
            Catch ex As Exception

            End Try

            Return version
        End Get
    End Property

    Public Property OwnedBusinessEntityID As Long
        Get
            Return _OwnedBusinessEntityID
        End Get
        Set(value As Long)
            _OwnedBusinessEntityID = value
        End Set
    End Property

    Private _TimeOutToken As Integer = 10
    Private _ApplicationPath As String = String.Empty

#End Region

#Region "FUNCIONALIDAD"

    ''' <summary>
    ''' Requires the db.ini file. The connection comes from the ini, Konnector is activated with the
    ''' resulting connection string, and then the database sections are loaded. If any step fails,
    ''' partly built state is disposed and the exception is passed on.
    ''' </summary>
    Public Sub New()
        Try
            m_killHim = False
            m_threadAlive = True

            Dim iniFile As String = ObtenerIni()
            If iniFile = "" Then
                Throw New Exception("No se encontró el archivo db.ini de Comercial SP") With {.Source = "SDKPro.New"}
            End If

            If Not InstanciarXengineByIniFile(iniFile) Then
                Throw New Exception("No fue posible establecer la conexión con la base de datos") With {.Source = "SDKPro.New"}
            End If

            ActivarKonnector(_XengineLib.ConnectionString)
            CargarBasesDesdeIniFile(iniFile)

        Catch ex As Exception
            Dispose()
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Here the connection string is supplied by the caller, and the ini file is optional; it only
    ''' adds the section list when it is found.
    ''' </summary>
    Public Sub New(connString As String)
        Try
            m_killHim = False
            m_threadAlive = True

            Dim iniFile As String = ObtenerIni()
            If Not InstanciarXengineByConnectionString(connString) Then
                Throw New Exception("No fue posible establecer la conexión con la base de datos") With {.Source = "SDKPro.New"}
            End If

            ActivarKonnector(_XengineLib.ConnectionString)

            If iniFile <> "" Then
                CargarBasesDesdeIniFile(iniFile)
            End If

        Catch ex As Exception
            Dispose()
            Throw ex
        End Try
    End Sub

    Private Sub CargaEmpresasPropietarias()
        ' Loads owned business entities with an ID above 0 as Key/Value pairs of ID and official
        ' name, ordered by ID.
        _Empresas = K.GetRecordSet(Of KeyValue)("select BusinessEntityID as [Key],OfficialName as [Value] from orgBusinessEntity where DeletedOn is Null AND BusinessEntityID > 0 AND isOwned<>0 ORDER BY 1")
    End Sub

    ''' <summary>
    ''' Moves the SDK onto the database described by seccion. A Nothing section throws
    ''' ArgumentException before the Try block; every other failure raises eError and returns False.
    ''' </summary>
    Public Function InicializaSDK(seccion As DbSection) As Boolean
        Dim res As Boolean = True

        Dim defUser As String = String.Empty
        Dim defPassw As String = String.Empty

        If seccion Is Nothing Then
            Throw New ArgumentException("El parametro seccion no debe estar vacio") With {.Source = "SDKPro.InicializaSDK"}
        End If

        Try
            ' The physical file check applies only to the ACCESS engine. Other engines are
            ' checked when the connection is opened.
            If seccion.DbEngine = SDKSettings.DBEngine.ACCESS Then
                If Not File.Exists(seccion.DataSource) Then
                    Throw New Exception("No se encontró la base de datos fisicamente..." & seccion.DataSource)
                End If
            End If

            ' The password is decrypted in place on the caller's section object, so afterwards its
            ' Password holds the decrypted value.
            seccion.Password = _XengineLib.Xengine.DecryptString(seccion.Password)

            Dim inifile As String = ObtenerIni()

            ' Builds the connection from the section. A False result is reported as an unknown
            ' database engine.
            If Not _XengineLib.CreateConnectionByDBSection(seccion) Then
                Throw New Exception("Motor de base de datos desconocido") With {.Source = "SDKPro.InicializaSDK"}
            End If

            If Not InstanciarXengineByConnectionString(_XengineLib.ConnectionString) Then
                Throw New Exception("No fue posible establecer la conexión con la base de datos") With {.Source = "SDKPro.InicializaSDK"}
            End If

            ' Konnector is activated again with the new connection string so that K queries the
            ' newly selected database.
            ActivarKonnector(_XengineLib.ConnectionString)

            If inifile <> "" Then
                CargarBasesDesdeIniFile(inifile)
            End If

        Catch ex As Exception
            res = False
            RaiseEvent eError(ex)
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Releases the Xengine library and clears all references. Calling it more than once does not
    ''' throw, because _XengineLib is checked before use. The constructors also call it when they
    ''' fail partway through.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        K = Nothing
        If _XengineLib IsNot Nothing Then
            _XengineLib.Dispose()
        End If

        Xengine = Nothing
        _Settings = Nothing
        _Connection = Nothing
        _XengineLib = Nothing
        _Empresas = Nothing
        _DBSectionList = Nothing
    End Sub

#End Region

#Region "CLASES DE CONSULTA AL CORE KONNECTOR"

#Region "PRODUCTOS"

    Public Function ObtenerProductoPorCodigo(Codigo As String) As Product
        Dim ProductDB As Product = Nothing
        Try
            ' Looks up a single product by its exact key, with quotes doubled. Any exception gives
            ' Nothing.
            ProductDB = K.GetCatalogItem(Of Product)("ProductKey='" & Replace(Codigo, "'", "''") & "'")
        Catch ex As Exception
            ProductDB = Nothing
        End Try

        Return ProductDB
    End Function

    Public Function ObtenerProductoPorNombre(Nombre As String) As Product
        Dim res As Product = Nothing
        Try
            ' Matches the exact product name. Any exception gives Nothing.
            res = K.GetCatalogItem(Of Product)("ProductName='" & Replace(Nombre, "'", "''") & "'")
        Catch ex As Exception
            res = Nothing
        End Try

        Return res
    End Function

    Public Function ObtenerProductoPorID(ProductID As Long) As Product
        Dim ProductDB As Product = Nothing
        Try
            ' The ID is numeric, so it is interpolated into the filter without quoting.
            ProductDB = K.GetCatalogItem(Of Product)($"ProductID={ProductID}")
        Catch ex As Exception
            ProductDB = Nothing
        End Try

        Return ProductDB

    End Function

    Public Function ObtenerListaProductos(Filtros As String) As List(Of Product)
        Dim ProductList As List(Of Product) = Nothing
        ' As in ObtenerListaRefCombo, comparing with "" also rejects Nothing.
        If Filtros = "" Then
            Throw New Exception("El parámetro 'Filtros' es obligatorio")
        End If

        Try
            ProductList = K.GetCatalogList(Of Product)(Filtros)
        Catch ex As Exception
            ' Unlike the single-item lookups, a failure here is also raised through eError before
            ' Nothing is returned.
            ProductList = Nothing
            RaiseEvent eError(ex)
        End Try

        Return ProductList

    End Function

    Public Function ObtenerProductoPorAltID(AltID As Long) As Product
        Dim ProductDB As Product = Nothing
        Try
            ' Only non-deleted products can match the given AltID.
            ProductDB = K.GetCatalogItem(Of Product)($"AltID={AltID} AND DeletedOn is null")
        Catch ex As Exception
            ProductDB = Nothing
        End Try

        Return ProductDB
    End Function

    Public Function ObtenerDocumento(DocumentID As Long) As Document
        ' This overload and the following ones have no error handling, so exceptions from K reach
        ' the caller.
        Dim doc = K.GetCatalogItem(Of Document)($"DocumentID={DocumentID}")
        Return doc
    End Function

    Public Function ObtenerDocumento(ModuleID As Long, FolioPrefix As String, Folio As Long) As Document
        Dim Document As Document = Nothing
        ' The numeric Folio is written inside quotes in the filter text.
        Document = K.GetCatalogItem(Of Document)("ModuleID=" & ModuleID & " AND FolioPrefix='" & Replace(FolioPrefix, "'", "''") & "' AND Folio='" & Folio & "'")
        Return Document
    End Function

    Public Function ObtenerDocumento(FolioPrefix As String, Folio As Long) As Document
        Dim Document As Document = Nothing
        Document = K.GetCatalogItem(Of Document)("FolioPrefix='" & Replace(FolioPrefix, "'", "''") & "' AND Folio='" & Folio & "'")
        Return Document
    End Function

    Public Function ObtenerDocumento(UUID As String) As Document
        Dim Document As Document = Nothing
        ' Finds the DocumentID through the CFDI fiscal folio in docDocumentCFD, then loads that
        ' document.
        Dim DocumentID As Long = K.LookUpValue("DocumentID", "docDocumentCFD", "CFDIFolioFiscal='" & Replace(UUID, "'", "''") & "'")
        Document = K.GetCatalogItem(Of Document)($"DocumentID={DocumentID}")
        Return Document
    End Function

#End Region

#End Region

End Class
