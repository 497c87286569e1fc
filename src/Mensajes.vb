' Sends a message on the WhatsApp channel through an HTTP bridge service and returns every outcome
' as a RespuestaEnvio. Mensajes.EnviarWhatsapp reads the settings file, normalizes and validates
' its inputs, fills a RequestEnvio and passes it to TwilioBridgeClient.Send. Send posts the
' request as JSON and turns success replies, HTTP error bodies and network failures into the same
' response type. The settings classes mirror the JSON shape that LoadSettings deserializes.
' RespuestaAJson and JsonPrettyPrint turn a response back into indented JSON text for the caller.
Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Web.Script.Serialization

''' <summary>
''' Cliente sencillo para consumir el microservicio HTTP de mensajería Twilio.
''' </summary>
Public Class TwilioBridgeClient

    Private ReadOnly _baseUrl As String
    ''' <summary>
    ''' Applied both to waiting for the response (Timeout) and to stream reads and writes
    ''' (ReadWriteTimeout); the single-argument constructor passes 30000.
    ''' </summary>
    Private ReadOnly _timeoutMilliseconds As Integer

    ''' <summary>
    ''' The header is sent only when both the name and the value are non-empty; Mensajes never calls
    ''' SetApiKey, so its requests carry no key header.
    ''' </summary>
    Private _apiKeyHeaderName As String
    Private _apiKeyValue As String

    ''' <summary>
    ''' Crea un cliente con la URL base y un timeout por defecto de 30 segundos.
    ''' </summary>
    Public Sub New(baseUrl As String)
        Me.New(baseUrl, 30000)
    End Sub
    ''' <summary>
    ''' Crea un cliente con URL base y timeout configurables (en milisegundos).
    ''' </summary>
    Public Sub New(baseUrl As String, timeoutMilliseconds As Integer)
        If String.IsNullOrEmpty(baseUrl) Then
            Throw New ArgumentNullException("baseUrl")
        End If

        Dim norm = baseUrl.Trim()
        If norm.EndsWith("/") Then
            norm = norm.Substring(0, norm.Length - 1)
        End If

        _baseUrl = norm
        _timeoutMilliseconds = timeoutMilliseconds
    End Sub

    ''' <summary>
    ''' Configura el header y valor de la API key que se enviarán en cada petición.
    ''' </summary>
    Public Sub SetApiKey(headerName As String, apiKeyValue As String)
        ' Values are stored as given; a null or empty name or value turns the header off in Send
        ' rather than raising an error.
        _apiKeyHeaderName = headerName
        _apiKeyValue = apiKeyValue
    End Sub

    ''' <summary>
    ''' Creating the request and serializing the body happen before the Try, so exceptions there
    ''' reach the caller; after that, every outcome is returned as a RespuestaEnvio with success
    ''' False on failure.
    ''' </summary>
    Public Function Send(request As RequestEnvio) As RespuestaEnvio
        If request Is Nothing Then
            Throw New ArgumentNullException("request")
        End If

        Dim url As String = _baseUrl & "/bridge/twilio/send"

        Dim httpRequest As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
        httpRequest.Method = "POST"
        httpRequest.ContentType = "application/json; charset=utf-8"
        httpRequest.Accept = "application/json"
        httpRequest.Timeout = _timeoutMilliseconds
        httpRequest.ReadWriteTimeout = _timeoutMilliseconds

        If Not String.IsNullOrEmpty(_apiKeyHeaderName) AndAlso Not String.IsNullOrEmpty(_apiKeyValue) Then
            httpRequest.Headers.Add(_apiKeyHeaderName, _apiKeyValue)
        End If

        ' The same serializer reads the reply; it maps public properties by name, so the JSON keys
        ' are exactly the RequestEnvio property names, including the bracketed to and from.
        Dim serializer As New JavaScriptSerializer()
        Dim json As String = serializer.Serialize(request)
        Dim buffer As Byte() = Encoding.UTF8.GetBytes(json)

        Dim resultado As RespuestaEnvio = Nothing

        Try
            ' The body must be fully written and the request stream closed before GetResponse is
            ' called.
            Using reqStream = httpRequest.GetRequestStream()
                reqStream.Write(buffer, 0, buffer.Length)
            End Using

            ' HttpWebRequest raises a WebException for non-success status codes, so only success
            ' replies are deserialized here; error statuses are handled in the Catch below.
            Using httpResponse = CType(httpRequest.GetResponse(), HttpWebResponse)
                Using respStream = httpResponse.GetResponseStream()
                    Using reader As New StreamReader(respStream, Encoding.UTF8)
                        Dim respuestaJson As String = reader.ReadToEnd()
                        ' If the body yields no object, resultado stays Nothing and the check
                        ' after the Try supplies a generic failure.
                        resultado = serializer.Deserialize(Of RespuestaEnvio)(respuestaJson)
                    End Using
                End Using
            End Using

        Catch ex As WebException
            ' fallback robusto para .NET Framework
            Dim errorResp As New RespuestaEnvio()
            ' These defaults, code 0 and the exception text, remain only where no branch below
            ' replaces them.
            errorResp.success = False
            errorResp.code = 0
            errorResp.message = ex.Message
            errorResp.errorMessage = ex.Message

            ' ex.Response is present when the server answered with a status; without it the
            ' failure happened in transport and is mapped by ex.Status in the Else branch.
            Dim httpErrResp = TryCast(ex.Response, HttpWebResponse)
            If httpErrResp IsNot Nothing Then
                errorResp.code = CInt(httpErrResp.StatusCode)

                Dim bodyText As String = Nothing
                ' Any failure while reading the error body is ignored; bodyText then stays Nothing
                ' and the status-line message is used.
                Try
                    Using stream = httpErrResp.GetResponseStream()
                        If stream IsNot Nothing Then
                            Using reader As New StreamReader(stream, Encoding.UTF8)
                                bodyText = reader.ReadToEnd()
                            End Using
                        End If
                    End Using
                Catch
                End Try

                If Not String.IsNullOrEmpty(bodyText) Then
                    Dim serr As RespuestaEnvio = Nothing
                    Try
                        ' A body that parses as a RespuestaEnvio replaces the prepared response
                        ' entirely, so the server's message, sid and error fields are passed to
                        ' the caller unchanged.
                        serr = serializer.Deserialize(Of RespuestaEnvio)(bodyText)
                    Catch
                        serr = Nothing
                    End Try

                    If serr IsNot Nothing Then
                        errorResp = serr
                        ' Keeps the HTTP status when the body has no code; a 400 reply with body
                        ' {"success":false,"message":"x"} gives code 400 and message "x".
                        If errorResp.code = 0 Then
                            errorResp.code = CInt(httpErrResp.StatusCode)
                        End If
                    Else
                        ' For a body that is not JSON, message becomes the status line, such as
                        ' "HTTP 500 Internal Server Error", and errorMessage holds at most the
                        ' first 500 characters of the body.
                        errorResp.message = "HTTP " & CInt(httpErrResp.StatusCode).ToString() & " " & httpErrResp.StatusDescription
                        errorResp.errorMessage = Left(bodyText, 500)
                    End If
                Else
                    ' An empty error body leaves only the status line, used for both message and
                    ' errorMessage.
                    errorResp.message = "HTTP " & CInt(httpErrResp.StatusCode).ToString() & " " & httpErrResp.StatusDescription
                    errorResp.errorMessage = errorResp.message
                End If
            Else
                ' With no HTTP reply, codes are assigned locally: 408 for a timeout and 503 for
                ' DNS, connection and every other network status.
                Select Case ex.Status
                    Case WebExceptionStatus.Timeout
                        errorResp.code = 408
                        errorResp.message = "Timeout al conectar con el servicio."
                        errorResp.errorMessage = errorResp.message

                    Case WebExceptionStatus.NameResolutionFailure
                        errorResp.code = 503
                        errorResp.message = "No se pudo resolver el host (DNS)."
                        errorResp.errorMessage = errorResp.message

                    Case WebExceptionStatus.ConnectFailure
                        errorResp.code = 503
                        errorResp.message = "No se pudo conectar con el servicio (conexión rechazada o servicio apagado)."
                        errorResp.errorMessage = errorResp.message

                    Case Else
                        errorResp.code = 503
                        errorResp.message = "Error de red: " & ex.Status.ToString()
                        ' For unlisted statuses message names the WebExceptionStatus value while
                        ' errorMessage keeps the exception text.
                        errorResp.errorMessage = ex.Message
                End Select
            End If

            resultado = errorResp

        Catch ex As Exception
            ' Covers non-network failures, such as a success body that does not deserialize; code
            ' 0 marks that no HTTP status applies.
            Dim errorResp As New RespuestaEnvio()
            errorResp.success = False
            errorResp.code = 0
            errorResp.message = ex.Message
            errorResp.errorMessage = ex.Message
            resultado = errorResp
        End Try

        ' Reached when a success reply deserialized to Nothing.
        If resultado Is Nothing Then
            resultado = New RespuestaEnvio()
            resultado.success = False
            resultado.code = 0
            resultado.message = "No se recibió respuesta válida del servicio."
            resultado.errorMessage = resultado.message
        End If

        Return resultado
    End Function

End Class

' ============================
' DTOs (alineados con Swagger)
' ============================

''' <summary>
''' DTO de petición de envío.
''' </summary>
Public Class RequestEnvio

    ''' <summary>
    ''' Serialized under these exact names to form the JSON request body.
    ''' </summary>
    Public Property [to] As String
    Public Property text As String
    Public Property subject As String

    Public Property [from] As String
    Public Property channel As String

    ''' <summary>
    ''' Ruta absoluta o relativa a un archivo EXISTENTE en el equipo donde corre el ASP que usa esta DLL.
    ''' (La API la recibe como path y debe poder acceder al archivo).
    ''' </summary>
    Public Property file As String

    ''' <summary>
    ''' Set by Mensajes from the settings file on each send.
    ''' </summary>
    Public Property useMock As Boolean
End Class

''' <summary>
''' DTO de respuesta de envío.
''' </summary>
Public Class RespuestaEnvio

    ''' <summary>
    ''' Failures built by the client use code 0 when no HTTP status is available, and 408 or 503 for
    ''' mapped network errors.
    ''' </summary>
    Public Property success As Boolean
    Public Property code As Integer
    Public Property message As String

    Public Property sid As String
    Public Property status As String

    Public Property errorCode As String
    Public Property errorType As String
    Public Property errorMessage As String
    ''' <summary>
    ''' Filled by BuildValidationError with the names of the rejected inputs.
    ''' </summary>
    Public Property missingFields As List(Of String)

    Public Sub New()
        ' Assigns the backing field of the auto-property so new instances start with an empty list
        ' instead of Nothing.
        _missingFields = New List(Of String)
    End Sub
End Class

' ============================
' Facade consumible por ASP.NET
' ============================

Public NotInheritable Class Mensajes
    ''' <summary>
    ''' Private constructor: the class is used only through its shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Fixed absolute path; when the file is absent the defaults apply, the fallback URL and mock
    ''' mode on.
    ''' </summary>
    Private Const SETTINGS_PATH As String = "C:\SybeDex\WebApi_Messaging\Data\settings.json"

    ''' <summary>
    ''' Catches every exception, including settings errors and failures in Send, and returns it as
    ''' code 500, so callers always receive a RespuestaEnvio.
    ''' </summary>
    Public Shared Function EnviarWhatsapp(telefonoDestino As String,
                                         asunto As String,
                                         mensajeTexto As String,
                                         telefonoRemitente As String,
                                         rutaArchivo As String) As RespuestaEnvio
        Dim respuesta As RespuestaEnvio = Nothing

        Try
            ' The settings file is read once here and again in GetBaseUrl, before validation, so
            ' an unreadable file gives a 500 even for invalid input.
            Dim useMock As Boolean = GetUseMock()
            Dim baseUrl As String = GetBaseUrl()

            Dim missing As New List(Of String)()

            ' Normalizing first means "(55) 1234-5678" becomes "5512345678", and a value holding
            ' only separators counts as missing.
            telefonoDestino = NormalizePhone(telefonoDestino)
            telefonoRemitente = NormalizePhone(telefonoRemitente)

            ' Subject and sender may be null or empty; only destination and text are required.
            asunto = If(asunto, "").Trim()
            mensajeTexto = If(mensajeTexto, "").Trim()
            rutaArchivo = If(rutaArchivo, "").Trim()

            If String.IsNullOrEmpty(telefonoDestino) Then missing.Add("telefonoDestino")

            If String.IsNullOrEmpty(mensajeTexto) Then missing.Add("mensajeTexto")

            ' The file is only checked on this machine; the request carries its path as text, not
            ' its contents.
            If Not String.IsNullOrEmpty(rutaArchivo) AndAlso Not File.Exists(rutaArchivo) Then
                missing.Add("rutaArchivo(no existe)")
            End If

            If missing.Count > 0 Then
                ' All problems are reported together; missing destination and text give "Faltan
                ' datos requeridos o hay datos inválidos, telefonoDestino, mensajeTexto".
                Return BuildValidationError(400, "Faltan datos requeridos o hay datos inválidos", missing)
            End If

            ' Uses the default 30-second timeout and sends no API key header.
            Dim client As New TwilioBridgeClient(baseUrl)

            Dim req As New RequestEnvio()
            req.[to] = telefonoDestino
            req.text = mensajeTexto
            req.subject = asunto
            req.[from] = telefonoRemitente
            req.channel = "whatsapp"
            req.file = rutaArchivo
            req.useMock = useMock

            respuesta = client.Send(req)

            If respuesta Is Nothing Then
                respuesta = New RespuestaEnvio()
                respuesta.success = False
                respuesta.code = 500
                respuesta.message = "No se recibió respuesta del servicio."
                respuesta.errorMessage = respuesta.message
            End If

        Catch ex As Exception
            respuesta = New RespuestaEnvio()
            respuesta.success = False
            respuesta.code = 500
            respuesta.message = ex.Message
            respuesta.errorMessage = ex.Message
        End Try

        Return respuesta
    End Function

    ''' <summary>
    ''' Returns an empty string for Nothing; otherwise any object is serialized, indented unless
    ''' pretty is False.
    ''' </summary>
    Public Shared Function RespuestaAJson(respuesta As Object, Optional pretty As Boolean = True) As String
        If respuesta Is Nothing Then Return String.Empty

        Dim ser As New JavaScriptSerializer()
        Dim json As String = ser.Serialize(respuesta)

        If pretty Then
            Return JsonPrettyPrint(json)
        End If

        Return json
    End Function


    ''' <summary>
    ''' Returns Nothing when the file is absent, which the callers treat as "use defaults".
    ''' </summary>
    Private Shared Function LoadSettings() As SettingsRoot
        If Not File.Exists(SETTINGS_PATH) Then Return Nothing
        Try
            ' Lines are cleaned one by one, so only line comments are removed. A file that
            ' can't be read or parsed raises an error instead of falling back to the defaults.
            Dim rawAll As String() = File.ReadAllLines(SETTINGS_PATH, Encoding.UTF8)

            Dim cleaned As New StringBuilder()
            ' Each cleaned line is appended with its line break, so a comment that is cut off
            ' cannot join the next line.
            For i As Integer = 0 To rawAll.Length - 1
                Dim line = rawAll(i)
                Dim idxComment = line.IndexOf("//")
                Dim idxUrl = line.IndexOf("://", StringComparison.Ordinal)

                If idxComment >= 0 Then
                    ' The first "//" in a line is treated as a comment start only when it
                    ' comes before any "://". In a line holding a URL, the next "//" after
                    ' its scheme starts a trailing comment.
                    If idxUrl = -1 OrElse idxComment < idxUrl Then
                        line = line.Substring(0, idxComment)
                    Else
                        idxComment = line.IndexOf("//", idxUrl + 3)
                        If idxComment >= 0 Then line = line.Substring(0, idxComment)
                    End If
                End If

                cleaned.AppendLine(line)
            Next

            Dim ser As New JavaScriptSerializer()
            Return ser.Deserialize(Of SettingsRoot)(cleaned.ToString())
        Catch ex As Exception
            Throw New InvalidDataException("No se pudo leer la configuración " & SETTINGS_PATH & ": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Every trailing slash is trimmed here; the fallback is used when any section on the path to
    ''' Url is missing or Url is empty.
    ''' </summary>
    Private Shared Function GetBaseUrl() As String
        Dim cfg = LoadSettings()
        Const fallbackUrl As String = "http://localhost:5055"

        If cfg IsNot Nothing AndAlso cfg.Kestrel IsNot Nothing AndAlso cfg.Kestrel.Endpoints IsNot Nothing AndAlso cfg.Kestrel.Endpoints.Http IsNot Nothing Then
            Dim u = cfg.Kestrel.Endpoints.Http.Url
            If Not String.IsNullOrEmpty(u) Then Return u.TrimEnd("/"c)
        End If
        Return fallbackUrl
    End Function

    ''' <summary>
    ''' Mode "real" or "mock", trimmed and case-insensitive, decides first; " Mock " gives True. Any
    ''' other mode falls back to DefaultUseMock, and a missing file or section gives True.
    ''' </summary>
    Private Shared Function GetUseMock() As Boolean
        Dim cfg = LoadSettings()

        If cfg IsNot Nothing AndAlso cfg.MessagingApi IsNot Nothing Then
            Dim mode = cfg.MessagingApi.Mode

            If Not String.IsNullOrEmpty(mode) Then
                Select Case mode.Trim().ToLowerInvariant()
                    Case "real"
                        Return False
                    Case "mock"
                        Return True
                End Select
            End If

            Return cfg.MessagingApi.DefaultUseMock
        End If

        Return True
    End Function

    ''' <summary>Pretty print JSON sin Newtonsoft (solo para demo).</summary>
    Public Shared Function JsonPrettyPrint(json As String) As String
        ' Tracks whether it is inside a string so that braces, commas and colons within string
        ' values are copied without line breaks.
        If String.IsNullOrEmpty(json) Then Return json

        Dim indent As Integer = 0
        Dim quote As Boolean = False
        Dim sb As New StringBuilder()

        For i As Integer = 0 To json.Length - 1
            Dim ch As Char = json(i)

            Select Case ch
                Case """"c
                    sb.Append(ch)
                    ' Counts the backslashes just before the quote; an odd count means the quote
                    ' is escaped, so \" keeps the string open while \\" closes it.
                    Dim escaped As Boolean = False
                    Dim j As Integer = i - 1
                    Do While j >= 0 AndAlso json(j) = "\"c
                        escaped = Not escaped
                        j -= 1
                    Loop
                    If Not escaped Then quote = Not quote

                ' Each opening bracket outside a string starts a new line indented two spaces
                ' deeper.
                Case "{"c, "["c
                    sb.Append(ch)
                    If Not quote Then
                        sb.AppendLine()
                        indent += 1
                        sb.Append(New String(" "c, indent * 2))
                    End If

                ' The closing bracket goes on its own line at the outer level, so {"a":1} becomes
                ' "{", "  \"a\": 1", "}" on three lines.
                Case "}"c, "]"c
                    If Not quote Then
                        sb.AppendLine()
                        indent -= 1
                        sb.Append(New String(" "c, indent * 2))
                    End If
                    sb.Append(ch)

                Case ","c
                    sb.Append(ch)
                    If Not quote Then
                        sb.AppendLine()
                        sb.Append(New String(" "c, indent * 2))
                    End If

                Case ":"c
                    sb.Append(ch)
                    If Not quote Then sb.Append(" ")

                Case Else
                    sb.Append(ch)
            End Select
        Next

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Strips spaces, hyphens, parentheses and dots; a plus sign, digits and any other characters
    ''' are kept.
    ''' </summary>
    Private Shared Function NormalizePhone(value As String) As String
        If value Is Nothing Then Return ""
        Dim t = value.Trim()
        t = t.Replace(" ", "").Replace("-", "").Replace("(", "").Replace(")", "").Replace(".", "")
        Return t
    End Function

    ''' <summary>
    ''' The status "validation_error" sets these replies apart from ones returned by the service,
    ''' and the rejected field names are appended to the message.
    ''' </summary>
    Private Shared Function BuildValidationError(code As Integer, message As String, missing As List(Of String)) As RespuestaEnvio
        Dim r As New RespuestaEnvio()
        r.success = False
        r.code = code
        r.message = message
        r.status = "validation_error"
        r.errorMessage = message
        Try
            r.missingFields = missing
            r.message = r.message & ", " & String.Join(", ", missing)
        Catch
        End Try

        Return r
    End Function
End Class

' ============================
' Helpers para leer settings.json
' ============================

Public Class SettingsRoot
    ''' <summary>
    ''' Sections absent from the JSON stay Nothing; GetBaseUrl and GetUseMock check each level
    ''' before reading it.
    ''' </summary>
    Public Property Kestrel As KestrelSettings
    Public Property MessagingApi As MessagingApiSettings
End Class

Public Class KestrelSettings
    Public Property Endpoints As KestrelEndpoints
End Class

Public Class KestrelEndpoints
    Public Property Http As KestrelHttp
End Class

Public Class KestrelHttp
    Public Property Url As String
End Class

Public Class MessagingApiSettings
    Public Property Mode As String
    ''' <summary>
    ''' Defaults to False when the key is absent, which GetUseMock then returns if Mode is neither
    ''' "real" nor "mock".
    ''' </summary>
    Public Property DefaultUseMock As Boolean
    Public Property MockEndpointUrl As String
    Public Property EndpointUrl As String
    Public Property RestaurantName As String
    Public Property RestaurantRfc As String
End Class
