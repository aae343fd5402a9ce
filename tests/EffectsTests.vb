Public Class EffectsTests
    Private Sub load(ByVal ParamArray stored As effects_available())
        database.set("ef", stored)
        sharedContext.load_effects()
    End Sub

    <Fact>
    Public Sub Load_effects_builds_the_stored_effects_and_their_kinds()
        Assert.True(start_fresh())
        load(effects_available.being_activated_bounce, effects_available.move_and_resize_fade, effects_available.visibility_close_puff, effects_available.move_and_resize_jelly_windows)
        ' Without DWM thumbnails the jelly windows are left out; without gdi32 (Windows') the
        ' close puff can't draw its frames and is left out too.
        Assert.Equal(2, effects_count)
        Assert.True(effects_enabled(effect_type.activate))
        Assert.True(effects_enabled(effect_type.move_or_size))
        Assert.False(effects_enabled(effect_type.thumbnails))
        Assert.False(effects_enabled(effect_type.deactivate))
        load(effects_available.move_and_resize_kinesis)
        Assert.Equal(1, effects_count)
        Assert.False(effects_enabled(effect_type.activate))
        Assert.True(effects_enabled(effect_type.move_or_size))
    End Sub

    <Fact>
    Public Sub Locked_is_released_after_an_unknown_value()
        Assert.True(start_fresh())
        load(CType(12345, effects_available), effects_available.move_and_resize_fade)
        Assert.True(sharedContext.locked.WaitOne(0))
        sharedContext.locked.Set()
        Assert.Equal(1, effects_count)
    End Sub

    <Fact>
    Public Sub The_contrast_screen_fades_down()
        Dim helper_type As Type = GetType(effect_being_activated_focus).GetNestedType("effectHelper", Reflection.BindingFlags.NonPublic)
        Dim helper As Object = Runtime.Serialization.FormatterServices.GetUninitializedObject(helper_type)
        Dim field = Function(name As String) helper_type.GetField(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        field("_Timer").SetValue(helper, New Timer())
        field("opacityCurrent").SetValue(helper, CByte(&HFF))
        field("opacityTo").SetValue(helper, CByte(&HFF))
        helper_type.GetMethod("fadeTo", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(helper, {CByte(0)})
        Assert.Equal(-255, field("opacityOffset").GetValue(helper))
    End Sub
End Class

Public Class LibraryTests
    <Fact>
    Public Sub A_rectangle_wholly_to_the_right_does_not_intersect()
        Dim window As New Rect(New Drawing.Rectangle(0, 0, 100, 100))
        Assert.False(window.is_intersection(New Rect(New Drawing.Rectangle(200, 0, 100, 100))))
        Assert.False(window.is_intersection(New Rect(New Drawing.Rectangle(-300, 0, 100, 100))))
        Assert.True(window.is_intersection(New Rect(New Drawing.Rectangle(50, 50, 100, 100))))
    End Sub

    <Fact>
    Public Sub The_thumbnail_cache_keeps_four_and_refuses_the_fifth()
        Dim cache As New ConcurrentFourStack(Of String)
        For Each item In {"a", "b", "c", "d"}
            Assert.True(cache.Push(item))
        Next
        Assert.False(cache.Push("e"))
        Dim popped As String = Nothing
        Assert.True(cache.TryPopConcurrent(popped, 0))
        Assert.Equal("a", popped)
        Assert.True(cache.Push("e"))
    End Sub
End Class

Public Class LanguageTests
    <Fact>
    Public Sub A_language_file_translates_the_texts_it_holds()
        paths_localizations_directory = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName()) & IO.Path.DirectorySeparatorChar
        IO.Directory.CreateDirectory(paths_localizations_directory)
        database = New lib_database("lib_database")
        Dim language As String = Globalization.CultureInfo.CurrentCulture.TwoLetterISOLanguageName.ToUpper()
        Dim file As String = paths_localizations_directory & language & ".xml"
        IO.File.WriteAllText(file, "<texts>", Text.Encoding.Unicode)
        load_translation()
        Assert.False(loaded_language)
        IO.File.WriteAllText(file, "<texts>" & vbCrLf & "  <text source=""Effects settings"">Réglages des effets</text>" & vbCrLf & "  <text source=""Disable all  effects"">Tout désactiver</text>" & vbCrLf & "</texts>", Text.Encoding.Unicode)
        load_translation()
        Assert.Equal("Réglages des effets", get_translation("Effects settings"))
        Assert.Equal("Tout désactiver", get_translation("Disable all effects"))
        Assert.Equal("Update options", get_translation("Update options"))
        loaded_language = False
    End Sub
End Class
