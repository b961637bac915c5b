' Does the host's part for 002 and 005: opens an SDK session from the SDK's own settings (SDKPro.dll.config
' beside SDKPro.dll, naming a DB.ini), lists the owned companies and looks up a customer through SDKPro, and adds
' and finds it through SDKProPremium's facade. With --demo, or when no SDKPro.dll.config exists, it first writes a small
' company file (SQLite, opened as the ERP's Access file), its DB.ini and SDKPro.dll.config here, and sets the ERP's folder
' (the registry value DirectorioBase) to this one.
Module Program
    Sub Main(args As String())
        Dim dir = AppDomain.CurrentDomain.BaseDirectory
        If args.Contains("--demo") OrElse Not File.Exists(Path.Combine(dir, "SDKPro.dll.config")) Then CreateDemo(dir)

        Dim premium As New SDKProPremium.clsMain()
        AddHandler premium.eError, Sub(ex) Console.WriteLine("Error: " & ex.Message)
        Using sdk = premium.SDKComercialPro
            For Each empresa In sdk.EmpresasPropietarias
                Console.WriteLine("Empresa propietaria {0}: {1}", empresa.Key, empresa.Value)
            Next

            Dim id = sdk.ObtenerIDEmpresaPorCodigo("C001")
            If id = 0 Then
                Console.WriteLine("fAltaCteProv C001: {0}", premium.fAltaCteProv(id, New SDKPro.Models.ProPremium.ClienteProveedor With {
                    .cCodigoCliente = "C001", .cRazonSocial = "Cliente Uno", .cRFC = "CUN010101AA1", .cTipoCliente = 1}))
            End If
            Dim nombre As String = Nothing
            Console.WriteLine("fBuscaCteProv C001: {0}", premium.fBuscaCteProv("C001"))
            premium.fLeeDatoCteProv("OfficialName", nombre, 0)
            Console.WriteLine("Cliente C001: {0}; por RFC CUN010101AA1: ID {1}", nombre, sdk.ObtenerIDEmpresaPorRFC("CUN010101AA1"))
        End Using
    End Sub

    Private Sub CreateDemo(dir As String)
        Dim file = Path.Combine(dir, "empresa.mdb"), ini = Path.Combine(dir, "DB.ini")
        IO.File.WriteAllBytes(file, New Byte() {})
        Dim db As New ORM.Konnector(New ORM.Connections.DBAccessConnection With {.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & file})
        For Each statement In {
            "CREATE TABLE orgBusinessEntity (BusinessEntityID INTEGER PRIMARY KEY AUTOINCREMENT, BusinessEntityKey TEXT, OfficialName TEXT, CompanyTypeName TEXT, BusinessEntityTypeID INTEGER, CategoryTypeID INTEGER, CountryID INTEGER, LanguageID INTEGER, PathLogo TEXT, PublicoEnGeneral BOOLEAN, IsOwned INTEGER, CreatedBy INTEGER, CreatedOn DATETIME, DeletedOn DATETIME)",
            "INSERT INTO orgBusinessEntity (BusinessEntityID, OfficialName, IsOwned) VALUES (1, 'Mi Empresa SA', 1)",
            "CREATE TABLE orgIdentificationKey (IdentificationKeyID INTEGER PRIMARY KEY AUTOINCREMENT, BusinessEntityID INTEGER, IdentificationTypeID INTEGER, IdentificationName TEXT, IdentificationValue TEXT, IsMainIdentification BOOLEAN, CreatedOn DATETIME, CreatedBy INTEGER)",
            "CREATE TABLE orgBusinessEntityMainInfo (BusinessEntityID INTEGER PRIMARY KEY, OfficialNumber TEXT, BusinessEntityEmail TEXT, AddressFiscalZipCode TEXT)",
            "CREATE TABLE orgCustomer (CustomerID INTEGER PRIMARY KEY AUTOINCREMENT, OwnedBusinessEntityID INTEGER, BusinessEntityID INTEGER, CustomerTypeID INTEGER, CurrencyID INTEGER, TaxTypeID INTEGER, CreditLimit DOUBLE, SalesUp BOOLEAN, CreatedBy INTEGER, CreatedOn DATETIME, DeletedOn DATETIME)",
            "CREATE TABLE orgSupplier (SupplierID INTEGER PRIMARY KEY AUTOINCREMENT, BusinessEntityID INTEGER)",
            "CREATE TABLE engParameter ([Key] TEXT, [Value] TEXT)",
            "CREATE TABLE engEventLog (EventLogID INTEGER PRIMARY KEY AUTOINCREMENT, SourceProcessName TEXT, EventID INTEGER, EventDate DATETIME, EventTypeID INTEGER, EventDescription TEXT)",
            "INSERT INTO engParameter VALUES ('CurrencyID', '1'), ('CountryID', '412'), ('LanguageID', '3')"}
            db.ExecuteNonQuery(statement)
        Next
        IO.File.WriteAllLines(ini, {"[RecentDatasources]", "DS1=1", "[DB1]", "DBEngine=1", "DataSource=" & file, "InitialCatalog=", "User=", "Password="})
        IO.File.WriteAllText(Path.Combine(dir, "SDKPro.dll.config"), "<configuration><configSections><section name=""SDKProDbIniStartUp"" " &
            "type=""System.Configuration.IgnoreSection, System.Configuration, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a""/>" &
            "</configSections><SDKProDbIniStartUp fileName=""" & ini & """/></configuration>")
        ' The ERP's folder, where the SDK finds its licence helper SDKPro.CommonRA.exe (under Mono HKLM is the file store /etc/mono/registry).
        Using erp = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\Computación en Acción, SA CV\LORLEREL I COMERCIAL SP")
            erp.SetValue("DirectorioBase", dir.TrimEnd(Path.DirectorySeparatorChar))
        End Using
    End Sub
End Module
