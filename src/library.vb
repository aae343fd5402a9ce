Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Xml

Partial Module library

    ''' <summary>
    ''' Size of each chunk read from a response stream, and the buffer size given to the FileStream
    ''' in file_download.
    ''' </summary>
    Friend Const IO_bufor_size_bytes As Int32 = 4096
    ''' <summary>
    ''' load_translation appends the language code and ".xml" straight onto this value, so it must
    ''' already end with a directory separator.
    ''' </summary>
    Friend paths_localizations_directory As String
    ''' <summary>
    ''' One container shared by every request made through download_supportive_second, so cookies
    ''' set by one response are sent with later requests.
    ''' </summary>
    Friend cookie_jar As Net.CookieContainer
    ''' <summary>
    ''' Holds the "lang" entry: load_translation reads it and language_change writes or drops it,
    ''' then saves.
    ''' </summary>
    Friend database As lib_database
    ''' <summary>
    ''' Filled only by load_translation and read only by get_translation, after loaded_language has
    ''' been set.
    ''' </summary>
    Friend language_translation As Dictionary(Of String, String)
    ''' <summary>
    ''' Gate for get_translation: while False, every text is returned unchanged.
    ''' </summary>
    Friend loaded_language As Boolean
    ''' <summary>
    ''' Either the stored "lang" value or the upper-cased two-letter culture code, e.g. "DE", which
    ''' selects the file DE.xml.
    ''' </summary>
    Friend loaded_language_name As String

#Region "Translation"
    ''' <summary>
    ''' Must run after database and paths_localizations_directory are set. Any exception (missing
    ''' file, bad XML, unreadable database) is swallowed by the empty Catch; if it happens before
    ''' loaded_language is set, the application simply stays untranslated.
    ''' </summary>
    Public Sub load_translation()
        Dim content As String
        Dim count As Int32
        Dim parsed As Dictionary(Of String, String)
        Dim key As String
        Dim culture As Globalization.CultureInfo
        Try
            ' Falls back to the current culture only when the database lookup for "lang" reports
            ' failure.
            If Not database.tryGet(Of String)("lang", loaded_language_name) Then
                Try
                    culture = Globalization.CultureInfo.CurrentCulture
                    loaded_language_name = culture.TwoLetterISOLanguageName.ToUpper()
                Finally
                    culture = Nothing
                End Try
            End If
            ' Read with the encoding from stream_functions; a missing file throws here and ends
            ' the load through the empty Catch.
            content = IO.File.ReadAllText(paths_localizations_directory & loaded_language_name & ".xml", stream_functions.encoding_unicode)
            ' Files of 100 characters or fewer are treated as empty and ignored.
            If content.Length > 100 Then
                ' Keys come back already normalised by translation_key, so lookups in
                ' get_translation match them.
                parsed = pattern_data_process(content)
                count = parsed.Count
                ' Only 1 to 1999 entries are accepted; an empty file or one with 2000 or more
                ' entries leaves loaded_language False.
                If count > 0 AndAlso count < 2000 Then
                    language_translation = New Dictionary(Of String, String)(count)
                    ' Set before the copy loop, which is safe only because nothing else reads the
                    ' dictionary during this call.
                    loaded_language = True
                    For Each pair As KeyValuePair(Of String, String) In parsed
                        key = pair.Key
                        If Not language_translation.ContainsKey(key) Then
                            language_translation.Add(key, pair.Value)
                        End If
                    Next
                End If
            End If
        Catch
        Finally
            content = Nothing
            parsed = Nothing
            key = Nothing
            count = 0
        End Try
    End Sub
    ''' <summary>
    ''' The lookup key is translation_key(value), not value itself. When nothing is loaded or the key is
    ''' missing, value is returned unchanged.
    ''' </summary>
    Public Function get_translation(ByVal value As String) As String
        If loaded_language Then
            Dim translated As String
            Try
                ' Normalising the argument lets "  Save   file " find the entry stored as "Save
                ' file".
                If language_translation.TryGetValue(translation_key(value), translated) Then
                    Return translated
                End If
            Finally
                translated = Nothing
            End Try
        End If
        Return value
    End Function
    ''' <summary>
    ''' The key a text is stored under: the text with its white space trimmed and runs of it
    ''' folded into one space, so the same text always gives the same key.
    ''' </summary>
    Friend Function translation_key(ByVal value As String) As String
        ' Splitting on a null separator array splits on every white-space character, and
        ' RemoveEmptyEntries drops the gaps. For example, " Open \t  file\n" gives "Open file",
        ' and an all-white-space text gives an empty key. A Nothing value throws, so callers must
        ' pass a string.
        Return String.Join(" ", value.Split(DirectCast(Nothing, Char()), StringSplitOptions.RemoveEmptyEntries))
    End Function
    ''' <summary>
    ''' Reads a language file, a root element holding one element per text:
    ''' &lt;text source="English text"&gt;translated text&lt;/text&gt;. Keys are translation_key(source);
    ''' the first translation of a text is kept.
    ''' </summary>
    Friend Function pattern_data_process(ByVal content As String) As Dictionary(Of String, String)
        Dim document As New XmlDocument()
        Dim parsed As New Dictionary(Of String, String)
        ' LoadXml throws on malformed content; the exception reaches load_translation's Catch.
        document.LoadXml(content)
        ' The XPath picks only direct children of the root that carry a source attribute, whatever
        ' their element name; deeper elements and children without source are ignored.
        For Each entry As XmlElement In document.DocumentElement.SelectNodes("*[@source]")
            Dim key As String = translation_key(entry.GetAttribute("source"))
            ' InnerText joins the text of any nested nodes, so markup inside a translation is
            ' flattened into plain text.
            If Not parsed.ContainsKey(key) Then parsed.Add(key, entry.InnerText)
        Next
        Return parsed
    End Function
    ''' <summary>
    ''' Returns True only when the user confirms. Nothing is reloaded here: the stored value takes
    ''' effect only the next time load_translation runs. An empty or Nothing value removes "lang",
    ''' so the next load falls back to the culture's language.
    ''' </summary>
    Friend Function language_change(ByVal value As String) As Boolean
        If MsgBox("Application language is to be changed." & vbCrLf & vbCrLf & "Continue?", MsgBoxStyle.YesNo, "Change language?") = MsgBoxResult.Yes Then
            MsgBox("Application language was changed." & vbCrLf & vbCrLf & "Changes will be applied after application restart.", MsgBoxStyle.OkOnly, "Language Changed")
            If String.IsNullOrEmpty(value) Then
                database.drop("lang")
            Else
                database.[set](Of String)("lang", value)
            End If
            ' Saved immediately so the choice survives even if the application exits without
            ' another save.
            database.save()
            Return True
        End If
        Return False
    End Function
#End Region

#Region "Downloading"
    ''' <summary>
    ''' Builds an unsent request. Values are escaped with EscapeDataString, but keys are used as
    ''' given, and pairs follow the dictionary's enumeration order. For example, {"q":"a b","n":"1"}
    ''' gives "q=a%20b&amp;n=1". For GET the query goes into the URL; for POST it becomes a
    ''' form-encoded body that is written before returning.
    ''' </summary>
    Friend Function download_supportive(ByVal url As String, ByVal post As Boolean, ByVal params As Dictionary(Of String, String), Optional ByVal allow_cache As Boolean = False) As Net.HttpWebRequest
        Dim has_params As Boolean
        Dim query As String
        Dim i As Int32
        Dim request As Net.HttpWebRequest
        Try
            Dim parts As String()
            If params IsNot Nothing Then
                has_params = True
                ' An empty dictionary gives an empty parts array and an empty query. has_params is
                ' still True, so a GET URL without "?" gains a bare "?".
                ReDim parts(params.Count - 1)
                Try
                    For Each pair As KeyValuePair(Of String, String) In params
                        parts(i) = pair.Key & "=" & Uri.EscapeDataString(pair.Value)
                        i += 1
                    Next
                    query = Join(parts, "&")
                Finally
                    parts = Nothing
                    i = 0
                End Try
            End If
            If Not post Then
                If has_params Then
                    If Not url.Contains("?") Then
                        url &= "?"
                    ElseIf Not url.EndsWith("?") Then
                        url &= "&"
                    End If
                    url &= query
                End If
                request = DirectCast(Net.WebRequest.Create(url), Net.HttpWebRequest)
                request.Method = "GET"
                download_supportive_second(request, allow_cache)
                Return request
            End If
            request = DirectCast(Net.WebRequest.Create(url), Net.HttpWebRequest)
            ' Shared settings are applied before GetRequestStream because HttpWebRequest rejects
            ' property changes once the request has started.
            download_supportive_second(request, allow_cache)
            Dim encoding As System.Text.UTF8Encoding
            Dim bytes As Byte()
            Dim length As Int32
            With request
                .Method = "POST"
                If has_params Then
                    encoding = New System.Text.UTF8Encoding()
                    ' ContentLength must be the UTF-8 byte count rather than the character count,
                    ' in case an unescaped key holds non-ASCII text.
                    bytes = encoding.GetBytes(query)
                    length = bytes.Length
                    .ContentType = "application/x-www-form-urlencoded"
                    .ContentLength = length
                    ' Opening the request stream connects and sends the headers; a POST without
                    ' params skips this and leaves the body and ContentType unset.
                    Using stream As IO.Stream = .GetRequestStream()
                        With stream
                            .Write(bytes, 0, length)
                            .Close()
                        End With
                    End Using
                    encoding = Nothing
                    bytes = Nothing
                    length = 0
                End If
            End With
        Finally
            has_params = False
            query = Nothing
        End Try
        ' The caller still has to call GetResponse; for POST the body has already been sent at
        ' this point.
        Return request
    End Function
    ''' <summary>
    ''' Applies the settings shared by GET and POST to the request object passed in.
    ''' </summary>
    Private Sub download_supportive_second(<[In]> ByRef request As Net.HttpWebRequest, Optional ByVal allow_cache As Boolean = False)
        With request
            ' A failure setting cookies, cache or proxy is swallowed, and the remaining settings
            ' below are still applied.
            Try
                .CookieContainer = cookie_jar
                If Not allow_cache Then
                    ' Caching is bypassed by default; when allow_cache is True the request keeps
                    ' its default cache policy.
                    .CachePolicy = New Net.Cache.HttpRequestCachePolicy(Net.Cache.HttpRequestCacheLevel.BypassCache)
                End If
                ' With Proxy set to Nothing the request connects directly and ignores any system
                ' proxy.
                .Proxy = Nothing
            Catch
            End Try
            .AllowAutoRedirect = True
            ' A chain longer than two redirects makes GetResponse throw a WebException, which both
            ' download functions turn into False.
            .MaximumAutomaticRedirections = 2
            ' The Referer header is the request's own full URI, including the query string for
            ' GET.
            .Referer = request.RequestUri.AbsoluteUri
            .KeepAlive = False
            .UseDefaultCredentials = True
            ' 30000 ms, i.e. 30 seconds, for GetResponse and GetRequestStream.
            .Timeout = 30000
        End With
    End Sub
    ''' <summary>
    ''' Returns True and sets content only for 200 or 206 responses. On any other status or
    ''' exception it returns False and content keeps whatever value the caller passed in.
    ''' </summary>
    Public Function string_download(ByVal url As String, ByVal params As Dictionary(Of String, String), <Out> ByRef content As String, Optional ByVal post As Boolean = False, Optional ByVal allow_cache As Boolean = False) As Boolean
        Dim request As Net.HttpWebRequest
        Try
            request = download_supportive(url, post, params, allow_cache)
            Using memory As New IO.MemoryStream()
                Using response As Net.HttpWebResponse = DirectCast(request.GetResponse(), Net.HttpWebResponse)
                    ' HttpWebRequest already throws for 4xx and 5xx statuses, so this mainly turns
                    ' away other non-error codes such as 204, or a redirect that was not followed.
                    Select Case response.StatusCode
                        Case Net.HttpStatusCode.OK, Net.HttpStatusCode.PartialContent
                        Case Else
                            Return False
                    End Select
                    Using stream As IO.Stream = response.GetResponseStream()
                        Dim read As Int32
                        Dim buffer As Byte() = New Byte(IO_bufor_size_bytes) {}
                        Try
                            ' Read may return fewer bytes than asked for, so only the bytes
                            ' actually read are copied; a return of 0 marks the end of the stream.
                            Do
                                read = stream.Read(buffer, 0, IO_bufor_size_bytes)
                                If read = 0 Then Exit Do
                                memory.Write(buffer, 0, read)
                            Loop
                        Finally
                            buffer = Nothing
                            read = 0
                        End Try
                    End Using
                End Using
                ' The reader detects a byte order mark and otherwise decodes as UTF-8, ignoring
                ' any charset in the response headers. Disposing the reader also closes the memory
                ' stream.
                Using reader As New IO.StreamReader(memory)
                    ' Rewinding is needed because the copy loop left the position at the end,
                    ' where ReadToEnd would return an empty string.
                    memory.Position = 0
                    content = reader.ReadToEnd()
                End Using
            End Using
            Return True
        Catch
            Return False
        Finally
            request = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Writes the response body to pth, and only proceeds when
    ''' try_delete_file_or_create_directory(pth) returns True. Returns whether the file exists
    ''' afterwards. The status rules match string_download.
    ''' </summary>
    Public Function file_download(ByVal url As String, ByVal params As Dictionary(Of String, String), ByVal pth As String, Optional ByVal post As Boolean = False, Optional ByVal allow_cache As Boolean = False) As Boolean
        Dim request As Net.HttpWebRequest
        Try
            If try_delete_file_or_create_directory(pth) Then
                request = download_supportive(url, post, params, allow_cache)
                Using response As Net.HttpWebResponse = DirectCast(request.GetResponse(), Net.HttpWebResponse)
                    Select Case response.StatusCode
                        Case Net.HttpStatusCode.OK, Net.HttpStatusCode.PartialContent
                        Case Else
                            Return False
                    End Select
                    Using stream As IO.Stream = response.GetResponseStream()
                        ' FileMode.Create overwrites any existing file, and FileShare.None blocks
                        ' other opens until the Using block closes the stream.
                        Using output As New IO.FileStream(pth, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None, IO_bufor_size_bytes, IO.FileOptions.Asynchronous)
                            Dim read As Int32
                            Dim buffer As Byte() = New Byte(IO_bufor_size_bytes) {}
                            Try
                                Do
                                    read = stream.Read(buffer, 0, IO_bufor_size_bytes)
                                    If read = 0 Then Exit Do
                                    output.Write(buffer, 0, read)
                                Loop
                            Finally
                                buffer = Nothing
                                read = 0
                            End Try
                        End Using
                    End Using
                End Using
                ' The check runs after all three Using blocks have closed, so the file has been
                ' flushed and released.
                Return IO.File.Exists(pth)
            End If
            Return False
        Catch
            Return False
        Finally
            request = Nothing
        End Try
    End Function
#End Region

#Region "Rectangle"
    ''' <summary>
    ''' Sequential layout keeps the four Int32 fields in the order Left, Top, Right, Bottom,
    ''' matching the Win32 RECT structure for interop.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure Rect

#Region "Core"
        ' Rectangle coordinates
        Public Left As Int32
        Public Top As Int32
        Public Right As Int32
        Public Bottom As Int32

        ' Properties
        Public ReadOnly Property Height() As Int32
            Get
                ' The absolute value keeps the height positive for reversed edges, e.g. Top 50 and
                ' Bottom 20 give 30, while Size returns -30 for the same rectangle.
                Return Math.Abs(Top - Bottom)
            End Get
        End Property
        Public ReadOnly Property Width() As Int32
            Get
                Return Math.Abs(Left - Right)
            End Get
        End Property

        ' Textual presentation
        Public Function toString() As String
            ' Output format is Left:Top:Width:Height, e.g. New Rect(10, 20, 110, 70) gives
            ' "10:20:100:50".
            Return Left _
                   & ":" _
                   & Top _
                   & ":" _
                   & Width _
                   & ":" _
                   & Height
        End Function
#End Region

#Region "Read only properties"
        Friend ReadOnly Property Location() As Drawing.Point
            Get
                Return New Drawing.Point(Left, Top)
            End Get
        End Property
        ''' <summary>
        ''' The offsets are subtracted, e.g. Left 100 and offsetX 10 give X = 90.
        ''' </summary>
        Friend ReadOnly Property Location(ByVal offsetX As Int32, ByVal offsetY As Int32) As Drawing.Point
            Get
                Return New Drawing.Point(Left - offsetX, Top - offsetY)
            End Get
        End Property
        Friend ReadOnly Property Size() As Drawing.Size
            Get
                ' Signed differences, unlike Width and Height, so a rectangle with reversed edges
                ' gives negative dimensions.
                Return New Drawing.Size(Right - Left, Bottom - Top)
            End Get
        End Property
        Friend ReadOnly Property Size(ByVal offsetWidth As Int32, ByVal offsetHeight As Int32) As Drawing.Size
            Get
                ' Subtracts the offsets from the absolute Width and Height.
                Return New Drawing.Size(Width - offsetWidth, Height - offsetHeight)
            End Get
        End Property
        Friend ReadOnly Property Bounds() As Drawing.Rectangle
            Get
                ' The origin is always Left and Top, even when Right is smaller than Left.
                Return New Drawing.Rectangle(Left, Top, Width, Height)
            End Get
        End Property
#End Region

#Region "Modification functions"
        ' Constructors functions
        Friend Sub fromBounds(ByVal bounds As Drawing.Rectangle)
            ' Drawing.Rectangle.Right is X + Width, so (10, 20, 100, 50) stores Right 110 and
            ' Bottom 70.
            With bounds
                Left = .Left
                Top = .Top
                Right = .Right
                Bottom = .Bottom
            End With
        End Sub
        ''' <summary>
        ''' Both edges move together, so Width and Height do not change; the same holds for OffsetY
        ''' and Offset.
        ''' </summary>
        Friend Sub OffsetX(ByVal x As Int32)
            Left += x
            Right += x
        End Sub
        Friend Sub OffsetY(ByVal y As Int32)
            Top += y
            Bottom += y
        End Sub
        Friend Sub Offset(ByVal x As Int32, ByVal y As Int32)
            Left += x
            Right += x
            Top += y
            Bottom += y
        End Sub
        ''' <summary>
        ''' Same conversion as fromBounds but from raw numbers, returned as a new value instead of
        ''' changing this one.
        ''' </summary>
        Friend Shared Function FromRectangle(ByVal left As Int32, ByVal top As Int32, ByVal width As Int32, ByVal height As Int32) As Rect
            Dim _rect As New Rect
            _rect.Left = left
            _rect.Right = left + width
            _rect.Top = top
            _rect.Bottom = top + height
            Return _rect
        End Function
#End Region

#Region "Constructors"
        ''' <summary>
        ''' Stores the edges as given, without swapping reversed values.
        ''' </summary>
        Friend Sub New(ByVal new_left As Int32, _
                         ByVal new_top As Int32, _
                         ByVal new_right As Int32, _
                         ByVal new_bottom As Int32)
            Left = new_left
            Right = new_right
            Top = new_top
            Bottom = new_bottom
        End Sub
        Friend Sub New(ByVal bounds As Drawing.Rectangle)
            Left = bounds.Left
            Right = bounds.Right
            Top = bounds.Top
            Bottom = bounds.Bottom
        End Sub
#End Region

#Region "Compare functions"
        ''' <summary>
        ''' All comparisons are strict, so a shared edge fails. For example, (10,10,20,20) is inside
        ''' (0,0,30,30) but not inside (10,0,30,30).
        ''' </summary>
        Friend Function is_inside(ByVal compare_with As Rect) As Boolean
            If compare_with.Left < Left AndAlso Right < compare_with.Right AndAlso compare_with.Top < Top AndAlso Bottom < compare_with.Bottom Then Return True
            Return False
        End Function
        Friend Function is_inside(ByVal point As Drawing.Point) As Boolean
            ' Edges count as inside, so (20,20) is inside (10,10,20,20); this assumes Left <=
            ' Right and Top <= Bottom.
            If point.X < Left _
                OrElse point.Y < Top _
                OrElse point.Y > Bottom _
                OrElse point.X > Right Then Return False
            Return True

        End Function
        Friend Function is_equal(ByVal rect As Rect) As Boolean
            If rect.Left <> Left _
                OrElse rect.Top <> Top _
                OrElse rect.Right <> Right _
                OrElse rect.Bottom <> Bottom _
                Then Return False
            Return True
        End Function
        Friend Function is_equal_size(ByVal rect As Rect) As Boolean
            ' Compares the absolute sizes, so two rectangles with the same extent match even if
            ' one has reversed edges.
            If rect.Width <> Width _
                OrElse rect.Height <> Height _
                Then Return False
            Return True
        End Function
        Friend Function is_equal_location(ByVal rect As Rect) As Boolean
            If rect.Left <> Left _
                OrElse rect.Top <> Top _
                Then Return False
            Return True
        End Function
        ''' <summary>
        ''' Checks the horizontal overlap first, returning False early, then decides on the vertical
        ''' overlap; touching edges count as intersecting. For example, with this = (0,0,10,10) and
        ''' compare_with = (10,10,20,20), the horizontal check passes at 10 &lt;= Right and the
        ''' vertical branch finds 10 &lt;= Bottom, giving True. With compare_with = (-5,-5,-1,-1),
        ''' Left -5 &lt; 0 and Right -1 &lt; 0 give False.
        ''' </summary>
        Friend Function is_intersection(ByVal compare_with As Rect) As Boolean
            Dim i As Int32
            i = compare_with.Left
            If i < Left Then
                If compare_with.Right < Left Then Return False
            ElseIf i > Right Then
                Return False
            End If
            i = compare_with.Top
            If i < Top Then
                ' compare_with starts above this rectangle, so the two overlap only when its
                ' bottom reaches Top or beyond.
                If Not compare_with.Bottom < Top Then Return True
            ElseIf i <= Bottom Then
                ' In this branch compare_with.Top is already at least Top, so the second test
                ' holds and the result is True.
                If Not compare_with.Bottom < Bottom _
                    OrElse Not compare_with.Top < Top _
                    Then Return True
            End If
            Return False
        End Function
#End Region

    End Structure
#End Region

#Region "API Stractures"
    ''' <summary>
    ''' Two sequential Integers, laid out like the Win32 POINT structure.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure PointAPI
        Friend X As Integer
        Friend Y As Integer
        Sub New(ByVal X As Integer, ByVal Y As Integer)
            Me.X = X
            Me.Y = Y
        End Sub
    End Structure
    ''' <summary>
    ''' The field order (two handles, then position, size and flags) follows the Win32 WINDOWPOS
    ''' layout, so it can be marshalled directly.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure WindowPosition
        Friend Handle As IntPtr
        Friend HandleInsertAfter As IntPtr
        Friend Left As Integer
        Friend Top As Integer
        Friend Width As Integer
        Friend Height As Integer
        Friend Flags As Integer

        ''' <summary>
        ''' Unlike Rect, Right and Bottom are derived here from the stored Width and Height.
        ''' </summary>
        Friend ReadOnly Property Right() As Integer
            Get
                Return Left + Width
            End Get
        End Property
        Friend ReadOnly Property Bottom() As Integer
            Get
                Return Top + Height
            End Get
        End Property

        Friend ReadOnly Property Location() As Drawing.Point
            Get
                Return New Drawing.Point(Left, Top)
            End Get
        End Property
        Friend ReadOnly Property Bounds() As Drawing.Rectangle
            Get
                Return New Drawing.Rectangle(Left, Top, Width, Height)
            End Get
        End Property
        Friend ReadOnly Property Size() As Drawing.Size
            Get
                Return New Drawing.Size(Width, Height)
            End Get
        End Property
    End Structure
    <StructLayout(LayoutKind.Sequential)> _
    Private Structure WTA_OPTIONS
        ''' <summary>
        ''' Copies the flags into mask as well, so every flag passed is also marked in the mask as
        ''' one to apply.
        ''' </summary>
        Friend Sub New(ByVal flags As WTA_flags)
            Me.flags = flags
            Me.mask = flags
        End Sub
        Friend flags As WTA_flags
        Friend mask As Integer
    End Structure
#End Region

#Region "new DPI scale variables"
    ''' <summary>
    ''' Precomputes pixel sizes, pens, a brush, a font and an icon from
    ''' lib_system_related.dpi_scale, a percentage-like value. Integer division truncates: at 150,
    ''' s1 = 1, s2 = 3, s3 = 4, s5 = 7, s10 = 15, s16 = 24, s20 = 30, s21 = 31, s24 = 36 and s30 =
    ''' 45. The pens and font are created once per instance and are never disposed here.
    ''' </summary>
    Public Class lib_DPI_variables

        Friend ReadOnly s1, s2, s3, s4, s5 As Int32
        Friend ReadOnly s10, s16, s20, s21 As Int32
        Friend ReadOnly s24, s30 As Int32
        Friend ReadOnly f12, f14, f15, f16 As Single
        Friend ReadOnly themed_line_inner As Drawing.Pen
        Friend ReadOnly themed_line_outter As Drawing.Pen
        Friend ReadOnly themed_border_outter As Drawing.Pen
        Friend ReadOnly themed_border_middle As Drawing.Pen
        Friend ReadOnly themed_border_inner As Drawing.Pen
        Friend ReadOnly themed_button_outter As Drawing.Pen
        Friend ReadOnly themed_button_inner As Drawing.Pen
        Friend ReadOnly themed_button_pressed_overlay_shadow As Drawing.Drawing2D.LinearGradientBrush
        Friend ReadOnly font_more As Drawing.Font
        Friend ReadOnly icon_help As Drawing.Image

        Public Sub New()

            s1 = lib_system_related.dpi_scale \ 100
            s2 = 2 * lib_system_related.dpi_scale \ 100
            s3 = 3 * lib_system_related.dpi_scale \ 100
            s4 = 4 * lib_system_related.dpi_scale \ 100
            s5 = 5 * lib_system_related.dpi_scale \ 100
            s10 = lib_system_related.dpi_scale \ 10
            s16 = 16 * lib_system_related.dpi_scale \ 100
            s20 = lib_system_related.dpi_scale \ 5
            s21 = 21 * lib_system_related.dpi_scale \ 100
            s24 = 24 * lib_system_related.dpi_scale \ 100
            s30 = 3 * lib_system_related.dpi_scale \ 10
            ' The float sizes multiply by dpi_scaleF directly, so unlike the integer fields they
            ' are not truncated.
            f12 = 12.0F * lib_system_related.dpi_scaleF
            f14 = 14.0F * lib_system_related.dpi_scaleF
            f15 = 15.0F * lib_system_related.dpi_scaleF
            f16 = 16.0F * lib_system_related.dpi_scaleF

            ' Every pen is s1 wide, so lines thicken only once the scale reaches 200.
            themed_line_inner = New Drawing.Pen(Drawing.Color.FromArgb(174, 186, 204), s1)
            themed_line_outter = New Drawing.Pen(Drawing.Color.White, s1)
            themed_border_outter = New Drawing.Pen(Drawing.Color.FromArgb(151, 163, 184), s1)
            themed_border_middle = New Drawing.Pen(Drawing.Color.FromArgb(217, 227, 240), s1)
            themed_border_inner = New Drawing.Pen(Drawing.Color.FromArgb(236, 243, 251), s1)

            themed_button_outter = New Drawing.Pen(Drawing.Color.FromArgb(182, 197, 212), s1)
            themed_button_inner = New Drawing.Pen(Drawing.Color.FromArgb(251, 253, 255), s1)
            ' Vertical gradient from translucent black at y = 0 to transparent at y = s5, giving a
            ' shadow along the top edge of a pressed button.
            themed_button_pressed_overlay_shadow = New Drawing.Drawing2D.LinearGradientBrush(New Drawing.Point(0, 0), _
                                                                                             New Drawing.Point(0, s5), _
                                                                                             Drawing.Color.FromArgb(30, 0, 0, 0), _
                                                                                             Drawing.Color.Transparent)

            ' GraphicsUnit.Pixel makes f14 a pixel height, so the font's scaling comes only from
            ' f14.
            font_more = New Drawing.Font(usedFont, f14, Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Pixel)
            icon_help = get_help_icon()

        End Sub
        Private Function get_help_icon() As Drawing.Image
            ' When scaled, the larger _48 resource is reduced to s24 × s24; otherwise the _24
            ' resource is returned as it is.
            If lib_system_related.is_dpi_scaled Then
                Return Resize(My.Resources.icon_help_48, s24, s24)
            End If
            Return My.Resources.icon_help_24
        End Function
        ''' <summary>
        ''' Draws the image into a new 32-bit premultiplied bitmap of tw × th with high-quality
        ''' filtering. The caller owns the returned bitmap, and the source image is not disposed.
        ''' </summary>
        Friend Shared Function Resize(<[In]> ByRef image As Drawing.Image,
                                      ByVal tw As Int32, ByVal th As Int32) As Drawing.Image

            Dim new_image As New Drawing.Bitmap(tw, th,
                                        Drawing.Imaging.PixelFormat.Format32bppPArgb)

            Using canvas As Drawing.Graphics = Drawing.Graphics.FromImage(new_image)
                With canvas

                    .InterpolationMode = Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
                    .SmoothingMode = Drawing.Drawing2D.SmoothingMode.HighQuality
                    .PixelOffsetMode = Drawing.Drawing2D.PixelOffsetMode.HighQuality
                    .CompositingMode = Drawing.Drawing2D.CompositingMode.SourceOver
                    .CompositingQuality = Drawing.Drawing2D.CompositingQuality.HighQuality

                    .DrawImage(image, 0, 0, tw, th)

                End With
            End Using

            Return new_image

        End Function
    End Class
#End Region

#Region "new Color functions and structures"
    Public Class lib_color
        ''' <summary>
        ''' Unpacks a packed AARRGGBB value by masking and shifting each byte, e.g. &amp;HFF336699UI
        ''' gives A 255, R 51, G 102, B 153.
        ''' </summary>
        Public Shared Function fromUARGB(ByVal i As UInt32) As Drawing.Color
            Return _
                Drawing.Color.FromArgb(CInt((i And 4278190080UI) >> 24), _
                                       CInt((i And 16711680UI) >> 16), _
                                       CInt((i And 65280UI) >> 8), _
                                       CInt(i And 255UI))
        End Function
        ''' <summary>
        ''' Skips the first character, normally "#". Length 4 doubles each digit ("#3a7" gives 51,
        ''' 170, 119); length 7 is RRGGBB; length 9 is RRGGBBAA, with alpha last. Any other length
        ''' gives opaque black, and bad hex or Nothing returns Color.Black.
        ''' </summary>
        Public Shared Function fromHex(ByVal s As String) As Drawing.Color
            Dim r, g, b, a As Int32
            Try
                r = 0 : g = 0 : b = 0 : a = 255
                Select Case s.Length
                    Case 4
                        r = Int32.Parse(s.Chars(1) & s.Chars(1), Globalization.NumberStyles.HexNumber)
                        g = Int32.Parse(s.Chars(2) & s.Chars(2), Globalization.NumberStyles.HexNumber)
                        b = Int32.Parse(s.Chars(3) & s.Chars(3), Globalization.NumberStyles.HexNumber)
                    Case 7
                        r = Int32.Parse(s.Chars(1) & s.Chars(2), Globalization.NumberStyles.HexNumber)
                        g = Int32.Parse(s.Chars(3) & s.Chars(4), Globalization.NumberStyles.HexNumber)
                        b = Int32.Parse(s.Chars(5) & s.Chars(6), Globalization.NumberStyles.HexNumber)
                    Case 9
                        r = Int32.Parse(s.Chars(1) & s.Chars(2), Globalization.NumberStyles.HexNumber)
                        g = Int32.Parse(s.Chars(3) & s.Chars(4), Globalization.NumberStyles.HexNumber)
                        b = Int32.Parse(s.Chars(5) & s.Chars(6), Globalization.NumberStyles.HexNumber)
                        a = Int32.Parse(s.Chars(7) & s.Chars(8), Globalization.NumberStyles.HexNumber)
                End Select
                Return Drawing.Color.FromArgb(a, r, g, b)
            Catch
                Return Drawing.Color.Black
            Finally
                r = 0 : g = 0 : b = 0 : a = 0
            End Try
        End Function
        ''' <summary>
        ''' Maps GetSaturation's 0–1 range to 0–255. Channels outside 0–255 make FromArgb throw, and
        ''' with no Catch the exception reaches the caller.
        ''' </summary>
        Friend Shared Function getSaturation(ByVal r As Int32, ByVal g As Int32, ByVal b As Int32) As Int32
            Dim s As Drawing.Color
            Try
                s = Drawing.Color.FromArgb(r, g, b)
                Return CInt(s.GetSaturation * 255.0F)
            Finally
                s = Nothing
            End Try
        End Function
        ''' <summary>
        ''' Keeps alpha, RGB and an HSV-like triple, all scaled to 0–255.
        ''' </summary>
        Public Structure color

#Region "Core"
            ' Channels
            Friend a As Int32
            ' HSV
            Friend h As Int32
            Friend s As Int32
            Friend v As Int32
            ' RGB
            Friend r As Int32
            Friend g As Int32
            Friend b As Int32
            ' Consturctors
            Public Sub New(ByVal color As Drawing.Color)
                a = color.A
                r = color.R
                g = color.G
                b = color.B
                ' Maps hue degrees to 0–255, e.g. 120° gives CInt(30600) \ 360 = 85.
                h = CInt(color.GetHue * 255.0F) \ 360
                s = CInt(color.GetSaturation * 255.0F)
                ' v is the mean of the three channels, e.g. pure red (255,0,0) gives 85.
                v = (r + g + b) \ 3
            End Sub
#End Region

#Region ""
            ''' <summary>
            ''' Rebuilds RGB from h, s and v. fD = h × 0.0236 spreads 0–255 over roughly 0–6 hue
            ''' sectors, cD is the chroma, mD is the second channel, and vD - cD is added to all
            ''' three. For example, h 85 gives fD ≈ 2.006, sector 2: green = cD and blue = mD. At h
            ''' 255, fD ≈ 6.02 matches no case, so only the offset remains. An exception returns the
            ''' default Color.
            ''' </summary>
            Friend Function toColor() As Drawing.Color
                Dim red As Double, green As Double, blue As Double
                ' Zero saturation returns a gray built directly from v.
                If Me.s = 0 Then Return Drawing.Color.FromArgb(Me.a, Me.v, Me.v, Me.v)
                Dim vD As Double, sD As Double, fD As Double, cD As Double, mD As Double
                Try
                    vD = Me.v / 255.0R
                    sD = Me.s / 255.0R
                    fD = Me.h * 0.0236R
                    cD = sD * vD
                    mD = cD * (1.0R - Math.Abs((fD Mod 2.0R) - 1.0R))
                    vD = vD - cD
                    Select Case CInt(Math.Floor(fD))
                        Case Is < 1
                            red = cD
                            green = mD
                        Case Is < 2
                            red = mD
                            green = cD
                        Case Is < 3
                            green = cD
                            blue = mD
                        Case Is < 4
                            green = mD
                            blue = cD
                        Case Is < 5
                            red = mD
                            blue = cD
                        Case Is < 6
                            red = cD
                            blue = mD
                    End Select
                    Return Drawing.Color.FromArgb(Me.a, _
                                                  CInt((red + vD) * 255.0R), _
                                                  CInt((green + vD) * 255.0R), _
                                                  CInt((blue + vD) * 255.0R))
                Catch
                Finally
                    vD = 0.0R : sD = 0.0R
                    red = 0.0R : green = 0.0R : blue = 0.0R
                    cD = 0.0R : fD = 0.0R : mD = 0.0R
                End Try
            End Function
#End Region

        End Structure

    End Class
#End Region


#Region "Locking mechanics"
    ''' <summary>
    ''' Coordinates threads through Monitor on the instance itself. Updated and both WaitForUpdate
    ''' methods must be called while holding the lock (taken with Aquire or TryAquire), or Monitor
    ''' throws SynchronizationLockException.
    ''' </summary>
    Public Class LockableCollection
        Implements ILockable

#Region "Locking code"
        ''' <summary>
        ''' Records an update that arrived while nobody was waiting, so the next wait returns at
        ''' once instead of missing the pulse.
        ''' </summary>
        Private WasUpdated As Boolean
        Friend Sub Updated() Implements ILockable.Updated
            ' Only the first Updated before a wait consumes the flag sends a pulse; repeated calls
            ' add nothing. Pulse wakes a single waiter.
            If Not Me.WasUpdated Then
                Me.WasUpdated = True
                System.Threading.Monitor.Pulse(Me)
            End If
        End Sub
        Friend Function WaitForUpdateDontReaquire(Optional ByVal millisecondsTimeout As Int32 = -1) As Boolean Implements ILockable.WaitForUpdateDontReaquire
            ' On success the flag is cleared and the lock is released with a single Exit. On
            ' timeout it returns False and the caller still holds the lock.
            If Me.WasUpdated OrElse System.Threading.Monitor.Wait(Me, millisecondsTimeout) Then
                Me.WasUpdated = False
                System.Threading.Monitor.Exit(Me)
                Return True
            End If
            Return False
        End Function
        Friend Function WaitForUpdate(Optional ByVal millisecondsTimeout As Int32 = -1) As Boolean Implements ILockable.WaitForUpdate
            If Me.WasUpdated OrElse System.Threading.Monitor.Wait(Me, millisecondsTimeout) Then
                Me.WasUpdated = False
                Return True
            End If
            Return False
        End Function
        Friend Function TryAquire(Optional ByVal millisecondsTimeout As Int32 = 0) As Boolean Implements ILockable.TryAquire
            ' The default timeout of 0 tries once without blocking.
            If System.Threading.Monitor.TryEnter(Me, millisecondsTimeout) Then Return True
            Return False
        End Function
        Friend Function Aquire() As Boolean Implements ILockable.Aquire
            ' A timeout of -1 waits without limit, so this returns only once the lock is held.
            If System.Threading.Monitor.TryEnter(Me, -1) Then Return True
            Return False
        End Function
        Friend Sub Release() Implements ILockable.Release
            System.Threading.Monitor.Exit(Me)
        End Sub
#End Region


    End Class
#End Region
#Region "Corrals code"
    Partial Public Class DualCorral(Of key, type)
        Implements ICorral(Of type)

        ''' <summary>
        ''' keys, data and occupied are parallel arrays indexed by slot; a slot counts only while
        ''' its occupied flag is True.
        ''' </summary>
        Private keys As key()
        Private data As type()
        Private occupied As Boolean()

        Private count_array As Int32
        ''' <summary>
        ''' Number of slots currently occupied, exposed by Count and IsEmpty.
        ''' </summary>
        Private count_occupied As Int32
        Private index As Int32
        Private current_capacity As Int32
        Private current_capacity_array As Int32
        ''' <summary>
        ''' Set only by the constructor, so FlushTrimExcess returns the arrays to the initial size.
        ''' </summary>
        Private maximum_capacity As Int32
        Private maximum_capacity_array As Int32

        Public Sub New(Optional ByVal Capacity As Int32 = 8)
            ' Capacities below 8 are raised to 8; the *_array fields hold the highest index, i.e.
            ' capacity - 1.
            If Capacity < 8 Then
                current_capacity = 8 : maximum_capacity = 8
                maximum_capacity_array = 7 : current_capacity_array = 7
            Else
                maximum_capacity = Capacity
                maximum_capacity_array = maximum_capacity - 1
                current_capacity = Capacity
                current_capacity_array = maximum_capacity_array
            End If
            ReDim Me.data(Me.current_capacity_array)
            ReDim Me.occupied(Me.current_capacity_array)
            ReDim Me.keys(Me.current_capacity_array)
        End Sub

        Public ReadOnly Property Count As Int32
            Get
                Return Me.count_occupied
            End Get
        End Property
        Friend Function IsEmpty() As Boolean Implements ICorral(Of type).IsEmpty
            Return Me.count_occupied = 0
        End Function

        Friend Sub FlushTrimExcess()
            Me.index = 0
            Me.count_array = 0
            ' When current_capacity differs from maximum_capacity_array, all three arrays are
            ' reallocated at the initial size, dropping stored keys and data; otherwise only the
            ' occupied flags are cleared.
            If Me.current_capacity <> Me.maximum_capacity_array Then
                Me.count_occupied = 0
                Me.current_capacity = Me.maximum_capacity
                Me.current_capacity_array = Me.maximum_capacity_array
                ReDim Me.data(Me.current_capacity_array)
                ReDim Me.keys(Me.current_capacity_array)
                ReDim Me.occupied(Me.current_capacity_array)
            ElseIf Me.count_occupied <> 0 Then
                Me.count_occupied = 0
                ReDim Me.occupied(Me.current_capacity_array)
            End If
        End Sub
        ''' <summary>
        ''' Clears only the occupied flags and counters; the keys and data arrays keep their old
        ''' references until the slots are reused.
        ''' </summary>
        Friend Sub Flush() Implements ICorral(Of type).Flush
            Me.index = 0
            Me.count_array = 0
            If Me.count_occupied <> 0 Then
                Me.count_occupied = 0
                ReDim Me.occupied(Me.current_capacity_array)
            End If
        End Sub

        ''' <summary>
        ''' Looks up value among the occupied slots using index and count_array, then clears only
        ''' the first match found. Returns False when ArrayIndexOf reports -1.
        ''' </summary>
        Friend Function Drop(<[In]> ByRef value As key) As Boolean
            Dim position As Int32
            Try
                position = ArrayIndexOf(Of key)(Me.keys, Me.occupied, value, Me.index, Me.count_array)
                If position <> -1 Then
                    Me.occupied(position) = False
                    ' Setting the slot to Nothing releases the stored references, and
                    ' count_occupied drops by one.
                    Me.data(position) = Nothing
                    Me.keys(position) = Nothing
                    Me.count_occupied -= 1
                    Return True
                End If
                Return False
            Finally
                position = 0
            End Try
        End Function
    End Class
#End Region



End Module
