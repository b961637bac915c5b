''' <summary>
''' A clsMain session opened on the company file takes owned company 1 as its entity, lists it by ID
''' and name, and reads defaults such as CountryID 412. A file that does not exist makes the
''' constructor throw with a fixed message.
''' </summary>
Public Class SessionTests

    <Fact>
    Public Sub ASessionOnTheCompanyFileListsTheOwnedCompanies()
        Using db As New CompanyDatabase(), sdk As New clsMain(db.ConnectionString)
            Assert.Equal(1L, CLng(sdk.gXengine.OwnedBusinessEntityID))
            Dim empresa = sdk.EmpresasPropietarias.Single()
            Assert.Equal(1L, empresa.Key)
            Assert.Equal("Mi Empresa SA", empresa.Value)
            Assert.Equal("412", sdk.GetDefaultParameter("CountryID"))
        End Using
    End Sub

    <Fact>
    Public Sub ASessionOnAMissingFileIsRefused()
        Dim ex = Assert.ThrowsAny(Of Exception)(Function() New clsMain("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=/nonexistent/empresa.mdb"))
        Assert.Equal("No fue posible establecer la conexión con la base de datos", ex.Message)
    End Sub

End Class
