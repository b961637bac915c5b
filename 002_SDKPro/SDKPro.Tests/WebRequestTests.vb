Imports System.Web.Script.Serialization

''' <summary>
''' Calls clsMain's shared request helpers directly, with no database or session, each against its
''' own Loopback.
''' </summary>
Public Class WebRequestTests

    <Fact>
    Public Sub PostRequestSendsTheJsonAndReturnsTheAnswer()
        Using server As New Loopback(200, "{""TokenBearer"":""abc123""}")
            Dim response As String = Nothing
            ' Arguments are the URL, the headers (none here), the body, the ByRef reply and the
            ' content type; a 200 answer makes the helper return True.
            Dim ok = clsMain.PostRequest(server.Url & "/api/v1/authorizations", Nothing, "{""email"":""a@b.mx""}", response, "application/json")

            Assert.True(ok)
            Assert.Equal("POST", server.Last.Method)
            Assert.Equal("/api/v1/authorizations", server.Last.Path)
            Assert.Equal("application/json", server.Last.ContentType)
            Assert.Equal("{""email"":""a@b.mx""}", server.Last.Body)
            ' The reply comes back as raw text, so callers deserialize it themselves.
            Assert.Equal("abc123", New JavaScriptSerializer().Deserialize(Of MarketplaceSchemas.Login.LoginResponse)(response).TokenBearer)
        End Using
    End Sub

    <Fact>
    Public Sub GetRequestSendsTheHeadersGiven()
        Using server As New Loopback(200, "[{""Id"":7,""Name"":""Ropa"",""Sku"":""R1""}]")
            ' A custom header such as versionPro goes out unchanged alongside Authorization.
            Dim headers As New WebHeaderCollection From {{"Authorization", "Bearer abc123"}, {"versionPro", "5"}}
            Dim response As String = Nothing

            Assert.True(clsMain.GetRequest(server.Url & "/api/v1/categories", headers, response))
            Assert.Equal("GET", server.Last.Method)
            Assert.Equal("Bearer abc123", server.Last.Headers("Authorization"))
            Assert.Equal("5", server.Last.Headers("versionPro"))
            Dim categories = New JavaScriptSerializer().Deserialize(Of List(Of MarketplaceSchemas.Category.CategoryModel))(response)
            Assert.Equal(7, categories.Single().Id)
        End Using
    End Sub

    <Fact>
    Public Sub GetRequestWithoutHeadersSendsTheContentTypeAndReturnsTheAnswer()
        Using server As New Loopback(200, "[]")
            Dim response As String = Nothing

            ' Even with no headers, the content type given is sent.
            Assert.True(clsMain.GetRequest(server.Url & "/api/v1/categories", Nothing, response, "application/json"))
            Assert.Equal("application/json", server.Last.ContentType)
            Assert.Equal("[]", response)
        End Using
    End Sub

    <Fact>
    Public Sub DeleteRequestSendsTheFormData()
        Using server As New Loopback(200, "{}")
            Dim response As String = Nothing

            ' A DELETE still sends its form body, here id=5.
            Assert.True(clsMain.DELETERequest(server.Url & "/journals", Nothing, "id=5", response))
            Assert.Equal("DELETE", server.Last.Method)
            Assert.Equal("id=5", server.Last.Body)
        End Using
    End Sub

    <Fact>
    Public Sub ARefusedRequestReturnsFalseWithTheServersAnswer()
        Using server As New Loopback(400, "{""error"":""credenciales""}")
            Dim response As String = Nothing

            ' A 400 makes the helper return False, yet the server's body still reaches the reply
            ' argument so that callers can report it.
            Assert.False(clsMain.PostRequest(server.Url & "/api/v1/authorizations", Nothing, "{}", response, "application/json"))
            Assert.Contains("{""error"":""credenciales""}", response)
        End Using
    End Sub

End Class
