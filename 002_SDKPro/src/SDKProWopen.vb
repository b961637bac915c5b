Imports System.Configuration
Public Class SDKProWopen

    ''' <summary>
    ''' Declared WithEvents, so whichever clsMain is assigned here has its eError and eMessage
    ''' routed to the handlers below.
    ''' </summary>
    Private WithEvents sdkMain As clsMain = Nothing
    ''' <summary>
    ''' These fields carry the current company's settings from the row loop into the parameterless
    ''' authentication overload.
    ''' </summary>
    Private wopenPeriodSync As Integer
    Private wopenUser As String
    Private wopenPassword As String

    ' --- CONSTANTES ---
    Private Const PRODUCTS_MODULEID As Long = 141
    ' --- CONSTANTES PARA EL PROCESO DE SINCRONIZACIÓN ---
    Private Const PROCESS_NAME As String = "WopenSyncProcess"

    ''' <summary>
    ''' Genera un proceso de sincronización entre Xengine y WOpen
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub WopenSyncronization()
        Try
            ' Reads the file named after this assembly's own path plus ".config", not the host
            ' process's configuration file.
            Dim fileMap = New ExeConfigurationFileMap With {.ExeConfigFilename = String.Format("{0}.config", System.Reflection.Assembly.GetExecutingAssembly.Location)}
            Dim config = System.Configuration.ConfigurationManager.OpenMappedExeConfiguration(fileMap, ConfigurationUserLevel.None)
            Dim wopenConfigurations = DirectCast(config.GetSection(WopenConfiguration.RegisterWopenConfigurationSection.SectionName), WopenConfiguration.RegisterWopenConfigurationSection)
            ' The Try wraps this loop, so an exception from any database, including the checks
            ' below, stops the remaining databases as well.
            For Each db As WopenConfiguration.Database In wopenConfigurations.Databases
                My.Application.Log.WriteEntry(String.Format("Procesando '{0}'", db.DataSource))
                If String.IsNullOrEmpty(db.DataSource) Then Throw New Exception(String.Format("La base de datos '{0}' no está especificada en la definición de bases de datos a sincronizar.", db.DataSource))
                If String.IsNullOrEmpty(db.ConnString) Then Throw New Exception(String.Format("La cadena de conexión de la base '{0}' no está especificada en la definición de bases de datos a sincronizar", db.DataSource))
                Dim acCSTR = New WopenConfiguration.Tools().AdjustConnString(db.ConnString)
                If String.IsNullOrEmpty(acCSTR) Then Throw New Exception(String.Format("Hubo un problema al parsear la cadena de conexión: {0}.", db.ConnString))
                ' --- INICIALIZACIÓN DEL OBJETO SDKMain ---
                sdkMain = New clsMain(acCSTR)
                If sdkMain IsNot Nothing Then
                    ' --- LIMPIA EL EVENT LOG PARA QUE QUEDEN MÁXIMO 7 DÍAS DE LOG ---
                    Dim sSQLString As String
                    ' Same seven-day cleanup in each dialect: Access takes 'd' and NOW(), SQL
                    ' Server takes day and GETDATE(). Only entries more than 7 day boundaries old
                    ' are removed. The literal process name must match PROCESS_NAME, or the
                    ' cleanup misses these entries.
                    If Xengine.Datalayer.DBEngine = Xengine.clsConst.DBEngines.ACCESS Then
                        sSQLString = "DELETE FROM engEventLog WHERE SourceProcessName = 'WopenSyncProcess' AND DATEDIFF('d', EventDate, NOW()) > 7"
                    Else
                        sSQLString = "DELETE FROM engEventLog WHERE SourceProcessName = 'WopenSyncProcess' AND DATEDIFF(day, EventDate, GETDATE()) > 7"
                    End If
                    Xengine.Datalayer.ExecuteNonQuery(sSQLString)

                    ' --- INICIO DEL PROCESO DE SINCRONIZACIÓN DE WOpen ---
                    Dim dbDataSource As Object = IIf(Xengine.Datalayer.DBEngine = Xengine.clsConst.DBEngines.ACCESS, Xengine.Datalayer.DataSource, String.Format("{0}\{1}", Xengine.Datalayer.DataSource, Xengine.Datalayer.InitialCatalog))
                    ' --- TOMAR LA CONFIGURACIÓN DEL DBSERVER PARA EL CASO DE SQL ---
                    Dim strSQL As String = "SELECT orgWOpen.URL, orgWOpen.WOpenUser, orgWOpen.WOpenPassword, orgWopen.PeriodSync," &
                        " orgBusinessEntity.BusinessEntityID, orgBusinessEntity.OfficialName" &
                        " FROM orgWOpen INNER JOIN orgBusinessEntity On orgWOpen.BusinessEntityID = orgBusinessEntity.BusinessEntityID" &
                        " WHERE orgBusinessEntity.DeletedOn Is NULL And orgBusinessEntity.IsOwned <> 0"
                    Dim dtWopen As DataTable = sdkMain.GetDataTable(strSQL)
                    ' Declared inside the database loop, so it resets per database. Later
                    ' companies in the same database only download orders.
                    Dim bDataPerformed As Boolean = False
                    For Each row As DataRow In dtWopen.Rows
                        ' --- TODO SE MANEJA POR EMPRESA, ES DECIR POR BANDERA DE PROPIA ---
                        Xengine.OwnedBusinessEntityID = row.Item("BusinessEntityID")
                        sdkMain.WopenUrl = row.Item("URL").ToString()
                        wopenUser = row.Item("WOpenUser").ToString()
                        wopenPassword = row.Item("WOpenPassword").ToString()
                        ' A NULL PeriodSync is logged as a configuration error and only this company
                        ' is skipped; the remaining companies and databases still run.
                        If IsDBNull(row.Item("PeriodSync")) Then
                            SyncErrorHandler(New Exception(String.Format("Error de configuración Wopen: El periodo de sincronización no está definido en la empresa: {0}", row.Item("OfficialName"))))
                            Continue For
                        End If
                        wopenPeriodSync = row.Item("PeriodSync")
                        ' --- VALIDACIÓN DE LOS DATOS DE ACCESO A WOPEN ---
                        If String.IsNullOrEmpty(sdkMain.WopenUrl) Then SyncErrorHandler(New Exception(String.Format("Error de configuración: La URL de acceso a Wopen no está definida en la empresa: {0}.", row.Item("OfficialName"))))
                        ' Strip the trailing-slash form first. Removing "/api/v1" first would
                        ' leave a stray "/", and the auth URL built later would then contain
                        ' "//api/v1". Either form is cut back to the base because
                        ' "/api/v1/authorizations" is appended when connecting.
                        If sdkMain.WopenUrl.Contains("/api/v1/") Then sdkMain.WopenUrl = sdkMain.WopenUrl.Replace("/api/v1/", String.Empty)
                        If sdkMain.WopenUrl.Contains("/api/v1") Then sdkMain.WopenUrl = sdkMain.WopenUrl.Replace("/api/v1", String.Empty)
                        If String.IsNullOrEmpty(wopenUser) Then SyncErrorHandler(New Exception(String.Format("Error de configuración Wopen: La cuenta de acceso no está definida en la empresa: {0}", row.Item("OfficialName"))))
                        If Not String.IsNullOrEmpty(wopenPassword) Then wopenPassword = Xengine.DecryptString(wopenPassword) Else SyncErrorHandler(New Exception(String.Format("Error de configuración Wopen: La contraseña de acceso no está definida en la empresa: {0}", row.Item("OfficialName"))))
                        ' --- BUSCAMOS EL PENÚLTIMO REGISTRO DE SINCRONIZACIÓN (PRODUCTOS) ---
                        Dim oWopenTransaction As WopenTransaction = sdkMain.ObtenerTransaccionWopenPorModuloId(PRODUCTS_MODULEID)
                        ' With no record yet, one is created and the sync runs at once. The period
                        ' check applies only to an existing record.
                        If oWopenTransaction Is Nothing Then
                            oWopenTransaction = sdkMain.CrearTransaccionWopen
                            With oWopenTransaction
                                .CreatedOn = Date.Now
                                .ModuleID = PRODUCTS_MODULEID
                                .SyncronizedDate = Date.Now
                                .IsSyncronizing = False
                                If .IsValidData Then .Insert()
                            End With
                            ' --- SI NO SE HALLÓ EL PRIMER REGISTRO DE SYNC, SE CREA UN REGISTRO NUEVO ---
                        Else
                            ' --- SI LA SINCRONIZACIÓN SE ENCUENTRA EN PROGRSO, SE SALE DEL PROCESO ---
                            Dim iDiffMin As Long = DateDiff(DateInterval.Minute, oWopenTransaction.SyncronizedDate, Date.Now)
                            ' Skips this company when fewer than PeriodSync minutes have passed
                            ' since the last finished sync, or when the busy flag is set. With
                            ' PeriodSync 30 and a sync 29 minutes ago, the company is skipped.
                            ' DateDiff counts minute boundaries crossed, not elapsed seconds.
                            If iDiffMin < wopenPeriodSync Or oWopenTransaction.IsSyncronizing = True Then Continue For
                        End If
                        ' --- SE REQUIERE PROBAR LA AUTENTICACIÓN PARA PODER SINCRONIZAR PRODUCTOS Y PEDIDOS ---
                        If WopenSyncronizationAuthetication() Then
                            ' --- LA AUTENTICACIÓN FUNCIONÓ, ASÍ QUE SE MARCA LA TRANSACCIÓN PARA ESTAR SINCRONIZANDO ---
                            With oWopenTransaction
                                ' Set before any data moves, so another run sees the record as
                                ' busy. The scheduled path then skips it and the on-demand path
                                ' waits.
                                .IsSyncronizing = True
                                If .IsValidData Then oWopenTransaction.Update()
                            End With
                            Try
                                ' --- INICIA EL PROCESO DE SINCRONIZACIÓN DE PRODUCTOS Y CATEGORÍAS A WOPEN ---
                                If Not bDataPerformed Then
                                    ' --- LOS PRODUCTOS SOLO SE CARGAN/ACTUALIZAN UNA VEZ POR PROCESO EN TODAS LAS EMPRESAS PORQUE SON COMPLETAMENTE LOCALES
                                    WopenSyncronizationCategoriesAndProductsUpload()
                                    bDataPerformed = True
                                End If
                                ' --- INICIA EL PROCESO DE SINCRONIZACIÓN DE PEDIDOS DE VENTA HACIA WOPEN ---
                                WopenSyncronizationOrdersDownload()
                                oWopenTransaction.SyncronizedDate = Date.Now
                            Finally
                                ' --- ACTUALIZACIONES DEL REGISTRO SINCRONIZACIÓN ---
                                With oWopenTransaction
                                    ' Runs even if the upload or download throws, so IsSyncronizing
                                    ' is cleared; SyncronizedDate only advances on success.
                                    .IsSyncronizing = False
                                    If .IsValidData Then oWopenTransaction.Update()
                                End With
                            End Try
                        End If
                        ' --- FIN DEL PROCESO DE SINCRONIZACIÓN DE PRODUCTOS, CATEGORÍAS Y PEDIDOS CON WOPEN ---
                    Next
                    ' --- DESASIGNACIÓN DEL OBJETO SDKMAIN ---
                    sdkMain = Nothing
                End If
            Next
        Catch ecfg As ConfigurationErrorsException
            ' --- CAPTURAMOS LOS ERRORES DE CONFIGURACIÓN ---
            My.Application.Log.WriteException(ecfg)
        Catch ex As Exception
            ' --- CAPTURA DE ERRORES GENERICOS ---
            My.Application.Log.WriteException(ex)
        End Try
    End Sub

    Public Sub WopenSyncronizationOnDemand()
        Try
            sdkMain = New clsMain
            If sdkMain IsNot Nothing Then
                ' --- LIMPIA EL EVENT LOG PARA QUE QUEDEN MÁXIMO 7 DÍAS DE LOG ---
                Dim sSQLString As String
                If Xengine.Datalayer.DBEngine = Xengine.clsConst.DBEngines.ACCESS Then
                    sSQLString = "DELETE FROM engEventLog WHERE SourceProcessName = 'WopenSyncProcess' AND DATEDIFF('d', EventDate, NOW()) > 7"
                Else
                    sSQLString = "DELETE FROM engEventLog WHERE SourceProcessName = 'WopenSyncProcess' AND DATEDIFF(day, EventDate, GETDATE()) > 7"
                End If
                Xengine.Datalayer.ExecuteNonQuery(sSQLString)

                ' --- INICIO DEL PROCESO DE SINCRONIZACIÓN DE PRODUCTOS Y PEDIDOS CON WOPEN ---
                Dim dbDataSource As Object = IIf(Xengine.Datalayer.DBEngine = Xengine.clsConst.DBEngines.ACCESS, Xengine.Datalayer.DataSource, String.Format("{0}\{1}", Xengine.Datalayer.DataSource, Xengine.Datalayer.InitialCatalog))
                ' --- TOMAR LA CONFIGURACIÓN DEL DBSERVER PARA EL CASO DE SQL ---
                Dim strSQL As String = "SELECT orgWOpen.URL, orgWOpen.WOpenUser, orgWOpen.WOpenPassword, orgWopen.PeriodSync," &
                        " orgBusinessEntity.BusinessEntityID, orgBusinessEntity.OfficialName" &
                        " FROM orgWOpen INNER JOIN orgBusinessEntity On orgWOpen.BusinessEntityID = orgBusinessEntity.BusinessEntityID" &
                        " WHERE orgBusinessEntity.DeletedOn Is NULL And orgBusinessEntity.IsOwned <> 0"
                Dim dtWopen As DataTable = sdkMain.GetDataTable(strSQL)
                For Each row As DataRow In dtWopen.Rows
                    ' --- TODO SE MANEJA POR EMPRESA, ES DECIR POR BANDERA DE PROPIA ---
                    Xengine.OwnedBusinessEntityID = row.Item("BusinessEntityID")
                    sdkMain.WopenUrl = row.Item("URL").ToString()
                    wopenUser = row.Item("WOpenUser").ToString()
                    wopenPassword = row.Item("WOpenPassword").ToString()
                    If Not IsDBNull(row.Item("PeriodSync")) Then wopenPeriodSync = row.Item("PeriodSync")
                    ' --- VALIDACIÓN DE LOS DATOS DE ACCESO A WOPEN ---
                    If String.IsNullOrEmpty(sdkMain.WopenUrl) Then SyncErrorHandler(New Exception(String.Format("Error de configuración: La URL de acceso a Wopen no está definida en la empresa: {0}.", row.Item("OfficialName"))))
                    If sdkMain.WopenUrl.Contains("/api/v1/") Then sdkMain.WopenUrl = sdkMain.WopenUrl.Replace("/api/v1/", String.Empty)
                    If sdkMain.WopenUrl.Contains("/api/v1") Then sdkMain.WopenUrl = sdkMain.WopenUrl.Replace("/api/v1", String.Empty)
                    If String.IsNullOrEmpty(wopenUser) Then SyncErrorHandler(New Exception(String.Format("Error de configuración Wopen: La cuenta de acceso no está definida en la empresa: {0}", row.Item("OfficialName"))))
                    If Not String.IsNullOrEmpty(wopenPassword) Then wopenPassword = Xengine.DecryptString(wopenPassword) Else SyncErrorHandler(New Exception(String.Format("Error de configuración Wopen: La contraseña de acceso no está definida en la empresa: {0}", row.Item("OfficialName"))))
                    ' --- BUSCAMOS EL PENÚLTIMO REGISTRO DE SINCRONIZACIÓN (PRODUCTOS) ---
                    Dim oWopenTransaction As WopenTransaction = sdkMain.ObtenerTransaccionWopenPorModuloId(PRODUCTS_MODULEID)
                    If oWopenTransaction Is Nothing Then
                        oWopenTransaction = sdkMain.CrearTransaccionWopen
                        With oWopenTransaction
                            .CreatedOn = Date.Now
                            .ModuleID = PRODUCTS_MODULEID
                            .SyncronizedDate = Date.Now
                            .IsSyncronizing = False
                            If .IsValidData Then .Insert()
                        End With
                        ' --- SI NO SE HALLÓ EL PRIMER REGISTRO DE SYNC, SE CREA UN REGISTRO NUEVO ---
                    Else
                        ' --- SI LA SINCRONIZACIÓN SE ENCUENTRA EN PROGRSO, SE SALE DEL PROCESO ---
                        If DateDiff(DateInterval.Minute, oWopenTransaction.SyncronizedDate, Now) > 5 Then
                            oWopenTransaction.IsSyncronizing = False
                            If oWopenTransaction.IsValidData Then oWopenTransaction.Update()
                        End If
                        ' Waits at most five 10-second pauses, about 50 seconds, re-reading the
                        ' record after each.
                        Dim iAttempts As Integer = 1
                        Do While oWopenTransaction.IsSyncronizing And iAttempts <= 5
                            System.Threading.Thread.Sleep(10000)
                            oWopenTransaction = sdkMain.ObtenerTransaccionWopenPorModuloId(PRODUCTS_MODULEID)
                            iAttempts += 1
                        Loop
                        ' Only this company is skipped; the remaining companies are still
                        ' processed.
                        If oWopenTransaction.IsSyncronizing Then
                            SyncMessageHandler("Se está llevando a cabo un proceso de sincronización previo, intente más tarde")
                            Continue For
                        End If
                    End If
                    ' --- SE REQUIERE PROBAR LA AUTENTICACIÓN PARA PODER SINCRONIZAR PRODUCTOS Y PEDIDOS ---
                    If WopenSyncronizationAuthetication() Then
                        ' --- LA AUTENTICACIÓN FUNCIONÓ, ASÍ QUE SE MARCA LA TRANSACCIÓN PARA ESTAR SINCRONIZANDO ---
                        With oWopenTransaction
                            .IsSyncronizing = True
                            If .IsValidData Then oWopenTransaction.Update()
                        End With
                        Try
                            ' --- INICIA EL PROCESO DE SINCRONIZACIÓN DE PRODUCTOS Y CATEGORÍAS A WOPEN ---
                            WopenSyncronizationCategoriesAndProductsUpload()
                            ' --- INICIA EL PROCESO DE SINCRONIZACIÓN DE PEDIDOS DE VENTA HACIA WOPEN ---
                            WopenSyncronizationOrdersDownload()
                            oWopenTransaction.SyncronizedDate = Date.Now
                        Finally
                            ' --- ACTUALIZACIONES DEL REGISTRO SINCRONIZACIÓN ---
                            With oWopenTransaction
                                .IsSyncronizing = False
                                If .IsValidData Then oWopenTransaction.Update()
                            End With
                        End Try
                    End If
                    ' --- FIN DEL PROCESO DE SINCRONIZACIÓN DE PRODUCTOS, CATEGORÍAS Y PEDIDOS CON WOPEN ---
                Next
            End If
            ' --- DESASIGNACIÓN DEL OBJETO SDKMAIN ---
            sdkMain = Nothing
        Catch ecfg As ConfigurationErrorsException
            ' --- CAPTURAMOS LOS ERRORES DE CONFIGURACIÓN ---
            My.Application.Log.WriteException(ecfg)
        Catch ex As Exception
            ' --- CAPTURA DE ERRORES GENERICOS ---
            My.Application.Log.WriteException(ex)
        End Try
    End Sub

    Private Function WopenSyncronizationAuthetication() As Boolean
        ' Uses the fields filled by the row loop, so call it only after they hold the current
        ' company's values.
        Return WopenSyncronizationAuthetication(sdkMain.WopenUrl, wopenUser, wopenPassword)
    End Function

    ''' <summary>
    ''' Returns True only when ConectarConWopen succeeds. Failures are logged through
    ''' SyncErrorHandler and never rethrown.
    ''' </summary>
    Public Function WopenSyncronizationAuthetication(url As String, user As String, password As String) As Boolean
        Dim _return As Boolean = False
        Try
            ' Replaces sdkMain with a new instance, and the upload and download that follow run on
            ' this one, the instance that just connected. Assigning the WithEvents field also
            ' moves the eError and eMessage handlers to it.
            sdkMain = New clsMain
            If sdkMain IsNot Nothing Then
                ' --- LA INICIALIZACIÓN SE REALIZA PORQUE LA CONEXIÓN CON WOPEN ES STATEFUL, ES DECIR NECESITA DE UN TOKEN PARA AUTENTICAR A OTRAS PETICIONES ---
                Dim wopenMsg As String = String.Empty
                ' The caller has already decrypted the stored password. Both credentials are
                ' encrypted again with SDKProSecurity.EncryptAES before connecting.
                If sdkMain.ConectarConWopen(String.Format("{0}/api/v1/authorizations", url), SDKProSecurity.EncryptAES(user), SDKProSecurity.EncryptAES(password), wopenMsg) Then
                    sdkMain.RegistrarEventoEnBitacora(PROCESS_NAME, "Prueba de conexión con Wopen exitosa", Enumeraciones.EvenTypeEnum.Información, 0)
                Else : Throw New Exception(String.Format("Error de prueba de conexión con Wopen: {0}", wopenMsg))
                End If
                ' Reached only after ConectarConWopen succeeds, because the Else branch throws.
                _return = True
            End If
        Catch ex As Exception
            ' --- HUBO UN PROBLEMA AL AUTENTICAR A WOPEN ---
            SyncErrorHandler(ex)
        End Try
        Return _return
    End Function

    Private Sub WopenSyncronizationCategoriesAndProductsUpload()
        ' Does nothing when sdkMain is Nothing.
        If sdkMain IsNot Nothing Then sdkMain.CargarProductosCategoriasAWopen()
    End Sub

    Private Sub WopenSyncronizationOrdersDownload()
        If sdkMain IsNot Nothing Then sdkMain.DescargarProcesarYSincronizarOrdenesWopen()
    End Sub

    ''' <summary>
    ''' MANEJO DE ERRORES EN LA SINCRONIZACIÓN
    ''' </summary>
    Private Sub SyncErrorHandler(ex As Exception) Handles sdkMain.eError
        ' Logged only when a session is open. The exception's HResult becomes the event
        ' code.
        If sdkMain IsNot Nothing Then sdkMain.RegistrarEventoEnBitacora(PROCESS_NAME, ex.Message, Enumeraciones.EvenTypeEnum.Problema, ex.HResult)
    End Sub

    ''' <summary>
    ''' MANEJO DE MENSAJES EN LA SINCRONIZACIÓN
    ''' </summary>
    Private Sub SyncMessageHandler(message As String) Handles sdkMain.eMessage
        ' Logged with the Información type, the same type used for a successful connection test.
        sdkMain.RegistrarEventoEnBitacora(PROCESS_NAME, message, Enumeraciones.EvenTypeEnum.Información, 0)
    End Sub

End Class
