' Keeps a string-keyed store of typed settings: Boolean, Byte, Int16, Int32, Int64, Double,
' String, Rectangle and arrays of most of these. The constructor fills it once from a .dat file,
' and the timer handler writes it back. Loading picks one of three layouts by the file's first
' byte: the current binary layout, an older layout of length-prefixed key and value strings, or
' plain-text key|value lines; both text forms send each pair through StringImportParser, which
' infers a type from the text. A call to save restarts a 5000 ms timer, and when that timer fires,
' saving writes the whole store in the current binary layout to a .tmp file and swaps it in. Load
' and save both hold the lock on data while they run, and Dispose writes any pending save before
' the timer is released.
Imports System.Runtime.InteropServices

'
' *** HIGH LEVEL LIBRARY
Partial Module library

    '
    ' *** PUBLIC CLASSES
    Partial Public Class lib_database
        Implements IDisposable
#Region "vars"
        '
        ' *** VARIABLES : public
        '
        ' *** VARIABLES : private
        Dim data As New library.ConcurrentDictionary(Of String, Object)(32)
        ''' <summary>
        ''' The timer is created stopped, and only save starts it. Its Elapsed event runs saving on
        ''' a thread-pool thread. AutoReset keeps its default of True, so the event fires every 5000
        ''' ms until saving stops the timer after a completed write. That is what turns a skipped or
        ''' failed save into a retry.
        ''' </summary>
        Private WithEvents timer_save As New Timers.Timer(5000)
#End Region
#Region "methods"
        '
        ' *** PRIVATE IMPORT LOGIC
        Private Sub saving() Handles timer_save.Elapsed
            ' Scratch buffer, passed to writeStringHelper and replaced by BitConverter.GetBytes
            ' for each number. When TryAquire(0) does not get the lock, the sub returns before the
            ' Try, so the Release in the Finally runs only when the lock was actually taken, and
            ' the still-running timer tries again 5000 ms later.
            Dim byte_array() As Byte = Nothing
            '
            ' *** ACQUIRE RESOURCES
            If Not data.TryAquire(0) Then Exit Sub
            '
            ' *** DECLARE RESOURCES
            Dim count As Int32
            ' Used only by the Byte() branch, to hold the array length that goes into the file.
            Dim length As Int32
            Dim obj As Object
            '
            ' *** SAVE DATABASE
            Try
                ' Last index, not the count: three entries give 2, so i runs 0, 1, 2. An empty
                ' store gives -1, the loop runs zero times, and the file holds only the version
                ' byte. Keys(i) and Values(i) are read with the same i, so each key is paired with
                ' the value at the same position.
                count = data.Count - 1
                '
                Using fs As New System.IO.FileStream(file & ".tmp", IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None, IO_bufor_size_bytes, IO.FileOptions.RandomAccess)
                    '
                    ' * PASS THROUGH EACH ITEM
                    With fs
                        ' The first byte tells the constructor which reader to use, so a file
                        ' written here always goes down the database_version3 branch.
                        .WriteByte(database_version3)
                        For i As Int32 = 0 To count
                            ' The TypeOf chain picks the layout by runtime type. A value of any
                            ' type not listed, such as Single or Rectangle(), matches no branch
                            ' and is left out of the file, key included.
                            obj = data.Values(i)
                            ' Each entry is the key string, then a count byte, then the
                            ' importType byte, then the payload. The count byte is 0 for a
                            ' single value and the element count for an array. An empty
                            ' array has count 0 with the empty marker before its type byte.
                            If TypeOf obj Is String Then
                                ' The loader reads each key as an Int32 length followed by the
                                ' text, and every branch writes the key first, before the count
                                ' byte. For example, a String entry is written as the key, then
                                ' 00, then 06, then the value text in the same length-prefixed
                                ' form.
                                stream_functions.writeStringHelper(byte_array, fs, data.Keys(i), stream_functions.encodingType.system, False, True)
                                ' The zero count byte tells the loader that one value follows, not
                                ' an array.
                                fs.WriteByte(0)
                                fs.WriteByte(importType.string)
                                ' The value uses the same string form as the key, which is why
                                ' TryImportString reads it back with an Int32 length first.
                                stream_functions.writeStringHelper(byte_array, fs, DirectCast(obj, String), stream_functions.encodingType.system, False, True)
                            ElseIf TypeOf obj Is String() Then
                                stream_functions.writeStringHelper(byte_array, fs, data.Keys(i), stream_functions.encodingType.system, False, True)
                                With DirectCast(obj, String())
                                    ' More than 255 elements makes Convert.ToByte throw, which
                                    ' ends this save in the Catch below and keeps the saved file.
                                    fs.WriteByte(Convert.ToByte(.Length))
                                    If .Length = 0 Then fs.WriteByte(importType.empty)
                                    ' Example: String() {"a","b"} is written as count 02, type 06,
                                    ' then two length-prefixed strings. String() {} is written as
                                    ' 00, 08, 06, with no strings after it.
                                    fs.WriteByte(importType.string)
                                    For Each ii As String In DirectCast(obj, String())
                                        stream_functions.writeStringHelper(byte_array, fs, ii, stream_functions.encodingType.system, False, True)
                                    Next
                                End With
                            ElseIf TypeOf obj Is Boolean Then
                                stream_functions.writeStringHelper(byte_array, fs, data.Keys(i), stream_functions.encodingType.system, False, True)
                                fs.WriteByte(0)
                                fs.WriteByte(importType.boolean)
                                ' A Boolean is stored as a single byte, 1 or 0. TryImportBoolean
                                ' reads any nonzero byte as True.
                                If DirectCast(obj, Boolean) Then
                                    fs.WriteByte(1)
                                Else
                                    fs.WriteByte(0)
                                End If
                            ElseIf TypeOf obj Is Boolean() Then
                                stream_functions.writeStringHelper(byte_array, fs, data.Keys(i), stream_functions.encodingType.system, False, True)
                                With DirectCast(obj, Boolean())
                                    ' Each Boolean element takes one byte, so {True, False, True}
                                    ' is written as 03, 01, 01, 00, 01.
                                    fs.WriteByte(Convert.ToByte(.Length))
                                    If .Length = 0 Then fs.WriteByte(importType.empty)
                                    fs.WriteByte(importType.boolean)
                                    For Each ii As Boolean In DirectCast(obj, Boolean())
                                        If ii Then
                                            fs.WriteByte(1)
                                        Else
                                            fs.WriteByte(0)
                                        End If
                                    Next
                                End With
                            ElseIf TypeOf obj Is Rectangle Then
                                stream_functions.writeStringHelper(byte_array, fs, data.Keys(i), stream_functions.encodingType.system, False, True)
                                fs.WriteByte(0)
                                fs.WriteByte(importType.rectangle)
                                With DirectCast(obj, Rectangle)
                                    ' Four Int32 values in the order Left, Top, Width, Height, 16
                                    ' bytes in all. Left and Top equal X and Y, which matches the
                                    ' order TryImportRectangle reads back. Right and Bottom are
                                    ' derived, so they are not stored.
                                    byte_array = BitConverter.GetBytes(.Left)
                                    fs.Write(byte_array, 0, 4)
                                    byte_array = BitConverter.GetBytes(.Top)
                                    fs.Write(byte_array, 0, 4)
                                    byte_array = BitConverter.GetBytes(.Width)
                                    fs.Write(byte_array, 0, 4)
                                    byte_array = BitConverter.GetBytes(.Height)
                                    fs.Write(byte_array, 0, 4)
                                End With
                            ElseIf TypeOf obj Is Double Then
                                stream_functions.writeStringHelper(byte_array, fs, data.Keys(i), stream_functions.encodingType.system, False, True)
                                fs.WriteByte(0)
                                fs.WriteByte(importType.double)
                                ' Eight BitConverter bytes; on load, tryReadDouble reads them back
                                ' into the entry.
                                byte_array = BitConverter.GetBytes(DirectCast(obj, Double))
                                fs.Write(byte_array, 0, 8)
                            ElseIf TypeOf obj Is Double() Then
                                stream_functions.writeStringHelper(byte_array, fs, data.Keys(i), stream_functions.encodingType.system, False, True)
                                With DirectCast(obj, Double())
                                    ' Example: {1.5, 2.5} is written as count 02, type 05, then 16
                                    ' bytes of doubles.
                                    fs.WriteByte(Convert.ToByte(.Length))
                                    If .Length = 0 Then fs.WriteByte(importType.empty)
                                    fs.WriteByte(importType.double)
                                    For Each ii As Double In DirectCast(obj, Double())
                                        byte_array = BitConverter.GetBytes(ii)
                                        fs.Write(byte_array, 0, 8)
                                    Next
                                End With
                            ElseIf TypeOf obj Is Int32 Then
                                stream_functions.writeStringHelper(byte_array, fs, data.Keys(i), stream_functions.encodingType.system, False, True)
                                fs.WriteByte(0)
                                fs.WriteByte(importType.int32)
                                ' Example: the value 42 is written as the key, then 00, then type
                                ' 03, then the four BitConverter bytes of 42.
                                byte_array = BitConverter.GetBytes(DirectCast(obj, Int32))
                                fs.Write(byte_array, 0, 4)
                            ElseIf TypeOf obj Is Int32() Then
                                ' The cast happens before the key is written, but the bytes go out
                                ' in the same order as in the other array branches.
                                With DirectCast(obj, Int32())
                                    stream_functions.writeStringHelper(byte_array, fs, data.Keys(i), stream_functions.encodingType.system, False, True)
                                    ' Example: {7, 9} is written as 02, 03, then 8 bytes. The
                                    ' loader lowers the count to 1, and ArrayImportHelperInt32
                                    ' fills indices 0 and 1.
                                    fs.WriteByte(Convert.ToByte(.Length))
                                    If .Length = 0 Then fs.WriteByte(importType.empty)
                                    fs.WriteByte(importType.int32)
                                    For Each ii As Int32 In DirectCast(obj, Int32())
                                        byte_array = BitConverter.GetBytes(ii)
                                        fs.Write(byte_array, 0, 4)
                                    Next
                                End With
                            ElseIf TypeOf obj Is Int64 Then
                                stream_functions.writeStringHelper(byte_array, fs, data.Keys(i), stream_functions.encodingType.system, False, True)
                                fs.WriteByte(0)
                                fs.WriteByte(importType.int64)
                                ' Eight bytes, read back by tryReadInt64.
                                byte_array = BitConverter.GetBytes(DirectCast(obj, Int64))
                                fs.Write(byte_array, 0, 8)
                            ElseIf TypeOf obj Is Int64() Then
                                stream_functions.writeStringHelper(byte_array, fs, data.Keys(i), stream_functions.encodingType.system, False, True)
                                With DirectCast(obj, Int64())
                                    fs.WriteByte(Convert.ToByte(.Length))
                                    If .Length = 0 Then fs.WriteByte(importType.empty)
                                    fs.WriteByte(importType.int64)
                                    For Each ii As Int64 In DirectCast(obj, Int64())
                                        byte_array = BitConverter.GetBytes(ii)
                                        fs.Write(byte_array, 0, 8)
                                    Next
                                End With
                            ElseIf TypeOf obj Is Int16 Then
                                stream_functions.writeStringHelper(byte_array, fs, data.Keys(i), stream_functions.encodingType.system, False, True)
                                fs.WriteByte(0)
                                fs.WriteByte(importType.int16)
                                ' Two bytes, read back by tryReadInt16.
                                byte_array = BitConverter.GetBytes(DirectCast(obj, Int16))
                                fs.Write(byte_array, 0, 2)
                            ElseIf TypeOf obj Is Int16() Then
                                stream_functions.writeStringHelper(byte_array, fs, data.Keys(i), stream_functions.encodingType.system, False, True)
                                With DirectCast(obj, Int16())
                                    fs.WriteByte(Convert.ToByte(.Length))
                                    If .Length = 0 Then fs.WriteByte(importType.empty)
                                    fs.WriteByte(importType.int16)
                                    For Each ii As Int16 In DirectCast(obj, Int16())
                                        ' Each Int16 element takes two bytes, so a 10-element
                                        ' array has a 20-byte payload after its count and type
                                        ' bytes.
                                        byte_array = BitConverter.GetBytes(ii)
                                        fs.Write(byte_array, 0, 2)
                                    Next
                                End With
                            ElseIf TypeOf obj Is Byte Then
                                stream_functions.writeStringHelper(byte_array, fs, data.Keys(i), stream_functions.encodingType.system, False, True)
                                fs.WriteByte(0)
                                fs.WriteByte(importType.byte)
                                ' A single Byte is written as one bare byte after 00 and type 0.
                                ' TryImportByte reads it back.
                                fs.WriteByte(DirectCast(obj, Byte))
                            ElseIf TypeOf obj Is Byte() Then
                                stream_functions.writeStringHelper(byte_array, fs, data.Keys(i), stream_functions.encodingType.system, False, True)
                                '
                                ' *** WRITE PAYLOAD
                                With DirectCast(obj, Byte())
                                    ' Byte arrays carry a count byte of 1 and a 4-byte length
                                    ' after the type byte, so only they may hold more than 255
                                    ' elements.
                                    length = .Length
                                    Dim length_byte() As Byte = BitConverter.GetBytes(length)
                                    ' Example: a 300-byte array is written as 01, 00, four length
                                    ' bytes, then the 300 payload bytes. The nonzero count sends
                                    ' the loader into its array branch, where type 0 makes it read
                                    ' the 4-byte length instead of using the count. An empty
                                    ' Byte() is written as 01, 00 and a length of 0, with no
                                    ' payload.
                                    fs.WriteByte(1)
                                    fs.WriteByte(importType.byte)
                                    fs.Write(length_byte, 0, 4)
                                    ' The whole array goes out in one call; length comes from
                                    ' .Length just above.
                                    fs.Write(DirectCast(obj, Byte()), 0, length)
                                End With
                            End If
                        Next
                        ' Flushing and closing before the Using block ends releases the handle on
                        ' the .tmp file before File.Replace or File.Move works on it below.
                        .Flush()
                        .Close()
                    End With
                End Using
                ' The finished file then takes the saved one's place, so a failed write leaves
                ' the saved file whole.
                If IO.File.Exists(file) Then IO.File.Replace(file & ".tmp", file, Nothing) Else IO.File.Move(file & ".tmp", file)
                ' The timer stops only after the file is in place, so a failed or skipped save
                ' leaves it running and Elapsed tries again. A call to save made while this write
                ' is running restarts the timer, and this Stop then cancels that restart.
                timer_save.Stop()
                '
                ' *** RESET STATE
            Catch
                ' Any exception, whether an I/O error, the Convert.ToByte overflow or a failed
                ' Replace, drops this save without a message while the timer stays enabled. A
                ' leftover .tmp file is overwritten on the next attempt, because the stream opens
                ' it with FileMode.Create.
                Exit Sub
            Finally
                ' Paired with the TryAquire above. The Finally runs on both the success path and
                ' the Catch path.
                data.Release()
                byte_array = Nothing
                length = Nothing
                obj = Nothing
            End Try
        End Sub
        ''' <summary>
        ''' Writes nothing itself. Stop followed by Start restarts the 5000 ms countdown, so calls
        ''' closer together than that push the write back and fold many changes into one file write:
        ''' calls at 0 s and 3 s give a single write at about 8 s.
        ''' </summary>
        Public Sub save()
            timer_save.Stop()
            timer_save.Start()
        End Sub
        ''' <summary>
        ''' Turns one text value from either of the two text layouts into a typed entry under key.
        ''' Text with a comma becomes a String array or a Rectangle; any other text becomes a
        ''' Boolean, a number or stays a String.
        ''' </summary>
        Private Sub StringImportParser(ByVal key As String, ByVal value As String)
            Dim count As Int32
            Dim array() As String
            '
            ' *** PARSE THE VALUE
            If value.Contains(",") Then
                '
                ' *** ARRAY OR PROPRIETARY STRUCTURE
                Try
                    '
                    ' *** LOAD VARIABLES
                    array = value.Split(","c)
                    ' Number of parts: "a,b,c" gives 3, and "a," gives 2, the second part being an
                    ' empty string.
                    count = array.Length()
                    '
                    ' *** ATTEMPT TO RESOLVE PROPER DATATYPE
                    Select Case count
                        ' Exactly four parts, all numeric, become Rectangle(X, Y, Width, Height):
                        ' "10,20,300,40" gives X 10, Y 20, Width 300, Height 40. The parts of any
                        ' other count, such as "1,2,3", stay strings and are never converted to
                        ' numbers.
                        Case 4
                            If IsNumeric(array(0)) AndAlso _
                                   IsNumeric(array(1)) AndAlso IsNumeric(array(2)) AndAlso IsNumeric(array(3)) Then
                                '
                                ' ** MATCHES CRITERIA FOR PROPRIETARY STRUCTURE
                                data.Add(key, New Rectangle(Convert.ToInt32(array(0)), Convert.ToInt32(array(1)), Convert.ToInt32(array(2)), Convert.ToInt32(array(3))))
                            Else
                                ' Four parts with a non-numeric one, such as "1,2,x,4", stay a
                                ' String array.
                                data.Add(key, array)
                            End If
                        Case Else
                            data.Add(key, array)
                    End Select
                Finally
                    array = Nothing
                    count = Nothing
                End Try
            Else
                ' Only the exact spellings "True" and "False" become Booleans. "true" falls
                ' through to IsNumeric and is stored as text.
                Select Case value
                    Case "True"
                        data.Add(key, True)
                    Case "False"
                        data.Add(key, False)
                    Case Else
                        ' Text that IsNumeric rejects is stored as a String. Text it accepts is
                        ' parsed as a Decimal so that whole and fractional values can be told
                        ' apart.
                        If IsNumeric(value) Then
                            '
                            ' *** INTEGER OR DOUBLE
                            Dim d As Decimal
                            Try
                                If Decimal.TryParse(value, d) Then
                                    ' Whole values choose their type by size: "42" gives Byte,
                                    ' "300" and "-5" give Int32, "3000000000" and "-3000000000"
                                    ' give Int64.
                                    ' "1.0" also counts as whole and gives Byte. "2.5" gives
                                    ' Double.
                                    If d Mod 1 = 0 Then
                                        ' * VALUE IS AN INTEGER
                                        If d > 2147483647 OrElse d < -2147483648 Then
                                            data.Add(key, Convert.ToInt64(d))
                                        ElseIf d <= 255 AndAlso d >= 0 Then
                                            ' Int64 is checked first, then 0 to 255 for Byte, so
                                            ' negative whole numbers within Int32 range become
                                            ' Int32. This parser never produces Int16.
                                            data.Add(key, Convert.ToByte(d))
                                        Else
                                            data.Add(key, Convert.ToInt32(d))
                                        End If
                                    Else
                                        ' * VALUE IS A DOUBLE
                                        If CDbl(d) <= Double.MaxValue Then
                                            ' The Decimal is converted with CDbl, so digits beyond
                                            ' Double precision may be rounded.
                                            data.Add(key, CDbl(d))
                                        End If
                                    End If
                                Else
                                    ' Reached when IsNumeric accepts the text but Decimal.TryParse
                                    ' rejects it; the raw text is stored.
                                    data.Add(key, value)
                                End If
                            Finally
                                d = Nothing
                            End Try
                        Else
                            ' * VALUE IS A STRING
                            data.Add(key, value)
                        End If
                End Select
            End If
        End Sub
        ''' <summary>
        ''' These byte values are the type tags written into the file, and the loader matches on
        ''' them. Changing a number would make existing files load entries as a different type, or
        ''' stop loading at that entry.
        ''' </summary>
        Private Enum importType As Byte
            [byte] = 0
            [boolean] = 1
            [int16] = 2
            [int32] = 3
            [int64] = 4
            [double] = 5
            [string] = 6
            [rectangle] = 7
            ' Written between a zero count byte and the type byte of an array with no elements.
            [empty] = 8
            rule = 30
        End Enum
        ''' <summary>
        ''' Reads one byte, and l receives the raw ReadByte result, 0 to 255 or -1. At the end of
        ''' the stream, Return Nothing yields False in a Boolean function and result is left alone.
        ''' The caller passes length as l, which is harmless because the loop reads the next key
        ''' length fresh.
        ''' </summary>
        Private Function TryImportByte(ByRef l As Int32, <[In]> ByRef fs As IO.Stream, ByRef result As Byte) As Boolean
            l = fs.ReadByte
            If l = -1 Then
                Return Nothing
            Else
                result = Convert.ToByte(l)
                Return True
            End If
        End Function
        ''' <summary>
        ''' Any nonzero byte gives True, matching the 1 or 0 the writer emits. End of stream gives
        ''' False through Return Nothing.
        ''' </summary>
        Private Function TryImportBoolean(<[In]> ByRef fs As IO.Stream, ByRef result As Boolean) As Boolean
            Select Case fs.ReadByte
                Case -1
                    Return Nothing
                Case 0
                    result = False
                    Return True
                Case Else
                    result = True
                    Return True
            End Select
        End Function
        ''' <summary>
        ''' Four Int32 in the order X, Y, Width, Height. A short read returns False.
        ''' </summary>
        Private Function TryImportRectangle(<[In]> ByRef fs As IO.Stream, ByRef result As Rectangle) As Boolean
            Dim x, y, w, h As Int32
            ' AndAlso stops at the first short read, so later fields are not read and result keeps
            ' its previous value.
            If stream_functions.tryReadInt32(fs, x, False) AndAlso stream_functions.tryReadInt32(fs, y, False) _
            AndAlso stream_functions.tryReadInt32(fs, w, False) AndAlso stream_functions.tryReadInt32(fs, h, False) Then
                result = New Rectangle(x, y, w, h)
                Return True
            End If
            Return False
        End Function
        ''' <summary>
        ''' Reads an Int32 length and then that many characters' worth of text. l is left holding
        ''' the length that was read, and False comes back if either read fails.
        ''' </summary>
        Private Function TryImportString(ByRef l As Int32, <[In]> ByRef fs As IO.Stream, ByRef result As String) As Boolean
            If stream_functions.tryReadInt32(fs, l, False) = True Then
                If stream_functions.tryReadString(fs, l, result, stream_functions.encodingType.system, False) = True Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End Function
        ''' <summary>
        ''' c is the highest index, because the caller has already subtracted 1 from the element
        ''' count. With c = 2, array(2) holds three elements, read at indices 0 to 2, six bytes in
        ''' all. A short read returns False (Return Nothing) before result is set. The Finally
        ''' clears only the local, so result keeps the filled array.
        ''' </summary>
        Private Function ArrayImportHelperInt16(ByRef c As Int32, <[In]> ByRef fs As IO.Stream, ByRef result As Object) As Boolean
            Dim array(c) As Int16
            Try
                For i As Int32 = 0 To c
                    If stream_functions.tryReadInt16(fs, array(i), False) = False Then Return Nothing
                Next
                result = array
                Return True
            Finally
                array = Nothing
            End Try
        End Function
        ''' <summary>
        ''' Same scheme as ArrayImportHelperInt16, with four-byte elements: c = 1 reads two values,
        ''' eight bytes.
        ''' </summary>
        Private Function ArrayImportHelperInt32(ByRef c As Int32, <[In]> ByRef fs As IO.Stream, ByRef result As Object) As Boolean
            Dim array(c) As Int32
            Try
                For i As Int32 = 0 To c
                    If stream_functions.tryReadInt32(fs, array(i), False) = False Then Return Nothing
                Next
                result = array
                Return True
            Finally
                array = Nothing
            End Try
        End Function
        ''' <summary>
        ''' Same scheme, with eight-byte elements: c = 0 reads one value.
        ''' </summary>
        Private Function ArrayImportHelperInt64(ByRef c As Int32, <[In]> ByRef fs As IO.Stream, ByRef result As Object) As Boolean
            Dim array(c) As Int64
            Try
                For i As Int32 = 0 To c
                    If stream_functions.tryReadInt64(fs, array(i), False) = False Then Return Nothing
                Next
                result = array
                Return True
            Finally
                array = Nothing
            End Try
        End Function
        ''' <summary>
        ''' Same scheme, with eight-byte Double elements read by tryReadDouble.
        ''' </summary>
        Private Function ArrayImportHelperDouble(ByRef c As Int32, <[In]> ByRef fs As IO.Stream, ByRef result As Object) As Boolean
            Dim array(c) As Double
            Try
                For i As Int32 = 0 To c
                    If stream_functions.tryReadDouble(fs, array(i), False) = False Then Return Nothing
                Next
                result = array
                Return True
            Finally
                array = Nothing
            End Try
        End Function
        '
        ' *** PUBLIC IMPORT LOGIC
        Friend Sub New(ByVal name As String)
            ' Shared by all three layouts below. separated is used only by the plain-text reader,
            ' where it is True once the current line's key has been split off.
            Dim key As String = Nothing
            Dim result As Object = Nothing
            Dim separated As Boolean = Nothing
            '
            ' *** CALCULATE DESIGN
            file = library.paths_application_directory & name & ".dat"
            '
            ' *** EXECUTE LOADING ONCE
            Try
                ' With no file the store starts empty, and the lock has not been taken yet. The
                ' first completed save later creates the file through the File.Move branch.
                If IO.File.Exists(file) = False Then
                    ' * NO FILE, NO PROBLEMS
                    Exit Sub
                End If
                '
                ' * ACQUIRE ANY NEEDED RESOURCES
                Dim length As Int32
                Dim count As Int32
                Dim i As Int32
                ' The lock is held for the whole load, including every retry and the error dialog.
                ' Each Exit Sub inside passes through the Finally further down, which releases it.
                data.Aquire()
                Try
' Target of the Retry button: the file is reopened and read from its first byte again. Entries
' added before the exception remain in data.
ReadFile:               '
                    ' ** CONSTRUCT THE FILE STREAM
                    Try
                        '
                        ' ** LOAD INFORMATION
                        Using fs As New IO.FileStream(file, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read, IO_bufor_size_bytes, IO.FileOptions.Asynchronous)
                            ' An empty file gives -1 and loads nothing. database_version3 and
                            ' database_version2 pick the two binary readers, and any other value
                            ' is taken as the first character of a plain-text file.
                            length = fs.ReadByte()
                            Select Case length
                                Case -1
                                    Exit Sub
                                Case database_version3
                                    '
                                    ' *** IMPORT PREVIOUS VERSION DATABASE (FROM CURRENT VERSION)
                                    Try
                                        '
                                        ' ** READ NAME SEGMENT
                                        ' name segment lead-bys expresses the length of the name segment itself.
                                        While stream_functions.tryReadInt32(fs, length, False) AndAlso stream_functions.tryReadString(fs, length, key, stream_functions.encodingType.system, False)
                                            '
                                            ' ** READ ARRAY LENGTH SEGMENT
                                            count = fs.ReadByte()
                                            ' A value of 0 means a single value follows, or an
                                            ' empty array when the empty marker comes next. Any
                                            ' other value is the element count of an array. A
                                            ' short read anywhere in this loop ends loading
                                            ' quietly and keeps the entries read so far. Only an
                                            ' exception reaches the retry dialog.
                                            Select Case count
                                                ' The stream ended right after a key, so that key is
                                                ' not added.
                                                Case -1
                                                    Exit Sub
                                                Case 0
                                                    ' * READ VALUE DESIGNATION
                                                    ' designation expresses the import logic, tree semaphore.
                                                    Select Case fs.ReadByte()
                                                        Case importType.boolean
                                                            ' * BOOLEAN
                                                            If TryImportBoolean(fs, result) = False Then Exit Sub
                                                        Case importType.byte
                                                            '
                                                            ' * BYTE
                                                            If TryImportByte(length, fs, result) = False Then Exit Sub
                                                        Case importType.double
                                                            '
                                                            ' * DOUBLE
                                                            If stream_functions.tryReadDouble(fs, result, False) = False Then Exit Sub
                                                        Case importType.int16
                                                            '
                                                            ' * INT16
                                                            If stream_functions.tryReadInt16(fs, result, False) = False Then Exit Sub
                                                        Case importType.int32
                                                            '
                                                            ' * INT32
                                                            If stream_functions.tryReadInt32(fs, result, False) = False Then Exit Sub
                                                        Case importType.int64
                                                            '
                                                            ' * INT64
                                                            If stream_functions.tryReadInt64(fs, result, False) = False Then Exit Sub
                                                        Case importType.string
                                                            '
                                                            ' * STRING
                                                            If TryImportString(length, fs, result) = False Then Exit Sub
                                                        Case importType.rectangle
                                                            '
                                                            ' * RECTANGLE
                                                            If TryImportRectangle(fs, result) = False Then Exit Sub
                                                        Case importType.empty
                                                            '
                                                            ' * EMPTY ARRAY, of the type in the next byte
                                                            Select Case fs.ReadByte()
                                                                Case importType.boolean : result = New Boolean() {}
                                                                Case importType.double : result = New Double() {}
                                                                Case importType.int16 : result = New Int16() {}
                                                                Case importType.int32 : result = New Int32() {}
                                                                Case importType.int64 : result = New Int64() {}
                                                                Case importType.string : result = New String() {}
                                                                Case Else : Exit Sub
                                                            End Select
                                                        Case -1
                                                            Exit Sub
                                                        ' An unknown type byte ends loading and keeps the
                                                        ' entries already read.
                                                        Case Else
                                                            Exit Sub
                                                    End Select
                                                Case Else
                                                    ' Turns the element count into the highest index for
                                                    ' the Dim(count) arrays and the helpers: a count
                                                    ' byte of 3 becomes 2, and indices 0 to 2 are
                                                    ' filled.
                                                    count -= 1
                                                    '
                                                    ' * DESIGNATION
                                                    Select Case fs.ReadByte()
                                                        Case importType.boolean
                                                            ' * BOOLEAN
                                                            Dim bol(count) As Boolean
                                                            Try
                                                                For i = 0 To count
                                                                    If TryImportBoolean(fs, bol(i)) = False Then Exit Sub
                                                                Next
                                                                result = bol
                                                            Finally
                                                                bol = Nothing
                                                            End Try
                                                        ' saving writes Byte arrays with count 1, so the
                                                        ' value of count after the decrement is unused; the
                                                        ' 4-byte length below replaces it.
                                                        Case importType.byte
                                                            ' * BYTE
                                                            Dim length_bytes = New Byte(3) {}
                                                            Dim bit() As Byte
                                                            Try
                                                                '
                                                                ' * RETRIEVE ARRAY LENGTH
                                                                ' The 4-byte length follows the type byte.
                                                                If fs.Read(length_bytes, 0, 4) <> 4 Then Exit Sub
                                                                count = BitConverter.ToInt32(length_bytes, 0)
                                                                ' New Byte(count - 1) holds exactly count bytes. A
                                                                ' length of 0 gives an empty array, and Read of 0
                                                                ' bytes returns 0, so an empty Byte() loads.
                                                                bit = New Byte(count - 1) {}
                                                                '
                                                                ' * RETRIEVE ARRAY PAYLOAD
                                                                If fs.Read(bit, 0, count) = count Then
                                                                    result = bit
                                                                Else
                                                                    Exit Sub
                                                                End If
                                                            Finally
                                                                bit = Nothing
                                                                length_bytes = Nothing
                                                            End Try
                                                        Case importType.double
                                                            ' * DOUBLE
                                                            If ArrayImportHelperDouble(count, fs, result) = False Then Exit Sub
                                                        Case importType.int16
                                                            ' * INT16
                                                            If ArrayImportHelperInt16(count, fs, result) = False Then Exit Sub
                                                        Case importType.int32
                                                            ' * INT32
                                                            If ArrayImportHelperInt32(count, fs, result) = False Then Exit Sub
                                                        Case importType.int64
                                                            ' * INT64
                                                            If ArrayImportHelperInt64(count, fs, result) = False Then Exit Sub
                                                        Case importType.string
                                                            ' * STRING
                                                            Dim bst(count) As String
                                                            Try
                                                                For i = 0 To count
                                                                    ' length is scratch for each element's Int32 length
                                                                    ' prefix.
                                                                    If TryImportString(length, fs, bst(i)) = False Then Exit Sub
                                                                Next
                                                                result = bst
                                                            Finally
                                                                bst = Nothing
                                                            End Try
                                                        Case importType.rectangle
                                                            ' * RECTANGLE
                                                            Dim brc(count) As System.Drawing.Rectangle
                                                            Try
                                                                For i = 0 To count
                                                                    If TryImportRectangle(fs, brc(i)) = False Then Exit Sub
                                                                Next
                                                                result = brc
                                                            Finally
                                                                brc = Nothing
                                                            End Try
                                                        Case -1
                                                            Exit Sub
                                                        Case Else
                                                            Exit Sub
                                                    End Select
                                            End Select
                                            '
                                            ' ** ATOMIC COMMIT
                                            data.Add(key, result)
                                            '
                                            ' ** CLEAR RESOURCES
                                            result = Nothing
                                        End While
                                    Finally
                                        ' Clears the shared locals whether the loop ended normally
                                        ' or through Exit Sub.
                                        result = Nothing
                                        i = Nothing
                                        length = Nothing
                                        count = Nothing
                                        key = Nothing
                                    End Try
                                ' Pairs repeat as an Int32-length key followed by an Int32-length
                                ' value until any read fails, and the pairs before that point are
                                ' kept. Each value's type is inferred by StringImportParser, so
                                ' "42" comes back as a Byte whatever type it had before.
                                Case database_version2
                                    '
                                    ' *** IMPORT PREVIOUS VERSION DATABASE (FROM PREVIOUS GALROLIX VERSIONS)
                                    Dim value As String = Nothing
                                    Try
                                        '
                                        ' ** READ NAME SEGMENT, THEN VALUE SEGMENT
                                        ' each segment lead-by expresses the length of the segment itself.
                                        While stream_functions.tryReadInt32(fs, length, False) AndAlso stream_functions.tryReadString(fs, length, key, stream_functions.encodingType.system, False) AndAlso stream_functions.tryReadInt32(fs, length, False) AndAlso stream_functions.tryReadString(fs, length, value, stream_functions.encodingType.system, False)
                                            ' * CHECK IF IT'S AN ARRAY
                                            StringImportParser(key, value)
                                        End While
                                    Finally
                                        value = Nothing
                                    End Try
                                Case Else
                                    '
                                    ' *** IMPORT PLAIN TEXT DATABASE
                                    Dim character As Int32
                                    Dim buffer As New System.Text.StringBuilder
                                    Try
                                        ' The first byte was already consumed by the version
                                        ' check, so it is put back as the first character here.
                                        ' Because it skips the checks below, a leading '|' or CR
                                        ' is kept as plain text.
                                        buffer.Append(ChrW(length))
                                        Do
                                            ' Each byte becomes one character through ChrW of its
                                            ' value, so the text is read one byte per character.
                                            character = fs.ReadByte()
                                            Select Case character
                                                ' LF is ignored, so CRLF and bare CR both end a
                                                ' pair. A file using only LF never ends a pair:
                                                ' "a|1\nb|2" gives key "a" and value "1b|2".
                                                Case 10
                                                    ' * LINE FEED IS SKIPPED
                                                Case -1
                                                    ' At the end of the stream, a pending pair is parsed
                                                    ' only if its '|' was seen; a final line with no '|'
                                                    ' is dropped.
                                                    If separated = False Then Exit Do
                                                    StringImportParser(key, buffer.ToString())
                                                    Exit Do
                                                ' Only the first '|' on a line splits key from
                                                ' value: "b|x|y" gives key "b" and value "x|y".
                                                Case 124
                                                    If separated Then
                                                        buffer.Append("|"c)
                                                    Else
                                                        separated = True
                                                        key = buffer.ToString()
                                                        buffer = New System.Text.StringBuilder
                                                    End If
                                                Case 13
                                                    ' A CR on a line with no '|', including a blank
                                                    ' line, stops the whole read: "a|1\r\n\r\nb|2" loads
                                                    ' only "a".
                                                    If separated = False Then Exit Do
                                                    separated = False
                                                    StringImportParser(key, buffer.ToString())
                                                    buffer = New System.Text.StringBuilder
                                                Case Else
                                                    buffer.Append(ChrW(character))
                                            End Select
                                        Loop
                                    Finally
                                        character = Nothing
                                        buffer = Nothing
                                        separated = False
                                    End Try
                            End Select
                        End Using
                    Catch
                        '
                        ' ** MALFORMED DATABASE RECOVERY
                        Dim m As MsgBoxResult = MsgBox(get_translation("Database could not have been read") & ".", MsgBoxStyle.Critical Or MsgBoxStyle.RetryCancel, get_translation("Database Initialization Error"))
                        ' Retry jumps back to ReadFile while the lock is still held. The dialog
                        ' texts pass through get_translation.
                        If m = MsgBoxResult.Retry Then
                            GoTo ReadFile
                        Else
                            MsgBox(get_translation("Database initialization failed") & "." & vbCrLf & vbCrLf & get_translation("Application will now terminate") & ".", MsgBoxStyle.Critical, get_translation("Database Initialization Failure"))
                            ' Application.Exit asks the application to close, but this constructor
                            ' still returns afterwards with whatever was loaded, and the Finally
                            ' below still releases the lock.
                            System.Windows.Forms.Application.Exit()
                        End If
                    End Try
                Finally
                    ' Runs on every path out of the load: normal end, any Exit Sub, and after the
                    ' dialog.
                    data.Release()
                    length = Nothing
                    count = Nothing
                    i = Nothing
                    key = Nothing
                End Try
            Catch
            End Try
        End Sub
        '
        ' *** PUBLIC SHUTDOWN LOGIC
        Friend Sub Dispose() Implements IDisposable.Dispose
            ' The Disposed flag makes repeat calls do nothing.
            If Disposed = False Then
                Disposed = True
                ' Enabled being True means a save was requested and has not yet completed.
                If timer_save.Enabled = True Then
                    timer_save.Enabled = False
                    ' Runs saving directly on the calling thread. Because the timer is now
                    ' disabled, a save that is skipped because the lock is busy, or one that
                    ' fails, is not tried again.
                    saving()
                End If
                ' Released only after the final write attempt, so saving can still touch the timer
                ' during that call.
                timer_save.Dispose()
            End If
        End Sub
#End Region
    End Class
End Module
