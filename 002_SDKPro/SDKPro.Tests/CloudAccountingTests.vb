Public Class CloudAccountingTests

    <Fact>
    Public Sub GetJournalEntryTypesRefreshesTheSessionAndAddsTheNewTypes()
        Using db As New CompanyDatabase(),
              cloud As New Loopback(New Dictionary(Of String, String) From {
                  {"/ctinube/token", "{""Access_Token"":""at-1"",""ID_Token"":""id-1"",""Refresh_Token"":""rt-1"",""Refresh_Token_Expires_In"":86400}"},
                  {"/journal-entry-types", "[{""Id"":""9"",""Code"":""EG"",""Name"":""Egresos""},{""Id"":""1"",""Code"":""DI"",""Name"":""Diario""}]"}})
            db.Db.ExecuteNonQuery("INSERT INTO engParameter VALUES ('CloudAccountingEnvironment', '0'), ('CloudAccountingUrlLogin', @p0), ('CloudAccountingUrlGetAccountTypes', @p1)",
                                  cloud.Url & "/{0}/token", cloud.Url & "/journal-entry-types{0}")
            db.Db.ExecuteNonQuery("INSERT INTO orgCloudAccounting (BusinessEntityID, RefreshToken, RefreshTokenExpiresIn, CreatedOn, InstanceId, CompanyId, IsActive) VALUES (1, 'rt-0', 86400, @p0, 'I1', 'C1', 1)", Now)
            db.Db.ExecuteNonQuery("INSERT INTO engRefCombo (CboGroupName, ItemData, ItemValue) VALUES ('AccountingTipoPoliza', 1, 'Diario')")
            Dim contabilidad As New SDKProCloudAccounting(1) With {.ConnectionString = db.ConnectionString}
            Dim errors As New List(Of String)
            AddHandler contabilidad.eError, Sub(ex) errors.Add(ex.Message)

            contabilidad.GetJournalEntryTypes()

            Assert.Empty(errors)
            Assert.Contains("refresh_token=rt-0", cloud.Requests(0).Body)
            Assert.Equal("Bearer at-1", cloud.Requests(1).Headers("Authorization"))
            Assert.Equal("C1", cloud.Requests(1).Headers("CompanyId"))
            Assert.Equal("rt-1", db.Scalar("SELECT RefreshToken FROM orgCloudAccounting"))
            Assert.Equal("Egresos|EG|2", db.Scalar("SELECT ItemValue || '|' || Custom1 || '|' || CAST(ItemData AS INTEGER) FROM engRefCombo WHERE ComboID = 2"))
            Assert.Equal(2L, db.Scalar("SELECT COUNT(*) FROM engRefCombo"))
        End Using
    End Sub

End Class
