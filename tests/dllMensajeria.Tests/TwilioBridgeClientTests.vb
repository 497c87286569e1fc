''' <summary>
''' Checks TwilioBridgeClient.Send against a local TestListener that records each incoming request
''' and answers with whatever StatusCode and Body are set on it at that moment. Each test changes
''' that state between sends, so every call sees the answer configured just before it. The tests
''' cover the request path, body and API-key header, how error statuses are mapped into the result,
''' and what an empty reply gives.
''' </summary>
Public Class TwilioBridgeClientTests

    <Fact>
    Public Sub Send_PostsJsonWithApiKeyOnlyWhenSet()
        Using bridge As New TestListener()
            bridge.Body = "{""success"":true,""code"":200,""sid"":""SM9""}"
            Dim client As New TwilioBridgeClient(bridge.Url)

            client.SetApiKey("X-Api-Key", "secreto")
            Dim r = client.Send(New RequestEnvio With {.to = "+521", .text = "hola"})
            ' Setting an empty value sends the next request without the header, which is why
            ' Requests(1) has Nothing for X-Api-Key.
            client.SetApiKey("X-Api-Key", "")
            client.Send(New RequestEnvio())

            Assert.True(r.success)
            Assert.Equal("SM9", r.sid)
            Assert.Equal("/bridge/twilio/send", bridge.Requests(0).Path)
            Assert.Equal("hola", bridge.Requests(0).Envio().text)
            Assert.Equal("secreto", bridge.Requests(0).Headers("X-Api-Key"))
            Assert.Null(bridge.Requests(1).Headers("X-Api-Key"))
        End Using
    End Sub

    <Fact>
    Public Sub ErrorStatus_KeepsServiceAnswerElseHttpLineAndBodyStart()
        Using bridge As New TestListener()
            Dim client As New TwilioBridgeClient(bridge.Url)

            ' On an error status with a JSON body, code comes from the HTTP status (401), not the
            ' body's 0, while message and status come from the service.
            bridge.StatusCode = 401
            bridge.Body = "{""success"":false,""code"":0,""message"":""API key inválida"",""status"":""unauthorized""}"
            Dim fromService = client.Send(New RequestEnvio())
            bridge.StatusCode = 502
            ' A 600-character body that is not JSON gives the HTTP status line as message and only
            ' its first 500 characters as errorMessage.
            bridge.Body = New String("x"c, 600)
            Dim fromText = client.Send(New RequestEnvio())

            Assert.Equal(401, fromService.code)
            Assert.Equal("API key inválida", fromService.message)
            Assert.Equal("unauthorized", fromService.status)
            Assert.Equal(502, fromText.code)
            Assert.Equal("HTTP 502 Bad Gateway", fromText.message)
            Assert.Equal(New String("x"c, 500), fromText.errorMessage)
        End Using
    End Sub

    <Fact>
    Public Sub EmptyBody_GivesNoValidAnswer()
        Using bridge As New TestListener()
            ' Mono's JavaScriptSerializer turns an empty body into Nothing; the literal null,
            ' which does so on .NET Framework, throws "Invalid JSON string" there.
            bridge.Body = ""

            Dim r = New TwilioBridgeClient(bridge.Url).Send(New RequestEnvio())

            Assert.False(r.success)
            Assert.Equal("No se recibió respuesta válida del servicio.", r.message)
        End Using
    End Sub
End Class
