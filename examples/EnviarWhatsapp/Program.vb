' Sends one WhatsApp message through dllMensajeria and prints the answer as JSON.
'
' Usage: mono EnviarWhatsapp.exe destino asunto texto [remitente] [archivo]
Module Program

    Function Main(args As String()) As Integer
        If args.Length < 3 Then
            Console.Error.WriteLine("Uso: EnviarWhatsapp destino asunto texto [remitente] [archivo]")
            Return 2
        End If

        Dim respuesta = Mensajes.EnviarWhatsapp(args(0), args(1), args(2),
                                                If(args.Length > 3, args(3), ""),
                                                If(args.Length > 4, args(4), ""))
        Console.WriteLine(Mensajes.RespuestaAJson(respuesta))
        Return If(respuesta.success, 0, 1)
    End Function
End Module
