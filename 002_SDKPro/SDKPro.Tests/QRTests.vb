''' <summary>
''' Tests SDKProQR's login against a Loopback server, with the QREndpoint parameter holding a URL
''' template; with environment 1, the request lands on /qr. A successful reply yields the token
''' inside encabezadoResp, and the request body names the FACTURAS_LOGIN_EMAIL process and the user.
''' When the parameter is missing or the status is not a success, QRLogin returns False and puts the
''' reason or the server's body in its last argument.
''' </summary>
Public Class QRTests

    <Fact>
    Public Sub QRLoginSendsTheLoginRequestAndReadsTheSessionToken()
        Using db As New CompanyDatabase(), server As New Loopback(200, "{""encabezadoResp"":{""codError"":""0"",""token"":""qr-tk""}}")
            db.Db.ExecuteNonQuery("INSERT INTO engParameter VALUES ('QREndpoint', @p0), ('QREnviroment', '1')", server.Url & "/qr{0}")
            Dim token As String = Nothing

            Assert.True(New SDKProQR(db.ConnectionString, 1).QRLogin("ID1", "usuario", "clave", token))
            Assert.Equal("qr-tk", token)
            Assert.Equal("/qr", server.Last.Path)
            Assert.Contains("""proceso"":""FACTURAS_LOGIN_EMAIL""", server.Last.Body)
            Assert.Contains("""usuario"":""usuario""", server.Last.Body)
        End Using
    End Sub

    <Fact>
    Public Sub QRLoginWithoutAnEndpointFailsWithTheReason()
        Dim outToken As String = Nothing
        Dim outError As String = Nothing

        Assert.False(New SDKProQR().QRLogin("ID1", "usuario", "clave", outToken, outError))
        Assert.Equal("No se ha configurado el parametro QREndpoint", outError)
    End Sub

    <Fact>
    Public Sub ARefusedQRLoginFailsWithTheServersAnswer()
        Using db As New CompanyDatabase(), server As New Loopback(401, "{""descError"":""credenciales""}")
            db.Db.ExecuteNonQuery("INSERT INTO engParameter VALUES ('QREndpoint', @p0), ('QREnviroment', '1')", server.Url & "/qr{0}")
            Dim outToken As String = Nothing
            Dim outError As String = Nothing

            Assert.False(New SDKProQR(db.ConnectionString, 1).QRLogin("ID1", "usuario", "clave", outToken, outError))
            Assert.Contains("{""descError"":""credenciales""}", outError)
        End Using
    End Sub

End Class
