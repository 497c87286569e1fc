''' <summary>
''' Every test here writes or removes the settings file that Mensajes reads from the working
''' directory, so they stay in one class, which xunit never runs in parallel with itself.
''' </summary>
Public Class EnviarWhatsappTests
    Implements IDisposable

    ''' <summary>
    ''' Mensajes reads only its fixed SETTINGS_PATH, so this must hold the same path, and the tests
    ''' write and delete the real file there.
    ''' </summary>
    Private Const SettingsPath As String = "C:\SybeDex\WebApi_Messaging\Data\settings.json"

    ''' <summary>
    ''' Deleting here and again in Dispose means each test starts and ends with no settings file, so
    ''' a test that writes none gets mock mode and the fallback URL.
    ''' </summary>
    Public Sub New()
        File.Delete(SettingsPath)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(SettingsPath)
    End Sub

    Private Shared Sub WriteSettings(url As String, messagingApi As String)
        File.WriteAllText(SettingsPath,
            "{" & vbLf &
            "  // Bridge settings" & vbLf &
            "  ""Kestrel"": { ""Endpoints"": { ""Http"": { ""Url"": """ & url & """ } } }, // bridge URL" & vbLf &
            "  // Messaging mode" & vbLf &
            "  ""MessagingApi"": " & messagingApi & vbLf &
            "}")
    End Sub

    <Fact>
    Public Sub RealMode_PostsNormalizedMessageToConfiguredBridge()
        Using bridge As New TestListener()
            bridge.Body = "{""success"":true,""code"":200,""sid"":""SM1"",""status"":""queued""}"
            WriteSettings(bridge.Url, "{ ""Mode"": ""Real"", ""DefaultUseMock"": true }")

            ' Mode Real overrides DefaultUseMock true, so useMock is false. The sender
            ' "55.1234-0000" becomes "5512340000", and a Nothing file path is sent as "".
            Dim r = Mensajes.EnviarWhatsapp("+52 (55) 1234-5678", "  Hola ", " Texto  ", "55.1234-0000", Nothing)

            Assert.True(r.success)
            Assert.Equal("SM1", r.sid)
            Assert.Equal("queued", r.status)
            Dim req = bridge.Requests.Single()
            Assert.Equal("POST", req.Method)
            Assert.Equal("/bridge/twilio/send", req.Path)
            Dim sent = req.Envio()
            Assert.Equal("+525512345678", sent.to)
            Assert.Equal("5512340000", sent.from)
            Assert.Equal("whatsapp", sent.channel)
            Assert.Equal("Hola", sent.subject)
            Assert.Equal("Texto", sent.text)
            Assert.Equal("", sent.file)
            Assert.False(sent.useMock)
        End Using
    End Sub

    <Fact>
    Public Sub MissingOrInvalidFields_Answer400WithoutCallingBridge()
        Using bridge As New TestListener()
            WriteSettings(bridge.Url, "{ ""Mode"": ""Real"" }")

            ' The blank text trims to empty, and the relative file path is checked against the
            ' test's working directory. The expected order is the order of the checks in
            ' EnviarWhatsapp.
            Dim r = Mensajes.EnviarWhatsapp("", "Asunto", "   ", "", "no-existe.pdf")

            Assert.False(r.success)
            Assert.Equal(400, r.code)
            Assert.Equal("validation_error", r.status)
            Assert.Equal({"telefonoDestino", "mensajeTexto", "rutaArchivo(no existe)"}, r.missingFields)
            Assert.Empty(bridge.Requests)
        End Using
    End Sub

    <Fact>
    Public Sub Mode_DecidesUseMock()
        Using bridge As New TestListener()
            ' " MOCK " matches after trimming and lowercasing, giving True. "sandbox" matches
            ' neither value and falls back to DefaultUseMock, giving False.
            WriteSettings(bridge.Url, "{ ""Mode"": "" MOCK "", ""DefaultUseMock"": false }")
            Mensajes.EnviarWhatsapp("1", "", "a", "", "")
            WriteSettings(bridge.Url, "{ ""Mode"": ""sandbox"", ""DefaultUseMock"": false }")
            Mensajes.EnviarWhatsapp("1", "", "a", "", "")

            Assert.Equal({True, False}, bridge.Requests.Select(Function(q) q.Envio().useMock))
        End Using

        ' This listener sits on the fallback URL, so the test needs port 5055 free.
        Using bridge As New TestListener("http://localhost:5055/")
            ' A settings file that can't be parsed is an error, not mock mode at the default URL.
            File.WriteAllText(SettingsPath, "{ ""MessagingApi"": { ""Mode"": ""Real"" ")
            Dim r = Mensajes.EnviarWhatsapp("1", "", "a", "", "")
            ' GetUseMock throws the parse error, and EnviarWhatsapp turns it into code 500 with
            ' the exception's message.
            Assert.Equal(500, r.code)
            Assert.StartsWith("No se pudo leer la configuración", r.message)
            Assert.Empty(bridge.Requests)

            ' With no settings file the message goes to http://localhost:5055 in mock mode.
            File.Delete(SettingsPath)
            Mensajes.EnviarWhatsapp("1", "", "a", "", "")

            Assert.True(bridge.Requests.Single().Envio().useMock)
        End Using
    End Sub

    <Fact>
    Public Sub BridgeDown_Answers503()
        ' Nothing listens on this port, so the connection is refused and the client maps
        ' ConnectFailure to 503.
        Dim url = "http://127.0.0.1:" & TestListener.FreePort()
        WriteSettings(url, "{ ""Mode"": ""Real"" }")

        ' The client does no field checks, so an empty request still reaches the network step.
        Dim direct = New TwilioBridgeClient(url).Send(New RequestEnvio())
        Dim viaMensajes = Mensajes.EnviarWhatsapp("5512345678", "Hola", "Texto", "", "")

        For Each r In {direct, viaMensajes}
            Assert.Equal(503, r.code)
            Assert.Equal("No se pudo conectar con el servicio (conexión rechazada o servicio apagado).", r.message)
        Next
    End Sub
End Class
