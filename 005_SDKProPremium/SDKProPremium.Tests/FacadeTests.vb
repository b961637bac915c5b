''' <summary>
''' No database server runs here. Most facade jobs are run on a facade whose session is absent (built
''' without its constructor, the state New leaves when the SDK fails), through the checks the facade
''' makes before it reaches the SDK; a job whose result hangs on the SDK's answer runs on the 002 tests'
''' company file.
''' </summary>
Public Class FacadeTests
    Private ReadOnly Errors As New List(Of Exception)

    Private Function FacadeWithoutSession() As clsMain
        ' GetUninitializedObject runs no constructor and no field initializers, so every field of
        ' this facade is Nothing or zero, and only jobs that fail on their own checks can be
        ' tested with it.
        Dim facade = DirectCast(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(clsMain)), clsMain)
        ' The facade reports failures through eError rather than by throwing, so each test counts
        ' the exceptions collected here.
        AddHandler facade.eError, Sub(ex) Errors.Add(ex)
        Return facade
    End Function

    <Fact>
    Public Sub New_WithoutDbIni_PassesTheSdkFailureOn()
        ' Nor is there an ERP folder in the registry (002's example sets one) while the session opens.
        Using erp = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\\Computación en Acción, SA CV\\LORLEREL I COMERCIAL SP")
            Dim folder = erp.GetValue("DirectorioBase")
            ' Removing the value stops New from finding DB.ini through the registry. Passing False
            ' means a value that is already missing does not throw. Writing under LocalMachine
            ' needs administrator rights.
            erp.DeleteValue("DirectorioBase", False)
            Try
                Dim ex = Assert.ThrowsAny(Of Exception)(Function() New clsMain())
                Assert.Equal("No se encontró el archivo db.ini de Comercial SP", ex.Message)
            Finally
                ' This runs in Finally, so the machine's setting is restored even when an
                ' assertion fails.
                If folder IsNot Nothing Then erp.SetValue("DirectorioBase", folder)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub fAltaCteProv_UnknownCustomerType_IsRejected()
        Dim id As Long = 0
        Dim cte As New Global.SDKPro.Models.ProPremium.ClienteProveedor With {.cCodigoCliente = "C01", .cRazonSocial = "Cliente", .cTipoCliente = 4}

        ' Customer type 4 is not one of the accepted types. The result is -1, and id keeping its 0
        ' shows no company was written.
        Assert.Equal(-1, FacadeWithoutSession().fAltaCteProv(id, cte))
        Assert.Equal("El tipo cliente no es valido", Assert.Single(Errors).Message)
        Assert.Equal(0, id)
    End Sub

    <Fact>
    Public Sub fAltaCteProv_SupplierWithATakenCode_Fails()
        Using db As New CompanyDatabase()
            db.WriteConfig()
            Dim facade As New clsMain()
            AddHandler facade.eError, Sub(ex) Errors.Add(ex)
            Using facade.SDKComercialPro
                Dim id As Long = 0
                ' The first call creates customer C001 and must return 0, because the clash
                ' checked below depends on this record existing.
                Assert.Equal(0, facade.fAltaCteProv(id, New Global.SDKPro.Models.ProPremium.ClienteProveedor With {.cCodigoCliente = "C001", .cRazonSocial = "Cliente Uno", .cRFC = "CUN010101AA1", .cTipoCliente = 1}))

                Assert.Equal(-1, facade.fAltaCteProv(id, New Global.SDKPro.Models.ProPremium.ClienteProveedor With {.cCodigoCliente = "C001", .cRazonSocial = "Proveedor Uno", .cRFC = "PUN010101AA1", .cTipoCliente = 3}))
                ' The supplier reuses code C001, so the company lookup finds the customer and
                ' raises exactly one error. StartsWith allows for text after that message.
                Assert.StartsWith("La empresa con el código: C001 ya existe en el sistema!", Assert.Single(Errors).Message)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub fGuardaDireccion_WithoutAddressFound_Fails()
        Assert.Equal(-1, FacadeWithoutSession().fGuardaDireccion())
        Assert.Single(Errors)
    End Sub

    <Fact>
    Public Sub fEmitirDocumento_Failure_ReturnsOneNotMinusOne()
        ' For this job the failure code is 1, not the -1 that the other facade jobs return.
        Assert.Equal(1, FacadeWithoutSession().fEmitirDocumento("4", "A", 12, "secreto", ""))
        Assert.Single(Errors)
    End Sub

    <Fact>
    Public Sub fPosMovimiento_WithoutFilter_ReportsEmptyCollection()
        Dim facade = FacadeWithoutSession()
        Assert.Equal(-1, facade.fPosPrimerMovimiento())
        Assert.Equal(-1, facade.fPosMovimientoEOF())
        ' The messages are compared as an ordered array, so they must arrive in the order of the
        ' two calls.
        Assert.Equal({"No hay elementos en la colección", "La colección esta vacia"}, Errors.ConvertAll(Function(e) e.Message).ToArray())
    End Sub

    <Fact>
    Public Sub fRegresaExistencia_ImpossibleDate_FailsBeforeAskingTheSdk()
        ' The value 5 is a sentinel: it must be unchanged after the failure, which shows the
        ' output argument is not written.
        Dim existencia As Double = 5
        Assert.Equal(-1, FacadeWithoutSession().fRegresaExistencia("P01", "1", "2024", "13", "1", existencia))
        Assert.IsType(Of ArgumentOutOfRangeException)(Assert.Single(Errors))
        Assert.Equal(5, existencia)
    End Sub

    <Fact>
    Public Sub fRecuperaTipoProducto_WithoutProductFound_AsksForFBuscaProducto()
        Dim u, s, l, p, c As Boolean
        Assert.Equal(-1, FacadeWithoutSession().fRecuperaTipoProducto(u, s, l, p, c))
        Assert.StartsWith("No se encuentra el producto", Assert.Single(Errors).Message)
    End Sub
End Class
