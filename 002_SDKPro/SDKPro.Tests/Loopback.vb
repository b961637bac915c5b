Imports System.IO
Imports System.Net.Sockets

''' <summary>
''' A web server on 127.0.0.1 that answers each request with the reply given for its path (or the
''' one reply given for all), and keeps what it received.
''' </summary>
Public Class Loopback
    Implements IDisposable

    ''' <summary>
    ''' One request as received; Headers keeps the listener's collection, so tests read values by
    ''' name.
    ''' </summary>
    Public Class Received
        Public Property Method As String
        Public Property Path As String
        Public Property Body As String
        Public Property ContentType As String
        Public Property Headers As Specialized.NameValueCollection
    End Class

    Private ReadOnly _listener As New HttpListener()
    Private ReadOnly _status As Integer
    Private ReadOnly _replies As Dictionary(Of String, String)
    Public ReadOnly Property Url As String
    Public ReadOnly Property Requests As New List(Of Received)

    ''' <summary>
    ''' Gives every path the same body and status through the "*" key.
    ''' </summary>
    Public Sub New(status As Integer, reply As String)
        Me.New(New Dictionary(Of String, String) From {{"*", reply}}, status)
    End Sub

    ''' <summary>
    ''' status applies to matched paths only; unmatched paths get 404.
    ''' </summary>
    Public Sub New(replies As Dictionary(Of String, String), Optional status As Integer = 200)
        _replies = replies
        _status = status
        ' Port 0 lets the OS choose a free port, which is read back and released before
        ' HttpListener binds it.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Url = "http://127.0.0.1:" & port
        _listener.Prefixes.Add(Url & "/")
        _listener.Start()
        ' Waits for one request at a time; Answer re-arms the wait before handling each one.
        _listener.BeginGetContext(AddressOf Answer, Nothing)
    End Sub

    ''' <summary>
    ''' Throws if nothing has been received yet.
    ''' </summary>
    Public ReadOnly Property Last As Received
        Get
            Return Requests.Last()
        End Get
    End Property

    Private Sub Answer(ar As IAsyncResult)
        Dim ctx As HttpListenerContext
        ' EndGetContext throws once Dispose has closed the listener, which ends the chain of
        ' waits.
        Try
            ctx = _listener.EndGetContext(ar)
        Catch ex As Exception
            Return
        End Try
        _listener.BeginGetContext(AddressOf Answer, Nothing)
        Dim path = ctx.Request.Url.AbsolutePath
        ' Callbacks run on pool threads, so additions are serialized.
        SyncLock Requests
            Requests.Add(New Received With {.Method = ctx.Request.HttpMethod, .Path = path, .ContentType = ctx.Request.ContentType,
                         .Headers = ctx.Request.Headers, .Body = New StreamReader(ctx.Request.InputStream).ReadToEnd()})
        End SyncLock
        Dim reply As String = Nothing
        ' Looks up the exact path first, then "*", then falls back to an empty body; for example,
        ' /journals with only /journals/j-old known gets an empty 404.
        If Not _replies.TryGetValue(path, reply) Then reply = If(_replies.ContainsKey("*"), _replies("*"), "")
        Dim bytes = Text.Encoding.UTF8.GetBytes(reply)
        ctx.Response.StatusCode = If(_replies.ContainsKey(path) OrElse _replies.ContainsKey("*"), _status, 404)
        ctx.Response.ContentType = "application/json"
        ctx.Response.ContentLength64 = bytes.Length
        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
        ctx.Response.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _listener.Close()
    End Sub
End Class
