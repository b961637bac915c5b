#Region "Imports"
Imports System.Collections.Generic
Imports System.Text
Imports System.Collections.Specialized.ListDictionary
Imports System.Data.SqlClient
Imports System.Runtime.Serialization.Json
Imports System.Web.Script.Serialization
Imports System.Xml.Serialization
Imports SDKPro.Models.AvionsModels
Imports SDKPro.Models.BookingModels
Imports SDKPro.Models.POSCRMModels
Imports SDKPro.Models.BucketModels

Imports System.Security.Cryptography
Imports SDKPro.Models.StripeModels
Imports SDKPro.Models
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Threading.Tasks

Imports System.Text.RegularExpressions
Imports System.Security.Claims
Imports System.IdentityModel.Tokens.Jwt
#End Region

''' <summary>
''' Implements IDisposable to release the shared SDKProMain helper and clear the owner ID; most
''' methods open and dispose their own clsMain through Using blocks instead of holding one.
''' </summary>
Public Class SDKProCloudAccounting : Implements IDisposable
#Region "Properties"
    ''' <summary>
    ''' Passed to every clsMain this class creates and copied into the nested instances used to post
    ''' missing accounts; any property that reads a default parameter needs it set first.
    ''' </summary>
    Public Property ConnectionString As String
    ''' <summary>
    ''' Key under which every entry written through RegistrarEventoEnBitacora is grouped; progress
    ''' entries in this class pass 1 as the level and the catch blocks pass 3.
    ''' </summary>
    Private Const PROCESS_NAME As String = "CloudAccountingProcess"
    ''' <summary>
    ''' Main failure channel: public methods catch their exceptions and raise this event instead of
    ''' rethrowing, so a caller that does not handle it sees no failure at all. The nested instances
    ''' in the account-sync helpers listen to it to detect failed posts.
    ''' </summary>
    Public Event eError(excepcion As Exception)
    Public Event eCompaniesDownloaded()
    ''' <summary>
    ''' Raised once per processed item with a title, the running count and the size of the list
    ''' being processed.
    ''' </summary>
    Public Event eProgress(title As String, current As Integer, max As Integer)
    Public Event eMessage(message As String)
#End Region
#Region "Declaraciones"
    ''' <summary>
    ''' Shared helper that GetAccountingCatalogActiveItem and SaveCompaniesAsync assign and dispose
    ''' in their Finally blocks; SetAccountsTree also calls through it to create accounts and write
    ''' log entries.
    ''' </summary>
    Private WithEvents SDKProMain As clsMain = Nothing
    ''' <summary>
    ''' Code for the authorization_code grant, used only when no company row is stored yet.
    ''' </summary>
    Dim _AuthorizationCode As String = String.Empty
    ''' <summary>
    ''' Receives the value most recently read; the property re-reads the database parameter on every
    ''' access, so this field never spares the query.
    ''' </summary>
    Dim _CloudAccountingEnvironment As Integer = 0
    Dim _CloudAccountingUrlAuthorization As String = String.Empty
    ''' <summary>
    ''' Owner entity that scopes the orgCloudAccounting lookups, is written onto inserted accounts,
    ''' cost centers and company rows, and is passed to the nested instances that post accounts.
    ''' </summary>
    Dim _OwnedBusinessEntityID As Long = 0
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Constructor para el SDK CloudAccounting
    ''' </summary>
    ''' <param name="OwnedBusinessEntityID">El parámetro OwnedbusinessentityID en el ID de la empresa Owner donde residen los usuarios que inician secion en la plataformas</param>
    Public Sub New(OwnedBusinessEntityID As Long)
        _OwnedBusinessEntityID = OwnedBusinessEntityID
    End Sub
#End Region
#Region "Properties"
    ''' <summary>
    ''' Write-only; DownloadCompanies and DownloadCompaniesAsync read it only when IdTokenExist
    ''' returns False, so it must be set before those calls on a first login.
    ''' </summary>
    Public WriteOnly Property AuthorizationCode As String
        Set(value As String)
            _AuthorizationCode = value
        End Set
    End Property
    ''' <summary>
    ''' Read from the CloudAccountingEnvironment default parameter each time; Integer.Parse throws
    ''' if the stored value is not numeric. A value of 1 selects the test variants in
    ''' GetCloudAccountingUrlParameter, any other number the production ones.
    ''' </summary>
    Public ReadOnly Property CloudAccountingEnvironment As Integer
        Get
            Using GNP As New clsMain(ConnectionString)
                _CloudAccountingEnvironment = Integer.Parse(GNP.GetDefaultParameter("CloudAccountingEnvironment"))
            End Using
            Return _CloudAccountingEnvironment
        End Get
    End Property
    ''' <summary>
    ''' Returns the stored authorization URL, read fresh from the default parameters on every
    ''' access.
    ''' </summary>
    Public ReadOnly Property CloudAccountingUrlAuthorization As String
        Get
            Using GNP As New clsMain(ConnectionString)
                _CloudAccountingUrlAuthorization = GNP.GetDefaultParameter("CloudAccountingUrlAuthorization")
            End Using
            Return _CloudAccountingUrlAuthorization
        End Get
    End Property

    Private ReadOnly Property ClientID As String
        Get
            Dim sClientId As String = String.Empty
            If CloudAccountingEnvironment = 1 Then
                'Pruebas
                sClientId = "YOUR-CLIENT-ID"
            Else
                'Produccion
                sClientId = "YOUR-CLIENT-ID"
            End If
            Return sClientId
        End Get
    End Property
#End Region

#Region "Funcion Dispose"
    ''' <summary>
    ''' Disposes the shared helper only if one was assigned, then sets the owner ID to 0, so any
    ''' later call on this instance builds its filters with entity 0.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If SDKProMain IsNot Nothing Then
            SDKProMain.Dispose()
        End If
        _OwnedBusinessEntityID = 0
    End Sub
#End Region

#Region "Auth"
    ''' <summary>
    ''' True when the CloudAccountingID looked up for the owner entity in orgCloudAccounting is
    ''' greater than zero, meaning a company session was stored earlier. The download methods use it
    ''' to choose between reusing the stored tokens and exchanging AuthorizationCode.
    ''' </summary>
    Public Function IdTokenExist() As Boolean
        Dim Result As Boolean = True
        Using clsMain As New clsMain(ConnectionString)
            Result = clsMain.LookUpValue("CloudAccountingID", "orgCloudAccounting", "BusinessEntityID=" & _OwnedBusinessEntityID) > 0
        End Using
        Return Result
    End Function
#End Region
#Region "Metodos globales"
    ''' <summary>
    ''' Picks the company row that every sync operation works with. With exactly one row that row is
    ''' used and marked active if it was not; with several the first active one in list order wins;
    ''' with none, or none active, an exception is raised. Every failure, including an expired
    ''' session, is raised through eError and logged, and the function then returns Nothing, so
    ''' callers only need a Nothing check.
    ''' </summary>
    Private Function GetAccountingCatalogActiveItem() As orgCloudAccounting
        Dim clsActiveItem As orgCloudAccounting = Nothing
        Try
            SDKProMain = New clsMain(ConnectionString)
            SDKProMain.gXengine.OwnedBusinessEntityID = _OwnedBusinessEntityID
            Dim lstConfiguredAccounts As List(Of orgCloudAccounting) = SDKProMain.gKonnector.GetCatalogList(Of orgCloudAccounting)("BusinessEntityID=" & _OwnedBusinessEntityID)
            ' A single configured company is taken as active even if its flag was off, and the
            ' flag is saved so later lookups and other screens agree.
            If lstConfiguredAccounts.Count = 1 Then
                clsActiveItem = lstConfiguredAccounts.First()
                If clsActiveItem.IsActive = False Then
                    clsActiveItem.IsActive = True
                    clsActiveItem.Update()
                End If
            ElseIf lstConfiguredAccounts.Count > 0 Then
                For Each itx As orgCloudAccounting In lstConfiguredAccounts
                    If itx.IsActive Then
                        clsActiveItem = itx
                        Exit For
                    End If
                Next
            End If
            If clsActiveItem Is Nothing Then
                Throw New Exception("No se pudo encontrar el registro de la empresa activa en orgCloudAccounting") With {.Source = "SDKProCloudAccounting.GetAccountingCatalogActiveItem"}
            Else
                With clsActiveItem
                    ' Expired when the refresh-token deadline, CreatedOn plus
                    ' RefreshTokenExpiresIn seconds, is already behind Now. Example: a CreatedOn
                    ' of 10:00:00 with RefreshTokenExpiresIn 3600 gives 11:00:00; at 11:00:05
                    ' DateDiff returns -5, so the row is deleted and the user has to log in again.
                    Dim iExpired As Boolean = DateDiff(DateInterval.Second, Now, .CreatedOn.AddSeconds(.RefreshTokenExpiresIn)) < 0
                    If iExpired Then
                        ' Removing the expired row means IdTokenExist returns False next time if
                        ' it was the owner's only row, so the download methods fall back to the
                        ' authorization-code login.
                        .Delete()
                        ' Cleared before throwing so that the catch below leads to Nothing being
                        ' returned rather than the deleted row.
                        clsActiveItem = Nothing
                        Throw New Exception("La sesión de contabiliza nube expiró desde la última vez, inicie sesión desde opciones/contabilidad/sincronizar contabilidad") With {.Source = "SDKProCloudAccounting.GetAccountsAsync"}
                    End If
                End With
            End If
        Catch ex As Exception
            RaiseEvent eError(ex)
            SDKProMain.RegistrarEventoEnBitacora(PROCESS_NAME, ex.Message, 3, ex.HResult)
        Finally
            SDKProMain.Dispose()
        End Try
        Return clsActiveItem
    End Function
#End Region

#Region "Cuenta Padre"
    ''' <summary>
    ''' Trades a refresh token for a new token set with a refresh_token grant posted form-encoded to
    ''' the login URL. On success the JSON body is read into ResponseToken; when the request fails
    ''' the response text becomes an exception raised through eError. Every failure path returns
    ''' Nothing, which each caller turns into its own "no access token" exception.
    ''' </summary>
    Private Function GetAccessTokenByRefreshToken(RefreshToken As String) As SDKPro.Models.CloudAccounting.ResponseToken
        Dim clsToken As SDKPro.Models.CloudAccounting.ResponseToken = Nothing
        Dim sRespuesta As String = String.Empty
        Dim sResponse As String = String.Empty
        Dim CloudAccountingUrlLogin As String = String.Empty

        Dim Content As String = String.Empty
        Dim valuesParams As List(Of KeyValuePair(Of String, String)) = New List(Of KeyValuePair(Of String, String))
        valuesParams.Add(New KeyValuePair(Of String, String)("refresh_token", RefreshToken))
        valuesParams.Add(New KeyValuePair(Of String, String)("client_id", "YOUR-CLIENT-ID"))
        valuesParams.Add(New KeyValuePair(Of String, String)("grant_type", "refresh_token"))
        Try
            ' The form body is built by joining key=value pairs with '&'. Example: refresh token R
            ' and client C give refresh_token=R&client_id=C&grant_type=refresh_token.
            Content = String.Join("&", valuesParams.Select(Function(it) it.Key & "=" & it.Value))
            CloudAccountingUrlLogin = GetCloudAccountingUrlParameter("CloudAccountingUrlLogin")

            If clsMain.PostRequest(CloudAccountingUrlLogin, Nothing, Content, sResponse, "application/x-www-form-urlencoded") Then
                clsToken = clsMain.JSONSerializer.Deserialize(Of SDKPro.Models.CloudAccounting.ResponseToken)(sResponse)
            Else
                Dim _excepcion As New Exception(sResponse) With {.Source = "SDKProCloudAccounting.GetAccessToken"}
                RaiseEvent eError(_excepcion)
            End If
        Catch ex As Exception
            RaiseEvent eError(ex)
        End Try
        Return clsToken
    End Function

    ''' <summary>
    ''' Same grant sent through HttpClient with FormUrlEncodedContent; only a 200 OK status yields a
    ''' token, any other status raises eError with the response body and returns Nothing.
    ''' GetAccountsAsync is the caller that awaits it.
    ''' </summary>
    Private Async Function GetAccessTokenByRefreshTokenAsync(RefreshToken As String) As Task(Of SDKPro.Models.CloudAccounting.ResponseToken)
        Dim clsToken As SDKPro.Models.CloudAccounting.ResponseToken = Nothing
        Dim sRespuesta As String = String.Empty
        Dim sResponse As String = String.Empty
        Dim CloudAccountingUrlLogin As String = GetCloudAccountingUrlParameter("CloudAccountingUrlLogin")

        Dim httpClient As HttpClient = New HttpClient()
        Dim request As HttpRequestMessage = New HttpRequestMessage(HttpMethod.Post, CloudAccountingUrlLogin)
        Dim valuesParams As List(Of KeyValuePair(Of String, String)) = New List(Of KeyValuePair(Of String, String))
        valuesParams.Add(New KeyValuePair(Of String, String)("refresh_token", RefreshToken))
        valuesParams.Add(New KeyValuePair(Of String, String)("client_id", "YOUR-CLIENT-ID"))
        valuesParams.Add(New KeyValuePair(Of String, String)("grant_type", "refresh_token"))
        request.Content = New FormUrlEncodedContent(valuesParams)
        request.Content.Headers.ContentType = New MediaTypeHeaderValue("application/x-www-form-urlencoded")
        Try
            Dim response As HttpResponseMessage = Await httpClient.SendAsync(request)
            Dim sResult As String = Await response.Content.ReadAsStringAsync()
            If response.StatusCode = System.Net.HttpStatusCode.OK Then
                clsToken = clsMain.JSONSerializer.Deserialize(Of SDKPro.Models.CloudAccounting.ResponseToken)(sResult)
            Else
                Dim ex As New Exception(sResult) With {.Source = "SDKProCloudAccounting.GetAccessToken"}
                RaiseEvent eError(ex)
            End If
        Catch ex As Exception
            RaiseEvent eError(ex)
        End Try
        Return clsToken
    End Function

    ''' <summary>
    ''' Reads a URL template from the default parameters by key and fills its {0} placeholder with a
    ''' segment chosen by environment. In environment 1 the login key gets the test host segment and
    ''' every other key gets "sandbox/"; elsewhere only the login key gets a segment and the rest
    ''' get an empty string. Example: a stored template prefix{0}accounts under
    ''' CloudAccountingUrlGetAccounts becomes prefixsandbox/accounts in environment 1 and
    ''' prefixaccounts otherwise. Callers treat an empty result as a missing parameter.
    ''' </summary>
    Private Function GetCloudAccountingUrlParameter(KeyParameter As String) As String
        Dim sCloudAccountingUrlParameters As String = String.Empty
        Dim sResult As String = String.Empty
        If CloudAccountingEnvironment = 1 Then
            Select Case KeyParameter
                Case "CloudAccountingUrlLogin"
                    sCloudAccountingUrlParameters = "ctinubeqas"
                Case Else
                    sCloudAccountingUrlParameters = "sandbox/"
            End Select

        Else
            If KeyParameter = "CloudAccountingUrlLogin" Then
                sCloudAccountingUrlParameters = "ctinube"
            End If
        End If
        Using GNP As New clsMain(ConnectionString)
            sResult = String.Format(GNP.GetDefaultParameter(KeyParameter), sCloudAccountingUrlParameters)
        End Using
        Return sResult
    End Function
#End Region
#Region "Catalogo De Cuentas"

    ''' <summary>
    ''' Non-deleted local catalog accounts loaded once by ProccessAccounts and searched by
    ''' SetAccountsTree for matches; rows inserted during the same pass are not added to this list.
    ''' </summary>
    Private Property _LocalAccounts As List(Of AccountingCatalog) = Nothing

    Public Event eGetAccountsFinish(Total As Integer)
    Public Event ePostAccountFinish()

    ''' <summary>
    ''' Creates one local catalog account, given by its alias code, in the cloud catalog. It loads
    ''' the local account, makes sure its cloud parent ID is known, refreshes and saves tokens,
    ''' builds the JSON payload from the local type, report level and code, posts it, and stores the
    ''' returned cloud ID on the local row. Success raises eMessage and then ePostAccountFinish;
    ''' every failure goes to eError and the log without ePostAccountFinish, which
    ''' SincronizarCuentasFaltantes relies on to tell the two apart.
    ''' </summary>
    Public Sub PostAccount(Code As String)
        Dim lstValuesParams As New List(Of KeyValuePair(Of String, String))
        Dim clsToken As SDKPro.Models.CloudAccounting.ResponseToken = Nothing
        Dim Error_Renamed As Exception = Nothing
        Dim RespuestaHttp As String = String.Empty
        Dim httpHeaders As Net.WebHeaderCollection = Nothing
        Dim Request As String = String.Empty
        Dim Accounts As List(Of SDKPro.Models.CloudAccounting.GET.Account) = Nothing
        Dim PostRequest As String = String.Empty
        Dim LocalAccount As AccountingCatalog = Nothing
        Dim Endpoint As String = String.Empty
        Try

            If String.IsNullOrEmpty(Code) Then
                Throw New Exception("El argumento Code no debe estar vacio") With {.Source = "SDKProCloudAccountingAccounts.PostAccount"}
            End If
            Dim OrgCatalogActive As orgCloudAccounting = GetAccountingCatalogActiveItem()
            If OrgCatalogActive IsNot Nothing Then

                ' The same accounts endpoint serves the GET used for downloads and the POST used
                ' here to create an account.
                Endpoint = GetCloudAccountingUrlParameter("CloudAccountingUrlGetAccounts")
                If Endpoint = "" Then
                    Throw New Exception("No fue posible obtener la URL para obtener las cuentas contables, verifica que existe el valor de la URL en la base de datos") With {.Source = "SDKProCloudAccounting.PostAccount"}
                End If

                Using clsMain As New clsMain(ConnectionString)
                    LocalAccount = clsMain.ObtenerAccountingCatalogPorCuenta(Code)
                    If LocalAccount Is Nothing Then
                        Throw New Exception("No fue posible obtener la cuenta contable,verifique que la cuenta contable sea correcta") With {.Source = "SDKProCloudAccounting.PostAccount"}
                    End If

                    ' A cloud account can only be created under a parent that already has a cloud
                    ' ID. When the local row lacks it, the parent row's CloudAccountingID is
                    ' looked up and saved onto this row; if the parent was never downloaded or
                    ' posted, the call stops with the message asking to download the catalog
                    ' first.
                    If String.IsNullOrEmpty(LocalAccount.CloudAccountingParentID) Then
                        LocalAccount.CloudAccountingParentID = clsMain.LookUp("CloudAccountingID", "engRefAccountingCatalog", "AccountingCatalogID=" & LocalAccount.ParentAccountingCatalogID)
                        If String.IsNullOrEmpty(LocalAccount.CloudAccountingParentID) Then
                            Throw New Exception($"No fue posible obtener la cuenta padre, para la cuenta '{LocalAccount.AccountName}' asegurese de haber descargado el catálogo de cuentas contables previamente") With {.Source = "SDKProCloudAccounting.PostAccount"}
                        End If
                        LocalAccount.Update()
                    End If
                End Using

                With OrgCatalogActive
                    ' The refreshed token set replaces the stored one and CreatedOn is reset,
                    ' which restarts the expiry window that GetAccountingCatalogActiveItem checks;
                    ' the next operation refreshes from this new refresh token.
                    clsToken = GetAccessTokenByRefreshToken(.RefreshToken)
                    If clsToken Is Nothing Then
                        Throw New Exception("No fue posible obtener el access token") With {.Source = "SDKProCloudAccounting.GetAccounts"}
                    End If

                    .CreatedOn = Now()
                    .IdToken = clsToken.ID_Token
                    .IdTokenExpiresIn = clsToken.ID_Token_Expires_In
                    .RefreshToken = clsToken.Refresh_Token
                    .RefreshTokenExpiresIn = clsToken.Refresh_Token_Expires_In
                    .Update()
                End With

                ' Every data request carries the bearer access token plus the InstanceId and
                ' CompanyId of the active company row.
                httpHeaders = New Net.WebHeaderCollection
                httpHeaders.Add("Authorization", "Bearer " + clsToken.Access_Token)
                httpHeaders.Add("InstanceId", OrgCatalogActive.InstanceId)
                httpHeaders.Add("CompanyId", OrgCatalogActive.CompanyId)

                ' Nature is "Debtor" or "Creditor" from the account type's combo entry; when that
                ' lookup fails it comes back empty after eError was raised, and GetAccountTypeName
                ' then returns an empty type as well.
                Dim AccountingNature As String = GetAccountingNature(LocalAccount.AccountTypeID)

                ' Payload rules: dashes are removed from the code, CtaMayorID 0 is sent as 2
                ' (ReportLevel "No"), the currency is fixed to MXN, and IsMonetaryGroup is True
                ' only for codes starting with 101 or 102. Example: code "102-01-003" with
                ' CtaMayorID 0 sends Code "10201003", ReportLevel "No" and IsMonetaryGroup True.
                PostRequest = clsMain.JSONSerializer.Serialize(New With {.Nature = AccountingNature, .AccountType = GetAccountTypeName(AccountingNature, LocalAccount.AccountTypeID), .Code = Code.Replace("-", ""), .ReportLevel = GetCuentaDeMayor(IIf(LocalAccount.CtaMayorID = 0, 2, LocalAccount.CtaMayorID)), .Currency = "MXN", .Name = LocalAccount.AccountName.Trim(), .IsMonetaryGroup = IIf(Code.Replace("-", "").StartsWith("101") Or Code.Replace("-", "").StartsWith("102"), True, False), .ParentID = LocalAccount.CloudAccountingParentID.Trim(), .BusinessSegmentID = Nothing, .Status = "Active"})
                If clsMain.PostRequest(Endpoint, httpHeaders, PostRequest, RespuestaHttp, "application/json") Then
                    Dim oResponse As SDKPro.Models.CloudAccounting.POST.Account = clsMain.JSONSerializer.Deserialize(Of SDKPro.Models.CloudAccounting.POST.Account)(RespuestaHttp)
                    ' With the cloud ID stored, SincronzarCuentasFaltantes no longer selects this
                    ' account, because it only picks accounts whose CloudAccountingID is null or
                    ' "0".
                    LocalAccount.CloudAccountingID = oResponse.Id
                    LocalAccount.Update()
                    RaiseEvent eMessage($"Cuenta: '{LocalAccount.AccountName.Trim()} {Code}' fue sincronizada con éxito")
                Else
                    RespuestaHttp = RespuestaHttp.Split(vbCr)(1) 'Descartando el primer renglon de la respuesta que contiene el HttpStatusCode
                    ' The error body provides Detail and an optional Errors list; the list is
                    ' joined with commas and appended on a second line of the exception message.
                    Dim oError = clsMain.JSONSerializer.Deserialize(Of SDKPro.Models.CloudAccounting.BadRequest)(RespuestaHttp)
                    Dim sErrores As String = String.Empty
                    If oError.Errors IsNot Nothing Then
                        sErrores = String.Join(",", oError.Errors)
                    End If
                    Error_Renamed = New Exception($"Error al sincronizar la cuenta '{LocalAccount.AccountName.Trim()}',{oError.Detail}" + vbCrLf + sErrores) With {.Source = "SDKProCloudAccounting.GetAccounts"}
                    Throw Error_Renamed
                End If
                RaiseEvent ePostAccountFinish()
            Else
                ' Reached only when GetAccountingCatalogActiveItem returned Nothing, which has
                ' already raised its own eError, so subscribers receive two error events for the
                ' same cause.
                Error_Renamed = New Exception("No existe ningúna empresa configurada, aseguresé de iniciar sesión previamente.") With {.Source = "SDKProCloudAccounting.GetAccounts"}
                RaiseEvent eError(Error_Renamed)
            End If
        Catch ex As Exception
            RaiseEvent eError(ex)

            Using clsMain As New clsMain(ConnectionString)
                clsMain.RegistrarEventoEnBitacora(PROCESS_NAME, ex.Message, 3, ex.HResult)
            End Using
        End Try
    End Sub

    ''' <summary>
    ''' Same lookups, parent check and payload as PostAccount, but the post goes through HttpClient
    ''' while the token refresh still uses the synchronous helper. Success needs 200 OK; the body is
    ''' read as a GET Account and its ID stored on the local row, and no eMessage is raised. Being
    ''' an Async Sub, the caller cannot await it and only learns the outcome through
    ''' ePostAccountFinish or eError.
    ''' </summary>
    Public Async Sub PostAccountAsync(Code As String)
        Dim lstValuesParams As New List(Of KeyValuePair(Of String, String))
        Dim clsToken As SDKPro.Models.CloudAccounting.ResponseToken = Nothing
        Dim Error_Renamed As Exception = Nothing
        Dim RespuestaHttp As String = String.Empty
        Dim httpHeaders As Net.WebHeaderCollection = Nothing
        Dim Request As String = String.Empty
        Dim Accounts As List(Of SDKPro.Models.CloudAccounting.GET.Account) = Nothing
        Dim PostRequest As String = String.Empty
        Dim LocalAccount As AccountingCatalog = Nothing
        Dim httpClient As HttpClient = New HttpClient()
        If String.IsNullOrEmpty(Code) Then
            RaiseEvent eError(New Exception("El argumento Code no debe estar vacio") With {.Source = "SDKProCloudAccountingAccounts.PostAccount"})
        End If
        Try
            Dim OrgCatalogActive As orgCloudAccounting = GetAccountingCatalogActiveItem()
            If OrgCatalogActive IsNot Nothing Then

                Dim Endpoint As String = GetCloudAccountingUrlParameter("CloudAccountingUrlGetAccounts")
                If Endpoint = "" Then
                    Throw New Exception("No fue posible obtener la URL para obtener las cuentas contables, verifica que existe el valor de la URL en la base de datos") With {.Source = "SDKProCloudAccounting.PostAccount"}
                End If

                Dim httpRequest As HttpRequestMessage = New HttpRequestMessage(HttpMethod.Post, Endpoint)
                Using clsMain As New clsMain(ConnectionString)
                    LocalAccount = clsMain.ObtenerAccountingCatalogPorCuenta(Code)
                    If LocalAccount Is Nothing Then
                        Throw New Exception("No fue posible obtener la cuenta contable,verifique que la cuenta contable sea correcta") With {.Source = "SDKProCloudAccounting.PostAccount"}
                    End If

                    ' The parent ID found here is used for this request only; unlike PostAccount,
                    ' the local row is not updated with it.
                    If String.IsNullOrEmpty(LocalAccount.CloudAccountingParentID) Then
                        LocalAccount.CloudAccountingParentID = clsMain.LookUp("CloudAccountingID", "engRefAccountingCatalog", "AccountingCatalogID=" & LocalAccount.ParentAccountingCatalogID)
                        If String.IsNullOrEmpty(LocalAccount.CloudAccountingParentID) Then
                            Throw New Exception($"No fue posible obtener la cuenta padre, para la cuenta '{LocalAccount.AccountName}' asegurese de haber descargado el catálogo de cuentas contables previamente") With {.Source = "SDKProCloudAccounting.PostAccount"}
                        End If
                    End If
                End Using

                With OrgCatalogActive
                    clsToken = GetAccessTokenByRefreshToken(.RefreshToken)
                    If clsToken Is Nothing Then
                        Throw New Exception("No fue posible obtener el access token") With {.Source = "SDKProCloudAccounting.GetAccounts"}
                    End If

                    .CreatedOn = Now()
                    .IdToken = clsToken.ID_Token
                    .IdTokenExpiresIn = clsToken.ID_Token_Expires_In
                    .RefreshToken = clsToken.Refresh_Token
                    .RefreshTokenExpiresIn = clsToken.Refresh_Token_Expires_In
                    .Update()

                    ' The headers are defaults on this method's own HttpClient, so they apply only
                    ' to requests sent through that client.
                    httpClient.DefaultRequestHeaders.Add("Authorization", "Bearer " + clsToken.Access_Token)
                    httpClient.DefaultRequestHeaders.Add("InstanceId", .InstanceId)
                    httpClient.DefaultRequestHeaders.Add("CompanyId", .CompanyId)
                End With

                lstValuesParams = New List(Of KeyValuePair(Of String, String))

                Dim AccountingNature As String = GetAccountingNature(LocalAccount.AccountTypeID)

                PostRequest = clsMain.JSONSerializer.Serialize(New With {.Nature = AccountingNature, .AccountType = GetAccountTypeName(AccountingNature, LocalAccount.AccountTypeID), .Code = Code.Replace("-", ""), .ReportLevel = GetCuentaDeMayor(IIf(LocalAccount.CtaMayorID = 0, 2, LocalAccount.CtaMayorID)), .Currency = "MXN", .Name = LocalAccount.AccountName.Trim(), .IsMonetaryGroup = IIf(Code.Replace("-", "").StartsWith("101") Or Code.Replace("-", "").StartsWith("102"), True, False), .ParentID = LocalAccount.CloudAccountingParentID.Trim(), .BusinessSegmentID = Nothing, .Status = "Active"})

                Dim content As ByteArrayContent = New ByteArrayContent(Encoding.UTF8.GetBytes(PostRequest))
                content.Headers.ContentType = New MediaTypeHeaderValue("application/json")
                Dim response As HttpResponseMessage = Await httpClient.PostAsync(Endpoint, content)
                RespuestaHttp = Await response.Content.ReadAsStringAsync()
                If response.StatusCode = System.Net.HttpStatusCode.OK Then
                    Dim oResponse As SDKPro.Models.CloudAccounting.GET.Account = clsMain.JSONSerializer.Deserialize(Of SDKPro.Models.CloudAccounting.GET.Account)(RespuestaHttp)
                    LocalAccount.CloudAccountingID = oResponse.ID
                    LocalAccount.Update()
                Else
                    Error_Renamed = New Exception(RespuestaHttp) With {.Source = "SDKProCloudAccounting.GetAccessToken"}
                    Throw Error_Renamed
                End If
                RaiseEvent ePostAccountFinish()

            Else
                Error_Renamed = New Exception("No existe ningúna empresa configurada, aseguresé de iniciar sesión previamente.") With {.Source = "SDKProCloudAccounting.GetAccounts"}
                RaiseEvent eError(Error_Renamed)
            End If
        Catch ex As Exception
            RaiseEvent eError(ex)
            Using clsMain As New clsMain(ConnectionString)
                clsMain.RegistrarEventoEnBitacora(PROCESS_NAME, ex.Message, 3, ex.HResult)
            End Using
        End Try
    End Sub

    ''' <summary>
    ''' Downloads the cloud account catalog, optionally filtered to one code, and merges it into the
    ''' local catalog through ProccessAccounts. Before the request it loads the alias format used to
    ''' render local account numbers, refreshes and saves tokens, and logs the start of the
    ''' download. eGetAccountsFinish reports the number of accounts received, grouping nodes whose
    ''' codes start with "_" included.
    ''' </summary>
    Public Sub GetAccounts(Optional Code As String = "")
        Dim lstValuesParams As New List(Of KeyValuePair(Of String, String))
        Dim clsToken As SDKPro.Models.CloudAccounting.ResponseToken = Nothing
        Dim Error_Renamed As Exception = Nothing
        Dim RespuestaHttp As String = String.Empty
        Dim httpHeaders As Net.WebHeaderCollection = Nothing
        Dim Request As String = String.Empty
        Dim Accounts As List(Of SDKPro.Models.CloudAccounting.GET.Account) = Nothing
        Dim Endpoint As String = String.Empty

        Try
            ' A non-empty code becomes a query string: "10101" turns into "?Code=10101", appended
            ' to the endpoint in the request below.
            If Code <> "" Then
                Code = $"?Code={Code}"
            End If
            Dim OrgCatalogActive As orgCloudAccounting = GetAccountingCatalogActiveItem()
            If OrgCatalogActive IsNot Nothing Then
                Endpoint = GetCloudAccountingUrlParameter("CloudAccountingUrlGetAccounts")
                If Endpoint = "" Then
                    Throw New Exception("No fue posible obtener la URL para obtener las cuentas contables, verifica que existe el valor de la URL en la base de datos") With {.Source = "SDKProCloudAccounting.GetAccountsAsync"}
                End If
                Using clsMain As New clsMain(ConnectionString)
                    ' The alias format has to be loaded before ProccessAccounts, which compares
                    ' code lengths against it, and before SetAccountsTree, which formats alias
                    ' numbers with it.
                    _FormatAccountAlias = clsMain.GetDefaultParameter("AccountingCatalogFormatAlias")
                End Using

                With OrgCatalogActive
                    clsToken = GetAccessTokenByRefreshToken(.RefreshToken)
                    If clsToken Is Nothing Then
                        Throw New Exception("No fue posible obtener el access token") With {.Source = "SDKProCloudAccounting.GetAccounts"}
                    End If

                    .CreatedOn = Now()
                    .IdToken = clsToken.ID_Token
                    .IdTokenExpiresIn = clsToken.ID_Token_Expires_In
                    .RefreshToken = clsToken.Refresh_Token
                    .RefreshTokenExpiresIn = clsToken.Refresh_Token_Expires_In
                    .Update()
                End With
                Using clsMain As New clsMain(ConnectionString)
                    clsMain.RegistrarEventoEnBitacora(PROCESS_NAME, "Descargando cuentas contables... ", 1)
                End Using
                httpHeaders = New Net.WebHeaderCollection
                httpHeaders.Add("Authorization", "Bearer " + clsToken.Access_Token)
                httpHeaders.Add("InstanceId", OrgCatalogActive.InstanceId)
                httpHeaders.Add("CompanyId", OrgCatalogActive.CompanyId)

                ' On success the body is a JSON array read into GET.Account objects; on failure
                ' the response text and the endpoint go into the exception message.
                If clsMain.GetRequest(Endpoint & Code, httpHeaders, RespuestaHttp, "application/x-www-form-urlencoded") Then
                    Accounts = clsMain.JSONSerializer.Deserialize(Of List(Of SDKPro.Models.CloudAccounting.GET.Account))(RespuestaHttp)
                    ProccessAccounts(Accounts)
                Else
                    Error_Renamed = New Exception(RespuestaHttp + vbCrLf + "Endpoint:" & Endpoint) With {.Source = "SDKProCloudAccounting.GetAccounts"}
                    Throw Error_Renamed
                End If
                ' Runs only after ProccessAccounts finished without throwing; a format mismatch
                ' there skips this event and ends in eError instead.
                RaiseEvent eGetAccountsFinish(Accounts.Count)

            Else
                Error_Renamed = New Exception("No existe ningúna empresa configurada, aseguresé de iniciar sesión previamente.") With {.Source = "SDKProCloudAccounting.GetAccounts"}
                RaiseEvent eError(Error_Renamed)
            End If
        Catch ex As Exception
            RaiseEvent eError(ex)
            Using clsMain As New clsMain(ConnectionString)
                clsMain.RegistrarEventoEnBitacora(PROCESS_NAME, ex.Message, 3, ex.HResult)
            End Using
        End Try
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Turns the flat cloud list into trees and merges them into the local catalog. Accounts whose
    ''' codes start with "_" act only as grouping nodes: their direct children with normal codes, in
    ''' code order, become the level-1 roots, and all normal-coded accounts form the pool in which
    ''' SetAccountsTree finds children. Before merging, the code length of the cloud accounts is
    ''' checked against the local alias format and the process stops with an exception when they
    ''' differ.
    ''' </summary>
    Private Sub ProccessAccounts(Accounts As List(Of SDKPro.Models.CloudAccounting.GET.Account))

        ' These LINQ queries are deferred and only run when ToList is called further down.
        Dim AccountsNValid = From acc In Accounts Where acc.Code.StartsWith("_")


        ' Pairs each grouping node with every account whose ParentId is that node's ID. Example: a
        ' grouping node with ID G1 and accounts "101" and "_X" both under G1 give two pairs, and
        ' the next query keeps only "101".
        Dim joinedList = From accGlobal In AccountsNValid
                         Join account In Accounts
                         On accGlobal.ID _
                         Equals account.ParentId

        ' Roots are wrapped in ParentChild with only Parent set; SetAccountsTree fills Level and
        ' Childs as it walks.
        Dim joinedListValid = From c In joinedList Where Not c.account.Code.StartsWith("_")
                              Order By c.account.Code
                              Select New ParentChild(Of SDKPro.Models.CloudAccounting.GET.Account) With {
                                  .Parent = c.account
                                  }

        ' Grouping nodes are left out of the pool, so they never get local rows and are not
        ' counted in the progress total.
        Dim AccountsLocal = (From item In Accounts Where Not item.Code.StartsWith("_")).ToList

        Using clsMain As New clsMain(ConnectionString)
            _LocalAccounts = clsMain.ObtenerListaAccountingCatalog("DeletedOn is null")

            ' Only the first normal account is tested, on the premise that every cloud code has
            ' the same length.
            Dim testAccount As SDKPro.Models.CloudAccounting.GET.Account = AccountsLocal.FirstOrDefault
            If IsAccountsFormatDifferent(testAccount.Code) Then Throw New Exception("El formato de cuentas alias en opciones de contabilidad, no es igual al formato de cuentas de contabiliza favor de homologar") With {.Source = "SDKProCloudAccounting.ProccessAccounts"}
            ' Starts at level 1 with parent catalog ID 0; the level-1 call also resets the
            ' progress counter shared by the recursion.
            SetAccountsTree(joinedListValid.ToList, AccountsLocal, 1)
            clsMain.RegistrarEventoEnBitacora(PROCESS_NAME, AccountsLocal.Count & " Cuentas procesadas", 1)
        End Using

    End Sub


    ''' <summary>
    ''' Walks one tree level, creating or updating a local account for each cloud node and then
    ''' recursing into its children. Children are found in the pool by ParentId, a local match is an
    ''' account whose alias number without dashes equals the cloud code, and a matched row is saved
    ''' only when its name, cloud parent or cloud ID differ. New rows take ParentAccountingCatalogID
    ''' from the caller, 0 at level 1, which is why each node's local ID is passed down to its
    ''' children after the insert.
    ''' </summary>
    Private Sub SetAccountsTree(CloudAccounts As List(Of ParentChild(Of SDKPro.Models.CloudAccounting.GET.Account)), source As List(Of SDKPro.Models.CloudAccounting.GET.Account), level As Integer, Optional AccountingCatalogID As Integer = 0)
        Dim objParent As AccountingCatalog = Nothing
        Dim AccountResult As IEnumerable(Of AccountingCatalog) = Nothing
        Dim bModified As Boolean = False
        ' Static local that keeps its value across the recursive calls, so progress counts every
        ' node of the tree rather than one level. It belongs to this instance and is set back to
        ' zero at the top level, so each download counts from the start.
        Static iCounter As Integer = 0
        If level = 1 Then iCounter = 0

        For Each it As ParentChild(Of SDKPro.Models.CloudAccounting.GET.Account) In CloudAccounts
            bModified = False
            it.Level = level
            ' Children are found by scanning the whole pool for each node, and siblings keep the
            ' pool's order.
            it.Childs = (From element In source Where element.ParentId = it.Parent.ID).Select(Function(element) New ParentChild(Of SDKPro.Models.CloudAccounting.GET.Account) With {
                                                                                             .Parent = element
                                                                                             }).ToList()
            ' Matching uses the code only: a local alias "101-01" matches cloud code "10101".
            AccountResult = _LocalAccounts.Where(Function(account) account.AliasAccountNumber.Replace("-", "") = it.Parent.Code)

            If AccountResult.Count > 0 Then
                objParent = AccountResult.First()
                ' True when the upper-cased, trimmed name differs (dashes removed from the local
                ' name), the stored cloud parent differs, or the local cloud ID is missing or "0".
                ' New objects skip this test and are inserted below.
                bModified = objParent.AccountName.Replace("-", "").ToUpper.Trim() <> it.Parent.Name.ToUpper.Trim() Or objParent.CloudAccountingParentID <> it.Parent.ParentId Or objParent.CloudAccountingID = "0" Or String.IsNullOrEmpty(objParent.CloudAccountingID)
            Else
                objParent = SDKProMain.CrearAccountingCatalog()
            End If

            Try
                With objParent
                    ' Matched rows receive these values even when bModified is False, but they are
                    ' only written when Update or Insert runs below.
                    .AccountName = it.Parent.Name
                    ' The cloud nature and type map to local type IDs 1 to 12 through
                    ' GetAccountTypeID; an unknown pair gives 0.
                    .AccountTypeID = GetAccountTypeID(it.Parent.AccountingNature, it.Parent.AccountType)
                    .CtaMayorID = GetCuentaDeMayorID(it.Parent.ReportLevel)
                    .Level = level
                    ' The cloud code is parsed as an integer and rendered with the alias format.
                    ' Example: format "000-00" and code "10101" give "101-01", and because leading
                    ' zeros are lost in the parse, code "00101" gives "001-01". A code that is not
                    ' all digits makes Parse throw, and the catch then skips the node.
                    .AliasAccountNumber = String.Format("{0:" & _FormatAccountAlias & "}", Integer.Parse(it.Parent.Code))
                    ' Any currency other than MXN, compared case-insensitively, marks the account
                    ' as foreign-currency.
                    .MonedaExtranjera = Not it.Parent.Currency.ToUpper = "MXN"
                    .CountryID = 412 'MX
                    .OwnedBusinessEntityID = _OwnedBusinessEntityID
                    .CloudAccountingID = it.Parent.ID
                    .CloudAccountingParentID = it.Parent.ParentId
                    .AccountNumber = Nothing
                    .FullAccountNumber = Nothing


                    ' Changed existing rows are updated and new rows inserted; unchanged existing
                    ' rows are left as stored.
                    If .ID > 0 And bModified Then
                        .Update()
                        SDKProMain.RegistrarEventoEnBitacora(PROCESS_NAME, String.Format("Cuenta {0} '{1}'  actualizada", .AliasAccountNumber, .AccountName), 1)
                    ElseIf .ID = 0 Then
                        ' Level-1 accounts get parent 0, deeper ones the local ID of the node
                        ' whose recursion reached this level.
                        .ParentAccountingCatalogID = IIf(level = 1, 0, AccountingCatalogID)
                        SDKProMain.RegistrarEventoEnBitacora(PROCESS_NAME, String.Format("Cuenta {0} '{1}' creada", .AliasAccountNumber, .AccountName), 1)
                        .Insert()
                    End If
                    ' One foreign-currency account is enough to set the AccountingBiMonedas
                    ' default value to 1.
                    If .MonedaExtranjera Then SDKProMain.gXengine.SaveDefaultValue("AccountingBiMonedas", 1)
                End With
            Catch ex As Exception
                ' A failing node is skipped together with its whole subtree and is not counted in
                ' progress.
                Continue For
            End Try


            If it.Childs.Count > 0 Then
                ' objParent.ID is read after Insert, so the children link to the row that was just
                ' created.
                SetAccountsTree(it.Childs, source, level + 1, objParent.ID)
            End If
            iCounter += 1

            ' The progress maximum is source.Count, the number of normal-coded accounts, while
            ' iCounter only counts nodes reached through the trees, so accounts that sit under no
            ' grouping node are never visited or counted.
            RaiseEvent eProgress(String.Format("Cuenta {0} ({1})", objParent.AccountName, objParent.AliasAccountNumber), iCounter, source.Count)
        Next

    End Sub

    ''' <summary>
    ''' Tree node used by SetAccountsTree: Parent holds the node's own item, Childs its direct
    ''' children, and Level its depth, starting at 1 for roots.
    ''' </summary>
    Private Class ParentChild(Of T)
        Public Property Level As Integer
        Public Property Parent As T
        Public Property Childs As List(Of ParentChild(Of T))
    End Class

    ''' <summary>
    ''' Async form of GetAccounts built on HttpClient. It tests the refresh-token deadline again
    ''' here and uses the async refresh helper, then sends the same processing through
    ''' ProccessAccounts. Only a 200 OK response is processed; as an Async Sub it cannot be awaited,
    ''' so results come through eGetAccountsFinish or eError.
    ''' </summary>
    Public Async Sub GetAccountsAsync(Optional Code As String = "")
        Dim httpClient As HttpClient = New HttpClient()
        Dim lstValuesParams As New List(Of KeyValuePair(Of String, String))
        Dim clsToken As SDKPro.Models.CloudAccounting.ResponseToken = Nothing
        Dim Error_Renamed As Exception = Nothing
        Dim RespuestaHttp As String = String.Empty
        Dim httpHeaders As Net.WebHeaderCollection = Nothing
        Dim Request As String = String.Empty
        Dim Endpoint As String = String.Empty
        Dim Accounts As List(Of SDKPro.Models.CloudAccounting.GET.Account) = Nothing

        Try
            If Code <> "" Then
                Code = "?Code=" & Code
            End If
            Dim OrgCatalogActive As orgCloudAccounting = GetAccountingCatalogActiveItem()
            If OrgCatalogActive IsNot Nothing Then
                Endpoint = GetCloudAccountingUrlParameter("CloudAccountingUrlGetAccounts")
                If Endpoint = "" Then
                    Throw New Exception("No fue posible obtener la URL para obtener las cuentas contables, verifica que existe el valor de la URL en la base de datos") With {.Source = "SDKProCloudAccounting.GetAccountsAsync"}
                End If
                Using clsMain As New clsMain(ConnectionString)
                    _FormatAccountAlias = clsMain.GetDefaultParameter("AccountingCatalogFormatAlias")
                End Using
                ' The optional "?Code=" filter is appended to the URL here.
                Dim httpRequest As HttpRequestMessage = New HttpRequestMessage(HttpMethod.Get, Endpoint & Code)
                With OrgCatalogActive
                    ' Same deadline test as GetAccountingCatalogActiveItem; an expired row is
                    ' deleted and the user has to log in again.
                    Dim iExpired As Boolean = DateDiff(DateInterval.Second, Now, .CreatedOn.AddSeconds(.RefreshTokenExpiresIn)) < 0
                    If iExpired Then
                        .Delete()
                        Throw New Exception("La sesión de contabiliza nube expiró desde la última vez, inicie sesión desde opciones/contabilidad/sincronizar contabilidad") With {.Source = "SDKProCloudAccounting.GetAccountsAsync"}
                    Else
                        clsToken = Await GetAccessTokenByRefreshTokenAsync(.RefreshToken)
                    End If
                    If clsToken Is Nothing Then
                        Throw New Exception("No fue posible obtener el access token") With {.Source = "SDKProCloudAccounting.GetAccountsAsync"}
                    End If

                    .CreatedOn = Now()
                    .IdToken = clsToken.ID_Token
                    .IdTokenExpiresIn = clsToken.ID_Token_Expires_In
                    .RefreshToken = clsToken.Refresh_Token
                    .RefreshTokenExpiresIn = clsToken.Refresh_Token_Expires_In
                    .Update()

                    httpClient.DefaultRequestHeaders.Add("Authorization", "Bearer " + clsToken.Access_Token)
                    httpClient.DefaultRequestHeaders.Add("InstanceId", .InstanceId)
                    httpClient.DefaultRequestHeaders.Add("CompanyId", .CompanyId)
                End With
                Using clsMain As New clsMain(ConnectionString)
                    clsMain.RegistrarEventoEnBitacora(PROCESS_NAME, "Descargando cuentas contables... ", 1)
                End Using

                ' ServicePointManager settings are process-wide, so TLS 1.2 also applies to other
                ' connections the process opens afterwards.
                System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
                Dim response As HttpResponseMessage = Await httpClient.SendAsync(httpRequest)
                Dim sResult As String = Await response.Content.ReadAsStringAsync()
                If response.StatusCode = System.Net.HttpStatusCode.OK Then
                    Accounts = clsMain.JSONSerializer.Deserialize(Of List(Of SDKPro.Models.CloudAccounting.GET.Account))(sResult)
                    ProccessAccounts(Accounts)

                Else
                    Error_Renamed = New Exception(sResult) With {.Source = "SDKProCloudAccounting.GetAccessToken"}
                    Throw Error_Renamed
                End If
                RaiseEvent eGetAccountsFinish(Accounts.Count)

            Else
                Error_Renamed = New Exception("No existe ningúna empresa configurada, aseguresé de iniciar sesión previamente.") With {.Source = "SDKProCloudAccounting.GetAccessToken"}
                RaiseEvent eError(Error_Renamed)
            End If
        Catch ex As Exception
            RaiseEvent eError(ex)
            Using clsMain As New clsMain(ConnectionString)
                clsMain.RegistrarEventoEnBitacora(PROCESS_NAME, ex.Message, 3, ex.HResult)
            End Using
        End Try
    End Sub

    ''' <summary>
    ''' Alias number format, set by GetAccounts and GetAccountsAsync and read by
    ''' IsAccountsFormatDifferent and SetAccountsTree.
    ''' </summary>
    Private _FormatAccountAlias As String = String.Empty

    ''' <summary>
    ''' Maps local CtaMayorID 1 to 4 onto the cloud ReportLevel texts "Yes", "No", "Title" and
    ''' "Subtitle"; any other value gives an empty string. GetCuentaDeMayorID performs the reverse
    ''' mapping for downloads.
    ''' </summary>
    Private Function GetCuentaDeMayor(ctaMayorID As Integer) As String
        Dim Result As String = String.Empty
        Select Case ctaMayorID
            Case 1
                Result = "Yes"
            Case 2
                Result = "No"
            Case 3
                Result = "Title"
            Case 4
                Result = "Subtitle"
        End Select
        Return Result
    End Function

    ''' <summary>
    ''' Case-insensitive reverse of GetCuentaDeMayor; unknown levels give 0.
    ''' </summary>
    Private Function GetCuentaDeMayorID(ReportLevel As String) As Integer
        Dim Result As Integer = 0
        Select Case ReportLevel.ToUpper()
            Case "YES"
                Result = 1
            Case "NO"
                Result = 2
            Case "TITLE"
                Result = 3
            Case "SUBTITLE"
                Result = 4
        End Select
        Return Result
    End Function

    ''' <summary>
    ''' Debtor types get odd IDs and Creditor types even ones, in the order Asset, Pasiv, Capital,
    ''' Results, Statistics, Order. Example: ("creditor", "Pasiv") gives 4 and ("Debtor", "Order")
    ''' gives 11; an unknown nature or type leaves the result at 0.
    ''' </summary>
    Private Function GetAccountTypeID(Nature As String, AccountType As String) As Integer
        Dim Result As Integer

        If Nature.ToUpper() = "DEBTOR" Then
            Select Case AccountType.ToUpper
                Case "ASSET"
                    Result = 1
                Case "PASIV"
                    Result = 3
                Case "CAPITAL"
                    Result = 5
                Case "RESULTS"
                    Result = 7
                Case "STATISTICS"
                    Result = 9
                Case "ORDER"
                    Result = 11
            End Select
        ElseIf Nature.ToUpper() = "CREDITOR" Then
            Select Case AccountType.ToUpper
                Case "ASSET"
                    Result = 2
                Case "PASIV"
                    Result = 4
                Case "CAPITAL"
                    Result = 6
                Case "RESULTS"
                    Result = 8
                Case "STATISTICS"
                    Result = 10
                Case "ORDER"
                    Result = 12
            End Select
        End If


        Return Result
    End Function

    ''' <summary>
    ''' Looks up the AccountTypeID combo item whose ItemData equals the value passed in (PostAccount
    ''' passes the account's type ID) and maps its Custom2 flag: "D" becomes "Debtor" and "A"
    ''' becomes "Creditor". A missing item or any other flag is raised through eError, logged, and
    ''' returns an empty string.
    ''' </summary>
    Private Function GetAccountingNature(AccountingCatalogID As Long) As String
        Dim Result As String = String.Empty
        Try
            Dim clsRefCombo As RefCombo = Nothing
            Using clsMain As New clsMain(ConnectionString)
                clsRefCombo = clsMain.ObtenerRefComboItem("CboGroupName='AccountTypeID' AND ItemData=" & AccountingCatalogID & "")

                If clsRefCombo Is Nothing Then Throw New Exception("No se pudo recupera el elemento en la tabla engRefCombo favor de revisar sus filtros") With {.Source = "SDKProCloudAccounting.GetAccountingNature"}

                If clsRefCombo.Custom2.ToUpper = "D" Then
                    Result = "Debtor"
                ElseIf clsRefCombo.Custom2.ToUpper = "A" Then
                    Result = "Creditor"
                Else
                    Throw New Exception("No se pudo recuperar el tipo de naturaleza") With {.Source = "SDKProCloudAccounting.GetAccountingNature"}
                End If
            End Using

        Catch ex As Exception
            RaiseEvent eError(ex)
            Using clsMain As New clsMain(ConnectionString)
                clsMain.RegistrarEventoEnBitacora(PROCESS_NAME, ex.Message, 3, ex.HResult)
            End Using
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Reverse of GetAccountTypeID, accepting only IDs whose parity matches the nature. Example:
    ''' ("Creditor", 4) gives "Pasiv", while ("Debtor", 4) gives an empty string.
    ''' </summary>
    Private Function GetAccountTypeName(Nature As String, AccountTypeId As Integer) As String
        Dim AccountTypeName As String = String.Empty


        If Nature.ToUpper = "DEBTOR" Then
            Select Case AccountTypeId
                Case 1
                    AccountTypeName = "Asset"
                Case 3
                    AccountTypeName = "Pasiv"
                Case 5
                    AccountTypeName = "Capital"
                Case 7
                    AccountTypeName = "Results"
                Case 9
                    AccountTypeName = "Statistics"
                Case 11
                    AccountTypeName = "Order"
            End Select
        ElseIf Nature.ToUpper = "CREDITOR" Then
            Select Case AccountTypeId
                Case 2
                    AccountTypeName = "Asset"
                Case 4
                    AccountTypeName = "Pasiv"
                Case 6
                    AccountTypeName = "Capital"
                Case 8
                    AccountTypeName = "Results"
                Case 10
                    AccountTypeName = "Statistics"
                Case 12
                    AccountTypeName = "Order"
            End Select
        End If

        Return AccountTypeName
    End Function

    ''' <summary>
    ''' Compares lengths only, with dashes ignored on both sides. Example: format "000-00-000" holds
    ''' 8 digits, so cloud code "10101001" passes and "1010100" fails.
    ''' </summary>
    Private Function IsAccountsFormatDifferent(CloudAccount As String) As Boolean
        Return Not CloudAccount.Replace("-", "").Length = _FormatAccountAlias.Replace("-", "").Length
    End Function

#End Region
#Region "Segmentos de Negocio"

    Public Event eGetBusinessSegmentsFinish(Total As Integer)

    ''' <summary>
    ''' Downloads the cloud business segments and merges them into local cost centers through
    ''' ProcessBusinessSegments. A failed request whose text contains "404" is taken as "no
    ''' segments" and reported through eMessage; any other failed request goes to eError.
    ''' eGetBusinessSegmentsFinish reports the count, which is 0 in the 404 case because the list
    ''' starts empty. This method's catch raises eError without writing to the log.
    ''' </summary>
    Public Sub GetBusinessSegments()
        Dim lstValuesParams As New List(Of KeyValuePair(Of String, String))
        Dim clsToken As SDKPro.Models.CloudAccounting.ResponseToken = Nothing
        Dim Error_Renamed As Exception = Nothing
        Dim RespuestaHttp As String = String.Empty
        Dim httpHeaders As Net.WebHeaderCollection = Nothing
        Dim Request As String = String.Empty
        Dim BusinessSegments As New List(Of SDKPro.Models.CloudAccounting.GET.BusinessSegment)
        Dim Endpoint As String = String.Empty
        Try
            Dim OrgCatalogActive As orgCloudAccounting = GetAccountingCatalogActiveItem()
            If OrgCatalogActive IsNot Nothing Then
                Endpoint = GetCloudAccountingUrlParameter("CloudAccountingUrlGetBusinessSegments")
                If Endpoint = "" Then
                    Throw New Exception("No fue posible obtener la URL para obtener los segmentos de negocio, verifica que existe el valor de la URL en la base de datos") With {.Source = "SDKProCloudAccounting.GetAccountsAsync"}
                End If

                With OrgCatalogActive
                    clsToken = GetAccessTokenByRefreshToken(.RefreshToken)
                    If clsToken Is Nothing Then
                        Throw New Exception("No fue posible obtener el access token") With {.Source = "SDKProCloudAccounting.GetAccounts"}
                    End If

                    .CreatedOn = Now()
                    .IdToken = clsToken.ID_Token
                    .IdTokenExpiresIn = clsToken.ID_Token_Expires_In
                    .RefreshToken = clsToken.Refresh_Token
                    .RefreshTokenExpiresIn = clsToken.Refresh_Token_Expires_In
                    .Update()
                End With

                Using clsMain As New clsMain(ConnectionString)
                    clsMain.RegistrarEventoEnBitacora(PROCESS_NAME, "Descargando segmentos de negocio... ", 1)
                End Using

                httpHeaders = New Net.WebHeaderCollection
                httpHeaders.Add("Authorization", "Bearer " + clsToken.Access_Token)
                httpHeaders.Add("InstanceId", OrgCatalogActive.InstanceId)
                httpHeaders.Add("CompanyId", OrgCatalogActive.CompanyId)

                If clsMain.GetRequest(Endpoint, httpHeaders, RespuestaHttp, "application/x-www-form-urlencoded") Then
                    BusinessSegments = clsMain.JSONSerializer.Deserialize(Of List(Of SDKPro.Models.CloudAccounting.GET.BusinessSegment))(RespuestaHttp)
                    ProcessBusinessSegments(BusinessSegments)
                Else
                    If RespuestaHttp.ToLower.Contains("404") Then
                        RaiseEvent eMessage("No hay información, asegurese de tener registrados segmentos de negocio en el catálogo de Contabiliza")
                    Else

                        Error_Renamed = New Exception() With {.Source = "SDKProCloudAccounting.GetBusinessSegments"}
                        Throw Error_Renamed
                    End If
                End If
                RaiseEvent eGetBusinessSegmentsFinish(BusinessSegments.Count)

            Else
                Error_Renamed = New Exception("No existe ningúna empresa configurada, aseguresé de iniciar sesión previamente.") With {.Source = "SDKProCloudAccounting.GetBusinessSegments"}
                RaiseEvent eError(Error_Renamed)
            End If
        Catch ex As Exception
            RaiseEvent eError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Matches each segment to a cost center by its trimmed code; an existing one is renamed when
    ''' its trimmed name differs, and a missing one is inserted for the owner entity with CreatedBy
    ''' 1. Progress is raised once per segment.
    ''' </summary>
    Private Sub ProcessBusinessSegments(BusinessSegments As List(Of SDKPro.Models.CloudAccounting.GET.BusinessSegment))
        Dim objItem As CostCenter = Nothing
        Dim bModified As Boolean = False
        Dim iCounter As Integer = 0
        Using clsMain As New clsMain(ConnectionString)
            For Each it As SDKPro.Models.CloudAccounting.GET.BusinessSegment In BusinessSegments
                iCounter += 1
                objItem = clsMain.ObtenerCostCenterPorSegmento(it.Code.Trim())

                ' bModified is only recomputed for found items; new items go through the ID = 0
                ' branch whatever its value.
                If objItem IsNot Nothing Then
                    bModified = objItem.CostCenterName.Trim() <> it.Name.Trim()
                Else
                    objItem = clsMain.CrearCostCenter()
                End If

                With objItem
                    If .ID > 0 And bModified Then
                        .CostCenterName = it.Name
                        .Update()
                    ElseIf .ID = 0 Then
                        .OwnedBusinessEntityID = _OwnedBusinessEntityID
                        .CostCenterName = it.Name
                        .Segmento = it.Code
                        .CreatedOn = Now
                        .CreatedBy = 1
                        .Insert()
                    End If
                End With

                RaiseEvent eProgress(String.Format("{0}", objItem.CostCenterName), iCounter, BusinessSegments.Count)
            Next
        End Using
    End Sub
#End Region
#Region "Polizas"
#Region "Tipo Poliza"

    Public Event eGetJournalEntryTypesFinish(Total As Integer)

    ''' <summary>
    ''' Downloads the journal entry types from the endpoint stored under
    ''' CloudAccountingUrlGetAccountTypes and merges them into the AccountingTipoPoliza combo group,
    ''' whose Custom1 codes PostJournals reads later when it posts.
    ''' </summary>
    Public Sub GetJournalEntryTypes()
        Dim lstValuesParams As New List(Of KeyValuePair(Of String, String))
        Dim clsToken As SDKPro.Models.CloudAccounting.ResponseToken = Nothing
        Dim Error_Renamed As Exception = Nothing
        Dim RespuestaHttp As String = String.Empty
        Dim httpHeaders As Net.WebHeaderCollection = Nothing
        Dim Request As String = String.Empty
        Dim JournalEntryTypes As List(Of SDKPro.Models.CloudAccounting.JournalEntryType) = Nothing
        Dim Endpoint As String = String.Empty
        Try
            Dim OrgCatalogActive As orgCloudAccounting = GetAccountingCatalogActiveItem()
            If OrgCatalogActive IsNot Nothing Then
                Endpoint = GetCloudAccountingUrlParameter("CloudAccountingUrlGetAccountTypes")
                If Endpoint = "" Then
                    Throw New Exception("No fue posible obtener la URL para obtener las cuentas contables, verifica que existe el valor de la URL en la base de datos") With {.Source = "SDKProCloudAccounting.GetAccountsAsync"}
                End If

                With OrgCatalogActive
                    clsToken = GetAccessTokenByRefreshToken(.RefreshToken)
                    If clsToken Is Nothing Then
                        Throw New Exception("No fue posible obtener el access token") With {.Source = "SDKProCloudAccounting.GetAccountsTypes"}
                    End If

                    .CreatedOn = Now()
                    .IdToken = clsToken.ID_Token
                    .IdTokenExpiresIn = clsToken.ID_Token_Expires_In
                    .RefreshToken = clsToken.Refresh_Token
                    .RefreshTokenExpiresIn = clsToken.Refresh_Token_Expires_In
                    .Update()
                End With

                Using clsMain As New clsMain(ConnectionString)
                    clsMain.RegistrarEventoEnBitacora(PROCESS_NAME, "Descargando tipos de poliza... ", 1)
                End Using

                httpHeaders = New Net.WebHeaderCollection
                httpHeaders.Add("Authorization", "Bearer " + clsToken.Access_Token)
                httpHeaders.Add("InstanceId", OrgCatalogActive.InstanceId)
                httpHeaders.Add("CompanyId", OrgCatalogActive.CompanyId)

                If clsMain.GetRequest(Endpoint, httpHeaders, RespuestaHttp, "application/x-www-form-urlencoded") Then
                    JournalEntryTypes = clsMain.JSONSerializer.Deserialize(Of List(Of SDKPro.Models.CloudAccounting.JournalEntryType))(RespuestaHttp)
                    ProcessJournalEntryTypes(JournalEntryTypes)

                Else
                    Error_Renamed = New Exception(RespuestaHttp) With {.Source = "SDKProCloudAccounting.GetAccountTypes"}
                    Throw Error_Renamed
                End If
                RaiseEvent eGetJournalEntryTypesFinish(JournalEntryTypes.Count)

            Else
                Error_Renamed = New Exception("No existe ningúna empresa configurada, aseguresé de iniciar sesión previamente.") With {.Source = "SDKProCloudAccounting.GetBusinessSegments"}
                RaiseEvent eError(Error_Renamed)
            End If
        Catch ex As Exception
            RaiseEvent eError(ex)
            Using clsMain As New clsMain(ConnectionString)
                clsMain.RegistrarEventoEnBitacora(PROCESS_NAME, ex.Message, 3, ex.HResult)
            End Using
        End Try
    End Sub

    ''' <summary>
    ''' Matches cloud types to existing combo items by trimmed name and inserts missing ones with
    ''' fresh ItemData numbers. New items take max(ItemData)+1 and onward, also used as CboOrder.
    ''' Example: existing ItemData 1, 2 and 5 with two new types give 6 and 7. Custom1 and Custom2
    ''' both keep the cloud code, and PostJournals maps a poliza's Tipo, an ItemData value, back to
    ''' Custom1.
    ''' </summary>
    Private Sub ProcessJournalEntryTypes(JounarlEntryTypes As List(Of SDKPro.Models.CloudAccounting.JournalEntryType))

        Dim objItem As RefCombo = Nothing
        Dim AccountResult As IEnumerable(Of RefCombo) = Nothing
        Dim bModified As Boolean = False
        Dim iCounter As Integer = 0

        Using clsMain As New clsMain(ConnectionString)
            Dim lstRefCombo As List(Of RefCombo) = clsMain.ObtenerListaRefCombo("AccountingTipoPoliza")

            Dim iNextItemData = lstRefCombo.Select(Function(item) CType(item.ItemData, Integer)).Max() + 1
            For Each it As SDKPro.Models.CloudAccounting.JournalEntryType In JounarlEntryTypes
                iCounter += 1
                AccountResult = lstRefCombo.Where(Function(item) item.ItemValue.Trim() = it.Name.Trim())
                If AccountResult.Count > 0 Then
                    objItem = AccountResult.First()
                    bModified = objItem.ItemValue.Trim() <> it.Name.Trim()
                Else
                    objItem = clsMain.CrearRefCombo()
                End If
                With objItem
                    If .ID > 0 And bModified Then
                        .ItemValue = it.Name.Trim()
                        .Update()
                    ElseIf .ID = 0 Then
                        .CboGroupName = "AccountingTipoPoliza"
                        .ItemData = iNextItemData
                        .ItemValue = it.Name.Trim()
                        .CboOrder = iNextItemData
                        .UserEditable = True
                        .Custom1 = it.Code
                        .Custom2 = it.Code
                        .CreatedOn = Now
                        .CreatedBy = 1
                        .Insert()
                        iNextItemData += 1
                    End If
                End With

                RaiseEvent eProgress(String.Format("Tipo poliza {0}", objItem.ItemValue), iCounter, JounarlEntryTypes.Count)
            Next
        End Using

    End Sub
#End Region
    Public Event ePostJournalsFinish()
    Public Event eDeleteJournalsFinish()
    ''' <summary>
    ''' Uploads the given local polizas. It first posts any catalog accounts their movements use
    ''' that still lack a cloud ID, then refreshes tokens and reads the license claim from the ID
    ''' token. Each poliza is handled on its own: one already uploaded is deleted remotely and sent
    ''' again, a new one takes the next folio for its type and period, then its movements and
    ''' document UUIDs are posted and the returned ID and number saved. Single failures are logged
    ''' and skipped, and the final count goes to eMessage, or to eError if nothing was synced.
    ''' </summary>
    Public Sub PostJournals(AllIds As String)
        Dim PostRequest As SDKPro.Models.CloudAccounting.POST.Journal = Nothing
        Dim PostResponse As SDKPro.Models.CloudAccounting.POST.Journal = Nothing
        Dim Endpoint As String = String.Empty
        Dim clsToken As SDKPro.Models.CloudAccounting.ResponseToken = Nothing
        Dim httpHeaders As Net.WebHeaderCollection = Nothing
        Dim httpHeadersDelete As Net.WebHeaderCollection = Nothing
        Dim lstIdsPoliza As List(Of Long) = Nothing
        Dim RespuestaHttp As String = String.Empty
        Dim LicenseAccountID As String = String.Empty
        Dim httpJournalEntryTypesRequest As String = String.Empty
        Dim httpJournalRequest As String = String.Empty
        Dim FolioTipoPoliza As Integer = 0
        Dim sJournals As String = String.Empty
        Dim lstPolizas As List(Of AccountingPoliza) = Nothing
        Try
            If String.IsNullOrEmpty(AllIds) Then
                Throw New Exception("El valor de él parámetro AllIds no debe estar vacio") With {.Source = "SDKProCloudAccounting.PostJournals"}
            End If
            ' Keeps only integer tokens, so the list spliced into the IN filters below is plain
            ' comma-separated numbers.
            AllIds = SanitizeIds(AllIds)
            ' Runs before this method's token refresh; its nested instance refreshes and saves
            ' tokens on its own for each account it posts.
            SincronzarCuentasFaltantes(AllIds)
            ' Counts successfully synced polizas: raised at the start of each one and lowered on
            ' every failure path.
            FolioTipoPoliza = 0
            Dim OrgCatalogActive As orgCloudAccounting = GetAccountingCatalogActiveItem()
            If OrgCatalogActive IsNot Nothing Then
                Endpoint = GetCloudAccountingUrlParameter("CloudAccountingUrlJournals")
                If Endpoint = "" Then
                    Throw New Exception("No fue posible obtener la URL para registrar las polizas, verifica que existe el valor de la URL en la base de datos") With {.Source = "SDKProCloudAccounting.PostJournals"}
                End If
                httpJournalEntryTypesRequest = GetCloudAccountingUrlParameter("CloudAccountingUrlJournalEntryTypes")
                If httpJournalEntryTypesRequest = "" Then
                    Throw New Exception("No fue posible obtener la URL para obtener el último folio de las polizas, verifica que existe el valor de la URL en la base de datos") With {.Source = "SDKProCloudAccounting.PostJournals"}
                End If
                With OrgCatalogActive
                    clsToken = GetAccessTokenByRefreshToken(.RefreshToken)
                    If clsToken Is Nothing Then
                        Throw New Exception("No fue posible obtener el access token") With {.Source = "SDKProCloudAccounting.GetAccounts"}
                    End If
                    .CreatedOn = Now()
                    .IdToken = clsToken.ID_Token
                    .IdTokenExpiresIn = clsToken.ID_Token_Expires_In
                    .RefreshToken = clsToken.Refresh_Token
                    .RefreshTokenExpiresIn = clsToken.Refresh_Token_Expires_In
                    .Update()

                    Dim tokens = New JwtSecurityToken(clsToken.ID_Token)
                    ' The license claim read from the ID token is sent below as LicenseId; First
                    ' throws when the claim is absent, which ends the whole call in the outer
                    ' catch.
                    LicenseAccountID = tokens.Claims.Where(Function(c) c.Type = "extension_BriteVexID").First.Value
                End With
                ' Posting headers carry LicenseId and ApplicationId on top of the company headers;
                ' deletes use the smaller set built next.
                httpHeaders = New Net.WebHeaderCollection
                httpHeaders.Add("Authorization", "Bearer " + clsToken.Access_Token)
                httpHeaders.Add("LicenseId", LicenseAccountID)
                httpHeaders.Add("ApplicationId", "YOUR-APPLICATION-ID")
                httpHeaders.Add("InstanceId", OrgCatalogActive.InstanceId)
                httpHeaders.Add("CompanyId", OrgCatalogActive.CompanyId)


                httpHeadersDelete = New Net.WebHeaderCollection
                httpHeadersDelete.Add("Authorization", "Bearer " + clsToken.Access_Token)
                httpHeadersDelete.Add("InstanceId", OrgCatalogActive.InstanceId)
                httpHeadersDelete.Add("CompanyId", OrgCatalogActive.CompanyId)

                Using clsMain As New clsMain(ConnectionString)
                    ' Deleted polizas are excluded and the rest come ordered by Num; an empty
                    ' result ends the call with an exception.
                    lstPolizas = clsMain.ObtenerListaAccountingPoliza(String.Format("PolizaID in ({0}) And DeletedOn Is Null Order By Num", AllIds))
                    If lstPolizas.Count = 0 Then
                        Throw New Exception("No hay polizas para procesar, asegurese que no se encuentren eliminadas") With {.Source = "SDKProCloudAccounting.PostJournals"}
                    End If

                    ' Transactions and documents for all polizas are loaded once and then filtered
                    ' per poliza in memory.
                    Dim lstPolizaTransaction As List(Of AccountingPolizaTransaction) = clsMain.ObtenerListaPolizaTransaction(String.Format("PolizaID in ({0})", AllIds))
                    Dim lstDocuments As DataTable = clsMain.GetDataTable($"select * from vwAccPolizaComprobantes where PolizaID in ({AllIds}) And UUID Is Not Null")

                    For Each pol As AccountingPoliza In lstPolizas
                        Try

                            FolioTipoPoliza += 1
                            RaiseEvent eProgress($"Procesando poliza número {pol.Num}", FolioTipoPoliza, lstPolizas.Count)

                            ' Each view row for this poliza gives one Document carrying its UUID.
                            Dim lstDocPoliza As List(Of SDKPro.Models.CloudAccounting.POST.Document) = (From rowItem In lstDocuments Where rowItem("PolizaID") = pol.ID Select New SDKPro.Models.CloudAccounting.POST.Document With {.Uuid = rowItem("UUID")}).ToList()
                            lstDocPoliza = lstDocPoliza.Where(Function(item) item.Uuid <> "00000000-0000-0000-0000-000000000000").ToList()

                            Dim PolizaTransaction As IEnumerable(Of AccountingPolizaTransaction) = From polz In lstPolizaTransaction Where polz.PolizaID = pol.ID

                            ' An already uploaded poliza is replaced: the remote copy is deleted,
                            ' the local cloud ID cleared, and the poliza posted again further
                            ' down.
                            If Not String.IsNullOrEmpty(pol.CloudAccountingID) Then
                                If clsMain.DELETERequest(Endpoint & "/" & pol.CloudAccountingID, httpHeadersDelete, "{}", sJournals, "application/json") Then
                                    clsMain.RegistrarEventoEnBitacora(PROCESS_NAME, "Poliza #" & pol.Num & " fue eliminada de contabilidad nube satisfactoriamente", 1)
                                    pol.CloudAccountingID = Nothing
                                    pol.Update()
                                Else
                                    ' Index 1 is the JSON error body; its Detail and Title go to
                                    ' the log and this poliza is skipped.
                                    sJournals = sJournals.Split(vbCr)(1)
                                    Dim err = clsMain.JSONSerializer.Deserialize(Of SDKPro.Models.CloudAccounting.BadRequest)(sJournals)
                                    clsMain.RegistrarEventoEnBitacora(PROCESS_NAME, $"Error al eliminar la poliza num.{pol.Num}, detalle='{err.Detail}','{err.Title}'", 1)
                                    FolioTipoPoliza -= 1
                                    Continue For
                                End If
                            Else
                                ' Asks for the entry type matching pol.Tipo with nextFolioType=0
                                ' to learn the next free folio.
                                Dim httpNextFolioRequest As String = httpJournalEntryTypesRequest & "?code=" & pol.Tipo & "&nextFolioType=0"

                                Dim httpJournalEntryTypesRequestHeader As Net.WebHeaderCollection = New Net.WebHeaderCollection
                                httpJournalEntryTypesRequestHeader.Add("Authorization", "Bearer " + clsToken.Access_Token)
                                httpJournalEntryTypesRequestHeader.Add("InstanceId", OrgCatalogActive.InstanceId)
                                httpJournalEntryTypesRequestHeader.Add("CompanyId", OrgCatalogActive.CompanyId)

                                If clsMain.GetRequest(httpNextFolioRequest, httpJournalEntryTypesRequestHeader, sJournals, "application/x-www-form-urlencoded") Then
                                    Dim NextFolio As Integer = 0
                                    'Obtenemos el último folio
                                    Dim lst As List(Of SDKPro.Models.CloudAccounting.JournalEntryType) = clsMain.JSONSerializer.Deserialize(Of List(Of SDKPro.Models.CloudAccounting.JournalEntryType))(sJournals)
                                    If lst IsNot Nothing Then
                                        If lst.Count > 0 Then
                                            ' Takes the first returned type, its fiscal year equal
                                            ' to Ejercicio, and the period equal to Periodo.
                                            ' Example: Periodo 3 whose NextFolio is 15 makes
                                            ' pol.Num 15. A missing year or period yields Nothing
                                            ' here, reading from it throws, and the poliza fails
                                            ' in the catch below.
                                            Dim fiscalYearItem As SDKPro.Models.CloudAccounting.FiscalYear = lst.FirstOrDefault().FiscalYears.Where(Function(fiscalYear) fiscalYear.Number = pol.Ejercicio).FirstOrDefault()
                                            Dim PeriodItem As SDKPro.Models.CloudAccounting.Period = fiscalYearItem.Periods.Where(Function(period) period.Number = pol.Periodo).FirstOrDefault()
                                            NextFolio = PeriodItem.NextFolio
                                        End If
                                    End If
                                    ' A folio of 0 keeps the local number; a failed folio request
                                    ' is only logged and the post goes on with the local number.
                                    If NextFolio > 0 Then pol.Num = NextFolio
                                Else
                                    clsMain.RegistrarEventoEnBitacora(PROCESS_NAME, "No se pudo recuperar el folio siguiente entpoint= " & httpNextFolioRequest, 1)
                                End If

                            End If


                            Dim lstMovement As New List(Of SDKPro.Models.CloudAccounting.POST.Movement)
                            For Each dts As AccountingPolizaTransaction In PolizaTransaction
                                Dim sDebeHaber As String = String.Empty
                                Dim dTotal As Double = 0
                                ' Debit rows send Type "0" with the Debe amount and credit rows
                                ' Type "1" with Haber; Debe wins when both are positive, and a row
                                ' with neither sends an empty Type and 0.
                                If dts.Debe > 0 Then
                                    dTotal = dts.Debe
                                    sDebeHaber = "0"
                                ElseIf dts.Haber > 0 Then
                                    dTotal = dts.Haber
                                    sDebeHaber = "1"
                                End If

                                ' The cost center's segment code is sent as the business segment;
                                ' when there is none, Nothing is sent.
                                Dim CostCenter As String = clsMain.LookUp("Segmento", "orgCostCenter", "CostCenterID=" & dts.CostCenterID)
                                lstMovement.Add(New SDKPro.Models.CloudAccounting.POST.Movement With {
                                                    .AccountingCode = dts.NumCtaAlias.Replace("-", ""),
                                                    .Type = sDebeHaber,
                                                    .BussinessSegmentCode = IIf(String.IsNullOrEmpty(CostCenter), Nothing, CostCenter),
                                                    .Concept = dts.Concepto,
                                                    .Reference = dts.Referencia,
                                                    .Import = dTotal,
                                                    .SpecialJournalCode = IIf(dts.Diario = 0, Nothing, Convert.ToInt32(dts.Diario))
                                                    })
                            Next

                            PostRequest = New SDKPro.Models.CloudAccounting.POST.Journal
                            PostRequest.Adjustment = 0
                            PostRequest.Affect = 1 'Provisional
                            PostRequest.Concept = pol.Concepto
                            PostRequest.Date = String.Format("{0:yyyy-MM-dd}", pol.Fecha)
                            ' The type code is Custom1 of the AccountingTipoPoliza combo item
                            ' whose ItemData equals pol.Tipo, as written by
                            ' ProcessJournalEntryTypes.
                            PostRequest.JournalEntryTypeCode = CInt(clsMain.LookUpValue("Custom1", "engRefCombo", "CboGroupName='AccountingTipoPoliza' and ItemData=" & pol.Tipo))
                            PostRequest.Number = pol.Num
                            PostRequest.Documents = lstDocPoliza
                            PostRequest.Movements = lstMovement
                            ' A Diario of 0 sends no special journal.
                            PostRequest.SpecialJournalCode = IIf(pol.Diario = 0, Nothing, Convert.ToInt32(pol.Diario))

                            Dim Request As String = clsMain.JSONSerializer.Serialize(PostRequest)
                            If clsMain.PostRequest(Endpoint, httpHeaders, Request, sJournals, "application/json") Then
                                PostResponse = clsMain.JSONSerializer.Deserialize(Of SDKPro.Models.CloudAccounting.POST.Journal)(sJournals)
                                Dim ss As String = String.Format("Poliza #{0} sincronizada con éxito!", pol.Num.ToString())

                                pol.SynchronizedOn = Now()
                                pol.CloudAccountingID = PostResponse.Id
                                ' The server's number replaces the local one, so local numbering
                                ' follows the cloud folio.
                                pol.Num = PostResponse.Number
                                pol.Update()

                                clsMain.RegistrarEventoEnBitacora(PROCESS_NAME, ss, 1)
                            Else
                                sJournals = sJournals.Split(vbCr)(1)
                                Dim oError = clsMain.JSONSerializer.Deserialize(Of SDKPro.Models.CloudAccounting.BadRequest)(sJournals)
                                Dim sErrors As String = String.Empty
                                If oError.Errors IsNot Nothing Then
                                    sErrors = String.Join(",", oError.Errors)
                                End If
                                ' The request JSON is included in the message, which reaches the
                                ' log through the catch below.
                                Throw New Exception(oError.Detail + "request=" + Request + vbCrLf + oError.Title + ",Errores:" + sErrors) With {.Source = "SDKProCloudAccounting.PostJournals"}
                            End If

                        Catch ex As Exception
                            ' The per-poliza catch keeps the loop going and undoes this poliza's
                            ' count.
                            FolioTipoPoliza -= 1
                            clsMain.RegistrarEventoEnBitacora(PROCESS_NAME, "La poliza #" & pol.Num & " no se pudo procesar. Descripción del error:" + ex.Message, 3)
                        End Try
                    Next
                End Using

                ' Example: three polizas with one failure leave FolioTipoPoliza at 2 and give "2
                ' polizas Sincronizadas"; exactly one success uses the singular text.
                If FolioTipoPoliza > 0 Then
                    If FolioTipoPoliza = 1 Then
                        RespuestaHttp += String.Format("{0} poliza Sincronizada", FolioTipoPoliza)
                    Else
                        RespuestaHttp += String.Format("{0} polizas Sincronizadas", FolioTipoPoliza)
                    End If
                    RaiseEvent eMessage(RespuestaHttp)
                Else
                    RaiseEvent eError(New Exception("No fue posible sincronizar ninguna poliza, consulte el visor de eventos para más detalles") With {.Source = "SDKProCloudAccounting.PostJournals"})
                End If

            End If
            ' Also raised when there was no active company, after GetAccountingCatalogActiveItem
            ' reported it.
            RaiseEvent ePostJournalsFinish()
        Catch ex As Exception
            RaiseEvent eError(ex)
            Using clsMain As New clsMain(ConnectionString)
                clsMain.RegistrarEventoEnBitacora(PROCESS_NAME, ex.Message, 3)
            End Using
        End Try
    End Sub

    ''' <summary>
    ''' Splits on commas, trims each token, and keeps only those made of an optional minus and
    ''' digits. Example: " 12, x,-3,4a" becomes "12,-3".
    ''' </summary>
    Private Function SanitizeIds(AllIds As String) As String
        Return String.Join(",", AllIds.Split(","c).Select(Function(id) id.Trim()).Where(Function(id) Regex.IsMatch(id, "^-?\d+$")))
    End Function

    ''' <summary>
    ''' Finds the accounts used by the polizas' transactions whose CloudAccountingID is null or "0"
    ''' and posts each one with PostAccount on a separate instance of this class. That instance's
    ''' errors become eMessage events naming the current account plus log entries, so one failed
    ''' account stops neither the remaining accounts nor the journal upload.
    ''' </summary>
    Private Sub SincronzarCuentasFaltantes(AllIds As String)
        Try

            Using clsMain As New clsMain(ConnectionString)
                Dim lstTransc As List(Of AccountingPolizaTransaction) = clsMain.ObtenerListaPolizaTransaction("PolizaID in (" + AllIds + ")")
                Dim AccountingCatalogIds As List(Of String) = lstTransc.Select(Function(Transaction) Transaction.AccountingCatalogID.ToString).ToList
                ' Alias numbers are collected because PostAccount looks accounts up by alias code.
                Dim ListAccounts As List(Of String) = clsMain.ObtenerListaAccountingCatalog("AccountingCatalogID in (" + String.Join(",", AccountingCatalogIds) + ") And (CloudAccountingID is null or CloudAccountingID='0')")?.Select(Function(account) account.AliasAccountNumber).ToList()

                ' A separate instance keeps its eError and ePostAccountFinish events inside this
                ' method instead of reaching this instance's subscribers; it shares the connection
                ' string and owner entity.
                Using sdk As New SDKProCloudAccounting(_OwnedBusinessEntityID)
                    sdk.ConnectionString = ConnectionString
                    Dim lastError As String = String.Empty
                    AddHandler sdk.eError, Sub(ex)
                                               RaiseEvent eMessage("Error al sincronizar cuenta:" + lastError)
                                               clsMain.RegistrarEventoEnBitacora(PROCESS_NAME, ex.Message, 3)
                                           End Sub
                    Dim iCout As Integer = 0
                    For Each Cuenta As String In ListAccounts
                        iCout += 1
                        ' The handler captures lastError, and it is updated before each call, so
                        ' the error message names the account being posted.
                        lastError = Cuenta
                        RaiseEvent eProgress("Sincronizando cuenta " & Cuenta, iCout, ListAccounts.Count)
                        sdk.PostAccount(Cuenta)
                    Next
                End Using
            End Using
        Catch ex As Exception
            Using clsMain As New clsMain(ConnectionString)
                clsMain.RegistrarEventoEnBitacora(PROCESS_NAME, ex.Message, 3)
            End Using
        End Try
    End Sub
    ''' <summary>
    ''' Posts each account in order and stops at the first failure, returning False with the error
    ''' text in OutError. Success is read from events because PostAccount does not throw: eError
    ''' clears iSuccess and ePostAccountFinish sets it.
    ''' </summary>
    Private Function SincronizarCuentasFaltantes(Accounts As List(Of String), Optional ByRef OutError As String = "") As Boolean
        Dim Result As Boolean = True
        Dim sError As String = String.Empty
        Dim iSuccess As Boolean
        Try
            Using sdk As New SDKProCloudAccounting(_OwnedBusinessEntityID)
                sdk.ConnectionString = ConnectionString
                AddHandler sdk.eError, Sub(ex)
                                           sError = ex.Message
                                           iSuccess = False
                                       End Sub
                AddHandler sdk.ePostAccountFinish, Sub()
                                                       iSuccess = True
                                                   End Sub
                For Each Cuenta As String In Accounts
                    sdk.PostAccount(Cuenta)
                    If Not iSuccess Then Throw New Exception(sError)
                Next
            End Using
            Result = True
        Catch ex As Exception
            Result = False
            OutError = ex.Message
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Removes the given polizas from the cloud service. Only polizas with a cloud ID are selected,
    ''' each is deleted by that ID, and on success its CloudAccountingID is cleared so a later
    ''' PostJournals uploads it as new. A failed delete is logged with the server's Detail, Title
    ''' and Errors and the loop continues; eDeleteJournalsFinish is raised after the loop.
    ''' </summary>
    Public Sub DeleteJournals(AllIds As String)
        Dim clsToken As SDKPro.Models.CloudAccounting.ResponseToken = Nothing
        Dim LicenseAccountID As String = String.Empty
        Dim lstPolizas As List(Of AccountingPoliza) = Nothing
        Dim httpHeaders As Net.WebHeaderCollection = Nothing
        Dim RespuestaHttp As String = String.Empty
        Dim iCount As Integer = 0
        Dim Endpoint As String = String.Empty
        Dim httpJournalEntryTypesRequest As String = String.Empty
        Try
            If String.IsNullOrEmpty(AllIds) Then
                Throw New Exception("El valor de él parámetro AllIds no debe estar vacio") With {.Source = "SDKProCloudAccounting.DeleteJournals"}
            End If
            AllIds = SanitizeIds(AllIds)

            Dim OrgCatalogActive As orgCloudAccounting = GetAccountingCatalogActiveItem()
            If OrgCatalogActive IsNot Nothing Then
                Endpoint = GetCloudAccountingUrlParameter("CloudAccountingUrlJournals")
                If Endpoint = "" Then
                    Throw New Exception("No fue posible obtener la URL para registrar las polizas, verifica que existe el valor de la URL en la base de datos") With {.Source = "SDKProCloudAccounting.PostJournals"}
                End If
                httpJournalEntryTypesRequest = GetCloudAccountingUrlParameter("CloudAccountingUrlJournalEntryTypes")
                If httpJournalEntryTypesRequest = "" Then
                    Throw New Exception("No fue posible obtener la URL para obtener el último folio de las polizas, verifica que existe el valor de la URL en la base de datos") With {.Source = "SDKProCloudAccounting.DeleteJournals"}
                End If
                With OrgCatalogActive
                    clsToken = GetAccessTokenByRefreshToken(.RefreshToken)
                    If clsToken Is Nothing Then
                        Throw New Exception("No fue posible obtener el access token") With {.Source = "SDKProCloudAccounting.DeleteJournals"}
                    End If
                    .CreatedOn = Now()
                    .IdToken = clsToken.ID_Token
                    .IdTokenExpiresIn = clsToken.ID_Token_Expires_In
                    .RefreshToken = clsToken.Refresh_Token
                    .RefreshTokenExpiresIn = clsToken.Refresh_Token_Expires_In
                    .Update()

                    Dim tokens = New JwtSecurityToken(clsToken.ID_Token)
                    LicenseAccountID = tokens.Claims.Where(Function(c) c.Type = "extension_BriteVexID").First.Value
                End With

                httpHeaders = New Net.WebHeaderCollection
                httpHeaders.Add("Authorization", "Bearer " + clsToken.Access_Token)
                httpHeaders.Add("InstanceId", OrgCatalogActive.InstanceId)
                httpHeaders.Add("CompanyId", OrgCatalogActive.CompanyId)

                Using clsMain As New clsMain(ConnectionString)
                    ' There is no DeletedOn filter here, unlike PostJournals, so polizas deleted
                    ' locally that still hold a cloud ID are removed remotely too.
                    lstPolizas = clsMain.ObtenerListaAccountingPoliza(String.Format("PolizaID in ({0})  AND CloudAccountingID Is Not Null Order By Num", AllIds))
                    If lstPolizas.Count = 0 Then
                        Throw New Exception("No hay polizas para elimnar en contabiliza") With {.Source = "SDKProCloudAccounting.DeleteJournals"}
                    End If
                    For Each pol As AccountingPoliza In lstPolizas
                        iCount += 1
                        RaiseEvent eProgress($"Eliminando poliza número {pol.Num}", iCount, lstPolizas.Count)
                        If clsMain.DELETERequest(Endpoint & "/" & pol.CloudAccountingID, httpHeaders, "{}", RespuestaHttp, "application/json") Then
                            clsMain.RegistrarEventoEnBitacora(PROCESS_NAME, "Poliza #" & pol.Num & " fue eliminada de contabilidad nube satisfactoriamente", 1)
                            pol.CloudAccountingID = Nothing
                            pol.Update()
                        Else

                            RespuestaHttp = RespuestaHttp.Split(vbCr)(1) 'Descartando el primer renglon de la respuesta que contiene el HttpStatusCode
                            Dim oError = clsMain.JSONSerializer.Deserialize(Of SDKPro.Models.CloudAccounting.BadRequest)(RespuestaHttp)
                            Dim sErrors As String = String.Empty
                            If oError.Errors IsNot Nothing Then
                                sErrors = String.Join(",", oError.Errors)
                            End If

                            clsMain.RegistrarEventoEnBitacora(PROCESS_NAME, $"Error al eliminar la poliza num.{pol.Num}, detalle='{oError.Detail}','{oError.Title}',Errores:" & sErrors, 1)
                        End If
                    Next
                End Using
                RaiseEvent eDeleteJournalsFinish()
            End If

        Catch ex As Exception
            RaiseEvent eError(ex)
            Using clsMain As New clsMain(ConnectionString)
                clsMain.RegistrarEventoEnBitacora(PROCESS_NAME, ex.Message, 3)
            End Using
        End Try
    End Sub

#End Region

#Region "Companias Contabilidad Nube"
    ''' <summary>
    ''' Gets a token set, either rebuilt from the stored company row when a session exists or
    ''' obtained by exchanging AuthorizationCode in an authorization_code grant, and hands it to
    ''' SaveCompaniesAsync. The login URL here comes from the engRefCombo UrlLogin entry rather than
    ''' GetCloudAccountingUrlParameter. SaveCompaniesAsync is not awaited, so this method returns
    ''' before the companies are saved and the result arrives through eCompaniesDownloaded or
    ''' eError.
    ''' </summary>
    Public Async Sub DownloadCompaniesAsync()
        Dim clsToken As SDKPro.Models.CloudAccounting.ResponseToken = Nothing
        Try
            If IdTokenExist() Then
                'Ya se ha autenticado, recuperamos el ultimo login desde BD
                Dim _localAccountingcatalog As orgCloudAccounting = GetAccountingCatalogActiveItem()
                ' Only the ID token and refresh-token fields are filled, which is all the
                ' company-saving step reads: the license claim and the values it writes back.
                clsToken = New SDKPro.Models.CloudAccounting.ResponseToken With {.ID_Token = _localAccountingcatalog.IdToken, .ID_Token_Expires_In = _localAccountingcatalog.IdTokenExpiresIn, .Refresh_Token = _localAccountingcatalog.RefreshToken, .Refresh_Token_Expires_In = _localAccountingcatalog.RefreshTokenExpiresIn}
                SaveCompaniesAsync(clsToken)
            Else
                Dim httpClient As HttpClient = New HttpClient()
                Dim lstValuesParams As New List(Of KeyValuePair(Of String, String))
                Dim CloudAccountingUrlLogin As String = String.Empty
                lstValuesParams.Add(New KeyValuePair(Of String, String)("code", _AuthorizationCode))
                lstValuesParams.Add(New KeyValuePair(Of String, String)("client_id", "YOUR-CLIENT-ID"))
                lstValuesParams.Add(New KeyValuePair(Of String, String)("grant_type", "authorization_code"))
                Using clsMain As New clsMain(ConnectionString)
                    CloudAccountingUrlLogin = clsMain.LookUp("ItemValue", "engRefCombo", "CboGroupName='CloudAccounting' AND ComboCategoryName='PlatformEndPoint' AND Custom1='UrlLogin'")
                End Using
                Dim request As HttpRequestMessage = New HttpRequestMessage(HttpMethod.Post, CloudAccountingUrlLogin)
                request.Content = New FormUrlEncodedContent(lstValuesParams)
                request.Content.Headers.ContentType = New MediaTypeHeaderValue("application/x-www-form-urlencoded")
                Dim response As HttpResponseMessage = Await httpClient.SendAsync(request)
                Dim sResult As String = Await response.Content.ReadAsStringAsync()
                If response.StatusCode = System.Net.HttpStatusCode.OK Then
                    clsToken = clsMain.JSONSerializer.Deserialize(Of SDKPro.Models.CloudAccounting.ResponseToken)(sResult)
                    SaveCompaniesAsync(clsToken)
                Else
                    Throw New Exception(sResult) With {.Source = "SDKProCloudAccounting.GetAccessToken"}
                End If
            End If
        Catch ex As Exception
            RaiseEvent eError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Synchronous form: the login URL comes from GetCloudAccountingUrlParameter, the grant goes
    ''' through clsMain.PostRequest, and SaveCompanies stores the companies before this method
    ''' returns.
    ''' </summary>
    Public Sub DownloadCompanies()
        Dim clsToken As SDKPro.Models.CloudAccounting.ResponseToken = Nothing
        Dim RespuestaHttp As String = String.Empty
        Dim CloudAccountingUrlLogin As String = String.Empty
        Try


            If IdTokenExist() Then
                'Ya se ha autenticado, recuperamos el ultimo login desde BD
                Dim _localAccountingcatalog As orgCloudAccounting = GetAccountingCatalogActiveItem()
                clsToken = New SDKPro.Models.CloudAccounting.ResponseToken With {.ID_Token = _localAccountingcatalog.IdToken, .ID_Token_Expires_In = _localAccountingcatalog.IdTokenExpiresIn, .Refresh_Token = _localAccountingcatalog.RefreshToken, .Refresh_Token_Expires_In = _localAccountingcatalog.RefreshTokenExpiresIn}
                SaveCompanies(clsToken)
            Else
                Dim lstValuesParams As New List(Of KeyValuePair(Of String, String))
                lstValuesParams.Add(New KeyValuePair(Of String, String)("code", _AuthorizationCode))
                lstValuesParams.Add(New KeyValuePair(Of String, String)("client_id", "YOUR-CLIENT-ID"))
                lstValuesParams.Add(New KeyValuePair(Of String, String)("grant_type", "authorization_code"))
                Using clsMain As New clsMain(ConnectionString)
                    CloudAccountingUrlLogin = GetCloudAccountingUrlParameter("CloudAccountingUrlLogin")
                End Using
                Dim Content As String = String.Join("&", lstValuesParams.Select(Function(it) it.Key & "=" & it.Value))

                If clsMain.PostRequest(CloudAccountingUrlLogin, Nothing, Content, RespuestaHttp, "application/x-www-form-urlencoded") Then
                    clsToken = clsMain.JSONSerializer.Deserialize(Of SDKPro.Models.CloudAccounting.ResponseToken)(RespuestaHttp)
                    SaveCompanies(clsToken)
                Else
                    Throw New Exception(RespuestaHttp) With {.Source = "SDKProCloudAccounting.GetAccessToken"}
                End If

            End If

        Catch ex As Exception
            RaiseEvent eError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fetches the platform users for an identity ID and merges them into the first one: the apps
    ''' of every user whose LicenseId differs from the first user's are appended to its Apps.
    ''' Example: users A and B with license 1 and C with license 2 leave A with its own apps plus
    ''' C's. Returns Nothing when the request fails.
    ''' </summary>
    Private Function GetPlatformUser(IdentityID As String, UrlEndPoint As String) As SDKPro.Models.CloudPlataform.User

        Dim RespuestaHttp As String = String.Empty
        Dim lstUsers As List(Of SDKPro.Models.CloudPlataform.User) = Nothing
        Dim oMainUser As SDKPro.Models.CloudPlataform.User = Nothing
        'Get Companies
        Dim httpHeaders As Net.WebHeaderCollection = New Net.WebHeaderCollection
        httpHeaders.Add("identityId", IdentityID)
        If clsMain.GetRequest(UrlEndPoint, httpHeaders, RespuestaHttp, "application/x-www-form-urlencoded") Then
            lstUsers = clsMain.JSONSerializer.Deserialize(Of List(Of SDKPro.Models.CloudPlataform.User))(RespuestaHttp)
            oMainUser = lstUsers.First

            For Each usr As SDKPro.Models.CloudPlataform.User In lstUsers
                If usr.Apps.Count > 0 And Not usr.LicenseId = oMainUser.LicenseId Then
                    For Each itApp As SDKPro.Models.CloudPlataform.App In usr.Apps
                        oMainUser.Apps.Add(itApp)
                    Next
                End If
            Next


        End If
        Return oMainUser
    End Function

    ''' <summary>
    ''' Async form of GetPlatformUser; only a 200 OK response is read, otherwise Nothing is
    ''' returned.
    ''' </summary>
    Private Async Function GetPlatformUserAsync(IdentityID As String, UrlEndPoint As String) As Task(Of SDKPro.Models.CloudPlataform.User)
        Dim lstUsers As List(Of SDKPro.Models.CloudPlataform.User) = Nothing
        Dim oMainUser As SDKPro.Models.CloudPlataform.User = Nothing
        Dim httpMain As HttpClient = New HttpClient()
        httpMain.DefaultRequestHeaders.Add("identityId", IdentityID)
        Dim responseMain As HttpResponseMessage = Await httpMain.GetAsync(UrlEndPoint)
        Dim sResultMain As String = Await responseMain.Content.ReadAsStringAsync()
        If responseMain.StatusCode = System.Net.HttpStatusCode.OK Then
            lstUsers = clsMain.JSONSerializer.Deserialize(Of List(Of SDKPro.Models.CloudPlataform.User))(sResultMain)
            oMainUser = lstUsers.First

            For Each usr As SDKPro.Models.CloudPlataform.User In lstUsers
                If usr.Apps.Count > 0 And Not usr.LicenseId = oMainUser.LicenseId Then
                    For Each itApp As SDKPro.Models.CloudPlataform.App In usr.Apps
                        oMainUser.Apps.Add(itApp)
                    Next
                End If
            Next
        End If
        Return oMainUser
    End Function

    ''' <summary>
    ''' Reads the license claim from the ID token, fetches the platform user, takes the one app
    ''' whose lower-cased name contains the expected app name, and upserts one orgCloudAccounting
    ''' row per company of that app, matched by CompanyId, carrying the new tokens. Single throws
    ''' when no app or more than one app matches, and the catch reports that through eError and the
    ''' log.
    ''' </summary>
    Private Async Sub SaveCompaniesAsync(clsToken As SDKPro.Models.CloudAccounting.ResponseToken)
        Try
            'Get User login by sofware
            Dim tokens = New JwtSecurityToken(clsToken.ID_Token)
            Dim LicenseAccountID As String = tokens.Claims.Where(Function(c) c.Type = "extension_BriteVexID").First.Value

            SDKProMain = New clsMain(ConnectionString)
            Xengine.OwnedBusinessEntityID = _OwnedBusinessEntityID
            SDKProMain.RegistrarEventoEnBitacora(PROCESS_NAME, "Conexión establecida...", 1)

            'Get User By Platform
            Dim UrlEndPoint As String = SDKProMain.LookUp("ItemValue", "engRefCombo", "CboGroupName='CloudAccounting' AND ComboCategoryName='PlatformEndPoint' AND Custom1='GetApps'")
            Dim oUser As SDKPro.Models.CloudPlataform.User = Await GetPlatformUserAsync(LicenseAccountID, UrlEndPoint)

            SDKProMain.RegistrarEventoEnBitacora(PROCESS_NAME, "Obteniendo información de usuario en Contabiliza...", 1)
            If oUser Is Nothing Then
                Throw New Exception("No se pudo recuperar la información del usuario, por verifique que el IdentityId este correcto") With {.Source = "SDKProCloudAccounting.SaveApps"}
            End If
            If oUser.Apps.Count = 0 Then
                Throw New Exception("El usuario no contiene ninguna app registrada") With {.Source = "SDKProCloudAccounting.SaveApps"}
            End If
            Dim miApp As SDKPro.Models.CloudPlataform.App = oUser.Apps.Single(Function(app) app.Name.ToLower().Contains("contabiliza"))
            SDKProMain.RegistrarEventoEnBitacora(PROCESS_NAME, "Descargando aplicaciones...", 1)

            For Each it As SDKPro.Models.CloudPlataform.Company In miApp.Companies
                Dim objItem As orgCloudAccounting = SDKProMain.ObtenerCloudAccountingByCompanyId(it.CompanyId)
                If objItem Is Nothing Then objItem = SDKProMain.CrearOrgCloudAccounting()

                With objItem
                    .BusinessEntityID = Xengine.OwnedBusinessEntityID
                    .InstanceId = it.InstanceId
                    .CompanyId = it.CompanyId
                    .CompanyName = it.Name
                    .CompanyRFC = it.Rfc
                    .CreatedOn = Now
                    .IdToken = clsToken.ID_Token
                    .IdTokenExpiresIn = clsToken.ID_Token_Expires_In
                    .RefreshToken = clsToken.Refresh_Token
                    ' In this variant, a company is activated when the app lists exactly one
                    ' company; otherwise each row keeps its IsActive value.
                    If miApp.Companies.Count = 1 Then .IsActive = True
                    .RefreshTokenExpiresIn = clsToken.Refresh_Token_Expires_In
                End With

                'Insert / update
                With objItem
                    If .ID > 0 Then
                        .Update()
                    Else
                        .Insert()
                    End If
                End With

                SDKProMain.RegistrarEventoEnBitacora(PROCESS_NAME, String.Format("Empresa '{0}' actualizada!", it.Name), 1)
            Next
            RaiseEvent eCompaniesDownloaded()
        Catch ex As Exception
            RaiseEvent eError(ex)
            SDKProMain?.RegistrarEventoEnBitacora(PROCESS_NAME, ex.Message, 3, ex.HResult)
        Finally
            SDKProMain?.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Synchronous form that matches rows by InstanceId. It rejects a user with no apps, without
    ''' the expected app, or whose app has no companies. Only the last company in the list can be
    ''' activated here, and only when its row is new.
    ''' </summary>
    Private Sub SaveCompanies(clsToken As SDKPro.Models.CloudAccounting.ResponseToken)
        Dim iCount As Integer = 0
        Try
            'Get User login by sofware
            Dim tokens = New JwtSecurityToken(clsToken.ID_Token)
            Dim LicenseAccountID As String = tokens.Claims.Where(Function(c) c.Type = "extension_BriteVexID").First.Value

            Using clsMain As New clsMain(ConnectionString)
                'Log
                Xengine.OwnedBusinessEntityID = _OwnedBusinessEntityID
                clsMain.RegistrarEventoEnBitacora(PROCESS_NAME, "Conexión establecida...", 1)
            End Using

            'Get User By Platform
            Dim UrlEndPoint As String = GetCloudAccountingUrlParameter("CloudAccountingUrlGetApps")

            Using clsMain As New clsMain(ConnectionString)
                'Get User Platform
                Dim oUser As SDKPro.Models.CloudPlataform.User = GetPlatformUser(LicenseAccountID, UrlEndPoint)

                clsMain.RegistrarEventoEnBitacora(PROCESS_NAME, "Obteniendo información de usuario en Contabiliza...", 1)
                If oUser Is Nothing Then
                    Throw New Exception("No se pudo recuperar la información del usuario, por verifique que el IdentityId este correcto") With {.Source = "SDKProCloudAccounting.SaveApps"}
                End If
                If oUser.Apps.Count = 0 Then
                    Throw New Exception("El usuario no contiene ninguna app registrada") With {.Source = "SDKProCloudAccounting.SaveApps"}
                End If
                Dim miApp As SDKPro.Models.CloudPlataform.App = oUser.Apps.Where(Function(app) app.Name.ToLower().Contains("contabiliza")).FirstOrDefault()
                If miApp Is Nothing Then
                    Throw New Exception("El usuario no contiene ninguna app registrada de Contabiliza") With {.Source = "SDKProCloudAccounting.SaveApps"}
                End If
                If miApp.Companies.Count = 0 Then
                    Throw New Exception("El usuario no contiene ninguna empresa registrada") With {.Source = "SDKProCloudAccounting.SaveApps"}
                End If
                clsMain.RegistrarEventoEnBitacora(PROCESS_NAME, "Descargando aplicaciones...", 1)

                Dim objItem As orgCloudAccounting = Nothing

                For Each it As SDKPro.Models.CloudPlataform.Company In miApp.Companies
                    iCount += 1
                    objItem = clsMain.ObtenerCloudAccountingByInstanceId(it.InstanceId)

                    If objItem Is Nothing Then
                        objItem = clsMain.CrearOrgCloudAccounting()
                    End If

                    With objItem
                        .InstanceId = it.InstanceId
                        .CompanyId = it.CompanyId
                        .CompanyName = it.Name
                        .CompanyRFC = it.Rfc
                        .CreatedOn = Now
                        .IdToken = clsToken.ID_Token
                        .IdTokenExpiresIn = clsToken.ID_Token_Expires_In
                        .RefreshToken = clsToken.Refresh_Token
                        ' Example: three new companies; only the third gets IsActive True, so it
                        ' becomes the active company unless another stored row is already active.
                        If iCount = miApp.Companies.Count Then
                            If .ID = 0 Then .IsActive = True
                        End If
                        .RefreshTokenExpiresIn = clsToken.Refresh_Token_Expires_In
                    End With

                    'Insert / update
                    With objItem
                        ' Rows already owned by this entity are updated; otherwise
                        ' BusinessEntityID is set to the owner and Insert is called. A row with ID
                        ' 0 whose BusinessEntityID already equals the owner takes neither branch.
                        If .ID > 0 And .BusinessEntityID = _OwnedBusinessEntityID Then
                            .Update()
                        ElseIf Not .BusinessEntityID = _OwnedBusinessEntityID Then
                            .BusinessEntityID = _OwnedBusinessEntityID
                            .Insert()
                        End If
                    End With

                    clsMain.RegistrarEventoEnBitacora(PROCESS_NAME, String.Format("Empresa '{0}' actualizada!", it.Name), 1)

                    RaiseEvent eProgress($"{it.Name} ({it.Rfc})", iCount, miApp.Companies.Count)

                Next
            End Using
            RaiseEvent eCompaniesDownloaded()
        Catch ex As Exception
            RaiseEvent eError(ex)
            Using clsMain As New clsMain(ConnectionString)
                clsMain.RegistrarEventoEnBitacora(PROCESS_NAME, ex.Message, 3, ex.HResult)
            End Using
        End Try
    End Sub

#End Region
End Class
