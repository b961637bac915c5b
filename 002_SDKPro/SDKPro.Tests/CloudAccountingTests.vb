''' <summary>
''' Exercises SDKProCloudAccounting against a Loopback server that serves both the login endpoint
''' and the journal API, with a CompanyDatabase holding the URL parameters, the stored refresh token
''' and the journals. Each test seeds engParameter with URL templates built from the server's Url
''' and seeds orgCloudAccounting with refresh token rt-0 for company C1. It then calls one SDK
''' method and checks both the requests the server recorded and the rows left behind. Failures and
''' progress reach the tests only through the eError and eMessage events they subscribe to.
''' </summary>
Public Class CloudAccountingTests

    <Fact>
    Public Sub GetJournalEntryTypesRefreshesTheSessionAndAddsTheNewTypes()
        Using db As New CompanyDatabase(),
              cloud As New Loopback(New Dictionary(Of String, String) From {
                  {"/ctinube/token", "{""Access_Token"":""at-1"",""ID_Token"":""id-1"",""Refresh_Token"":""rt-1"",""Refresh_Token_Expires_In"":86400}"},
                  {"/journal-entry-types", "[{""Id"":""9"",""Code"":""EG"",""Name"":""Egresos""},{""Id"":""1"",""Code"":""DI"",""Name"":""Diario""}]"}})
            ' The login template is Url/{0}/token and the reply is keyed on /ctinube/token, so
            ' with environment '0' the SDK fills the slot with that segment; the entry-types
            ' template puts its slot at the end instead.
            db.Db.ExecuteNonQuery("INSERT INTO engParameter VALUES ('CloudAccountingEnvironment', '0'), ('CloudAccountingUrlLogin', @p0), ('CloudAccountingUrlGetAccountTypes', @p1)",
                                  cloud.Url & "/{0}/token", cloud.Url & "/journal-entry-types{0}")
            ' rt-0 is what the refresh request must send; CreatedOn is now, so the stored token is
            ' within its 86400-second lifetime.
            db.Db.ExecuteNonQuery("INSERT INTO orgCloudAccounting (BusinessEntityID, RefreshToken, RefreshTokenExpiresIn, CreatedOn, InstanceId, CompanyId, IsActive) VALUES (1, 'rt-0', 86400, @p0, 'I1', 'C1', 1)", Now)
            ' The existing Diario row takes ComboID 1; of the two types returned, only Egresos is
            ' added, so it lands at ComboID 2 and the count ends at 2.
            db.Db.ExecuteNonQuery("INSERT INTO engRefCombo (CboGroupName, ItemData, ItemValue) VALUES ('AccountingTipoPoliza', 1, 'Diario')")
            Dim contabilidad As New SDKProCloudAccounting(1) With {.ConnectionString = db.ConnectionString}
            Dim errors As New List(Of String)
            ' eError is the only failure channel, so an empty list means both calls succeeded.
            AddHandler contabilidad.eError, Sub(ex) errors.Add(ex.Message)

            contabilidad.GetJournalEntryTypes()

            Assert.Empty(errors)
            ' Request 0 is the token refresh, with the stored token in its form body; request 1 is
            ' the entry-types call, carrying the new access token and the company id as headers.
            Assert.Contains("refresh_token=rt-0", cloud.Requests(0).Body)
            Assert.Equal("Bearer at-1", cloud.Requests(1).Headers("Authorization"))
            Assert.Equal("C1", cloud.Requests(1).Headers("CompanyId"))
            ' The refresh reply's rt-1 replaces rt-0 in the table.
            Assert.Equal("rt-1", db.Scalar("SELECT RefreshToken FROM orgCloudAccounting"))
            ' The new type keeps its Code in Custom1 and gets ItemData 2, the next number after
            ' the existing 1, rather than its cloud Id 9.
            Assert.Equal("Egresos|EG|2", db.Scalar("SELECT ItemValue || '|' || Custom1 || '|' || CAST(ItemData AS INTEGER) FROM engRefCombo WHERE ComboID = 2"))
            Assert.Equal(2L, db.Scalar("SELECT COUNT(*) FROM engRefCombo"))
        End Using
    End Sub

    Private Const IdToken As String = "eyJhbGciOiJub25lIiwidHlwIjoiSldUIn0.eyJleHRlbnNpb25fQnJpdGVWZXhJRCI6IkwxIn0."

    ''' <summary>
    ''' Journal tables with one unsent journal (ID 1, number 5), an active company and the cloud URLs:
    ''' login and entry types at cloudUrl, journals at journalsUrl.
    ''' </summary>
    Private Shared Sub AddJournalTables(db As CompanyDatabase, cloudUrl As String, journalsUrl As String)
        ' Adds the journal tables to the CompanyDatabase schema, plus an existing entry type whose
        ' Custom1 is '3'.
        For Each statement In {
            "CREATE TABLE accPoliza (PolizaID INTEGER PRIMARY KEY AUTOINCREMENT, Tipo INTEGER, Num INTEGER, Fecha DATETIME, Concepto TEXT, Ejercicio INTEGER, Periodo INTEGER, Diario INTEGER, DeletedOn DATETIME, SynchronizedOn DATETIME, CloudAccountingID TEXT)",
            "CREATE TABLE AccPolizaTransaccion (PolizaTransaccionID INTEGER PRIMARY KEY AUTOINCREMENT, PolizaID INTEGER, Debe DOUBLE, Haber DOUBLE, NumCtaAlias TEXT, AccountingCatalogID INTEGER, CostCenterID INTEGER, Concepto TEXT, Referencia TEXT, Diario INTEGER)",
            "CREATE TABLE vwAccPolizaComprobantes (PolizaID INTEGER, UUID TEXT)",
            "CREATE TABLE engRefAccountingCatalog (AccountingCatalogID INTEGER PRIMARY KEY, AliasAccountNumber TEXT, CloudAccountingID TEXT)",
            "INSERT INTO engRefCombo (CboGroupName, ItemData, ItemValue, Custom1) VALUES ('AccountingTipoPoliza', 1, 'Diario', '3')"}
            db.Db.ExecuteNonQuery(statement)
        Next
        ' Login and entry types share cloudUrl, while journals may point at a second server, so a
        ' test can make only the journal calls fail.
        db.Db.ExecuteNonQuery("INSERT INTO engParameter VALUES ('CloudAccountingEnvironment', '0'), ('CloudAccountingUrlLogin', @p0), ('CloudAccountingUrlJournalEntryTypes', @p1), ('CloudAccountingUrlJournals', @p2)",
                              cloudUrl & "/{0}/token", cloudUrl & "/journal-entry-types{0}", journalsUrl & "/journals{0}")
        db.Db.ExecuteNonQuery("INSERT INTO orgCloudAccounting (BusinessEntityID, RefreshToken, RefreshTokenExpiresIn, CreatedOn, InstanceId, CompanyId, IsActive) VALUES (1, 'rt-0', 86400, @p0, 'I1', 'C1', 1)", Now)
        ' First row of an AUTOINCREMENT table, so PolizaID 1, the ID the tests pass to
        ' PostJournals; CloudAccountingID starts NULL.
        db.Db.ExecuteNonQuery("INSERT INTO accPoliza (Tipo, Num, Fecha, Concepto, Ejercicio, Periodo) VALUES (1, 5, @p0, 'Venta', 2024, 1)", New Date(2024, 1, 15))
    End Sub

    ''' <summary>
    ''' Same shape as the first test's reply, with IdToken as the ID token.
    ''' </summary>
    Private Const TokenReply As String = "{""Access_Token"":""at-1"",""ID_Token"":""" & IdToken & """,""Refresh_Token"":""rt-1"",""Refresh_Token_Expires_In"":86400}"

    <Fact>
    Public Sub PostJournalsSendsALineWithNoDebitOrCreditAsZero()
        Using db As New CompanyDatabase(),
              cloud As New Loopback(New Dictionary(Of String, String) From {
                  {"/ctinube/token", TokenReply}, {"/journal-entry-types", "[]"}, {"/journals", "{""Id"":""j-1"",""Number"":5}"}})
            AddJournalTables(db, cloud.Url, cloud.Url)
            ' One line debits 100 and one has both Debe and Haber at 0; the sent Import values
            ' must be 100 then 0.
            db.Db.ExecuteNonQuery("INSERT INTO AccPolizaTransaccion (PolizaID, Debe, Haber, NumCtaAlias) VALUES (1, 100, 0, '101-01-000'), (1, 0, 0, '102-01-000')")
            Dim contabilidad As New SDKProCloudAccounting(1) With {.ConnectionString = db.ConnectionString}

            contabilidad.PostJournals("1")

            ' The last request is the journal POST; its body is read back into the SDK's POST
            ' model.
            Dim sent = New Web.Script.Serialization.JavaScriptSerializer().Deserialize(Of SDKPro.Models.CloudAccounting.POST.Journal)(cloud.Last.Body)
            Assert.Equal({100.0, 0.0}, sent.Movements.Select(Function(m) m.Import).ToArray())
            ' The Id from the reply, j-1, is stored on the journal row.
            Assert.Equal("j-1", db.Scalar("SELECT CloudAccountingID FROM accPoliza"))
        End Using
    End Sub

    <Fact>
    Public Sub PostJournalsForgetsTheCloudIdOfAJournalDeletedButNotPostedAgain()
        Using db As New CompanyDatabase(),
              cloud As New Loopback(New Dictionary(Of String, String) From {{"/ctinube/token", TokenReply}, {"/journals/j-old", "{}"}})
            AddJournalTables(db, cloud.Url, cloud.Url)
            ' The journal already has a cloud ID; the server answers only /journals/j-old, so the
            ' POST to /journals that follows gets a 404.
            db.Db.ExecuteNonQuery("UPDATE accPoliza SET CloudAccountingID = 'j-old'")
            Dim contabilidad As New SDKProCloudAccounting(1) With {.ConnectionString = db.ConnectionString}

            contabilidad.PostJournals("1")

            ' After the token refresh, the old cloud journal is deleted first and the POST is
            ' tried second.
            Assert.Equal({"DELETE", "POST"}, cloud.Requests.Skip(1).Select(Function(r) r.Method).ToArray())
            ' The delete succeeded and the POST was refused, so the stored cloud ID is cleared.
            Assert.Equal(DBNull.Value, db.Scalar("SELECT CloudAccountingID FROM accPoliza"))
        End Using
    End Sub

    <Fact>
    Public Sub PostJournalsDoesNotCountAJournalWhoseCloudDeleteFails()
        Using db As New CompanyDatabase(),
              cloud As New Loopback(New Dictionary(Of String, String) From {{"/ctinube/token", TokenReply}}),
              journals As New Loopback(400, "{""Detail"":""No existe"",""Title"":""Bad Request""}")
            AddJournalTables(db, cloud.Url, journals.Url)
            db.Db.ExecuteNonQuery("UPDATE accPoliza SET CloudAccountingID = 'j-old'")
            Dim contabilidad As New SDKProCloudAccounting(1) With {.ConnectionString = db.ConnectionString}
            Dim messages As New List(Of String), errors As New List(Of String)
            AddHandler contabilidad.eMessage, Sub(m) messages.Add(m)
            AddHandler contabilidad.eError, Sub(ex) errors.Add(ex.Message)

            contabilidad.PostJournals("1")

            Assert.Equal("DELETE", journals.Last.Method)
            ' No success message is raised, and the error reports that no journal was
            ' synchronized.
            Assert.Empty(messages)
            Assert.Contains(errors, Function(e) e.StartsWith("No fue posible sincronizar ninguna poliza"))
        End Using
    End Sub

End Class
