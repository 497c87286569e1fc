' Stand-in for the HTTP messaging bridge service that dllMensajeria posts to, which is not part
' of this repository. It sends nothing: it checks each message as the bridge would and appends
' the ones it queues to outbox.jsonl in its working directory.
'
' Usage: mono TwilioBridge.exe [url] [apiKeyHeader apiKeyValue]
Module Program

    Private ReadOnly Serializer As New JavaScriptSerializer()

    Sub Main(args As String())
        Dim url = If(args.Length > 0, args(0), "http://localhost:5055/")
        Dim apiKeyHeader = If(args.Length > 2, args(1), Nothing)
        Dim apiKeyValue = If(args.Length > 2, args(2), Nothing)

        Dim listener As New HttpListener()
        listener.Prefixes.Add(url)
        listener.Start()
        Console.WriteLine("Bridge stand-in listening on " & url)

        Do
            Dim ctx = listener.GetContext()
            Dim status = 404
            Dim body = "Not found"
            Dim contentType = "text/plain; charset=utf-8"

            If ctx.Request.HttpMethod = "POST" AndAlso ctx.Request.Url.AbsolutePath = "/bridge/twilio/send" Then
                Dim respuesta As RespuestaEnvio
                Using reader As New StreamReader(ctx.Request.InputStream, Encoding.UTF8)
                    respuesta = Send(reader.ReadToEnd(), ctx.Request.Headers, apiKeyHeader, apiKeyValue)
                End Using
                status = respuesta.code
                body = Serializer.Serialize(respuesta)
                contentType = "application/json; charset=utf-8"
            End If

            Console.WriteLine("{0:HH:mm:ss} {1} {2} -> {3}", DateTime.Now, ctx.Request.HttpMethod, ctx.Request.Url.AbsolutePath, status)
            Dim bytes = Encoding.UTF8.GetBytes(body)
            ctx.Response.StatusCode = status
            ctx.Response.ContentType = contentType
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ctx.Response.Close()
        Loop
    End Sub

    Private Function Send(json As String, headers As NameValueCollection, apiKeyHeader As String, apiKeyValue As String) As RespuestaEnvio
        Dim respuesta As New RespuestaEnvio()

        If apiKeyHeader IsNot Nothing AndAlso headers(apiKeyHeader) <> apiKeyValue Then
            respuesta.code = 401
            respuesta.status = "unauthorized"
            respuesta.message = "API key ausente o inválida."
            respuesta.errorMessage = respuesta.message
            Return respuesta
        End If

        Dim envio As RequestEnvio = Nothing
        Try
            envio = Serializer.Deserialize(Of RequestEnvio)(json)
        Catch
        End Try
        envio = If(envio, New RequestEnvio())

        If String.IsNullOrEmpty(envio.to) Then respuesta.missingFields.Add("to")
        If String.IsNullOrEmpty(envio.text) Then respuesta.missingFields.Add("text")
        If Not String.IsNullOrEmpty(envio.file) AndAlso Not File.Exists(envio.file) Then respuesta.missingFields.Add("file")
        If respuesta.missingFields.Count > 0 Then
            respuesta.code = 400
            respuesta.status = "validation_error"
            respuesta.message = "Faltan datos requeridos o hay datos inválidos: " & String.Join(", ", respuesta.missingFields)
            respuesta.errorMessage = respuesta.message
            Return respuesta
        End If

        respuesta.success = True
        respuesta.code = 200
        respuesta.sid = "SM" & Guid.NewGuid().ToString("N")
        If envio.useMock Then
            respuesta.status = "mock"
        Else
            Dim linea = Serializer.Serialize(New With {respuesta.sid, envio.to, envio.from, envio.subject, envio.text, envio.file})
            File.AppendAllText("outbox.jsonl", linea & vbLf)
            respuesta.status = "queued"
        End If
        respuesta.message = "Mensaje " & respuesta.status
        Return respuesta
    End Function
End Module
