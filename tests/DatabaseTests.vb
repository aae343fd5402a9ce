''' <summary>
''' Checks that lib_database keeps its values from one instance to the next. Each test writes values
''' with set and save through one instance, then opens a second instance under the same name and
''' reads them back with get and tryGet. new_folder first points paths_application_directory at an
''' empty temporary folder, so no test reads another test's file. The last test checks that a save
''' that fails leaves the previous good file readable.
''' </summary>
Public Class DatabaseTests
    Private Sub new_folder()
        ' The trailing separator is needed because this directory is joined to file names by plain
        ' concatenation, as in paths_application_directory & "lib_database.dat".
        paths_application_directory = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName()) & IO.Path.DirectorySeparatorChar
        IO.Directory.CreateDirectory(paths_application_directory)
    End Sub

    <Fact>
    Public Sub Saved_values_come_back_when_the_file_is_read_again()
        new_folder()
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

    <Fact>
    Public Sub Byte_short_and_empty_arrays_come_back_with_the_values_after_them()
        new_folder()
        ' Only the last of the 300 bytes is non-zero, so a read that stops early or pads with
        ' zeros fails the comparison.
        Dim bytes(299) As Byte
        bytes(299) = 7
        Using written As New lib_database("lib_database")
            written.set("bytes", bytes)
            written.set("none", New effects_available() {})
            written.set("shorts", New Int16() {1, -2})
            ' nu is written after the arrays, so it reads back as 368 only if each array, the
            ' empty one included, is read to its exact end.
            written.set("nu", 368)
            written.save()
        End Using
        Using read As New lib_database("lib_database")
            Assert.Equal(bytes, read.get("bytes", New Byte() {}))
            Dim none As effects_available() = Nothing
            Assert.True(read.tryGet("none", none))
            Assert.Empty(none)
            Assert.Equal(New Int16() {1, -2}, read.get("shorts", New Int16() {}))
            Assert.Equal(368, read.get("nu", 0))
        End Using
    End Sub

    <Fact>
    Public Sub A_save_that_fails_keeps_the_saved_file()
        new_folder()
        Using written As New lib_database("lib_database")
            written.set("names", "a", "b")
            written.set("nu", 368)
            written.save()
        End Using
        ' A string array holds at most 255 elements, so this save fails.
        Using too_long As New lib_database("lib_database")
            too_long.set("names", Enumerable.Repeat("a", 256).ToArray())
            too_long.save()
        End Using
        ' The first file's names and nu are still expected, so the failed save must not have
        ' replaced or truncated that file.
        Using read As New lib_database("lib_database")
            Assert.Equal({"a", "b"}, read.get("names", New String() {}))
            Assert.Equal(368, read.get("nu", 0))
        End Using
    End Sub
End Class
