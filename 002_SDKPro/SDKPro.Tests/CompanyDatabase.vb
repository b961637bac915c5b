Imports System.IO

''' <summary>
''' A company database in a file, opened as the ERP's file (Access) engine; off Windows the
''' Konnector stand-in opens it with SQLite. It holds the tables the tests touch, with one owned
''' company (ID 1). The 002 example writes its demo company with it, in a file of its own.
''' </summary>
Public Class CompanyDatabase
    Implements IDisposable

    ''' <summary>
    ''' Path of the database file; Ini is derived from it.
    ''' </summary>
    Public ReadOnly Property File As String
    Public ReadOnly Property ConnectionString As String
    Public ReadOnly Property Db As ORM.Konnector

    ''' <summary>
    ''' With no fileName, a unique name in the temp folder gives each test its own database.
    ''' </summary>
    Public Sub New(Optional fileName As String = Nothing)
        File = If(fileName, Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".mdb"))
        ' Creates the file, or truncates an existing one to zero bytes, so the path exists before
        ' the connection opens.
        IO.File.WriteAllBytes(File, New Byte() {})
        ' The SDK's sessions receive this same string from the tests, so clsMain and
        ' SDKProCloudAccounting open this very file.
        ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & File
        Db = New ORM.Konnector(New ORM.Connections.DBAccessConnection With {.ConnectionString = ConnectionString})
        ' Only the tables and seed rows the tests touch: owned company 1 with its RFC and
        ' certificate password row, and default parameters CurrencyID 1, CountryID 412 and
        ' LanguageID 3, which new customers inherit (CustomerTests expects CountryID 412).
        For Each statement In {
            "CREATE TABLE orgBusinessEntity (BusinessEntityID INTEGER PRIMARY KEY AUTOINCREMENT, BusinessEntityKey TEXT, OfficialName TEXT, CompanyTypeName TEXT, BusinessEntityTypeID INTEGER, CategoryTypeID INTEGER, CountryID INTEGER, LanguageID INTEGER, PathLogo TEXT, PublicoEnGeneral BOOLEAN, IsOwned INTEGER, CreatedBy INTEGER, CreatedOn DATETIME, DeletedOn DATETIME)",
            "INSERT INTO orgBusinessEntity (BusinessEntityID, OfficialName, IsOwned) VALUES (1, 'Mi Empresa SA', 1)",
            "CREATE TABLE orgIdentificationKey (IdentificationKeyID INTEGER PRIMARY KEY AUTOINCREMENT, BusinessEntityID INTEGER, IdentificationTypeID INTEGER, IdentificationName TEXT, IdentificationValue TEXT, IsMainIdentification BOOLEAN, CreatedOn DATETIME, CreatedBy INTEGER)",
            "CREATE TABLE orgBusinessEntityMainInfo (BusinessEntityID INTEGER PRIMARY KEY, OfficialNumber TEXT, BusinessEntityEmail TEXT, AddressFiscalZipCode TEXT, AddressFiscalCountryName TEXT)",
            "INSERT INTO orgBusinessEntityMainInfo (BusinessEntityID, OfficialNumber) VALUES (1, 'EMP010101AB1')",
            "CREATE TABLE orgAddressDetail (AddressDetailID INTEGER PRIMARY KEY AUTOINCREMENT, CountryCode TEXT, ZipCode TEXT, Street TEXT, ExtNumber TEXT, IntNumber TEXT)",
            "CREATE TABLE OrgAddress (AddressID INTEGER PRIMARY KEY AUTOINCREMENT, BusinessEntityID INTEGER, AddressDetailID INTEGER, AddressTypeID INTEGER, AddressName TEXT, IsMainAddress BOOLEAN)",
            "CREATE TABLE engRefCountryAddress (CountryID INTEGER, CountryCode TEXT, Pais TEXT, ZipCode TEXT, [State] TEXT, StateCode TEXT, CityCode TEXT, MunicipalityCode TEXT, Municipality TEXT)",
            "CREATE TABLE orgBusinessEntityCFD (BusinessEntityID INTEGER, CSDPassword TEXT)",
            "INSERT INTO orgBusinessEntityCFD VALUES (1, 'clave-csd')",
            "CREATE TABLE orgSupplier (SupplierID INTEGER PRIMARY KEY AUTOINCREMENT, BusinessEntityID INTEGER)",
            "CREATE TABLE orgCustomer (CustomerID INTEGER PRIMARY KEY AUTOINCREMENT, OwnedBusinessEntityID INTEGER, BusinessEntityID INTEGER, CustomerTypeID INTEGER, CurrencyID INTEGER, TaxTypeID INTEGER, CreditLimit DOUBLE, SalesUp BOOLEAN, CreatedBy INTEGER, CreatedOn DATETIME, DeletedOn DATETIME)",
            "CREATE TABLE engParameter ([Key] TEXT, [Value] TEXT)",
            "INSERT INTO engParameter VALUES ('CurrencyID', '1'), ('CountryID', '412'), ('LanguageID', '3')",
            "CREATE TABLE docDocument (DocumentID INTEGER PRIMARY KEY AUTOINCREMENT, AltID INTEGER, AltSystem TEXT, ModuleID INTEGER, DocumentTypeID INTEGER, DocRecipientID INTEGER, OwnedBusinessEntityID INTEGER, BusinessEntityID INTEGER, CurrencyID INTEGER, DepotID INTEGER, FolioPrefix TEXT, Folio TEXT, SubTotal DOUBLE, TotalTax DOUBLE, TotalRetention DOUBLE, Total DOUBLE, DeletedOn DATETIME)",
            "CREATE TABLE docDocumentCFD (DocumentID INTEGER, Anexo20Ver TEXT, FormaPago TEXT, MetodoPago TEXT)",
            "CREATE TABLE engModule (ModuleID INTEGER PRIMARY KEY)",
            "CREATE TABLE engModuleParameter (ModuleID INTEGER, ParameterKey TEXT, [Value] TEXT)",
            "CREATE TABLE vwLBSDocumentMainParameters (ModuleID INTEGER, DocumentTypeID INTEGER, DocRecipient INTEGER, StockAffectation INTEGER)",
            "CREATE TABLE engDocumentFolio (DocumentFolioID INTEGER PRIMARY KEY AUTOINCREMENT, OwnedBusinessEntityID INTEGER, ModuleID INTEGER, DepotID INTEGER, Serie TEXT, DocNumberFrom INTEGER, DocNumberTo INTEGER)",
            "CREATE TABLE engRefCurrency (CurrencyID INTEGER PRIMARY KEY, DeletedOn DATETIME)",
            "CREATE TABLE orgWOpen (BusinessEntityID INTEGER, URL TEXT, WOpenUser TEXT, WOpenPassword TEXT, PeriodSync INTEGER)",
            "CREATE TABLE engDramelinTransaction (TransactionID INTEGER PRIMARY KEY AUTOINCREMENT, ModuleID INTEGER, SyncronizedDate DATETIME, CreatedOn DATETIME, IsSyncronizing BOOLEAN)",
            "CREATE TABLE orgCloudAccounting (CloudAccountingID INTEGER PRIMARY KEY AUTOINCREMENT, BusinessEntityID INTEGER, IdToken TEXT, IdTokenExpiresIn INTEGER, RefreshToken TEXT, RefreshTokenExpiresIn INTEGER, CreatedOn DATETIME, InstanceId TEXT, CompanyId TEXT, IsActive BOOLEAN)",
            "CREATE TABLE engRefCombo (ComboID INTEGER PRIMARY KEY AUTOINCREMENT, CboGroupName TEXT, ItemData DOUBLE, ItemValue TEXT, CboOrder DOUBLE, UserEditable BOOLEAN, Custom1 TEXT, Custom2 TEXT, CreatedOn DATETIME, CreatedBy INTEGER, DeletedOn DATETIME)",
            "CREATE TABLE engEventLog (EventLogID INTEGER PRIMARY KEY AUTOINCREMENT, SourceProcessName TEXT, EventID INTEGER, EventDate DATETIME, EventTypeID INTEGER, EventDescription TEXT)",
            "CREATE TABLE docDocumentItem (DocumentItemID INTEGER PRIMARY KEY AUTOINCREMENT, DocumentID INTEGER, UnitPrice DOUBLE, Quantity DOUBLE, DiscountPerc DOUBLE, TaxPerc DOUBLE, RetentionPerc DOUBLE)"}
            ' Runs each statement on its own, in list order, so every INSERT follows its CREATE
            ' TABLE.
            Db.ExecuteNonQuery(statement)
        Next
    End Sub

    ''' <summary>
    ''' Writes this database's DB.ini and, beside the SDK, the SDKPro.dll.config that names it (read by
    ''' the SDK's sessions) and lists it for the Wopen sync (read through the configuration system).
    ''' Dispose deletes both. The tests run one at a time (xunit.runner.json), as the config and the registry are shared.
    ''' </summary>
    Public Sub WriteConfig()
        ' Lists one recent data source, DB1, with DBEngine=1 and this file as DataSource; catalog,
        ' user and password are left blank.
        IO.File.WriteAllLines(Ini, {"[RecentDatasources]", "DS1=1", "[DB1]", "DBEngine=1", "DataSource=" & File, "InitialCatalog=", "User=", "Password="})
        ' SDKProDbIniStartUp is declared as an IgnoreSection, so the configuration system skips it
        ' while its fileName points at the ini. wopenConfigurations lists this database under the
        ' data source name empresa.
        IO.File.WriteAllText(Config, "<configuration><configSections>" &
            "<section name=""SDKProDbIniStartUp"" type=""" & GetType(Configuration.IgnoreSection).AssemblyQualifiedName & """/>" &
            "<section name=""wopenConfigurations"" type=""" & GetType(DormeZa.WopenConfiguration.RegisterWopenConfigurationSection).AssemblyQualifiedName & """/>" &
            "</configSections><SDKProDbIniStartUp fileName=""" & Ini & """/>" &
            "<wopenConfigurations><databases><database dataSource=""empresa"" connString=""" & ConnectionString & """/></databases></wopenConfigurations></configuration>")
    End Sub

    ''' <summary>
    ''' Sits beside the database with an .ini extension; for example, abc.mdb gives abc.ini.
    ''' </summary>
    Private ReadOnly Property Ini As String
        Get
            Return Path.ChangeExtension(File, ".ini")
        End Get
    End Property
    ''' <summary>
    ''' Computed from the base directory, not from File, so every instance writes and deletes the
    ''' same config.
    ''' </summary>
    Private ReadOnly Property Config As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SDKPro.dll.config")

    ''' <summary>
    ''' Returns the provider's value as is; counts and integer columns come back as Long, hence the
    ''' tests' 2L and 412L.
    ''' </summary>
    Public Function Scalar(sql As String) As Object
        Return Db.ExecuteScalar(sql)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The ini exists only after WriteConfig, so only an instance that wrote the shared config
        ' deletes it. File.Delete does nothing for a missing file.
        If IO.File.Exists(Ini) Then
            IO.File.Delete(Config)
            IO.File.Delete(Ini)
        End If
        IO.File.Delete(File)
    End Sub
End Class
