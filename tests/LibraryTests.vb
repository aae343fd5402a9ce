Partial Public Class LibraryTests
    <Fact>
    Public Sub Strings_written_to_a_stream_read_back_the_same()
        Dim stream As IO.Stream = New IO.MemoryStream()
        ' The non-ASCII letters check that UTF-8 text comes through the round trip intact.
        Dim polish As String = "Za" & ChrW(380) & ChrW(243) & ChrW(322) & ChrW(263)
        Dim length As Integer
        Dim text As String = Nothing
        Assert.True(stream_functions.writeString(stream, polish, stream_functions.encodingType.utf8, False, True))
        Assert.True(stream_functions.writeString(stream, "abc", stream_functions.encodingType.system, True, True))
        ' Each string is read back as an Int32 length followed by its text, in the order the
        ' strings were written.
        stream.Position = 0
        Assert.True(stream_functions.tryReadInt32(stream, length) AndAlso stream_functions.tryReadString(stream, length, text, stream_functions.encodingType.utf8))
        Assert.Equal(polish, text)
        Assert.True(stream_functions.tryReadInt32(stream, length))
        Assert.Equal("abc", stream_functions.readString(stream, length, stream_functions.encodingType.system, True))
    End Sub

    <Fact>
    Public Sub A_get_query_is_joined_to_the_query_the_address_has()
        ' The address already has a query, so the new pair is expected after an ampersand, with
        ' its space escaped as %20.
        Dim request = download_supportive("http://localhost/check?v=1", False, New Dictionary(Of String, String) From {{"id", "x y"}})
        Assert.Contains("?v=1&id=x%20y", request.RequestUri.AbsoluteUri)
    End Sub
End Class
