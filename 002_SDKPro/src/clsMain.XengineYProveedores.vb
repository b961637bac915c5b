' Wraps a data engine and a late-bound document component, reaches services by HTTP DELETE, and
' creates supplier records. Start-up finds a DB.ini path from the DLL config file, falling back to
' a registry folder, and reads its database sections. It then builds the engine from that file or
' from a connection string and stores it in Xengine, which the document, costing and supplier
' methods all use. Failures are mostly reported through the eError event rather than thrown, so
' callers get False or a default value. A background loop can close a named dialog window while
' the engine works.
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Runtime.InteropServices
Imports SDKPro.Models
Imports MarketplaceSchemas
Imports KFramework
Imports System.Configuration.ConfigurationSettings

Partial Public Class clsMain
  Implements IDisposable

  ''' <summary>
  ''' Signatures for the class events; the progress handler receives a title plus a current and
  ''' maximum count.
  ''' </summary>
  Public Delegate Sub eBeginProcessEventHandler(ByVal text As String)
  Public Delegate Sub eEndProcessEventHandler(ByVal text As String)
  Public Delegate Sub eErrorEventHandler(ByVal excepcion As Exception)
  Public Delegate Sub eMessageEventHandler(ByVal message As String)
  Public Delegate Sub eProgressEventHandler(ByVal title As String, ByVal current As Long, ByVal max As Long)
  Public Delegate Sub eWarningEventHandler(ByVal message As String)

    ''' Realiza la petición DELETE en la URL indicada.
    ''' Permite pasar un formulario para que se envíe acompañando la petición.
    Public Shared Function DELETERequest(ByVal URL As String, ByVal Headers As WebHeaderCollection, ByVal DeleteData As String, ByRef OutResponse As String,
                                         Optional ByVal ContentType As String = "application/x-www-form-urlencoded") As Boolean
    Dim success As Boolean = True
    Dim sFormResponse As String
    Try
      ' Sets the process-wide security protocol, so it affects every later web request in the
      ' process, not just this one.
      ServicePointManager.SecurityProtocol = CType(3072, SecurityProtocolType)

      ' Convierte el formulario de petición en array de bytes para poder ser enviado
      Dim b() As Byte
      sFormResponse = String.Empty
      Dim objWebReq As HttpWebRequest = CType(WebRequest.Create(URL), HttpWebRequest)
      objWebReq.Method = "DELETE"
      Call modMain.SetRawHeader(objWebReq, "Content-Type", ContentType)
      If Not Headers Is Nothing Then
        For Each h In Headers
          Call modMain.SetRawHeader(objWebReq, h, Headers(h))
        Next
      End If

      ' The body is UTF-8 encoded and its byte count becomes ContentLength, which must be set
      ' before the request stream is opened. A Nothing DeleteData throws here and ends in the
      ' catch block, returning False.
      b = System.Text.Encoding.UTF8.GetBytes(DeleteData)
      objWebReq.ContentLength = b.Length

      Dim newStream As Stream = objWebReq.GetRequestStream()
      newStream.Write(b, 0, b.Length)
      newStream.Close()
      Using rsp As HttpWebResponse = CType(objWebReq.GetResponse(), HttpWebResponse)
        Using dataStream As Stream = rsp.GetResponseStream()
          Using sr As StreamReader = New StreamReader(dataStream)
            sFormResponse = sr.ReadToEnd()
          End Using
        End Using
        ' A non-success status makes GetResponse throw a WebException, so this line only runs for
        ' success codes. Among those, only 200 counts as success: a 204, for example, returns
        ' False even though OutResponse holds its body.
        success = (rsp.StatusCode = HttpStatusCode.OK)
        OutResponse = sFormResponse
      End Using
    Catch ex As Exception
      ' On failure OutResponse carries the exception message, and when the server did answer, a
      ' new line and the body of its error response are appended.
      OutResponse = ex.Message
      Dim webEx As WebException = TryCast(ex, WebException)
      If webEx IsNot Nothing AndAlso webEx.Response IsNot Nothing Then
        Using dataStream As Stream = webEx.Response.GetResponseStream()
          Using sr As StreamReader = New StreamReader(dataStream)
            OutResponse += vbNewLine + sr.ReadToEnd()
          End Using
        End Using
      End If
      Return False
    End Try
    Return success
  End Function


  ''' <summary>
  ''' Filled by ObtenerIni from the registry folder value whenever that value exists.
  ''' </summary>
  Public Property ApplicationPath() As String
    Get
      Return _ApplicationPath
    End Get
    Set(ByVal Value As String)
      _ApplicationPath = Value
    End Set
  End Property

#Region "Calculos e impacto de costeo con llamadas al ensamblado Doc del SDK Lorlerel"

  ''' <summary>
  ''' Runs in a fixed order: costing, then stock, then the optional recalculation. An exception at
  ''' any step skips the remaining steps and is reported through eError, not rethrown.
  ''' </summary>
  Public Sub AfectaDocumento(ByVal DocumentID As Long, Optional ByVal RecalcularDoc As Boolean = True,
                             Optional ByVal CalcularCosteo As Boolean = True)
    Try
      If CalcularCosteo Then Xengine.CalcularCostos(DocumentID)
      Xengine.AffectStock(DocumentID)

      If RecalcularDoc Then
        RecalcularDocumento(DocumentID)
      End If
    Catch ex As Exception
      RaiseEvent eError(ex)
    End Try
  End Sub

  Private Sub RecalcularDocumento(ByVal DocumentID As Long)
    Dim ASDKNetConnector As Object = Nothing
    Try
      ' Late-bound creation by ProgID; XengineLib must be assigned before Init so the component
      ' works on the same engine as this class.
      ASDKNetConnector = CreateObject("Doc.clsMain")
      ASDKNetConnector.XengineLib = Xengine
      ASDKNetConnector.Init()
      ASDKNetConnector.RecalcDocument(DocumentID)
      ASDKNetConnector = Nothing
    Catch ex As Exception
      RaiseEvent eError(ex)
    Finally
      ASDKNetConnector = Nothing
    End Try
  End Sub

  ''' --------------------------------------------------------------------------------
  ''' <summary>
  ''' Obtiene el monto sin impuestos
  ''' </summary>
  ''' --------------------------------------------------------------------------------
  Public Function ObtenerMontoSinImpuestos(ByVal AmountWithTax As Double, ByVal DescuentoTotalPerc As Decimal,
                                           ByVal TaxTypeID As Long, ByVal Quantity As Double, ByVal ProductID As Long, ByVal UnitSale As String) As Double
    Dim ASDKNetConnector As Object = Nothing
    Dim UnitPriceWitoutDiscountAndTax As Double = 0.0
    Try
      ASDKNetConnector = CreateObject("Doc.clsMain")
      ASDKNetConnector.XengineLib = Xengine
      ASDKNetConnector.Init()
      ' A Nothing UnitSale is passed as an empty string, and the Decimal discount is converted to
      ' Double. If anything fails, the function returns 0.0 after raising eError, so 0 can mean
      ' either a real zero price or an error.
      UnitPriceWitoutDiscountAndTax = ASDKNetConnector.GetUnitPriceWithoutTax(Xengine.getValue(AmountWithTax), Convert.ToDouble(DescuentoTotalPerc), TaxTypeID, Quantity, ProductID, If(UnitSale, ""))
      ASDKNetConnector = Nothing
    Catch ex As Exception
      RaiseEvent eError(ex)
    Finally
      ASDKNetConnector = Nothing
    End Try
    Return UnitPriceWitoutDiscountAndTax
  End Function

#End Region

#Region "Metodos privados"
  Private Sub CargarBasesDesdeIniFile(ByVal iniFile As String)
    Dim linesFromFile As List(Of String) = File.ReadAllLines(iniFile).ToList()
    ' A header matches when it contains "[DB" followed by one or more word characters and "]", for
    ' example [DB1].
    Dim patternSearch As Regex = New Regex("\[DB\w+\]")
    ' Each call replaces the list, so sections from an earlier file are dropped.
    _DBSectionList = New List(Of DbSection)
    For Each line In linesFromFile
      If (patternSearch.IsMatch(line)) Then
        Try
          Dim index = linesFromFile.IndexOf(line)
          ' The five lines after the header are read in fixed order: engine, data source, catalog,
          ' user and password. Split("=")(1) keeps only the text between the first and second "=",
          ' so the password line uses Replace to keep any "=" inside it. For example, "DbEngine=1"
          ' gives engine 1.
          Dim sec As DbSection = New DbSection With {
          .DbEngine = CInt(linesFromFile.Item(index + 1).Split("=")(1)),
          .DataSource = linesFromFile.Item(index + 2).Split("=")(1),
          .InitialCatalog = linesFromFile.Item(index + 3).Split("=")(1),
          .User = linesFromFile.Item(index + 4).Split("=")(1),
          .Password = linesFromFile.Item(index + 5).Replace("Password=", "")
          }
          _DBSectionList.Add(sec)
        Catch ex As Exception
        End Try
      End If
    Next

  End Sub

  Private Function ObtenerIni() As String
    Dim iniFile As String = ""

    Dim sKeyData As String = "SOFTWARE\\Computación en Acción, SA CV\\LORLEREL I COMERCIAL SP"
    Dim objRK As Microsoft.Win32.RegistryKey
    ' OpenSubKey returns Nothing when the key is absent, which leaves objValue as Nothing.
    objRK = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(sKeyData)
    Dim objValue As Object = Nothing
    If objRK IsNot Nothing Then objValue = objRK.GetValue("DirectorioBase")
    ' ApplicationPath, the folder of the licence helper, is the registry's in either case. For
    ' DB.ini the config file takes precedence, and the registry is only a fallback. The function
    ' returns "" when neither source supplies a path.
    If Not objValue Is Nothing Then Me.ApplicationPath = objValue.ToString()
    If Not (ObtenerIniFromConfig(iniFile)) Then
      If Not objValue Is Nothing Then
        iniFile = System.IO.Path.Combine(objValue.ToString(), "DB.ini")
      End If

    End If
    Return iniFile
  End Function

  Private Function ObtenerIniFromConfig(ByRef outDBIniFileName As Object) As Boolean
    Dim success As Boolean = True

    Try
      ' The config file is looked for beside the executing assembly, not in the current directory.
      Dim directorioEjecucion As String = System.IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location)

      Dim configPath = System.IO.Path.Combine(directorioEjecucion, "SDKPro.dll.config")
      If Not IO.File.Exists(configPath) Then
        RaiseEvent eMessage("No se encontró el archivo SDKPro.dll.config")
        Throw New Exception("No se encontró el archivo SDKPro.dll.config")
      End If

      Dim configXml As XDocument = XDocument.Load(configPath)
      ' Only the first SDKProDbIniStartUp element directly under the root is used.
      Dim SDKProInitiadXmlConfig As XElement = configXml.Root.Elements("SDKProDbIniStartUp")?.FirstOrDefault()
      If SDKProInitiadXmlConfig Is Nothing Then Throw New Exception("No existe la configuración para el elemento SDKProDbIniStartUp")
      Dim DBIniPath = SDKProInitiadXmlConfig.Attribute("fileName")?.Value
      If String.IsNullOrEmpty(DBIniPath) Then Throw New Exception("No existe el atributo fileName, establezca un valor para el atributo y vuelva a intentar")
      If Not System.IO.File.Exists(DBIniPath) Then Throw New Exception("La ruta del archivo ini no es valida, asegurese que se encuentre fisicamente y vuelva a intentar")
      outDBIniFileName = DBIniPath
    Catch ex As Exception
      ' Every check above throws on failure, so any problem ends here; the out parameter is left
      ' unchanged and the caller falls back to the registry.
      success = False
    End Try
    Return success
  End Function

  Private Function InstanciarXengineByConnectionString(ByVal connString As String) As Boolean
    Dim Resultado = True
    Try
      _XengineLib = New XengineLib()
      _XengineLib.ConnectionString = connString
      ' Returns False only when an exception occurs. If CreateConnectionByConnectionString returns
      ' False, Xengine keeps its previous value and the function still returns True.
      If (_XengineLib.CreateConnectionByConnectionString()) Then
        Xengine = _XengineLib.Xengine
      End If
    Catch ex As Exception
      RaiseEvent eError(ex)
      Resultado = False
    End Try
    Return Resultado
  End Function

  Private Function InstanciarXengineByIniFile(ByVal sIniFile As String) As Boolean
    Dim sucess As Boolean = True
    Try
      _XengineLib = New XengineLib(sIniFile)
      Xengine = _XengineLib.Xengine
    Catch ex As Exception
      RaiseEvent eError(ex)
      sucess = False
    End Try

    Return sucess
  End Function
#End Region

#Region "CATÁLOGO DE PROVEEDORES"

  ''' --------------------------------------------------------------------------------
  ''' <summary>
  ''' Crear un proveedor
  ''' </summary>
  ''' <param name="objEmpresa">Entidad tipo empresa del proveedor que se va a crear</param>
  ''' <param name="IDEmpresa">ID de la empresa que se va a crear (RETURN)</param>
  ''' <returns>True si se creó</returns>
  ''' --------------------------------------------------------------------------------
  Public Function CrearProveedor(ByVal objEmpresa As Models.Pro.BusinessEntity,
                              ByRef IDEmpresa As Long) As Boolean
    Dim Resultado As Boolean = True
    Try
      ' The duplicate check, company creation and supplier insert all run inside one transaction,
      ' and any exception rolls all of them back.
      K.BeginTransaction()
      IDEmpresa = ObtenerIDEmpresaPorCodigo(objEmpresa.BusinessEntityKey)
      ' A key that already exists is rejected, but an empty key skips this check.
      If (IDEmpresa > 0 And objEmpresa.BusinessEntityKey <> "") Then Throw New Exception("La empresa con el código: " & objEmpresa.BusinessEntityKey & " ya existe en el sistema!") With {.Source = "SDKPro.CrearCliente"}


      ' If CrearEmpresa returns False, no supplier is inserted, yet the transaction still commits
      ' and the function returns True.
      If (CrearEmpresa(objEmpresa, IDEmpresa)) Then
        Dim Supplier = CrearProveedor()
        With Supplier
          .OwnedBusinessEntityID = Xengine.OwnedBusinessEntityID
          .BusinessEntityID = IDEmpresa
          ' Currency, creator and tax type are fixed values; only the credit limit comes from the
          ' input entity.
          .CurrencyID = 3
          .CreatedBy = 1
          .TaxTypeID = 5S
          .CreditLimit = objEmpresa.CreditLimit
          .CreatedOn = Now
          If (.IsValidData) Then
            .Insert()
          Else
            ' Failed validation throws, which rolls back the company created above.
            Throw .ExceptionValidation
          End If
        End With
      End If
      K.CommitTransaction()
    Catch ex As Exception
      K.RollBackTransaction()
      Resultado = False
      RaiseEvent eError(ex)
    End Try

    Return Resultado
  End Function

  ''' --------------------------------------------------------------------------------
  ''' <summary>
  ''' Crea un proveedor en Wopen
  ''' </summary>
  ''' <returns>Objeto Wopen</returns>
  ''' --------------------------------------------------------------------------------
  Public Function CrearProveedor() As Supplier
    Dim Proveedor = K.Create(Of Supplier)
    Return Proveedor
  End Function

  Public Function ObtenerProveedorPorIdEmpresa(ByVal IdEmpresa As Long) As Supplier
    ' The filter is built by concatenation; for IdEmpresa 42 it reads "BusinessEntityID=42".
    Return K.GetCatalogItem(Of Supplier)("BusinessEntityID=" & IdEmpresa)
  End Function

#End Region

  Public Function CrearTransaccionWopen() As WopenTransaction
    Return K.Create(Of WopenTransaction)
  End Function

  Public Function ObtenerTransaccionWopenPorModuloId(moduleId As Long) As WopenTransaction
    ' For moduleId 7 the filter reads "ModuleID = 7".
    Return K.GetCatalogItem(Of WopenTransaction)(String.Format("ModuleID = {0}", moduleId))
  End Function


#Region "Threading"
  'Thread que chekea para ver si hay que matarlo
  Private Function killIt() As Object
    ' Polls every 200 ms until m_threadAlive is cleared. While m_killHim is set, it looks for a
    ' top-level window with this exact title (any window class) and sends it WM_CLOSE. SendMessage
    ' waits for that window to handle the message.
    Do While m_threadAlive
      Thread.Sleep(200)
      'KILL MESSAGE BOXES!!
      If m_killHim Then
        Dim winHandle As IntPtr
        winHandle = FindWindow(vbNullString, "LORLEREL_I_ComercialSP")
        If winHandle <> IntPtr.Zero Then
          SendMessage(New HandleRef(Nothing, winHandle), WM_CLOSE, IntPtr.Zero, IntPtr.Zero)
        End If
      End If
    Loop
    Return Nothing
  End Function

#End Region

End Class

Public Class SDKGetConnectionType
  ''' <summary>
  ''' Engine values other than ACCESS and MSSQL return Nothing, so callers must check the result.
  ''' </summary>
  Public Shared Function GetConnection(ByVal engine As SDKSettings.DBEngine) As Connections.IConnection
    Dim conn As Connections.IConnection = Nothing
    Select Case engine
      Case SDKSettings.DBEngine.ACCESS
        conn = New Connections.DBAccessConnection()
      Case SDKSettings.DBEngine.MSSQL
        conn = New Connections.DBSQLConnection()
    End Select
    Return conn
  End Function
End Class
