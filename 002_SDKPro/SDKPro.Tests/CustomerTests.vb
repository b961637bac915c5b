''' <summary>
''' Exercises customer and address creation against a fresh CompanyDatabase in each test, driving
''' clsMain through that database's connection string and checking the rows left behind with Scalar
''' queries. CrearCliente is checked for the company, main info and customer rows it writes and for
''' refusing a repeated code. CrearDireccion is checked for the main info and address name it
''' writes. Both objects are disposed by one Using block per test.
''' </summary>
Public Class CustomerTests

    <Fact>
    Public Sub CrearClienteWritesTheCompanyItsRfcAndTheCustomer()
        Using db As New CompanyDatabase(), sdk As New clsMain(db.ConnectionString)
            Dim id As Long
            Dim ok = sdk.CrearCliente(New Models.Pro.BusinessEntity With {.BusinessEntityKey = "C001", .OfficialName = "Cliente Uno", .OfficialNumber = "CUN010101AA1", .CreditLimit = 5000}, id)

            Assert.True(ok)
            Assert.Equal("Cliente Uno", db.Scalar("SELECT OfficialName FROM orgBusinessEntity WHERE BusinessEntityID = " & id))
            ' CrearCliente sets no CountryID itself; the test pins 412 as the value written while
            ' the company is created.
            Assert.Equal(412L, db.Scalar("SELECT CountryID FROM orgBusinessEntity WHERE BusinessEntityID = " & id))
            Assert.Equal("CUN010101AA1", db.Scalar("SELECT OfficialNumber FROM orgBusinessEntityMainInfo WHERE BusinessEntityID = " & id))
            ' The limit is copied from objEmpresa.CreditLimit onto the Customer row.
            Assert.Equal(5000.0, db.Scalar("SELECT CreditLimit FROM orgCustomer WHERE BusinessEntityID = " & id))
            ' The RFC lookup must find the same ID that CrearCliente returned through its ByRef
            ' argument.
            Assert.Equal(id, sdk.ObtenerIDEmpresaPorRFC("CUN010101AA1"))
        End Using
    End Sub

    <Fact>
    Public Sub ACustomerWithAKnownCodeAndRfcIsRefused()
        Using db As New CompanyDatabase(), sdk As New clsMain(db.ConnectionString)
            Dim cliente As New Models.Pro.BusinessEntity With {.BusinessEntityKey = "C001", .OfficialName = "Cliente Uno", .OfficialNumber = "CUN010101AA1"}
            Dim id As Long
            Dim message As String = Nothing
            sdk.CrearCliente(cliente, id)

            ' The repeated key is found first, so the second call throws inside the transaction,
            ' rolls back and returns False. Because message holds the exception text, a new line
            ' and its source, the check uses StartsWith.
            Assert.False(sdk.CrearCliente(cliente, id, message))
            Assert.StartsWith("La empresa con el código: C001 ya existe en el sistema!", message)
            ' The rollback leaves only the customer from the first call.
            Assert.Equal(1L, db.Scalar("SELECT COUNT(*) FROM orgCustomer"))
        End Using
    End Sub

    <Fact>
    Public Sub ACustomerWithAKnownCodeAndANewRfcIsRefused()
        Using db As New CompanyDatabase(), sdk As New clsMain(db.ConnectionString)
            Dim id As Long
            Dim message As String = Nothing
            sdk.CrearCliente(New Models.Pro.BusinessEntity With {.BusinessEntityKey = "C001", .OfficialName = "Cliente Uno", .OfficialNumber = "CUN010101AA1"}, id)

            ' A new name and RFC do not help, since the key check runs before the other checks and
            ' refuses the company.
            Assert.False(sdk.CrearCliente(New Models.Pro.BusinessEntity With {.BusinessEntityKey = "C001", .OfficialName = "Cliente Dos", .OfficialNumber = "CDO020202BB2"}, id, message))
            Assert.StartsWith("La empresa con el código: C001 ya existe en el sistema!", message)
            Assert.Equal(1L, db.Scalar("SELECT COUNT(*) FROM orgBusinessEntity WHERE BusinessEntityKey = 'C001'"))
        End Using
    End Sub

    <Fact>
    Public Sub AnAddressOfACompanyWithoutMainInfoWritesItsMainInfoWithTheFiscalCountry()
        Using db As New CompanyDatabase(), sdk As New clsMain(db.ConnectionString)
            ' Company 7 has no main info row, and the seeded country address row carries the zip
            ' code used by the address below.
            db.Db.ExecuteNonQuery("INSERT INTO orgBusinessEntity (BusinessEntityID, OfficialName) VALUES (7, 'Cliente Siete');
                INSERT INTO engRefCountryAddress VALUES (412, 'MEX', 'México', '06600', 'Ciudad de México', 'CMX', '01', '015', 'Cuauhtémoc')")

            Assert.True(sdk.CrearDireccion(New Models.Pro.Address With {.BusinessEntityID = 7, .AddressTypeID = 1, .Street = "Reforma", .ExtNumber = 10, .ZipCode = "06600"}))
            Assert.Equal("México", db.Scalar("SELECT AddressFiscalCountryName FROM orgBusinessEntityMainInfo WHERE BusinessEntityID = 7"))
        End Using
    End Sub

    <Fact>
    Public Sub ADeliveryAddressOfACustomerIsNamedEntrega()
        Using db As New CompanyDatabase(), sdk As New clsMain(db.ConnectionString)
            db.Db.ExecuteNonQuery("INSERT INTO engRefCountryAddress VALUES (412, 'MEX', 'México', '06600', 'Ciudad de México', 'CMX', '01', '015', 'Cuauhtémoc')")
            Dim id As Long
            sdk.CrearCliente(New Models.Pro.BusinessEntity With {.BusinessEntityKey = "C001", .OfficialName = "Cliente Uno", .OfficialNumber = "CUN010101AA1"}, id)

            ' Address type 2 on a company that is a customer is expected to be named Entrega.
            Assert.True(sdk.CrearDireccion(New Models.Pro.Address With {.BusinessEntityID = id, .AddressTypeID = 2, .Street = "Reforma", .ExtNumber = 10, .ZipCode = "06600"}))
            Assert.Equal("Entrega", db.Scalar("SELECT AddressName FROM OrgAddress WHERE BusinessEntityID = " & id))
        End Using
    End Sub

End Class
