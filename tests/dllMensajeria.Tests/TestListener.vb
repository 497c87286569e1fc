''' <summary>
''' A small HTTP server on 127.0.0.1 for the tests: it records every request it gets and
''' answers each one with <see cref="StatusCode"/> and <see cref="Body"/>.
''' </summary>
Public NotInheritable Class TestListener
    Implements IDisposable

    Public Class RecordedRequest
        Public Property Method As String
        Public Property Path As String
        Public Property Headers As Specialized.NameValueCollection
        Public Property Body As String

        Public Function Envio() As RequestEnvio
            Return New JavaScriptSerializer().Deserialize(Of RequestEnvio)(Body)
        End Function
    End Class

    Private ReadOnly _listener As New HttpListener()

    Public Property StatusCode As Integer = 200
    Public Property Body As String = "{}"
    Public ReadOnly Property Requests As New List(Of RecordedRequest)()
    Public ReadOnly Property Url As String

    ''' <param name="prefix">The prefix to listen on; by default a free port of 127.0.0.1.</param>
    Public Sub New(Optional prefix As String = Nothing)
        Url = If(prefix, "http://127.0.0.1:" & FreePort() & "/")
        _listener.Prefixes.Add(Url)
        _listener.Start()
        Task.Run(AddressOf Serve)
    End Sub

    ''' <summary>A port of 127.0.0.1 where nothing listens.</summary>
    Public Shared Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
    End Function

    Private Sub Serve()
        Try
            Do
                Dim ctx = _listener.GetContext()
                Using reader As New StreamReader(ctx.Request.InputStream, Encoding.UTF8)
                    Requests.Add(New RecordedRequest With {.Method = ctx.Request.HttpMethod, .Path = ctx.Request.Url.AbsolutePath,
                                                           .Headers = ctx.Request.Headers, .Body = reader.ReadToEnd()})
                End Using
                Dim bytes = Encoding.UTF8.GetBytes(Body)
                ctx.Response.StatusCode = StatusCode
                ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
                ctx.Response.Close()
            Loop
        Catch ex As Exception When Not _listener.IsListening
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _listener.Close()
    End Sub
End Class
