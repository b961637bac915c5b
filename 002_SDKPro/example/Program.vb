' Does the host's part for 002 and 005: opens an SDK session from the SDK's own settings (SDKPro.dll.config
' beside SDKPro.dll, naming a DB.ini), lists the owned companies and looks up a customer through SDKPro, and adds
' and finds it through SDKProPremium's facade. With --demo, or when no SDKPro.dll.config exists, it first writes the
' tests' company file (SQLite, opened as the ERP's Access file), its DB.ini and SDKPro.dll.config here, and sets the
' ERP's folder (the registry value DirectorioBase) to this one.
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
        ' The company file the 002 tests use (their CompanyDatabase), its DB.ini and SDKPro.dll.config here.
        Call New CompanyDatabase(Path.Combine(dir, "DB.mdb")).WriteConfig()
        ' The ERP's folder, where the SDK finds its licence helper SDKPro.CommonRA.exe (under Mono HKLM is the file store /etc/mono/registry).
        Using erp = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\Computación en Acción, SA CV\LORLEREL I COMERCIAL SP")
            erp.SetValue("DirectorioBase", dir.TrimEnd(Path.DirectorySeparatorChar))
        End Using
    End Sub
End Module
