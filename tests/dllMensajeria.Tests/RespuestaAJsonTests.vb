''' <summary>
''' Checks that RespuestaAJson gives an empty string for Nothing and compact JSON when pretty is
''' False. It also checks two-space indentation that leaves commas, braces, colons and escaped
''' quotes inside a string value unchanged.
''' </summary>
Public Class RespuestaAJsonTests

    <Fact>
    Public Sub RespuestaAJson_CompactOrIndentedKeepingStrings()
        Dim value As New Dictionary(Of String, Object) From {{"t", "x, {y}: ""z"" \"}, {"n", {1}}}

        Assert.Equal("", Mensajes.RespuestaAJson(Nothing))
        Assert.Equal("{""t"":""x, {y}: \""z\"" \\"",""n"":[1]}", Mensajes.RespuestaAJson(value, False))
        Assert.Equal(String.Join(Environment.NewLine,
                                 "{",
                                 "  ""t"": ""x, {y}: \""z\"" \\"",",
                                 "  ""n"": [",
                                 "    1",
                                 "  ]",
                                 "}"), Mensajes.RespuestaAJson(value))
    End Sub
End Class
