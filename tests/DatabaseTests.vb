Public Class DatabaseTests
    <Fact>
    Public Sub Saved_values_come_back_when_the_file_is_read_again()
        paths_application_directory = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName()) & IO.Path.DirectorySeparatorChar
        IO.Directory.CreateDirectory(paths_application_directory)
        Using written As New lib_database("lib_database")
            written.set("ef", New effects_available() {effects_available.being_activated_bounce, effects_available.move_and_resize_fade})
            written.set("ws", True)
            written.set("sw", New Drawing.Rectangle(10, 20, 300, 400))
            written.set("nu", 368)
            written.set("nid", "token")
            written.save()
        End Using
        Using read As New lib_database("lib_database")
            Dim ef As effects_available() = Nothing
            Assert.True(read.tryGet("ef", ef))
            Assert.Equal({effects_available.being_activated_bounce, effects_available.move_and_resize_fade}, ef)
            Assert.True(read.get("ws", False))
            Assert.Equal(New Drawing.Rectangle(10, 20, 300, 400), read.get("sw", Drawing.Rectangle.Empty))
            Assert.Equal(368, read.get("nu", 0))
            Assert.Equal("token", read.get("nid", ""))
        End Using
    End Sub
End Class
