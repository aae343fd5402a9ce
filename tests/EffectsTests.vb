''' <summary>
''' Checks effect loading, several library helpers and translation loading against the program's
''' shared state. EffectsTests writes an effect list under "ef" in database and lets
''' sharedContext.load_effects build from it, then reads effects_count and effects_enabled. Objects
''' made with GetUninitializedObject hold only the fields a test sets, and private members are
''' reached by reflection. Windows added to core.window_list are popped again, so later tests start
''' without them. LanguageTests writes language files to a temporary folder and reads texts back
''' through get_translation.
''' </summary>
Public Class EffectsTests
    ''' <summary>
    ''' Each call overwrites "ef" before loading, so a later call sees only its own list.
    ''' </summary>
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
        ' The two effects that remain enable exactly their own kinds, activate and move_or_size,
        ' while kinds with no loaded effect stay off.
        Assert.True(effects_enabled(effect_type.activate))
        Assert.True(effects_enabled(effect_type.move_or_size))
        Assert.False(effects_enabled(effect_type.thumbnails))
        Assert.False(effects_enabled(effect_type.deactivate))
        ' A second load replaces the first set: the count drops to 1 and activate turns off.
        load(effects_available.move_and_resize_kinesis)
        Assert.Equal(1, effects_count)
        Assert.False(effects_enabled(effect_type.activate))
        Assert.True(effects_enabled(effect_type.move_or_size))
    End Sub

    <Fact>
    Public Sub Locked_is_released_after_an_unknown_value()
        Assert.True(start_fresh())
        ' 12345 matches no member of effects_available. The fade after it must still load, and
        ' locked must be signalled afterwards.
        load(CType(12345, effects_available), effects_available.move_and_resize_fade)
        Assert.True(sharedContext.locked.WaitOne(0))
        ' Signalled again in case the zero-timeout wait consumed the signal, so later code that
        ' waits on locked is not held up.
        sharedContext.locked.Set()
        Assert.Equal(1, effects_count)
    End Sub

    <Fact>
    Public Sub Exit_gives_the_windows_their_opacity_back()
        Assert.True(start_fresh())
        ' Shuffle, a visibility effect, is built where DWM reports thumbnails.
        lib_system_related.is_dwm_thumbnails = True
        ' Finally sets is_dwm_thumbnails back to False even if loading throws, because every later
        ' test shares the flag.
        Try
            load(effects_available.visibility_fade_shuffle)
        Finally
            lib_system_related.is_dwm_thumbnails = False
        End Try
        Assert.True(effects_enabled(effect_type.visibility))
        ' GetUninitializedObject runs no constructor, so the object holds only the three fields
        ' set on the next line.
        Dim window = DirectCast(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(window_information)), window_information)
        window.handle = New IntPtr(4321) : window.default_opacity = 200 : window.opacity = 0
        ' The window is listed in core.window_list so exit_program can reach it, and it is popped
        ' afterwards so later tests do not see it.
        core.window_list.AddUniqueConcurrent(window.handle, window)
        sharedContext.exit_program()
        core.window_list.TryPopConcurrent(window.handle, window)
        Assert.Equal(200, window.opacity)
    End Sub

    <Fact>
    Public Sub The_contrast_screen_fades_down()
        ' effectHelper is a private nested type, so reflection builds it and sets its fields. With
        ' the current and target opacity both at 255, fading to 0 should give an offset of 0 − 255
        ' = −255.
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
        ' On x, 0..100 has no overlap with 200..300 or with −300..−200, while it does overlap
        ' 50..150. In all three cases the y ranges overlap.
        Dim window As New Rect(New Drawing.Rectangle(0, 0, 100, 100))
        Assert.False(window.is_intersection(New Rect(New Drawing.Rectangle(200, 0, 100, 100))))
        Assert.False(window.is_intersection(New Rect(New Drawing.Rectangle(-300, 0, 100, 100))))
        Assert.True(window.is_intersection(New Rect(New Drawing.Rectangle(50, 50, 100, 100))))
    End Sub

    <Fact>
    Public Sub The_accent_colour_is_blended_from_the_system_colour_with_a_contrast_text()
        Assert.True(start_fresh())
        Dim system = DirectCast(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(lib_system_related)), lib_system_related)
        Dim changes As Integer = 0
        Dim changed As lib_system_related.colorization_changedEventHandler = Sub(blur) changes += 1
        AddHandler lib_system_related.colorization_changed, changed
        Try
            ' After start_fresh, update_color is expected not to raise colorization_changed, so
            ' changes stays 0.
            system.update_color()
        Finally
            RemoveHandler lib_system_related.colorization_changed, changed
        End Try
        Assert.Equal(0, changes)
        ' A raw colour at alpha 128 blends as its comment says: 200 gives 128 + 200 * 127 \ 255. A
        ' light green gets dark text of its own hue, at value 40.
        GetType(lib_system_related).GetField("raw_color", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Drawing.Color.FromArgb(128, 0, 200, 0))
        GetType(lib_system_related).GetMethod("process_color", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(system, Nothing)
        Assert.Equal(Drawing.Color.FromArgb(255, 128, 227, 128), lib_system_related.color)
        ' The expected contrast colour is the accent with only its value changed to 40, which
        ' keeps the hue and is not white.
        Dim contrast As New lib_color.color(lib_system_related.color)
        contrast.v = 40
        Assert.Equal(contrast.toColor(), lib_system_related.color_contrast_brush.Color)
        Assert.NotEqual(Drawing.Color.White, lib_system_related.color_contrast_brush.Color)
    End Sub

    <Fact>
    Public Sub The_position_muxer_moves_the_whole_stored_rectangle()
        Dim window = DirectCast(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(window_information)), window_information)
        window.handle = New IntPtr(1234) : window.position = New Rect(New Drawing.Rectangle(100, 50, 300, 200))
        core.window_list.AddUniqueConcurrent(window.handle, window)
        Try
            Dim muxer As New lib_muxer_position()
            ' Aquire, Add, Updated and Release run in this order. pump then waits up to ten
            ' seconds for Left to move away from 100.
            muxer.Aquire()
            muxer.Add(window, 40, 10)
            muxer.Updated()
            muxer.Release()
            pump(Function() window.position.Left <> 100)
            Assert.NotEqual(100, window.position.Left)
            ' Width and height stay at 300 and 200, so the move shifts the rectangle without
            ' resizing it.
            Assert.Equal(300, window.position.Width)
            Assert.Equal(200, window.position.Height)
        Finally
            core.window_list.TryPopConcurrent(window.handle, window)
        End Try
    End Sub

    <Fact>
    Public Sub The_opacity_muxer_finishes_a_fade_whose_window_call_fails()
        ' Under Mono set_transparent throws on every frame, as any failing window call would.
        Dim window = DirectCast(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(window_information)), window_information)
        window.handle = New IntPtr(4322) : window.default_opacity = 200 : window.opacity = 200
        core.window_list.AddUniqueConcurrent(window.handle, window)
        Try
            Dim muxer As New lib_muxer_opacity()
            muxer.add(window, 100)
            ' A fade stopped by the failing call would leave opacity short of 100 and fail the
            ' assert after pump gives up.
            pump(Function() window.opacity = 100)
            Assert.Equal(100, window.opacity)
        Finally
            core.window_list.TryPopConcurrent(window.handle, window)
        End Try
    End Sub

    <Fact>
    Public Sub The_thumbnail_cache_keeps_four_and_refuses_the_fifth()
        Dim cache As New ConcurrentFourStack(Of String)
        For Each item In {"a", "b", "c", "d"}
            Assert.True(cache.Push(item))
        Next
        ' Four pushes fill the cache, so the fifth returns False. Popping returns the oldest item,
        ' "a", and frees room for "e".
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
        ' Texts load from this new empty folder, from a file named by the current culture's
        ' two-letter code in upper case plus .xml.
        paths_localizations_directory = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName()) & IO.Path.DirectorySeparatorChar
        IO.Directory.CreateDirectory(paths_localizations_directory)
        database = New lib_database("lib_database")
        Dim language As String = Globalization.CultureInfo.CurrentCulture.TwoLetterISOLanguageName.ToUpper()
        Dim file As String = paths_localizations_directory & language & ".xml"
        ' An unclosed root element is not valid XML, and loaded_language is expected to stay False
        ' after reading it.
        IO.File.WriteAllText(file, "<texts>", Text.Encoding.Unicode)
        load_translation()
        Assert.False(loaded_language)
        IO.File.WriteAllText(file, "<texts>" & vbCrLf & "  <text source=""Effects settings"">Réglages des effets</text>" & vbCrLf & "  <text source=""Disable all  effects"">Tout désactiver</text>" & vbCrLf & "</texts>", Text.Encoding.Unicode)
        load_translation()
        Assert.Equal("Réglages des effets", get_translation("Effects settings"))
        ' The source text has two spaces between "all" and "effects", yet the lookup with one
        ' space is still expected to find it.
        Assert.Equal("Tout désactiver", get_translation("Disable all effects"))
        Assert.Equal("Update options", get_translation("Update options"))
        ' Reset because loaded_language is shared state that later tests would otherwise inherit.
        loaded_language = False
    End Sub
End Class
