Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Net
Imports System.Reflection
Imports System.Web
Imports System.Web.Script.Serialization
Imports Anexo20v33
Imports QuameDor.SDKPro.Models
Imports QuameDor.SDKPro.ServiceAPI
Imports QuameDor.SDKPro.WopenConfiguration
Imports MarketplaceSchemas
Imports MarketplaceSchemas.Login
Imports SDKPro.ServiceAPI
Imports SDKPro.WopenConfiguration

Partial Public Class clsMain
    Implements IDisposable

#Region "Propiedades"
#End Region


#Region "Procedimientos para negocio"

    ''' <summary>
    ''' Obtiene el ID de una empresa a partir de su RFC, el RFC debe ser unico.
    ''' </summary>
    ''' <param name="RFC">RFC o tax id de la empresa</param>
    ''' <returns>ID de la empresa</returns>
    Public Function BuscarOwnedBusinessEntityPorRFC(RFC As String) As Long
        Dim lngID As Long 'Identificador de retorno
        Try
            Dim SQL As String = "select orgBusinessEntity.BusinessEntityID "
            SQL &= "from orgBusinessEntity "
            SQL &= "inner join orgBusinessEntityMainInfo on orgBusinessEntityMainInfo.BusinessEntityID = orgBusinessEntity.BusinessEntityID "
            SQL &= $"where orgBusinessEntity.IsOwned <> 0 and orgBusinessEntityMainInfo.OfficialNumber='{Replace(RFC, "'", "''")}'"
            Dim dtRes As DataTable = K.GetDataTable(SQL)
            If dtRes.Rows.Count > 0 Then
                lngID = CLng(dtRes.Rows(0)(0))
            End If
        Catch ex As Exception
            Throw
        End Try
        Return (lngID)
    End Function

    ''' <summary>
    ''' Obtiene el ID de una empresa a partir de su Nombre, el nombre debe ser unico.
    ''' </summary>
    ''' <param name="OfficialName">Nombre de la empresa</param>
    ''' <returns>ID de la empresa</returns>
    Public Function BuscarBusinessEntityPorNombre(OfficialName As String) As Long
        Dim lngID As Long 'Identificador de retorno
        Try
            Dim SQL As String = "select orgBusinessEntity.BusinessEntityID "
            SQL &= "from orgBusinessEntity "
            SQL &= $"where orgBusinessEntity.OfficialName='{Replace(OfficialName, "'", "''")}'"
            Dim dtRes As DataTable = K.GetDataTable(SQL)
            If dtRes.Rows.Count > 0 Then
                lngID = CLng(dtRes.Rows(0)("BusinessEntityID"))
            End If
        Catch ex As Exception
            lngID = 0
        End Try
        Return (lngID)
    End Function

    ''' <summary>
    ''' Obtiene el ID de una empresa a partir de su RFC, el RFC debe ser unico.
    ''' </summary>
    ''' <param name="RFC">RFC o tax id de la empresa</param>
    ''' <returns>ID de la empresa</returns>
    Public Function BuscarBusinessEntityPorRFC(RFC As String) As Long
        Dim lngID As Long 'Identificador de retorno
        Try
            Dim SQL As String = "select orgBusinessEntity.BusinessEntityID "
            SQL &= "from orgBusinessEntity "
            SQL &= "inner join orgBusinessEntityMainInfo on orgBusinessEntityMainInfo.BusinessEntityID = orgBusinessEntity.BusinessEntityID "
            SQL &= $"where  orgBusinessEntityMainInfo.OfficialNumber='{Replace(RFC, "'", "''")}'"
            Dim dtRes As DataTable = K.GetDataTable(SQL)
            If dtRes.Rows.Count > 0 Then
                lngID = CLng(dtRes.Rows(0)("BusinessEntityID"))
            End If
        Catch ex As Exception
            Throw
        End Try
        Return (lngID)
    End Function

    ''' <summary>
    ''' Optiene un objeto de tipo BusinessEntity con la información principal(RFC, Nombre, Pais, etc)
    ''' </summary>
    ''' <param name="ID">Id de la empresa a consultar </param>
    ''' <returns>Devuelve un objeto BusinessEntity</returns>
    Public Function ObtenerEmpresaPorID(ID As Long) As BusinessEntity
        Return K.GetCatalogItem(Of BusinessEntity)($"BusinessEntityID={CStr(ID)}")
    End Function

    ''' <summary>
    ''' Obtiene una lista de Empresas.
    ''' </summary>
    Function BusinessEntityList() As List(Of BusinessEntity)
        Return K.GetCatalogList(Of BusinessEntity)($"DeletedOn is null")

    End Function

    Function ObtenUSOCFDI(BusinessEntityID As Long) As String
        Return K.LookUp("ReceptorUsoCFDI", "orgCustomer", "DeletedOn is Null AND OwnedBusinessEntityID=" & Xengine.OwnedBusinessEntityID & " AND BusinessEntityID=" & BusinessEntityID)
    End Function
    Function ObtenMetodoPago(BusinessEntityID As Long) As String
        Dim Value As String
        Value = K.LookUp("MetodoPago", "orgCustomer", "DeletedOn is Null AND OwnedBusinessEntityID=" & Xengine.OwnedBusinessEntityID & " AND BusinessEntityID=" & BusinessEntityID)
        If Value Is Nothing Then
            Return ""
        End If
        Return Value
    End Function
    Function ObtenFormaPago(BusinessEntityID As Long) As String
        Dim Value As String
        Value = K.LookUp("FormaPago", "orgCustomer", "DeletedOn is Null AND OwnedBusinessEntityID=" & Xengine.OwnedBusinessEntityID & " AND BusinessEntityID=" & BusinessEntityID)
        If Value Is Nothing Then
            Return ""
        End If
        Return Value
    End Function

    ''' <summary>
    ''' Obtiene un objeto BusinessEntityMainInfo con la información especifica de una sola empresa
    ''' </summary>
    ''' <param name="BusinessEntityID">Id de la empresa a consultar </param>
    ''' <returns>Devuelve un objeto tipo orgBusinessEntityMainInfo</returns>
    Public Function ObtenerEmpresaMainInfoPorID(BusinessEntityID As Long) As orgBusinessEntityMainInfo
        Return K.GetCatalogItem(Of orgBusinessEntityMainInfo)($"BusinessEntityID={CStr(BusinessEntityID)}")
    End Function

    ''' <summary>
    ''' Devuelve la informacion del catalogo orgBusinessEntityMainInfo que se refiere a la información principal de una empresa en especifico. 
    ''' </summary>
    ''' <param name="BusinessEntityID">Id de la empresa que desa consultar</param>
    ''' <returns>Retorna un objeto tipo BusinessEntityMainInfo</returns>
    Public Function ObtenerInformacionPrincipalPorIDEmpresa(BusinessEntityID As Long) As orgBusinessEntityMainInfo
        Return K.GetCatalogItem(Of orgBusinessEntityMainInfo)($"BusinessEntityID={CStr(BusinessEntityID)}")
    End Function

    ''' <summary>
    ''' Devuelve una lista de información principal de las empresas.
    ''' </summary>
    ''' <returns>Devuelve un Lista de tipo BusinessEntityMainInfo</returns>
    Function BusinessEntityMainInfoList()
        Dim lstEmpresaInfo As List(Of orgBusinessEntityMainInfo) = K.GetCatalogList(Of orgBusinessEntityMainInfo)($"DeletedOn is null")
        Return lstEmpresaInfo
    End Function

    ''' <summary>
    ''' Obtiene la información de un cliente a partir de su ID de empresa
    ''' </summary>
    ''' <param name="IdEmpresa">ID de la empresa</param>
    ''' <returns>Objeto tipo Customer</returns>
    Public Function ObtenerClientePorIdEmpresa(IdEmpresa As Long) As Customer
        Return K.GetCatalogItem(Of Customer)($"BusinessEntityID=" & IdEmpresa & " AND OwnedBusinessEntityID=" & Xengine.OwnedBusinessEntityID)
    End Function


    ''' <summary>
    ''' Obtiene el ID de un modulo a partir de su nombre, El nombre del modulo debe ser unico
    ''' </summary>
    ''' <param name="ModuleName">Nombre del modulo</param>
    ''' <returns>ID del modulo</returns>
    Public Function BuscarModuloPorNombre(ModuleName As String) As Long
        Dim lngID As Long 'Identificador de retorno
        Try
            Dim dtRes As DataTable = K.GetDataTable("select ModuleID from engModule where ModuleName='" & Replace(ModuleName, "'", "''") & "'")
            If dtRes.Rows.Count > 0 Then
                lngID = CLng(dtRes.Rows(0)("ModuleID"))
            End If
        Catch ex As Exception
            lngID = 0
        End Try
        Return (lngID)
    End Function

    ''' <summary>
    ''' Permite obtener un parametro default del catalogo de engParameter
    ''' </summary>
    ''' <param name="ParameterKey">Nombre del parametro </param>
    ''' <returns>Valor del parametro solicitado</returns>
    Public Function GetDefaultParameter(ParameterKey As String) As String
        Dim res As String = String.Empty
        If ParameterKey = "" Then
            Throw New Exception("El parametro ParameterKey es obligatorio")
        End If
        Try
            Dim strSQL As String = String.Format("select top 1 [Value] from engParameter where [Key]='{0}'", Replace(ParameterKey, "'", "''"))
            Dim dtRes As DataTable = K.GetDataTable(strSQL)
            If dtRes.Rows.Count > 0 Then
                res = CStr(dtRes.Rows(0)(0))
            End If
        Catch ex As Exception
            res = ""
        End Try
        Return (res)
    End Function

    ''' <summary>
    ''' Permite establecer un valor de un objeto ORM por medio reglas
    ''' Evita el uso de modulos grandes SELECT CASE
    ''' </summary>
    ''' <param name="aCampo">Nombre del campo</param>
    ''' <param name="aValor">valor a guardar </param>
    Public Function SetDato(aCampo As String, aValor As Object, ByRef aInstance As ORM.KonnectorCatalog) As Integer
        Dim err As Integer = 0
        Dim mi As System.Reflection.PropertyInfo()
        Dim inst As ORM.KonnectorCatalog
        inst = aInstance
        If aInstance Is Nothing Then
            err = -1
        Else
            mi = inst.[GetType]().GetProperties()
            For Each m As PropertyInfo In mi
                If m.Name = aCampo Then
                    m.SetValue(aInstance, aValor)
                    err = 0
                    Exit For
                Else
                    err = -1
                End If
            Next
        End If
        Return err
    End Function

    ''' <summary>
    ''' Permite obtener un valor de un objeto ORM por medio reglas
    ''' Evita el uso de modulos grandes SELECT CASE
    ''' </summary>
    ''' <param name="aCampo">Nombre del campo</param>
    ''' <param name="aValor">valor a obtener</param>
    Public Function LeeDato(aCampo As String, ByRef aValor As Object, ByRef aInstance As ORM.KonnectorCatalog) As Integer
        Dim err As Integer = 0
        Dim mi As System.Reflection.PropertyInfo()
        Dim inst As ORM.KonnectorCatalog
        inst = aInstance
        If aInstance Is Nothing Then
            err = -1
        Else
            mi = inst.[GetType]().GetProperties()
            For Each m As PropertyInfo In mi
                If m.Name = aCampo Then
                    aValor = m.GetValue(aInstance)
                    err = 0
                    Exit For
                Else
                    err = -1
                End If
            Next
        End If
        Return err
    End Function

    ''' <summary>
    ''' Obtiene el primer ID de una tabla.
    ''' OJO: Solo funciona cuando las tablas comienzan en 1 y no tienen Update Mode Registro por empresa.
    ''' </summary>
    ''' <param name="NombreTabla">Nombre de la tabla a buscar el primer registro</param>
    ''' <param name="LlavePrimaria">Nombre de la Llave Primaria. </param>
    Public Function ObtenerPrimerID(NombreTabla As String, LlavePrimaria As String) As Long
        Dim SQL As String = $"select min({LlavePrimaria}) from {NombreTabla}"
        Dim res As Long = 0
        Try
            If NombreTabla = "" Then
                Throw New Exception("El nombre de la tabla es obligatorio") With {.Source = "SDKPro.ObtenerPrimerID"}
            End If
            If LlavePrimaria = "" Then
                Throw New Exception("El nombre de la llave primaria es obligatorio") With {.Source = "SDKPro.ObtenerPrimerID"}
            End If
            res = K.ExecuteScalar(SQL)
        Catch ex As Exception
            RaiseEvent eError(ex)
        End Try
        Return (res)
    End Function

    ''' <summary>
    ''' Obtiene la ultimo ID de una tabla.
    ''' OJO: Solo funciona cuando las tablas comienzan en 1 y no tienen Update Mode Registro por empresa.
    ''' </summary>
    ''' <param name="NombreTabla">Nombre de la tabla a buscar el ultimo registro</param>
    ''' <param name="LlavePrimaria">Nombre de la Llave Primaria. </param>
    Public Function ObtenerUltimoID(NombreTabla As String, LlavePrimaria As String) As Long
        Dim SQL As String = $"select max({LlavePrimaria}) from {NombreTabla}"
        Dim res As Long = 0
        Try
            If NombreTabla = "" Then
                Throw New Exception("El nombre de la tabla es obligatorio") With {.Source = "SDKPro.ObtenerUltimoID"}
            End If
            If LlavePrimaria = "" Then
                Throw New Exception("El nombre de la llave primaria es obligatorio") With {.Source = "SDKPro.ObtenerUltimoID"}
            End If
            res = K.ExecuteScalar(SQL)
        Catch ex As Exception
            RaiseEvent eError(ex)
        End Try
        Return (res)
    End Function

    ''' <summary>
    ''' Devuelve la descripción de un régimen fiscal del catálogo del SAT.
    ''' </summary>
    ''' <param name="ClaveRegimen">Identificador del régimen fiscal</param>
    Public Function ObtenerRegimenFiscal(ClaveRegimen As String) As String
        Dim res As String = String.Empty
        Try
            If String.IsNullOrEmpty(ClaveRegimen) Then
                Throw New ArgumentException("El parametro ClaveRegimen no debe estar vacio.") With {.Source = "SDKPro."}
            End If
            Dim strSQL = $"select top 1 [Value] from vwcboAnexo20v33_RegimenFiscal where Clave='{Replace(ClaveRegimen, "'", "''")}'"
            Dim dtRes As DataTable = K.GetDataTable(strSQL)
            If dtRes.Rows.Count = 1 Then
                res = CStr(dtRes.Rows(0)("Value"))
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return (res)
    End Function

    ''' <summary>
    ''' Permite obtener un valor de tipo Double de un campo y tabla especifica dado un criterio de filtrado. 
    ''' </summary>
    ''' <param name="FieldName">Nombre del campo</param>
    ''' <param name="TableName">Nombre de la tabla</param>
    ''' <param name="sWhere">Criterio sql(El Where)</param>
    ''' <returns>Valor de retorno</returns>
    Public Function LookUpValue(FieldName As String, TableName As String, sWhere As String) As Double
        Dim resultado As Double
        If FieldName = "" Then
            Throw New Exception("El parametro FieldName es obligatorio")
        End If
        If TableName = "" Then
            Throw New Exception("El parametro TableName es obligatorio")
        End If
        If sWhere = "" Then
            Throw New Exception("El parametro sWhere es obligatorio")
        End If
        Try
            Dim strSQL As String = String.Format("select top 1 {0} from {1} where {2}", FieldName, TableName, sWhere)
            Dim dtRes As DataTable = K.GetDataTable(strSQL)
            If dtRes.Rows.Count > 0 Then
                resultado = CDbl(dtRes.Rows(0)(0))
            End If
        Catch ex As Exception
            resultado = 0
        End Try
        Return (resultado)
    End Function


    ''' <summary>
    ''' Permite obtener un valor de un campo y tabla especifica dado un criterio de filtrado. 
    ''' </summary>
    ''' <param name="FieldName">Nombre del campo</param>
    ''' <param name="TableName">Nombre de la tabla</param>
    ''' <param name="sWhere">Criterio sql(El Where)</param>
    ''' <returns>Valor de retorno</returns>
    Public Function LookUp(FieldName As String, TableName As String, sWhere As String) As String
        Dim resultado As String = String.Empty
        If FieldName = "" Then
            Throw New Exception("El parametro FieldName es obligatorio")
        End If
        If TableName = "" Then
            Throw New Exception("El parametro TableName es obligatorio")
        End If
        If sWhere = "" Then
            Throw New Exception("El parametro sWhere es obligatorio")
        End If
        Try
            Dim strSQL As String = String.Format("select top 1 {0} from {1} where {2}", FieldName, TableName, sWhere)
            Dim dtRes As DataTable = K.GetDataTable(strSQL)
            If dtRes.Rows.Count > 0 Then
                resultado = CStr(dtRes.Rows(0)(0))
            End If
        Catch ex As Exception
            resultado = ""
        End Try
        Return (resultado)
    End Function

    ''' <summary>
    ''' Obtiene un dataTable con la consulta especificada.
    ''' </summary>
    ''' <param name="Query">Consulta sql </param>
    Public Function GetDataTable(Query As String) As DataTable
        Dim dt As DataTable = Nothing
        dt = K.GetDataTable(Query)
        Return (dt)
    End Function

    ''' <summary>
    ''' Permite desencriptar un texto que fue encriptado en Konnector
    ''' </summary>
    ''' <param name="texto">Texto a desencriptar</param>
    Public Function DecryptString(texto As String) As String
        Return _XengineLib.DecryptString(texto)
    End Function

    ''' <summary>
    ''' Permite escribir en el log de SDKPro
    ''' </summary>
    ''' <param name="texto">Texto a escribir en el log </param>
    Public Shared Sub WriteToLog(ByVal texto As String)
        Try
            Dim fileName As String = System.IO.Path.Combine(_AppPath, "SDKProLog_" & String.Format("{0:yyyyMMdd}", DateTime.Now) & ".txt")
            Using w As New System.IO.StreamWriter(fileName, True)
                w.WriteLine(String.Format("{0:yyyy-MM-dd HH:mm:ss}", DateTime.Now) & " " & texto)
            End Using
        Catch ex As Exception

        End Try
    End Sub

    Function ObtenerIdentificacionPorIDEmpresa(IDEmpresa As Long) As OrgIdentificationKey
        Return K.GetCatalogItem(Of OrgIdentificationKey)($"BusinessEntityID={CStr(IDEmpresa)}")
    End Function
#End Region
#Region "Manejo de transacciones"

    ''' <summary>
    ''' Permite iniciar una transacción SQL, para fines de integridad.
    ''' </summary>
    Public Sub IniciarTransaccion()
        K.BeginTransaction()
    End Sub

    ''' <summary>
    ''' Permite terminar una transacción SQL
    ''' </summary>
    Public Sub TerminarTransaccion()
        K.CommitTransaction()
    End Sub

    ''' <summary>
    ''' Permite Revertir una transacción SQL
    ''' </summary>
    Public Sub RollbackTransaccion()
        K.RollBackTransaction()
    End Sub

#End Region

#Region "Konnector "

    Private Sub ActivarKonnector(ConnString As String)
        Dim cs As String = ConnString
        If _XengineLib.GetDBEngine <> SDKSettings.DBEngine.ACCESS Then
            cs = String.Join(";", ConnString.Split(";").Where(Function(s) Not s.ToLower.Contains("provider")))
        End If
        _Settings = New SDKSettings() With {
            .ConnectionString = cs,
            .Engine = _XengineLib.GetDBEngine
        }
        If Not ProbarConexion() Then
            Throw New Exception("Error al conectar a la base de datos, la cadena de conexión no es correcta") With {.Source = "SDKPro.ActivarKonnector.ProbarConexion"}
        End If
        CrearKonnector()
    End Sub

    Private Sub CrearKonnector()
        _Connection = SDKGetConnectionType.GetConnection(_Settings.Engine)
        _Connection.ConnectionString = _Settings.ConnectionString
        K = New Konnector(_Connection)
    End Sub

    Private Function ProbarConexion() As Boolean
        'Probar Conexion a la Base de Datos
        Dim result As Boolean = True
        Dim Conn As ITestConnection = SDKGetTestConnectionTypes.GetTestConnection(_Settings.Engine)
        result = Conn.TestConnection(_Settings.ConnectionString)
        Return result
    End Function

    Private Function IniciarSesion() As Boolean
        'Iniciar Sesión 
        Dim result As Boolean = True
        Try
            Dim sql As String = $"select UserID,ContactID,UserGroupID,UserName from engUser where UserName='{Replace(_Settings.UserName, "'", "''")}'"
            Dim user As User = K.GetRecordSet(Of User)(sql).First
            result = user.UserID > 0
        Catch ex As Exception
            result = False
        End Try
        Return result
    End Function

#End Region


#Region "Wopen"
    ReadOnly Property WopenToken As String
        Get
            Return _WopenToken
        End Get
    End Property

    'Wopen Connection
    Public Function ConectarConWopen(ByVal URI As String, ByVal email As String, ByVal password As String, ByRef response As String) As Boolean
        Dim result As Boolean = True
        Try
            Dim serial As New JavaScriptSerializer
            Dim postData As String = String.Empty
            Dim objLogin As LoginResponse = Nothing
            postData = serial.Serialize(New With {.email = email, .password = password})
            If PostRequest(URI, postData, response) Then
                objLogin = serial.Deserialize(Of LoginResponse)(response)
                _WopenToken = objLogin.TokenBearer
            Else
                Throw New Exception("No fue posible conetarse a Wopen") With {.Source = "SDKPro.ConectarConWopen"}
            End If
        Catch ex As Exception
            result = False
            RaiseEvent eError(ex)
        End Try
        Return result
    End Function

    Private Function PostRequest(uri As String, PostData As String, ByRef Response As String) As Boolean
        Dim result As Boolean = True
        Try
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            Dim responseCode As String = String.Empty
            Dim request = DirectCast(WebRequest.Create(uri), HttpWebRequest)
            request.Method = "POST"
            Dim byteArray = System.Text.Encoding.UTF8.GetBytes(PostData)
            request.ContentType = "application/json"
            If Not String.IsNullOrEmpty(_WopenToken) Then
                request.Headers.Add("Authorization", $"Bearer {_WopenToken}")
            End If
            request.Headers.Add("versionPro", SDKVersion)
            request.ContentLength = byteArray.Length
            Dim dataStream = request.GetRequestStream()
            dataStream.Write(byteArray, 0, byteArray.Length)
            dataStream.Close()
            Dim ResServidor = DirectCast(request.GetResponse(), HttpWebResponse)
            Dim responseStream = ResServidor.GetResponseStream()
            Dim reader As New System.IO.StreamReader(responseStream, System.Text.Encoding.UTF8)
            responseCode = reader.ReadToEnd()
            reader.Close()
            responseStream.Close()
            ResServidor.Close()
            Response = responseCode
        Catch ex As Exception
            result = False
            Response = ex.Message
        End Try
        Return result
    End Function

    Private Function GetRequest(uri As String, ByRef Response As String) As Boolean
        Dim result As Boolean = True
        Try
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            Dim responseCode As String = String.Empty
            Dim request = DirectCast(WebRequest.Create(uri), HttpWebRequest)
            request.Method = "GET"
            request.ContentType = "application/json"
            request.Headers.Add("Authorization", $"Bearer {WopenToken}")
            request.Headers.Add("versionPro", SDKVersion)
            Dim ResServidor = DirectCast(request.GetResponse(), HttpWebResponse)

            Dim responseStream = ResServidor.GetResponseStream()
            Dim reader As New System.IO.StreamReader(responseStream, System.Text.Encoding.UTF8)
            responseCode = reader.ReadToEnd()
            reader.Close()
            responseStream.Close()
            ResServidor.Close()
            Response = responseCode
        Catch ex As Exception
            result = False
            Response = ex.Message
        End Try
        Return result
    End Function

    Private Function PUTRequest(uri As String, PUTData As String, ByRef Response As String) As Boolean
        Dim result As Boolean = True
        Try
            Dim responseCode As String = String.Empty
            Dim request = DirectCast(WebRequest.Create(uri), HttpWebRequest)
            request.Method = "PUT"
            Dim byteArray = System.Text.Encoding.UTF8.GetBytes(PUTData)
            request.ContentType = "application/json"
            If Not String.IsNullOrEmpty(_WopenToken) Then
                request.Headers.Add("Authorization", $"Bearer {_WopenToken}")
            End If
            request.Headers.Add("versionPro", SDKVersion)
            request.ContentLength = byteArray.Length
            Dim dataStream = request.GetRequestStream()
            dataStream.Write(byteArray, 0, byteArray.Length)
            dataStream.Close()
            Dim ResServidor = DirectCast(request.GetResponse(), HttpWebResponse)

            Dim responseStream = ResServidor.GetResponseStream()
            Dim reader As New System.IO.StreamReader(responseStream, System.Text.Encoding.UTF8)
            responseCode = reader.ReadToEnd()
            reader.Close()
            responseStream.Close()
            ResServidor.Close()
            Response = responseCode
        Catch ex As Exception
            result = False
            Response = ex.Message
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Hace una petición por método GET
    ''' </summary>
    ''' <param name="Headers">Opcional. Lista de headers a setear en el mensaje de la petición.</param>
    ''' <param name="OutResponse">Contiene el mensaje desérializado de la petición.</param>
    ''' <param name="ContentType">Opcional. Por defecto "application/x-www-form-urlencoded".</param>
    ''' <returns>Devuelve True si la petición fue exitosa</returns>
    Public Shared Function GetRequest(URL As String, Headers As WebHeaderCollection, ByRef OutResponse As String,
                                      Optional ContentType As String = "application/x-www-form-urlencoded") As Boolean

        Dim result As Boolean = True
        Try
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            Dim responseCode As String = String.Empty
            Dim request As WebRequest = WebRequest.Create(URL)
            request.Method = "GET"
            If Headers IsNot Nothing Then
                request.Headers = Headers
            End If
            request.ContentType = ContentType
            Using response = DirectCast(request.GetResponse(), HttpWebResponse)
                Using dataStream = response.GetResponseStream()
                    Using reader As New IO.StreamReader(dataStream)
                        responseCode = reader.ReadToEnd()
                    End Using
                End Using
                result = (response.StatusCode = HttpStatusCode.OK)
                OutResponse = responseCode
            End Using
        Catch ex As Exception
            OutResponse = ex.Message
            result = False
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Hace una petición por método POST
    ''' </summary>
    ''' <param name="Headers">Opcional. Lista de headers a setear en el mensaje de la petición.</param>
    ''' <param name="PostData">Contiene el mensaje a enviar</param>
    ''' <param name="OutResponse">Contiene el mensaje desérializado de la petición.</param>
    ''' <param name="ContentType">Opcional. Por defecto "application/x-www-form-urlencoded".</param>
    ''' <returns>Devuelve True si la petición fue exitosa</returns>
    Public Shared Function PostRequest(URL As String, Headers As WebHeaderCollection, PostData As String, ByRef OutResponse As String,
                                       Optional ContentType As String = "application/x-www-form-urlencoded") As Boolean

        Dim result As Boolean = True
        Try
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            Dim responseCode As String = String.Empty
            Dim request = DirectCast(WebRequest.Create(URL), HttpWebRequest)
            request.Method = "POST"
            SetRawHeader(request, "Content-Type", ContentType)
            If Headers IsNot Nothing Then
                For Each h In Headers
                    SetRawHeader(request, h, Headers.Item(h))
                Next
            End If
            Dim byteArray = System.Text.Encoding.UTF8.GetBytes(PostData)
            request.ContentLength = byteArray.Length
            Dim dataStream = request.GetRequestStream()
            dataStream.Write(byteArray, 0, byteArray.Length)
            dataStream.Close()
            Using response = DirectCast(request.GetResponse(), HttpWebResponse)
                Using ResponseStream = response.GetResponseStream()
                    Using reader As New IO.StreamReader(ResponseStream)
                        responseCode = reader.ReadToEnd()
                    End Using
                End Using
                result = (response.StatusCode = HttpStatusCode.OK)
                OutResponse = responseCode
            End Using
        Catch ex As Exception
            OutResponse = ex.Message
            If TypeOf ex Is WebException AndAlso DirectCast(ex, WebException).Response IsNot Nothing Then
                Using stream = DirectCast(ex, WebException).Response.GetResponseStream
                    Using reader As New IO.StreamReader(stream)
                        OutResponse &= vbNewLine & reader.ReadToEnd()
                    End Using
                End Using
            End If
            result = False
        End Try
        Return result
    End Function

#End Region

End Class
