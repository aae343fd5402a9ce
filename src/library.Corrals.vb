Imports System.Runtime.InteropServices

Partial Module library
Partial Public Class DualCorral(Of key, type)
    Implements ICorral(Of type)

    ' Keeps track of corral and occupied arrays

    ''' <summary>
    ''' Removes the specified key and value from the DualCorral.
    ''' </summary>
    Friend Function TryPop(<Out()> ByRef a As key, <Out()> ByRef Value As type) As Boolean
        Dim i As Integer

        Try
            i = ArrayIndexOf(Of key)(keys, occupied, a, index, count_array)

            If i = -1 Then Return False
            Value = data(i) : occupied(i) = False : data(i) = Nothing : keys(i) = Nothing

            count_occupied -= 1
            Return True
        Finally
            i = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Removes every item from the corral and puts them into this one. Leaves the corral empty.
    ''' </summary>
    Friend Sub TakeFrom(ByRef d As DualCorral(Of key, type))
        Dim itemKey As key, item As type

        Try
            ' After draining, d's items remain in its slots. Only its cursor moves and its count
            ' drops to zero.
            While (d.Take(itemKey, item))
                Put(itemKey, item)
            End While
        Finally
            itemKey = Nothing : item = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Pushes the specified key and value to the DualCorral.
    ''' </summary>
    Friend Sub Put(ByVal a As key, <[In]()> ByRef item As type)
        If index = 0 Then
            If count_array = current_capacity Then
                ' Growth doubles the capacity. From 8 slots, the ninth Put resizes to 16 with a
                ' last index of 15. Every array is resized so that slot numbers stay aligned.
                current_capacity <<= 1
                current_capacity_array = current_capacity - 1

                ReDim Preserve occupied(current_capacity_array)
                ReDim Preserve data(current_capacity_array)
                ReDim Preserve keys(current_capacity_array)
            End If

            data(count_array) = item : keys(count_array) = a : occupied(count_array) = True

            count_array += 1 : count_occupied += 1
        Else
            ' With the cursor above zero, the new item goes into the slot just below it and
            ' overwrites an item already taken. It becomes the next item Take returns, and
            ' count_array stays unchanged.
            index -= 1 : count_occupied += 1
            data(index) = item : keys(index) = a : occupied(index) = True
        End If
    End Sub

    ''' <summary>
    ''' Returns true if the key was unique and it was pushed to the DualCorral. Returns false otherwise.
    ''' </summary>
    Friend Function PutUnique(ByVal a As key, <[In]()> ByRef item As type) As Boolean
        ' Only the key is checked, so the same value may be stored under several keys.
        If ContainsKey(a) Then Return False

        Put(a, item)
        Return True
    End Function

    ''' <summary>
    ''' Replaces the value with the same key and returns True if it existed. Returns False of it didn't exist.
    ''' </summary>
    Friend Function ReplaceByKey(ByVal a As key, <[In]()> ByRef item As type) As Boolean
        Dim i As Integer

        Try
            i = ArrayIndexOf(Of key)(keys, occupied, a, index, count_array)

            If i = -1 Then Return False
            data(i) = item

            Return True
        Finally
            i = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Replaces the value with the same value and returns True if it existed. Returns False of it didn't exist.
    ''' </summary>
    Friend Function ReplaceByValue(<[In]()> ByRef oldItem As type, <[In]()> ByRef newItem As type) As Boolean
        Dim i As Integer

        Try
            i = ArrayIndexOf(Of type)(data, occupied, oldItem, index, count_array)

            If i = -1 Then Return False
            data(i) = newItem

            Return True
        Finally
            i = Nothing
        End Try
    End Function

    Friend Function ContainsKey(<[In]()> ByRef a As key) As Boolean
        ' Skips the search when no item is untaken.
        If count_occupied = 0 Then Return False
        Return ArrayIndexOfBoolean(Of key)(keys, occupied, a, index, count_array)
    End Function

    Friend Function ContainsValue(<[In]()> ByRef value As type) As Boolean
        If count_occupied = 0 Then Return False
        Return ArrayIndexOfBoolean(Of type)(data, occupied, value, index, count_array)
    End Function

    Private Function Contains(ByRef value As type) As Boolean Implements ICorral(Of type).Contains
        Return ContainsValue(value)
    End Function

    ''' <summary>
    ''' Deep recorral operation. Call after dropping values from the corral.
    ''' </summary>
    Friend Sub ReCorral()
        ' Counts every occupied slot below count_array, including items already taken, then resets
        ' the cursor. Taken items that were not dropped become takeable again.
        count_occupied = 0

        index = 0
        While index <> count_array
            If occupied(index) Then count_occupied += 1

            index += 1
        End While
        index = 0
    End Sub

    Private Sub ReCorral1() Implements ICorral(Of type).ReCorral
        ReCorral()
    End Sub

    ''' <summary>
    ''' Drops the last item that was taken from the corral, if such item exists. 
    ''' </summary>
    Friend Sub DropLast()
        Dim i As Integer

        ' Slot index - 1 holds the item the last Take returned. count_occupied is left alone
        ' because that item stopped being counted when it was taken, and the cursor does not move.
        If index = 0 Then Return

        Try
            i = index - 1

            If occupied(i) Then occupied(i) = False : keys(i) = Nothing : data(i) = Nothing
        Finally
            i = 0
        End Try
    End Sub

    Private Sub DropLast1() Implements ICorral(Of type).DropLast
        DropLast()
    End Sub

    ''' <summary>
    ''' Returns true if a value exists with the given key. False otherwise. Nothing if value is reference type
    ''' </summary>
    Friend Function TryGet(<[In]()> ByRef a As key, <Out()> ByRef Value As type) As Boolean
        Dim i As Integer

        Try
            i = ArrayIndexOf(Of key)(keys, occupied, a, index, count_array)

            If i <> -1 Then Value = data(i) : Return True
            Return False
        Finally
            i = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Calling this before taking allows you to take the items in the reverse order it was put in. 
    ''' Note that this creates some overhead and is not recommended for arbitrary retrievals
    ''' </summary>
    Friend Sub PutBack()
        ' Steps the cursor back to the nearest occupied slot below it and counts that item again,
        ' so the next Take returns it. With A, B and C taken, one call makes C takeable again and
        ' a second call makes B takeable.
        While index <> 0
            index -= 1

            If occupied(index) = True Then count_occupied += 1 : Return
        End While
    End Sub

    Private Sub PutBack1() Implements ICorral(Of type).PutBack
        PutBack()
    End Sub

    Friend Function Take(<Out()> ByRef a As key, <Out()> ByRef item As type) As Boolean
        If count_occupied = 0 Then Return False

        ' This scan ends inside the array only while count_occupied is above zero. That holds as
        ' long as count_occupied equals the number of occupied slots from index up, so every
        ' change to the flags must keep that count in step.
        While (occupied(index) = False)
            index += 1
        End While
        ' Take never clears the occupied flag or the slot. The taken item stays below the cursor,
        ' so PutBack or ReCorral can bring it back.
        a = keys(index) : item = data(index) : index += 1 : count_occupied -= 1

        Return True
    End Function

    Friend Function Take(<Out()> ByRef item As type) As Boolean
        If count_occupied = 0 Then Return False

        While (occupied(index) = False)
            index += 1
        End While
        item = data(index) : index += 1 : count_occupied -= 1

        Return True
    End Function
End Class

Public Class MultiCorral(Of key1, key2, type)
    Implements ICorral(Of type)

    ' Keeps track of corral and occupied arrays
    Private keys1() As key1, keys2() As key2, data() As type, occupied() As Boolean
    Private count_array, count_occupied, index As Integer, current_capacity, current_capacity_array, maximum_capacity, maximum_capacity_array As Integer

    ''' <param name="Capacity">Starting capacity. Minimum is 8</param>
    Public Sub New(Optional ByVal Capacity As Integer = 8)
        If Capacity < 8 Then
            current_capacity = 8
            maximum_capacity = 8
            maximum_capacity_array = 7
            current_capacity_array = 7
        Else
            maximum_capacity = Capacity
            maximum_capacity_array = maximum_capacity - 1
            current_capacity = Capacity
            current_capacity_array = maximum_capacity_array
        End If

        ' All four arrays share one slot numbering, so an item's keys and value always sit at the
        ' same index.
        ReDim data(current_capacity_array), occupied(current_capacity_array), keys1(current_capacity_array), keys2(current_capacity_array)
    End Sub

    Friend Function IsEmpty() As Boolean
        Return count_occupied = 0
    End Function

    Private Function IsEmpty1() As Boolean Implements ICorral(Of type).IsEmpty
        Return IsEmpty()
    End Function

    ''' <summary>
    ''' Number of occupied places in this MultiCorral
    ''' </summary>
    Friend ReadOnly Property Count() As Integer
        Get
            Return count_occupied
        End Get
    End Property

    Friend Sub FlushTrimExcess()
        index = 0 : count_array = 0

        If current_capacity <> maximum_capacity_array Then
            count_occupied = 0 : current_capacity = maximum_capacity : current_capacity_array = maximum_capacity_array
            ReDim data(current_capacity_array), keys1(current_capacity_array), keys2(current_capacity_array), occupied(current_capacity_array)
        ElseIf count_occupied <> 0 Then
            count_occupied = 0

            ' Simply unposition everything and reset the occupied to replace old items
            ReDim occupied(current_capacity_array)
        End If
    End Sub
    Friend Sub Flush()
        index = 0 : count_array = 0

        If count_occupied <> 0 Then count_occupied = 0 : ReDim occupied(current_capacity_array)
    End Sub
    Private Sub Flush1() Implements ICorral(Of type).Flush
        Flush()
    End Sub

    Friend Function DropByKey1(<[In]()> ByRef key As key1) As Boolean
        Dim i As Integer

        Try
            i = ArrayIndexOf(Of key1)(keys1, occupied, key, index, count_array)
            If i = -1 Then Return False

            ' Clearing every array at this slot releases the dropped item and both keys. Lowering
            ' count_occupied keeps the count in step with the cleared flag.
            occupied(i) = False : data(i) = Nothing : keys1(i) = Nothing : keys2(i) = Nothing : count_occupied -= 1

            Return True
        Finally
            i = Nothing
        End Try
    End Function
    Friend Function DropByKey2(<[In]()> ByRef key As key2) As Boolean
        Dim i As Integer

        Try
            i = ArrayIndexOf(Of key2)(keys2, occupied, key, index, count_array)
            If i = -1 Then Return False

            occupied(i) = False : data(i) = Nothing : keys1(i) = Nothing : keys2(i) = Nothing : count_occupied -= 1

            Return True
        Finally
            i = Nothing
        End Try
    End Function

    Friend Sub Put(ByVal a As key1, ByVal b As key2, <[In]()> ByRef item As type)
        If index = 0 Then
            If count_array = current_capacity Then
                current_capacity <<= 1
                current_capacity_array = current_capacity - 1

                ReDim Preserve occupied(current_capacity_array)
                ReDim Preserve data(current_capacity_array)
                ReDim Preserve keys1(current_capacity_array)
                ReDim Preserve keys2(current_capacity_array)
            End If

            data(count_array) = item : keys1(count_array) = a : keys2(count_array) = b : occupied(count_array) = True

            count_array += 1 : count_occupied += 1
        Else
            index -= 1 : count_occupied += 1
            data(index) = item : keys1(index) = a : keys2(index) = b : occupied(index) = True
        End If
    End Sub

    Friend Function PutUnique(ByVal a As key1, ByVal b As key2, <[In]()> ByRef item As type) As Boolean
        ' Rejected when either key is already present, not only when both are.
        If ContainsKey1(a) OrElse ContainsKey2(b) Then Return False

        Put(a, b, item)
        Return True
    End Function

    ''' <summary>
    ''' Replaces the value with the same key2 and returns True if it existed. Returns False of it didn't exist.
    ''' </summary>
    Friend Function ReplaceByKey2(ByVal key As key2, <[In]()> ByRef item As type) As Boolean
        Dim i As Integer

        Try
            i = ArrayIndexOf(Of key2)(keys2, occupied, key, index, count_array)
            If i = -1 Then Return False

            data(i) = item

            Return True
        Finally
            i = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Replaces the value with the same key1 and returns True if it existed. Returns False of it didn't exist.
    ''' </summary>
    Friend Function ReplaceByKey1(ByVal key As key1, <[In]()> ByRef item As type) As Boolean
        Dim i As Integer

        Try
            i = ArrayIndexOf(Of key1)(keys1, occupied, key, index, count_array)
            If i = -1 Then Return False

            data(i) = item

            Return True
        Finally
            i = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Replaces the value with the same value and returns True if it existed. Returns False of it didn't exist.
    ''' </summary>
    Friend Function ReplaceByValue(<[In]()> ByRef oldItem As type, <[In]()> ByRef newItem As type) As Boolean
        Dim i As Integer

        Try
            i = ArrayIndexOf(Of type)(data, occupied, oldItem, index, count_array)
            If i = -1 Then Return False

            data(i) = newItem

            Return True
        Finally
            i = Nothing
        End Try
    End Function

    Friend Function ContainsKey1(<[In]()> ByRef key As key1) As Boolean
        If count_occupied = 0 Then Return False
        Return ArrayIndexOfBoolean(Of key1)(keys1, occupied, key, index, count_array)
    End Function

    Friend Function ContainsKey2(<[In]()> ByRef key As key2) As Boolean
        If count_occupied = 0 Then Return False
        Return ArrayIndexOfBoolean(Of key2)(keys2, occupied, key, index, count_array)
    End Function

    Friend Function ContainsValue(<[In]()> ByRef value As type) As Boolean
        If count_occupied = 0 Then Return False
        Return ArrayIndexOfBoolean(Of type)(data, occupied, value, index, count_array)
    End Function
    Private Function Contains(ByRef value As type) As Boolean Implements ICorral(Of type).Contains
        Return ContainsValue(value)
    End Function

    ''' <summary>
    ''' Returns true if a value exists with the given keys. False otherwise
    ''' </summary>
    Friend Function TryGet(<[In]()> ByRef a As key1, <[In]()> ByRef b As key2, <Out()> ByRef value As type) As Boolean
        If count_occupied = 0 Then Return False
        Dim i As Integer

        Try
            i = ArrayIndexOf(Of key1, key2)(keys1, keys2, occupied, a, b, index, count_array)
            If i = -1 Then Return False

            value = data(i)

            Return True
        Finally
            i = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns true if a value exists with the given key. False otherwise
    ''' </summary>
    Friend Function TryGetByKey1(<[In]()> ByRef a As key1, <Out()> ByRef b As key2, <Out()> ByRef value As type) As Boolean
        If count_occupied = 0 Then Return False
        Dim i As Integer

        Try
            i = ArrayIndexOf(Of key1)(keys1, occupied, a, index, count_array)
            If i = -1 Then Return False

            b = keys2(i) : value = data(i)

            Return True
        Finally
            i = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns true if a value exists with the given key. False otherwise
    ''' </summary>
    Friend Function TryGetByKey2(<Out()> ByRef a As key1, <[In]()> ByRef b As key2, <Out()> ByRef value As type) As Boolean
        If count_occupied = 0 Then Return False
        Dim i As Integer

        Try
            i = ArrayIndexOf(Of key2)(keys2, occupied, b, index, count_array)
            If i = -1 Then Return False

            a = keys1(i) : value = data(i)

            Return True
        Finally
            i = Nothing
        End Try
    End Function


    Friend Function TryPop(<Out()> ByRef a As key1, <Out()> ByRef b As key2, <Out()> ByRef Value As type) As Boolean
        If count_occupied = 0 Then Return False
        Dim i As Integer

        Try
            i = ArrayIndexOf(Of key1, key2)(keys1, keys2, occupied, a, b, index, count_array)
            If i = -1 Then Return False

            Value = data(i) : occupied(i) = False : data(i) = Nothing : keys1(i) = Nothing : keys2(i) = Nothing : count_occupied -= 1

            Return True
        Finally
            i = Nothing
        End Try
    End Function

    ''' <summary>
    ''' b and Value are assigned only when a slot matches.
    ''' </summary>
    Friend Function TryPopByKey1(<[In]()> ByRef a As key1, <Out()> ByRef b As key2, <Out()> ByRef Value As type) As Boolean
        If count_occupied = 0 Then Return False
        Dim i As Integer

        Try
            i = ArrayIndexOf(Of key1)(keys1, occupied, a, index, count_array)
            If i = -1 Then Return False

            b = keys2(i) : Value = data(i) : occupied(i) = False : data(i) = Nothing : keys1(i) = Nothing : keys2(i) = Nothing : count_occupied -= 1

            Return True
        Finally
            i = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Here a is the key2 searched for, and b receives the matching key1.
    ''' </summary>
    Friend Function TryPopByKey2(<[In]()> ByRef a As key2, <Out()> ByRef b As key1, <Out()> ByRef Value As type) As Boolean
        If count_occupied = 0 Then Return False
        Dim i As Integer

        Try
            i = ArrayIndexOf(Of key2)(keys2, occupied, a, index, count_array)
            If i = -1 Then Return False

            b = keys1(i) : Value = data(i) : occupied(i) = False : data(i) = Nothing : keys1(i) = Nothing : keys2(i) = Nothing : count_occupied -= 1

            Return True
        Finally
            i = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Deep recorral operation. Call after dropping values from the corral.
    ''' </summary>
    Friend Sub ReCorral()
        count_occupied = 0

        index = 0
        While index <> count_array
            If occupied(index) Then count_occupied += 1

            index += 1
        End While
        index = 0
    End Sub

    Private Sub ReCorral1() Implements ICorral(Of type).ReCorral
        ReCorral()
    End Sub

    ''' <summary>
    ''' Drops the last item that was taken from the corral, if such item exists. 
    ''' </summary>
    Friend Sub DropLast()
        Dim i As Integer

        If index = 0 Then Return

        Try
            i = index - 1

            If occupied(i) Then occupied(i) = False : keys1(i) = Nothing : keys2(i) = Nothing : data(i) = Nothing
        Finally
            i = 0
        End Try
    End Sub

    Private Sub DropLast1() Implements ICorral(Of type).DropLast
        DropLast()
    End Sub


    ''' <summary>
    ''' Calling this before taking allows you to take the items in the reverse order it was put in. 
    ''' Note that this creates some overhead and is not recommended for arbitrary retrievals
    ''' </summary>
    Friend Sub PutBack()
        While index <> 0
            index -= 1

            If occupied(index) = True Then count_occupied += 1 : Return
        End While
    End Sub

    Private Sub PutBack1() Implements ICorral(Of type).PutBack
        PutBack()
    End Sub

    Friend Function Take(<Out()> ByRef a As key1, <Out()> ByRef b As key2, <Out()> ByRef item As type) As Boolean
        If count_occupied = 0 Then Return False

        While (occupied(index) = False)
            index += 1
        End While
        a = keys1(index) : b = keys2(index) : item = data(index) : index += 1 : count_occupied -= 1

        Return True
    End Function
    Friend Function Take(<Out()> ByRef item As type) As Boolean
        If count_occupied = 0 Then Return False

        While (occupied(index) = False)
            index += 1
        End While
        item = data(index) : index += 1 : count_occupied -= 1

        Return True
    End Function
End Class

Public Class Corral(Of type)
    Implements ICorral(Of type)

    ' Keeps track of corral and occupied arrays
    Private data() As type, occupied() As Boolean
    Private count_array, count_occupied, index As Integer, current_capacity, current_capacity_array, maximum_capacity, maximum_capacity_array As Integer

    ''' <param name="Capacity">Starting capacity. Minimum is 8</param>
    Public Sub New(Optional ByVal Capacity As Integer = 8)
        ' A capacity below 8 is raised to 8, so New(5) gives slots 0 to 7 and New(20) gives slots
        ' 0 to 19. maximum_capacity keeps this starting size for FlushTrimExcess.
        If Capacity < 8 Then
            current_capacity = 8
            maximum_capacity = 8
            maximum_capacity_array = 7
            current_capacity_array = 7
        Else
            maximum_capacity = Capacity
            maximum_capacity_array = maximum_capacity - 1
            current_capacity = Capacity
            current_capacity_array = maximum_capacity_array
        End If

        ReDim data(current_capacity_array), occupied(current_capacity_array)
    End Sub

    ''' <summary>
    ''' Number of occupied places in this Corral
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            ' Counts untaken items only. Taking an item lowers this count even though its slot
            ' stays filled.
            Return count_occupied
        End Get
    End Property

    Friend Function IsEmpty() As Boolean
        Return count_occupied = 0
    End Function

    Private Function IsEmpty1() As Boolean Implements ICorral(Of type).IsEmpty
        Return IsEmpty()
    End Function

    Friend Function ToArray() As type()
        Dim i As Integer, j As Integer, a() As type

        Try
            ' Sized to the untaken items. With none, the upper bound is -1 and the array is empty.
            a = New type(count_occupied - 1) {}
            If count_occupied = 0 Then Return a

            ' Only slots from the cursor up are copied, so items already taken are left out.
            i = index
            While i <> count_array
                If occupied(i) Then a(j) = data(i) : j += 1

                i += 1
            End While
            Return a
        Finally
            a = Nothing : j = Nothing : i = Nothing
        End Try
    End Function

    Friend Function Contains(<[In]()> ByRef item As type) As Boolean
        If count_occupied = 0 Then Return False
        Return ArrayIndexOfBoolean(Of type)(data, occupied, item, index, count_array)
    End Function
    Private Function Contains1(ByRef item As type) As Boolean Implements ICorral(Of type).Contains
        Return Contains(item)
    End Function

    Friend Sub FlushTrimExcess()
        index = 0 : count_array = 0

        ' If Put has grown the arrays past the starting size, they are reallocated at that size
        ' and the extra slots and their references are released. Otherwise only the flags are
        ' cleared, and old values are overwritten by later puts.
        If current_capacity_array <> maximum_capacity_array Then
            count_occupied = 0 : current_capacity = maximum_capacity : current_capacity_array = maximum_capacity_array
            ReDim data(current_capacity_array), occupied(current_capacity_array)
        ElseIf count_occupied <> 0 Then
            count_occupied = 0

            ' Simply unposition everything and reset the occupied to replace old items
            ReDim occupied(current_capacity_array)
        End If
    End Sub
    Friend Sub Flush()
        ' Resetting the cursor and high-water mark makes the next Put write from slot 0. Flags are
        ' only cleared when something is still counted.
        index = 0 : count_array = 0

        If count_occupied <> 0 Then count_occupied = 0 : ReDim occupied(current_capacity_array)
    End Sub
    Private Sub Flush1() Implements ICorral(Of type).Flush
        Flush()
    End Sub

    ''' <summary>
    ''' Will drop the first encountered item that is matching the given item. Does not check the whole array unless necessary.
    ''' </summary>
    ''' <param name="item">The operation will quit as soon as it has first encountered and dropped this item</param>
    ''' <returns>True if the item was dropped successfully, False if there were no matching item</returns>
    Private Function DropHelper(<[In]()> ByRef item As type) As Boolean
        Dim i As Integer

        Try
            ' Scans from the cursor, so items already taken are never dropped.
            i = index
            While i <> count_array
                If occupied(i) AndAlso EqualityComparer(Of type).Default.Equals(data(i), item) Then
                    occupied(i) = False : data(i) = Nothing : count_occupied -= 1

                    Return True
                End If

                i += 1
            End While
            Return False
        Finally
            i = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Uses the default equality comparer to drop the first encountered item that is matching the given item. 
    ''' Does not check the whole array unless necessary.
    ''' </summary>
    ''' <param name="item">The operation will quit as soon as it has first encountered and dropped this item</param>
    ''' <returns>True if the item was dropped successfully, False if there were no matching item</returns>
    Friend Function Drop(<[In]()> ByRef item As type) As Boolean
        If count_occupied = 0 Then Return False
        Return DropHelper(item)
    End Function
    ''' <summary>
    ''' Removes every item from the corral which is being matched in "Corral". Leaves "Corral" empty. Uses the Default Equality Comparer.
    ''' </summary>
    Friend Sub Drop(ByRef items As Corral(Of type))
        Dim item As type

        If count_occupied = 0 Then Return
        Try
            While (items.Take(item))
                ' Stops as soon as this corral is empty, so any remaining items stay untaken in
                ' "items".
                If DropHelper(item) AndAlso count_occupied = 0 Then Return
            End While
        Finally
            item = Nothing
        End Try
    End Sub

    Friend Sub ReplaceFrom(<[In]()> ByRef List As IList(Of type))
        ' Flushing first discards the previous contents before the list is added.
        Flush()
        Put(List)
    End Sub
    Friend Sub ReplaceFrom(<[In]()> ByRef List As IList(Of type), ByVal exclude_from As Integer, ByVal exclude_count_array As Integer)
        Flush()
        Put(List, exclude_from, exclude_count_array)
    End Sub
    ''' <summary> 
    ''' Takes from "List" everything which is not occupying the array between "exclude_from" and "exclude_count_array" that is going to be cleared. 
    ''' It is suggested to call this function instead of the other ReplaceFrom variant for half re-assigning List item operations, when exclusion 
    ''' is involved, because it's faster to replace items that half need to be replaced over this method, than call this one repetetively. If 
    ''' the "List" required to preserve its items, it must be cloned like so: "Take(ListClone)" before calling this function, however it should 
    ''' be known that this method will destroy all of its items regardless of "List" being cloned or not, because "Take" method removes items. 
    ''' Also see "TakeFrom" and "Put" for information about taking from lists and putting to lists.
    ''' </summary>
    Friend Sub ReplaceFrom(<[In]()> ByRef List As IList(Of type), ByRef exclude As Corral(Of type))
        Flush()
        Put(List)
        ' Drop takes items out of exclude, so exclude is consumed by this call.
        Drop(exclude)
    End Sub
    Friend Sub ReplaceFrom(ByRef Corral As Corral(Of type))
        Flush()
        Put(Corral)
    End Sub

    Friend Sub TakeFrom(<[In]()> ByRef List As List(Of type))
        ' List is cleared after copying, so it is empty afterwards.
        Put(List) : List.Clear()
    End Sub
    Friend Function TakeUniqueFrom(ByRef Corral As Corral(Of type), ByRef ExcludeIntersectionCorral As Corral(Of type)) As Boolean
        Dim item As type, Return_Value As Boolean

        Try
            While Corral.Take(item)
                If PutUnique(item) Then
                    ' Causes performance hit but required in this case
                    ExcludeIntersectionCorral.Drop(item) : Return_Value = True
                End If
            End While

            Return Return_Value
        Finally
            item = Nothing : Return_Value = Nothing
        End Try
    End Function
    Friend Function TakeUniqueFrom(ByRef Corral As Corral(Of type)) As Boolean
        Dim item As type, Return_Value As Boolean

        Try
            While Corral.Take(item)
                If PutUnique(item) Then Return_Value = True
            End While

            Return Return_Value
        Finally
            item = Nothing : Return_Value = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Removes every item from the corral and puts them into this one. Leaves the corral empty.
    ''' </summary>
    Friend Sub TakeFrom(ByRef Corral As Corral(Of type))
        Dim item As type

        Try
            ' The source's items remain in its slots after this loop, with its count at zero.
            While (Corral.Take(item))
                Put(item)
            End While
        Finally
            item = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Pushes the specified item to the Corral.
    ''' </summary>
    Friend Sub Put(<[In]()> ByRef item As type)
        If index = 0 Then
            If count_array = current_capacity Then
                current_capacity <<= 1 : current_capacity_array = current_capacity - 1

                ' Both arrays are resized together so that flags and data keep the same slot
                ' numbers.
                ReDim Preserve occupied(current_capacity_array) : ReDim Preserve data(current_capacity_array)
            End If

            data(count_array) = item : occupied(count_array) = True : count_array += 1
        Else
            index -= 1 : data(index) = item : occupied(index) = True
        End If
        count_occupied += 1
    End Sub
    Friend Sub Put(<[In]()> ByRef List As IList(Of type), ByVal exclude_from As Integer, ByVal exclude_count_array As Integer)
        Dim i As Integer, l As Integer

        Try
            With List
                l = .Count - 1

                For i = 0 To l
                    If i = exclude_from Then
                        ' Together with Next, this skips exclude_count_array items. With
                        ' exclude_from 2 and a count of 3, indexes 2, 3 and 4 are skipped and the
                        ' loop resumes at 5. The count must be at least 1, otherwise i comes back
                        ' to exclude_from on every pass.
                        i += exclude_count_array - 1
                    Else
                        Put(List(i))
                    End If
                Next
            End With
        Finally
            l = Nothing : i = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Pushes every item of "List" to the Corral. The range variable of this must be of type of item
    ''' </summary>
    Friend Sub Put(<[In]()> ByRef List As IList(Of type))
        Dim item As type

        For Each item In List
            Put(item)
        Next
    End Sub
    Friend Sub Put(ByRef Corral As Corral(Of type))
        Dim item As type, index As Integer, occupied() As Boolean

        Try
            With Corral
                ' These locals shadow the fields of the same names. Inside the With block, .index
                ' and .occupied belong to the source corral, and the bare names are the saved
                ' copies.
                index = .index : occupied = .occupied

                While (.Take(item))
                    Put(item)
                End While

                ' Take only moved the source's cursor and count, so restoring the cursor leaves
                ' its slots positioned as before. Its Count stays at zero until ReCorral recounts
                ' the slots.
                .index = index : .occupied = occupied
            End With
        Finally
            item = Nothing : occupied = Nothing : index = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Puts unique entities to the corral. Returns True if anything is put, False otherwise
    ''' </summary>
    Friend Function PutUnique(ByRef Corral As Corral(Of type)) As Boolean
        Dim item As type, index As Integer, occupied() As Boolean, Return_Value As Boolean

        ' With nothing on either side there is nothing to put.
        If count_occupied = 0 AndAlso Corral.count_occupied = 0 Then Return False

        Try
            With Corral
                index = .index : occupied = .occupied

                While (.Take(item))
                    If PutUnique(item) Then Return_Value = True
                End While

                .index = index : .occupied = occupied
            End With

            Return Return_Value
        Finally
            Return_Value = Nothing : item = Nothing : occupied = Nothing : index = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns true if the item was unique and it was pushed to the list. Returns false otherwise.
    ''' </summary>
    Friend Function PutUnique(<[In]()> ByRef item As type) As Boolean
        If Contains(item) Then Return False

        Put(item)
        Return True
    End Function

    ''' <summary>
    ''' Replaces the value with the same value and returns True if it was replaced.
    ''' If the value to be replaced doesn't exist, nothing is done and False is returned.
    ''' "newItem" is added to the corral and "item" is removed from the corral.
    ''' </summary>
    Friend Function Replace(<[In]()> ByRef item As type, <[In]()> ByRef newItem As type) As Boolean
        Dim i As Integer

        If count_occupied = 0 Then Return False
        Try
            i = ArrayIndexOf(Of type)(data, occupied, item, index, count_array)

            If i <> -1 Then
                ' newItem takes over the found slot, so it keeps the old item's position in the
                ' take order.
                data(i) = newItem : Return True
            Else
                Return False
            End If
        Finally
            i = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Deep recorral operation. Call after dropping values from the corral.
    ''' </summary>
    Friend Sub ReCorral()
        count_occupied = 0

        index = 0
        While index <> count_array
            If occupied(index) Then count_occupied += 1

            index += 1
        End While
        index = 0
    End Sub

    Private Sub ReCorral1() Implements ICorral(Of type).ReCorral
        ReCorral()
    End Sub

    ''' <summary>
    ''' Drops the last item that was taken from the corral, if such item exists. 
    ''' </summary>
    Friend Sub DropLast()
        Dim i As Integer

        If index = 0 Then Return

        Try
            i = index - 1

            If occupied(i) Then occupied(i) = False : data(i) = Nothing
        Finally
            i = 0
        End Try
    End Sub

    Private Sub DropLast1() Implements ICorral(Of type).DropLast
        DropLast()
    End Sub

    ''' <summary>
    ''' Calling this before taking allows you to take the items in the reverse order it was put in. 
    ''' Note that this creates some overhead and is not recommended for arbitrary retrievals
    ''' </summary>
    Friend Sub PutBack()
        While index <> 0
            index -= 1

            If occupied(index) = True Then count_occupied += 1 : Return
        End While
    End Sub

    Private Sub PutBack1() Implements ICorral(Of type).PutBack
        PutBack()
    End Sub

    ''' <summary>
    ''' The range variable of this must be of type of item
    ''' </summary>
    Friend Function Take(<Out()> ByRef item As type) As Boolean
        If count_occupied = 0 Then Return False

        While (occupied(index) = False)
            index += 1
        End While
        ' As in the keyed variants, the slot and its flag stay as they are, and only the cursor
        ' and count move.
        item = data(index) : index += 1 : count_occupied -= 1

        Return True
    End Function
End Class

Partial Public Class ConcurrentMultiDictionary(Of TKey1, TKey2, TValue)
    Inherits LockableCollection

    ''' <summary>
    ''' Count and CountArray always move together. Entries 0 to Count - 1 are live.
    ''' </summary>
    Private CurrentCapacity, CurrentCapacityArray, MaximumCapacity, MaximumCapacityArray As Integer
    Friend Keys1() As TKey1, Keys2() As TKey2, Values() As TValue
    Friend Count, CountArray As Integer


    ''' <summary>
    ''' Does not do a check if key already exists in dictionary.
    ''' </summary>
    Friend Sub Add(ByVal key1 As TKey1, ByVal key2 As TKey2, ByVal value As TValue)
        ' Grows when Count reaches the last index, one Add before the arrays are full. With 8
        ' slots, the eighth Add doubles them to 16 before it writes slot 7.
        If CurrentCapacityArray = Count Then
            CurrentCapacity <<= 1 : CurrentCapacityArray = CurrentCapacity - 1

            ReDim Preserve Values(CurrentCapacityArray), Keys1(CurrentCapacityArray), Keys2(CurrentCapacityArray)
        End If

        Keys1(Count) = key1 : Keys2(Count) = key2 : Values(Count) = value : Count += 1 : CountArray += 1
    End Sub

    ''' <summary> 
    ''' Warning: search operation is expensive.
    ''' </summary> 
    Public Function IndexOfKey1(ByVal key As TKey1) As Integer
        ' Searches only the first Count entries using the default equality and returns -1 when the
        ' key is absent.
        Return Array.IndexOf(Keys1, key, 0, Count)
    End Function
    ''' <summary> 
    ''' Warning: search operation is expensive.
    ''' </summary> 
    Public Function IndexOfKey2(ByVal key As TKey2) As Integer
        Return Array.IndexOf(Keys2, key, 0, Count)
    End Function

    ''' <summary> 
    ''' Removes the element at the specified <paramref name="index"/>
    ''' </summary> 
    Public Function RemoveAt(ByVal index As Integer) As Boolean
        ' The last entry moves into the freed index, so entry order is not kept and an index
        ' previously found for the last entry no longer points to it. index must be below Count
        ' before the call.
        Count -= 1 : CountArray -= 1

        ' When the removed entry was the only one, nothing is moved.
        If Count <> 0 Then
            Values(index) = Values(Count)
            Keys1(index) = Keys1(Count)
            Keys2(index) = Keys2(Count)
        End If

        Return True
    End Function

End Class
End Module
