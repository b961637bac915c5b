' Builds and looks up accounting, address, business-entity and category records, and exchanges
' category lists with the Wopen service as JSON. Most lookup methods pass a caller-written
' condition string, or one built from escaped values, to K and return its result. The create
' methods take a blank record from a Crear factory, fill it, check IsValidData and then either
' insert it or update the existing match. CrearDireccion runs its writes between
' K.BeginTransaction and either CommitTransaction or RollBackTransaction, while CrearEmpresa runs
' its writes without one. Failures either surface as the eError event or are rethrown, depending
' on the method.
Imports MarketplaceSchemas.Category

Imports MarketplaceSchemas.Product

Imports System.Net.Http.Headers
Imports System.Runtime.InteropServices
Imports System.Security.Claims
Imports System.Web.Script.Serialization


Imports SDKPro.Utils

Imports SDKPro.Models
Imports SDKPro.Models.Pro
Imports SDKPro.Models.MarketPlace
Imports System.IO
Imports System.Threading


Partial Public Class clsMain
    Implements IDisposable

    ''' <summary>
    ''' State kept per instance for the Wopen endpoint, the downloaded catalogs, settings,
    ''' connection and owned entity; none of it is read by the methods shown here.
    ''' </summary>
    Private _wopenUrl As String
    Private wopenCategoriesCatalog As List(Of CategoryModel)
    Private wopenProductsCatalog As List(Of ProductModel)
    Private _DBSectionList As List(Of DbSection)
    Private _Settings As SDKSettings
    Private _Connection As Connections.IConnection
    Private _XengineLib As XengineLib
    Private _Empresas As List(Of KeyValue)
    Private _OwnedBusinessEntityID As Long
    ''' <summary>
    ''' Flags and thread handle for a kill routine that works with FindWindow and SendMessage below.
    ''' </summary>
    Private m_killHim As Boolean
    Private m_threadAlive As Boolean
    Private m_killThread As Thread
    ''' <summary>
    ''' 16 is the Win32 value of WM_CLOSE, the message that asks a window to close.
    ''' </summary>
    Private Const WM_CLOSE As Integer = 16

    Private _token As String

    Private _tokenError As String


    Private _rfcToken As String
    Private _LicenseType As String

    ''' <summary>
    ''' Only eError is raised in this part of the class, by the methods that report failures instead
    ''' of rethrowing them.
    ''' </summary>
    Public Event eError As eErrorEventHandler
    Public Event eProgress As eProgressEventHandler
    Public Event eMessage As eMessageEventHandler
    Public Event eWarning As eWarningEventHandler
    Public Event eBeginProcess As eBeginProcessEventHandler
    Public Event eEndProcess As eEndProcessEventHandler

    ''' <summary>
    ''' Shared by all instances and starts as Nothing; the JSON methods below each create their own
    ''' local serializer instead.
    ''' </summary>
    Private Shared _JSON As JavaScriptSerializer = Nothing
    ''' <summary>
    ''' Computed once per process from the executing assembly's location, so it is the folder of the
    ''' SDK DLL rather than the host's working directory.
    ''' </summary>
    Private Shared _AppPath As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)
    Private _WopenToken As String

    ''' <summary>
    ''' SetLastError lets Marshal.GetLastWin32Error report why a FindWindow or SendMessage call
    ''' failed.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="FindWindow", SetLastError:=True)>
    Private Shared Function FindWindow(ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
    End Function

    <DllImport("user32.dll", EntryPoint:="SendMessage", SetLastError:=True)>
    Private Shared Function SendMessage(ByVal hWnd As HandleRef, ByVal Msg As UInteger, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' Obtiene la lista de transacciones contables que coinciden con los parámetros de búsqueda.
    ''' </summary>
    ''' <param name="Filtros">Una cadena de caracteres que especifica la condición de filtro sin la palabra Where. Ejemplo: Estatus='1'"</param>
    ''' <returns>Devuelve una lista de objetos del tipo AccountingPolizaTransaction</returns>
    ''' <remarks></remarks>
    Public Function ObtenerListaPolizaTransaction(ByVal Filtros As String) As List(Of AccountingPolizaTransaction)

        ' Starts the result as Nothing so the Catch branch and any early exit return Nothing
        ' rather than a partial list.
        ObtenerListaPolizaTransaction = Nothing

        ' This check sits outside the Try, so a missing filter reaches the caller as an exception,
        ' while a failure inside the Try is swallowed and only shows up as Nothing.
        If (String.IsNullOrEmpty(Filtros)) Then
            Throw New Exception("El parámetro 'Filtros' es obligatorio")
        End If

        ' No event is raised here, so a query error looks the same to the caller as a query that
        ' found nothing.
        Try
            ObtenerListaPolizaTransaction = K.GetCatalogList(Of AccountingPolizaTransaction)(Filtros)

        Catch ex As Exception
            ObtenerListaPolizaTransaction = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Obtiene la lista de polizas que coinciden con los parámetros de búsqueda.
    ''' </summary>
    ''' <param name="Filtros">Una cadena de caracteres que especifica la condición de filtro sin la palabra Where. Ejemplo: Estatus='1'"</param>
    ''' <returns>Devuelve una lista de objetos del tipo AccountingPoliza</returns>
    ''' <remarks></remarks>
    Public Function ObtenerListaAccountingPoliza(ByVal Filtros As String) As List(Of AccountingPoliza)

        ' Same pattern as ObtenerListaPolizaTransaction: an empty filter throws, and any error
        ' from K becomes a silent Nothing.
        ObtenerListaAccountingPoliza = Nothing

        If (String.IsNullOrEmpty(Filtros)) Then
            Throw New Exception("El parámetro 'Filtros' es obligatorio")
        End If

        Try
            ObtenerListaAccountingPoliza = K.GetCatalogList(Of AccountingPoliza)(Filtros)

        Catch ex As Exception
            ObtenerListaAccountingPoliza = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Crea un nuevo AccountingCatalog
    ''' </summary>
    ''' <returns>Devuelve un objeto de tipo AccountingCatalog, vacío inicializado</returns>
    ''' <remarks></remarks>
    Public Function CrearAccountingCatalog() As AccountingCatalog
        ' Returns K's fresh record for the caller to fill and save; nothing is written until
        ' Insert or Update is called on it.
        CrearAccountingCatalog = K.Create(Of AccountingCatalog)()
    End Function


    ''' <summary>
    ''' Obtiene la lista de cuentnas en el cátalogo que coinciden con los parámetros de búsqueda.
    ''' </summary>
    ''' <param name="Filtros">Una cadena de caracteres que especifica la condición de filtro sin la palabra Where. Ejemplo: Estatus='1'"</param>
    ''' <returns>Devuelve una lista de objetos del tipo AccountingCatalog. Devuelve nothing si no hubo coincidencias.</returns>
    ''' <remarks></remarks>
    Public Function ObtenerListaAccountingCatalog(ByVal Filtros As String) As List(Of AccountingCatalog)
        ' An empty filter is rejected before the query, and errors inside the Try are swallowed
        ' and returned as Nothing, with no event raised.
        ObtenerListaAccountingCatalog = Nothing
        If (String.IsNullOrEmpty(Filtros)) Then
            Throw New Exception("El parámetro 'Filtros' es obligatorio")
        End If

        Try
            ObtenerListaAccountingCatalog = K.GetCatalogList(Of AccountingCatalog)(Filtros)

        Catch ex As Exception
            ObtenerListaAccountingCatalog = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Obtiene el objeto cuenta de acuerdo al su Número
    ''' </summary>
    ''' <param name="AliasAccountNumber">Un numerico que representa el Número de la cuenta</param>
    ''' <returns>Devuelve un objeto del tipo AccountingCatalog. Devuelve nothing si no hubo coincidencias.</returns>
    ''' <remarks></remarks>
    Public Function ObtenerAccountingCatalogPorCuenta(ByVal AliasAccountNumber As String) As AccountingCatalog
        ' Looks up one account by its alias number and skips rows whose DeletedOn is set, so
        ' soft-deleted accounts are never returned.
        ObtenerAccountingCatalogPorCuenta = Nothing

        If (String.IsNullOrEmpty(AliasAccountNumber)) Then
            Throw New Exception("El parámetro 'AliasAccountNumber' debe contener la cuenta contable")
        End If

        Try
            ' Single quotes are doubled before interpolation, so an input of 1'01 becomes
            ' AliasAccountNumber='1''01' and stays one literal.
            ObtenerAccountingCatalogPorCuenta = K.GetCatalogItem(Of AccountingCatalog)($"AliasAccountNumber='{Replace(AliasAccountNumber, "'", "''")}' And DeletedOn is null")
        Catch ex As Exception
            ObtenerAccountingCatalogPorCuenta = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Crea un nuevo Address Detail
    ''' </summary>
    ''' <returns>Devuelve un objeto de tipo orgAddresDetail, vacío inicializado</returns>
    ''' <remarks></remarks>
    Public Function CrearAddressDetail() As orgAddressDetail
        ' Used by CrearDireccion as the starting record for the address detail it saves.
        CrearAddressDetail = K.Create(Of orgAddressDetail)()
    End Function

    ''' <summary>
    ''' Obtiene la lista del detalle de la dirección
    ''' </summary>
    ''' <param name="Filtros">Una cadena de caracteres que especifica la condición de filtro sin la palabra Where. Ejemplo: Estatus='1'"</param>
    ''' <returns>Devuelve una lista de objetos del tipo orgAddressDetail</returns>
    ''' <remarks></remarks>
    Public Function ObtenerListaDetalleDireccion(ByVal Filtros As String) As List(Of orgAddressDetail)
        ' Unlike the other list methods, this one has no empty-filter check and no Try, so any
        ' error from K goes straight to the caller.
        ObtenerListaDetalleDireccion = K.GetCatalogList(Of orgAddressDetail)(Filtros)
    End Function

    ''' <summary>
    ''' Obtiene la dirección detalle de acuerdo a su ID
    ''' </summary>
    ''' <param name="AddressDetailID">Un numerico que representa el ID de la Dirección detalle</param>
    ''' <returns>Devuelve un objeto del tipo orgAddressDetail</returns>
    ''' <remarks></remarks>
    Public Function ObtenerDetalleDireccionPorIDDireccion(ByVal AddressDetailID As Long) As orgAddressDetail
        ObtenerDetalleDireccionPorIDDireccion = Nothing

        ' The ID is a Long and is interpolated directly, so no quoting or escaping is needed; any
        ' exception propagates.
        ObtenerDetalleDireccionPorIDDireccion = K.GetCatalogItem(Of orgAddressDetail)($"AddressDetailID={AddressDetailID}")

    End Function

    ''' <summary>
    ''' Saves an address as a detail record plus an OrgAddress link, adds email, phone and web
    ''' channels when given, and refreshes the entity's main info, all in one transaction. It
    ''' returns True on success and otherwise rolls back and rethrows, so callers never receive
    ''' False. IdDireccion receives the ID of the orgAddressDetail, not of the OrgAddress record.
    ''' </summary>
    Public Function CrearDireccion(ByVal objDireccion As Address, Optional ByRef IdDireccion As Long = 0) As Boolean
        CrearDireccion = True
        Try
            ' The transaction has to be open before the first write, because every Insert and
            ' Update below is undone together by RollBackTransaction in the Catch block.
            K.BeginTransaction()
            Dim objDetalleDireccion As orgAddressDetail = CrearAddressDetail()
            With objDetalleDireccion
                ' The country is fixed for every address saved here, and the CountryCode lookup
                ' two lines down depends on this value.
                .CountryID = 412
                ' The source Colony is stored in City, and an empty colony is saved as a single
                ' space instead of an empty string.
                .City = IIf(String.IsNullOrEmpty(objDireccion.Colony), " ", objDireccion.Colony)
                .ZipCode = objDireccion.ZipCode
                .Street = objDireccion.Street
                ' A zero street number is saved as a single space, so 0 gives " " and 15 gives 15.
                ' The IntNumber line uses the same rule.
                .ExtNumber = IIf(objDireccion.ExtNumber = 0, " ", objDireccion.ExtNumber)
                .IntNumber = IIf(objDireccion.IntNumber = 0, " ", objDireccion.IntNumber)
                ' State, state code, city code and municipality code all come from
                ' engRefCountryAddress by zip code, and the municipality name then comes from the
                ' municipality code. This means the zip code has to be set before these lookups
                ' run.
                .CountryCode = LookUp("CountryCode", "engRefCountryAddress", "CountryID=" & .CountryID)
                .StateProvince = LookUp("[State]", "engRefCountryAddress", "ZipCode='" & Replace(objDireccion.ZipCode, "'", "''") & "'")
                .StateProvinceCode = LookUp("StateCode", "engRefCountryAddress", "ZipCode='" & Replace(objDireccion.ZipCode, "'", "''") & "'")
                .CityCode = LookUp("CityCode", "engRefCountryAddress", "ZipCode='" & Replace(objDireccion.ZipCode, "'", "''") & "'")
                .MunicipalityCode = LookUp("MunicipalityCode", "engRefCountryAddress", "ZipCode='" & Replace(objDireccion.ZipCode, "'", "''") & "'")
                .Municipality = LookUp("Municipality", "engRefCountryAddress", "MunicipalityCode='" & .MunicipalityCode & "'")
                .CreatedOn = Now
                ' Only AddressTypeID 1 marks the detail as fiscal; any other type, such as 2,
                ' gives False.
                .IsFiscalAddress = (objDireccion.AddressTypeID = 1)

                If (.IsValidData()) Then
                    ' A detail with the same street, zip, exterior and interior number is reused
                    ' by taking its ID and updating it, so saving the same address twice does not
                    ' create a duplicate detail.
                    Dim objDetalleDireccionExistente As orgAddressDetail = K.GetCatalogItem(Of orgAddressDetail)("Street='" & Replace(objDireccion.Street, "'", "''") & "' And ZipCode='" & Replace(objDireccion.ZipCode, "'", "''") & "' And ExtNumber='" & objDireccion.ExtNumber & "' And IntNumber='" & objDireccion.IntNumber & "'")
                    If (objDetalleDireccionExistente Is Nothing) Then
                        .Insert()
                    Else
                        .ID = objDetalleDireccionExistente.ID
                        .Update()
                    End If
                Else
                    Throw .ExceptionValidation
                End If

            End With

            'Creación de la Dirección
            IdDireccion = objDetalleDireccion.ID

            ' Links the entity to the saved detail; its AddressDetailID must come from
            ' objDetalleDireccion after that record's Insert or Update has set the ID.
            Dim objDireccionPro As OrgAddress = CrearAddress()
            With objDireccionPro
                .BusinessEntityID = objDireccion.BusinessEntityID
                .AddressDetailID = objDetalleDireccion.ID
                .AddressTypeID = objDireccion.AddressTypeID
                ' Only type ID 1 is named as fiscal, and other values are named Entrega.
                .AddressName = IIf(objDireccion.AddressTypeID = 1, "Dirección Fiscal", "Entrega")
                .IsMainAddress = objDireccion.IsMainAddress
                ' Before a new main address is saved, every existing address of the entity loses
                ' its IsMainAddress flag, which leaves the new one as the only main address.
                If (.IsMainAddress) Then
                    Dim lstDirecciones As List(Of OrgAddress) = ObtenerListaDireccion(String.Format("BusinessEntityID={0}", objDireccion.BusinessEntityID))
                    For Each objdireccionLocal As OrgAddress In lstDirecciones
                        If (objdireccionLocal.IsMainAddress) Then
                            objdireccionLocal.IsMainAddress = False
                            objdireccionLocal.Update()
                        End If
                    Next
                End If

                If (.IsValidData()) Then
                    ' The link is matched on AddressDetailID alone, so a detail that is already
                    ' linked has its link record updated with this entity and type.
                    Dim objDireccionExistente As OrgAddress = K.GetCatalogItem(Of OrgAddress)("AddressDetailID=" & .AddressDetailID)
                    If (objDireccionExistente Is Nothing) Then
                        .Insert()
                    Else
                        .ID = objDireccionExistente.ID
                        .Update()
                    End If
                Else
                    Throw .ExceptionValidation
                End If
            End With

            ' VB treats Nothing as equal to "" in this comparison, so both an empty and a missing
            ' email skip the channel block.
            If (objDireccion.Email <> "") Then
                Dim objCanalComunicacion As OrgCommunicationChannel = CrearCommunicationChannel()
                With objCanalComunicacion
                    .BusinessEntityID = objDireccion.BusinessEntityID
                    .ChannelTypeID = 1
                    .ChannelName = "Email"
                    .IsMainChannel = True
                    ' The new channel is marked main only when the entity has no main email
                    ' channel yet, so an existing main email keeps that role.
                    Dim lstCanales As List(Of OrgCommunicationChannel) = ObtenerListaCanalComunicacion($"BusinessEntityID={objDireccion.BusinessEntityID} AND ChannelTypeID=1")
                    For Each canal As OrgCommunicationChannel In lstCanales
                        If (canal.IsMainChannel) Then
                            .IsMainChannel = False
                            Exit For
                        End If
                    Next
                    .ChannelValue = objDireccion.Email
                    If (.IsValidData()) Then
                        ' The match uses type and value without BusinessEntityID, so an email
                        ' already stored for any entity is updated in place, taking this entity's
                        ' ID, instead of being inserted again.
                        Dim objValidacion As OrgCommunicationChannel = K.GetCatalogItem(Of OrgCommunicationChannel)($"ChannelTypeID=1 AND ChannelValue='{Replace(objDireccion.Email, "'", "''")}'")
                        If (objValidacion Is Nothing) Then
                            .Insert()
                        Else
                            .ID = objValidacion.ID
                            .Update()
                        End If
                    Else
                        Throw .ExceptionValidation
                    End If
                End With
            End If

            ' Same flow as the email block but for ChannelTypeID 2, with the phone number as both
            ' the value and the match key.
            If (objDireccion.PhoneNumber <> "") Then
                Dim objCanalComunicacion As OrgCommunicationChannel = CrearCommunicationChannel()
                With objCanalComunicacion
                    .BusinessEntityID = objDireccion.BusinessEntityID
                    .ChannelTypeID = 2
                    .ChannelName = "Télefono"
                    .IsMainChannel = True
                    Dim lstCanales As List(Of OrgCommunicationChannel) = ObtenerListaCanalComunicacion($"BusinessEntityID={objDireccion.BusinessEntityID} AND ChannelTypeID=2")
                    For Each canal As OrgCommunicationChannel In lstCanales
                        If (canal.IsMainChannel) Then
                            .IsMainChannel = False
                            Exit For
                        End If
                    Next
                    .ChannelValue = objDireccion.PhoneNumber
                    If (.IsValidData()) Then
                        Dim objValidacion As OrgCommunicationChannel = K.GetCatalogItem(Of OrgCommunicationChannel)($"ChannelTypeID=2 And ChannelValue='{Replace(.ChannelValue, "'", "''")}'")
                        If (objValidacion Is Nothing) Then
                            .Insert()
                        Else
                            .ID = objValidacion.ID
                            .Update()
                        End If
                    Else
                        Throw .ExceptionValidation
                    End If
                End With
            End If


            ' Same flow again for ChannelTypeID 6, the web page; none of the three channel blocks
            ' runs when its value is empty.
            If (objDireccion.WebPage <> "") Then
                Dim objCanalComunicacion As OrgCommunicationChannel = CrearCommunicationChannel()
                With objCanalComunicacion
                    .BusinessEntityID = objDireccion.BusinessEntityID
                    .ChannelTypeID = 6
                    .ChannelName = "Página Web"
                    .IsMainChannel = True
                    Dim lstCanales As List(Of OrgCommunicationChannel) = ObtenerListaCanalComunicacion($"BusinessEntityID={objDireccion.BusinessEntityID} AND ChannelTypeID=6")
                    For Each canal As OrgCommunicationChannel In lstCanales
                        If (canal.IsMainChannel) Then
                            .IsMainChannel = False
                            Exit For
                        End If
                    Next
                    .ChannelValue = objDireccion.WebPage
                    If (.IsValidData()) Then
                        Dim objValidacion As OrgCommunicationChannel = K.GetCatalogItem(Of OrgCommunicationChannel)($"ChannelTypeID=6 and ChannelValue='{Replace(.ChannelValue, "'", "''")}'")
                        If (objValidacion Is Nothing) Then
                            .Insert()
                        Else
                            .ID = objValidacion.ID
                            .Update()
                        End If
                    Else
                        Throw .ExceptionValidation
                    End If
                End With
            End If


            'Actualización de la empresa
            Dim objBusinessEntityMain As orgBusinessEntityMainInfo = CrearBusinessEntityMainInfo()
            With objBusinessEntityMain
                .BusinessEntityID = objDireccion.BusinessEntityID
                ' Reads the identification with type 1 for this entity to fill OfficialNumber, so
                ' that identification has to exist beforehand (CrearEmpresa creates it).
                .OfficialNumber = LookUp("IdentificationValue", "orgIdentificationKey", "BusinessEntityID = " & objDireccion.BusinessEntityID & " And IdentificationTypeID=1")
                .AddressFiscalDetailID = objDetalleDireccion.ID
                .AddressFiscalName = IIf(objDireccion.AddressTypeID = 1, "Dirección Fiscal", "Entrega")
                ' The country name is looked up by the CountryCode already resolved for the
                ' detail.
                .AddressFiscalCountryName = LookUp("Pais", "engRefCountryAddress", "CountryCode='" & objDetalleDireccion.CountryCode & "'")
                .AddressFiscalStateProvince = objDetalleDireccion.StateProvince
                .AddressFiscalCity = objDetalleDireccion.City
                .AddressFiscalZipCode = objDetalleDireccion.ZipCode
                .AddressFiscalMunicipality = objDetalleDireccion.Municipality
                .AddressFiscalStreet = objDetalleDireccion.Street
                ' The detail's numbers were already changed from 0 to a space, so this check only
                ' catches values that are empty or Nothing.
                .AddressFiscalExtNumber = IIf(String.IsNullOrEmpty(objDetalleDireccion.ExtNumber), " ", objDetalleDireccion.ExtNumber)
                .AddressFiscalIntNumber = IIf(String.IsNullOrEmpty(objDetalleDireccion.IntNumber), " ", objDetalleDireccion.IntNumber)
                .AddressFiscalCountryCode = objDetalleDireccion.CountryCode
                .AddressFiscalStateProvinceCode = objDetalleDireccion.StateProvinceCode
                .AddressFiscalCityCode = objDetalleDireccion.CityCode
                .AddressFiscalMunicipalityCode = objDetalleDireccion.MunicipalityCode
                .BusinessEntityPhone = objDireccion.PhoneNumber
                .BusinessEntityWebPage = objDireccion.WebPage
                .BusinessEntityEmail = objDireccion.Email
                ' Main info is upserted by BusinessEntityID, so each entity has one main-info
                ' record and this call overwrites its address, phone, web and email fields.
                If (.IsValidData()) Then
                    Dim ObjValidacion As orgBusinessEntityMainInfo = K.GetCatalogItem(Of orgBusinessEntityMainInfo)($"BusinessEntityID={objDireccion.BusinessEntityID}")
                    If (ObjValidacion Is Nothing) Then
                        .Insert()
                    Else
                        .BusinessEntityID = ObjValidacion.ID
                        .Update()
                    End If
                Else
                    Throw .ExceptionValidation
                End If
            End With
            ' Commit is reached only after every section above has saved without throwing.
            K.CommitTransaction()
        Catch ex As Exception
            ' Any failure, including a validation exception thrown from a With block, undoes every
            ' write made since BeginTransaction and is then passed on to the caller.
            K.RollBackTransaction()
            CrearDireccion = False
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Crea una nueva Address
    ''' </summary>
    ''' <returns>Devuelve un objeto de tipo Address, vacío inicializado</returns>
    ''' <remarks></remarks>
    Public Function CrearAddress() As OrgAddress
        ' Used by CrearDireccion for the link between an entity and its address detail.
        CrearAddress = K.Create(Of OrgAddress)()
    End Function

    ''' <summary>
    ''' Crea un nuevo Main Info
    ''' </summary>
    ''' <returns>Devuelve un objeto de tipo orgBusinessEntity, vacío inicializado</returns>
    ''' <remarks></remarks>
    Public Function CrearBusinessEntityMainInfo() As orgBusinessEntityMainInfo
        CrearBusinessEntityMainInfo = K.Create(Of orgBusinessEntityMainInfo)()
    End Function

    ''' <summary>
    ''' Crea un nuevo BusinessEntity
    ''' </summary>
    ''' <returns>Devuelve un objeto de tipo BusinessEntity, vacío inicializado</returns>
    ''' <remarks></remarks>
    Public Function CrearBusinessEntity() As BusinessEntity
        CrearBusinessEntity = K.Create(Of BusinessEntity)()
    End Function

    ''' <summary>
    ''' Same result as CrearBusinessEntity; the overload below uses it to get an empty record.
    ''' </summary>
    Public Function CrearEmpresa() As BusinessEntity
        CrearEmpresa = K.Create(Of BusinessEntity)()
    End Function

    ''' <summary>
    ''' Creates or updates a company with its identification and main info, and returns its ID
    ''' through IDEmpresa. There is no transaction, so a failure partway through leaves the earlier
    ''' records saved; the method returns True or rethrows.
    ''' </summary>
    Public Function CrearEmpresa(ByVal objEmpresa As Models.Pro.BusinessEntity, ByRef IDEmpresa As Long) As Boolean
        CrearEmpresa = True
        Try
            ' Calls the parameterless overload, which returns an empty record to fill.
            Dim objEmpresaPro As BusinessEntity = CrearEmpresa()
            With objEmpresaPro
                .BusinessEntityTypeID = 1
                .OfficialName = objEmpresa.OfficialName
                .CompanyTypeName = objEmpresa.CompanyTypeName
                ' The official number XAXX010101000 sets CategoryTypeID 2 and any other number
                ' sets 1; ObtenerIDPublicoEnGeneral later searches for CategoryTypeID 2.
                .CategoryTypeID = If(objEmpresa.OfficialNumber = "XAXX010101000", 2, 1)
                .CountryID = GetDefaultParameter("CountryID")
                .LanguageID = GetDefaultParameter("LanguageID")
                .PathLogo = Nothing
                .CreatedBy = Xengine.UserID
                .CreatedOn = Now
                .BusinessEntityKey = objEmpresa.BusinessEntityKey
                ' PublicoEnGeneral is True when the caller set it or when the official number is
                ' XAXX010101000, so that number alone is enough to flag the entity.
                .PublicoEnGeneral = objEmpresa.PublicoEnGeneral Or objEmpresa.OfficialNumber = "XAXX010101000"
                If (.IsValidData()) Then
                    ' Companies are matched by exact OfficialName, so a second call with the same
                    ' name updates the first record and reuses its ID.
                    Dim objReturn As BusinessEntity = K.GetCatalogItem(Of BusinessEntity)($"OfficialName='{Replace(.OfficialName, "'", "''")}'")
                    If (objReturn Is Nothing) Then
                        .Insert()
                    Else
                        .ID = objReturn.ID
                        .Update()
                    End If
                Else
                    Throw .ExceptionValidation
                End If
            End With

            'Se crea la identificación
            Dim objIdentificacion As OrgIdentificationKey = CrearIdentificacion()
            ' The identification must be saved before the main info, because the main-info block
            ' below reads OfficialNumber back from it.
            With objIdentificacion
                .BusinessEntityID = objEmpresaPro.ID
                .IdentificationTypeID = 1
                .IdentificationName = "R.F.C"
                .IdentificationValue = objEmpresa.OfficialNumber
                .IsMainIdentification = True
                .CreatedOn = Now
                .CreatedBy = Xengine.UserID()
                If (.IsValidData()) Then
                    ' The match uses BusinessEntityID only, so each company keeps one
                    ' identification record and a new official number overwrites the old one.
                    Dim objReturn As OrgIdentificationKey = K.GetCatalogItem(Of OrgIdentificationKey)($"BusinessEntityID={ .BusinessEntityID}")
                    If (objReturn Is Nothing) Then
                        .Insert()
                    Else
                        .ID = objReturn.ID
                        .Update()
                    End If
                Else
                    Throw .ExceptionValidation
                End If
            End With

            'Se crea el main de la empresa
            Dim objBusinessEntityMain As orgBusinessEntityMainInfo = CrearBusinessEntityMainInfo()
            With objBusinessEntityMain
                .BusinessEntityID = objEmpresaPro.ID
                ' Reads back the value saved just above rather than copying
                ' objEmpresa.OfficialNumber, so main info shows what was actually stored.
                .OfficialNumber = LookUp("IdentificationValue", "orgIdentificationKey", "BusinessEntityID = " & .BusinessEntityID & " And IdentificationTypeID=1")
                .BusinessEntityEmail = objEmpresa.BusinessEntityEmail
                .AddressFiscalZipCode = objEmpresa.AddressFiscalZipCode
                If (.IsValidData()) Then
                    Dim ObjValidacion As orgBusinessEntityMainInfo = K.GetCatalogItem(Of orgBusinessEntityMainInfo)($"BusinessEntityID={.BusinessEntityID}")
                    If (ObjValidacion Is Nothing) Then
                        .Insert()
                    Else
                        .ID = ObjValidacion.ID
                        .Update()
                    End If
                Else
                    Throw .ExceptionValidation
                End If
            End With


            ' IDEmpresa is assigned only after all three saves succeed, so on failure the caller's
            ' variable keeps its previous value.
            IDEmpresa = objEmpresaPro.ID
        Catch ex As Exception
            CrearEmpresa = False
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' ID de la empresa publico en general
    ''' </summary>
    ''' <returns></returns>
    Public Function ObtenerIDPublicoEnGeneral() As Long
        ' For a Long, Nothing is 0, so any failure caught below makes the method return 0.
        ObtenerIDPublicoEnGeneral = Nothing
        Dim errMessage As String = String.Empty
        Dim IDPublicoEnGeneral As Double
        Try
            ' The result is held in a Double, and 0.0 is taken to mean that no matching
            ' public-in-general entity exists.
            IDPublicoEnGeneral = LookUpValue("BusinessEntityID", "orgBusinessEntity", "DeletedOn is Null AND PublicoEnGeneral<>0 And CategoryTypeID=2 And OfficialName='" & "Público en General" & "'")
            If (IDPublicoEnGeneral = 0.0) Then
                Dim ObjPublico As New Models.Pro.BusinessEntity
                With ObjPublico
                    .OfficialName = "Público en General"
                    .OfficialNumber = "XAXX010101000"
                    .PublicoEnGeneral = True
                End With
                ' When the entity is missing, it is built with the fixed name and official number
                ' and handed to CrearCliente, which fills IDPublicoEnGeneral through its second
                ' argument.
                If (Not CrearCliente(ObjPublico, IDPublicoEnGeneral, "")) Then Throw New Exception("No fue posible crear la entidad de público como Cliente") With {.Source = "SDKPro.SDKProFactoryBusinessEntity"}
            Else
                'Validamos si existe el Cliente
                Dim objCliente As Customer = ObtenerClientePorIdEmpresa(IDPublicoEnGeneral)
                ' When the entity already exists, this step only makes sure a Customer relation
                ' also exists, so calling the method repeatedly does not create duplicates.
                If (objCliente Is Nothing) Then
                    'Creamos la relación de cliente
                    Dim objCustomer As Customer = CrearCliente()
                    ' The relation belongs to the current owned entity and gets fixed type, tax
                    ' and creator values, plus the default currency from GetDefaultParameter.
                    With objCustomer
                        .OwnedBusinessEntityID = Xengine.OwnedBusinessEntityID
                        .BusinessEntityID = IDPublicoEnGeneral
                        .CustomerTypeID = 1
                        .CurrencyID = GetDefaultParameter("CurrencyID")
                        .CreatedBy = 1
                        .TaxTypeID = 5
                        .CreatedOn = Now
                        .SalesUp = True
                        .CreatedOn = Now
                        If (.IsValidData()) Then
                            .Insert()
                        Else
                            Throw .ExceptionValidation
                        End If
                    End With
                End If
            End If
            ' The Double is converted back to Long for the return value; this line is reached only
            ' when every step above succeeded.
            ObtenerIDPublicoEnGeneral = CLng(IDPublicoEnGeneral)
        Catch ex As Exception
            ' The error is reported through the event and not rethrown, so callers have to check
            ' for a 0 result.
            RaiseEvent eError(ex)
        End Try
    End Function


    ''' <summary>
    ''' Crea una nueva categoría
    ''' </summary>
    ''' <returns>Devuelve un objeto de tipo Category, vacío inicializado</returns>
    ''' <remarks></remarks>
    Public Function CrearCategoria() As Category
        CrearCategoria = K.Create(Of Category)()
    End Function

    ''' <summary>
    ''' Obtiene la lista de categorías en Konnect que coinciden con los parámetros de búsqueda.
    ''' </summary>
    ''' <param name="Filtros">Una cadena de caracteres que especifica la condición de filtro sin la palabra Where. Ejemplo: Estatus='1'"</param>
    ''' <returns>Devuelve una lista de objetos del tipo Category</returns>
    ''' <remarks></remarks>
    Public Function ObtenerListaCategorias(ByVal Filtros As String) As List(Of Category)
        ObtenerListaCategorias = Nothing

        If (String.IsNullOrEmpty(Filtros)) Then
            Throw New Exception("El parámetro 'Filtros' es obligatorio")
        End If

        ' Unlike the accounting lists, a failure here raises eError as well as returning Nothing,
        ' while an empty filter still throws before the Try.
        Try
            ObtenerListaCategorias = K.GetCatalogList(Of Category)(Filtros)

        Catch ex As Exception
            ObtenerListaCategorias = Nothing
            RaiseEvent eError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Encuentra la categoría de Konnect que coinciden con los parámetros de búsqueda.
    ''' </summary>
    ''' <param name="AltID">Id de Konnect</param>
    ''' <returns>Devuelve una categoria</returns>
    ''' <remarks></remarks>
    Public Function ObtenerCategoriaPorWopenId(ByVal AltID As Long) As Category
        ' AltID is a Long and goes straight into the filter; no Try is used, so errors from K
        ' reach the caller.
        Return K.GetCatalogItem(Of Category)($"AltID = {AltID}")
    End Function

    ''' <summary>
    ''' Obtiene la lista de categorías en Wopen que coinciden con los parámetros de búsqueda.
    ''' </summary>
    ''' <param name="Uri">URL del WebService o API que expone las categorías de Wopen</param>
    ''' <returns>Devuelve una lista de objetos del tipo CategoryModel</returns>
    ''' <remarks></remarks>

    Public Function ObtenerCatalogoCategoriasWopen(ByVal Uri As String, ByRef response As String) As List(Of CategoryModel)
        ' Stays Nothing when the request fails or the body cannot be parsed as a list of
        ' CategoryModel.
        Dim Respuesta As List(Of CategoryModel) = Nothing

        Try
            Dim ser As New JavaScriptSerializer
            ' A False result from GetRequest is turned into an exception with its own Source, so
            ' the Catch below reports it through eError like any parse error.
            If (Me.GetRequest(Uri, response) = False) Then
                Throw New Exception("No fue posible obtener catálogo de categorías de Wopen") With {
                    .Source = "SDKPro.ObtenerCatalogoCategorias"
                }
            End If
            ' The raw body in response is kept for the caller whether or not deserialization
            ' succeeds.
            Respuesta = ser.Deserialize(Of List(Of CategoryModel))(response)
        Catch ex As Exception
            RaiseEvent eError(ex)
        End Try
        Return Respuesta
    End Function

    ''' <summary>
    ''' Sends the categories to Wopen in one POST and returns True only if PostRequest reports
    ''' success and nothing throws; failures raise eError and return False.
    ''' </summary>
    Public Function CrearCategoriasCatalogoWopen(ByVal Uri As String, ByVal categoriesList As List(Of NewCategoryModel), ByRef response As String) As Boolean
        Dim Respuesta As Boolean = False

        Try
            Dim ser As New JavaScriptSerializer
            ' The whole list becomes a single JSON array, so one request creates every category in
            ' categoriesList.
            Dim jsonArray As String = ser.Serialize(categoriesList)
            If (Me.PostRequest(Uri, jsonArray, response) = False) Then
                Throw New Exception("No fue posible crear categorías en Wopen") With {
                    .Source = "SDKPro.CrearCategoriaCatalogoWopen"
                }
            End If
            ' Reached only after a successful POST; the content of response is not checked.
            Respuesta = True

        Catch ex As Exception
            RaiseEvent eError(ex)
        End Try
        Return Respuesta
    End Function

    ''' <summary>
    ''' Crea un nuevo objeto OrgCloudAccounting
    ''' </summary>
    ''' <returns>Devuelve un objeto de tipo OrgCloudAccounting, vacío inicializado</returns>
    ''' <remarks></remarks>
    Public Function CrearOrgCloudAccounting() As orgCloudAccounting
        CrearOrgCloudAccounting = K.Create(Of orgCloudAccounting)()
    End Function

    ''' <summary>
    ''' Obtiene la configuración indicada para una empresa de acuerdo al identificador de la misma
    ''' </summary>
    ''' <param name="CompanyID"></param>
    ''' <returns>Devuelve un objeto de tipo OrgCloudAccounting, de acuerdo al CompanyID indicado</returns>
    ''' <remarks></remarks>
    Public Function ObtenerCloudAccountingByCompanyId(ByVal CompanyID As String) As orgCloudAccounting
        ' The lookup is limited to the current owned entity, so the same CompanyId under another
        ' owner is never returned; the CompanyId has its quotes doubled before it goes into the
        ' filter.
        ObtenerCloudAccountingByCompanyId = K.GetCatalogItem(Of orgCloudAccounting)("BusinessEntityID=" & Xengine.OwnedBusinessEntityID & " AND CompanyId='" & Replace(CompanyID, "'", "''") & "'")
    End Function

End Class
