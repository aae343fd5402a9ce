' Provides lock-aware collections and a helper that enumerates desktop windows. Most collection
' members come in pairs: a plain member that takes no lock, and a ...Concurrent member that does
' the same work between Aquire and Release of the collection's lock. Code that mixes the plain
' members across threads must hold that lock itself. The three Corral subclasses lock on their own
' instance through Monitor. They add a latch-and-pulse update signal: one thread calls Updated
' under the lock, and another blocks in WaitForUpdate. The window code passes a managed list
' through EnumWindows' lParam so that callbacks can collect window handles into it.
Option Explicit On
Option Strict On

Imports GalroLix.library
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Security

Partial Module library

  Partial Public Class ConcurrentMultiDictionary(Of TKey1, TKey2, TValue)
    Inherits LockableCollection

    ''' <summary>
    ''' Finds the row by first key through IndexOfKey1, which reports absence as -1, then drops it
    ''' with RemoveAt. The empty check skips the search entirely. No lock is taken here.
    ''' </summary>
    Public Function RemoveByKey1(ByVal key As TKey1) As Boolean
      If (Me.Count = 0) Then Return False
      Dim index As Int32
      Try
        index = Me.IndexOfKey1(key)
        If (index = -1) Then Return False

        Me.RemoveAt(index)

        Return True
      Finally
        index = 0
      End Try
    End Function
    ''' <summary>
    ''' Second-key counterpart of RemoveByKey1. It returns False for an empty collection or an
    ''' absent key.
    ''' </summary>
    Public Function RemoveByKey2(ByVal key As TKey2) As Boolean
      If (Me.Count = 0) Then Return False
      Dim index As Int32
      Try
        index = Me.IndexOfKey2(key)
        If (index = -1) Then Return False

        Me.RemoveAt(index)

        Return True
      Finally
        index = 0
      End Try
    End Function

    ''' <summary>
    ''' Default indexer, so dict(k) looks up by the first key. A missing key yields Nothing, which
    ''' for a value-type TValue is its default and cannot be told apart from a stored default value;
    ''' use TryGetByKey1 when that difference matters.
    ''' </summary>
    Public Default ReadOnly Property ItemByKey1(ByVal key As TKey1) As TValue
      Get
        Dim index As Int32
        Try
          index = Me.IndexOfKey1(key)
          If (index = -1) Then Return Nothing

          Return Me.Values(index)
        Finally
          index = 0
        End Try
      End Get
    End Property
    ''' <summary>
    ''' Second-key lookup with the same Nothing-on-miss rule as the default indexer.
    ''' </summary>
    Public ReadOnly Property ItemByKey2(ByVal key As TKey2) As TValue
      Get
        Dim index As Int32
        Try
          index = Me.IndexOfKey2(key)
          If (index = -1) Then Return Nothing

          Return Me.Values(index)
        Finally
          index = 0
        End Try
      End Get
    End Property

    ''' <summary>
    ''' Reads the value before RemoveAt so that it comes from the index about to disappear. The
    ''' value parameter is left unchanged whenever False is returned.
    ''' </summary>
    Public Function TryPopByKey1(ByVal key As TKey1, ByRef value As TValue) As Boolean
      If (Me.Count = 0) Then Return False
      Try
        Dim index As Int32 = Me.IndexOfKey1(key)
        If (index = -1) Then Return False

        value = Me.Values(index)

        Me.RemoveAt(index)

        Return True
      Finally
      End Try
    End Function

    Public Function TryPopByKey2(ByVal key As TKey2, ByRef value As TValue) As Boolean
      If (Me.Count = 0) Then Return False
      Try
        Dim index As Int32 = Me.IndexOfKey2(key)
        If (index = -1) Then Return False

        value = Me.Values(index)

        Me.RemoveAt(index)

        Return True
      Finally
      End Try
    End Function

    ''' <summary>
    ''' A key counts as present exactly when IndexOfKey1 returns something other than -1.
    ''' </summary>
    Public Function ContainsKey1(ByVal key As TKey1) As Boolean
      If (Me.Count = 0) Then Return False
      Dim index As Int32
      Try
        index = Me.IndexOfKey1(key)
        If (index = -1) Then Return False

        Return True
      Finally
        index = 0
      End Try
    End Function
    Public Function ContainsKey2(ByVal key As TKey2) As Boolean
      If (Me.Count = 0) Then Return False
      Dim index As Int32
      Try
        index = Me.IndexOfKey2(key)
        If (index = -1) Then Return False

        Return True
      Finally
        index = 0
      End Try
    End Function

    ''' <summary>
    ''' Same search as TryPopByKey1 but without removal; the value parameter is written only on
    ''' success.
    ''' </summary>
    Public Function TryGetByKey1(ByVal key As TKey1, ByRef value As TValue) As Boolean
      If (Me.Count = 0) Then Return False
      Try
        Dim index As Int32 = Me.IndexOfKey1(key)
        If (index = -1) Then Return False

        value = Me.Values(index)

        Return True
      Finally
      End Try
    End Function

    Public Function TryGetByKey2(ByVal key As TKey2, ByRef value As TValue) As Boolean
      If (Me.Count = 0) Then Return False
      Try
        Dim index As Int32 = Me.IndexOfKey2(key)
        If (index = -1) Then Return False

        value = Me.Values(index)

        Return True
      Finally
      End Try
    End Function

    ''' <summary>
    ''' Checks Count before taking the lock, then performs the lookup under Aquire. It calls Release
    ''' itself on each of its two return paths rather than in the Finally block.
    ''' </summary>
    Public Function TryGetByKey1Concurrent(ByVal key As TKey1, ByRef value As TValue) As Boolean
      If (Me.Count = 0) Then Return False
      Try
        Me.Aquire()

        Dim index As Int32 = Me.IndexOfKey1(key)
        If (index = -1) Then
          Me.Release()
          Return False
        End If

        value = Me.Values(index)

        Me.Release()
        Return True
      Finally
      End Try
    End Function

    ''' <summary>
    ''' Second-key version of TryGetByKey1Concurrent, with the same explicit Release on both paths.
    ''' </summary>
    Public Function TryGetByKey2Concurrent(ByVal key As TKey2, ByRef value As TValue) As Boolean
      If (Me.Count = 0) Then Return False
      Try
        Me.Aquire()

        Dim index As Int32 = Me.IndexOfKey2(key)
        If (index = -1) Then
          Me.Release()
          Return False
        End If

        value = Me.Values(index)

        Me.Release()
        Return True
      Finally
      End Try
    End Function

    ''' <summary>
    ''' Unlike the other lookups, this always writes index: -1 for an empty collection or a missing
    ''' key, otherwise the position that can be used directly with Values.
    ''' </summary>
    Public Function TryGetIndexOfByKey1(ByVal key As TKey1, ByRef index As Integer) As Boolean
      If (Me.Count = 0) Then
        index = -1
        Return False
      End If
      index = Me.IndexOfKey1(key)
      Return index <> -1
    End Function
    Public Function TryGetIndexOfByKey2(ByVal key As TKey2, ByRef index As Integer) As Boolean
      If (Me.Count = 0) Then
        index = -1
        Return False
      End If
      index = Me.IndexOfKey2(key)
      Return index <> -1
    End Function

    ''' <summary>
    ''' Enforces a minimum capacity of 8. The ...Array fields hold the last valid index rather than
    ''' a size: New(20) gives capacity 20 and arrays 0 to 19, while New(3) is raised to 8 with
    ''' arrays 0 to 7.
    ''' </summary>
    Public Sub New(Optional ByVal Capacity As Int32 = 8)
      If (Capacity < 8) Then
        Me.CurrentCapacity = 8
        Me.MaximumCapacity = 8

        Me.MaximumCapacityArray = 7
        Me.CurrentCapacityArray = 7
      Else
        Me.MaximumCapacity = Capacity
        Me.MaximumCapacityArray = Me.MaximumCapacity - 1
        Me.CurrentCapacity = Capacity
        Me.CurrentCapacityArray = Me.MaximumCapacityArray
      End If

      ' CountArray is the index of the last used slot, so -1 means no entries yet.
      Me.CountArray = -1

      ' Values, Keys1 and Keys2 are parallel arrays sized alike, so slot i of each belongs to the
      ' same entry. This is why the lookups read Values at the index returned for a key.
      ReDim Me.Values(0 To Me.CurrentCapacityArray)
      ReDim Me.Keys1(0 To Me.CurrentCapacityArray)
      ReDim Me.Keys2(0 To Me.CurrentCapacityArray)
    End Sub
  End Class

  ''' <summary>
  ''' Maps keys to values through two parallel lists, with Keys(i) paired with Values(i). Lookups
  ''' are linear List.IndexOf scans using the default equality comparer, so each costs time in
  ''' proportion to Count.
  ''' </summary>
  Public Class ConcurrentDictionary(Of TKey, TValue)
    Inherits LockableCollection
    ''' <summary>
    ''' Keys and Values must always change together at the same index. Any add or removal that
    ''' touched only one list would misalign every later pair.
    ''' </summary>
    Friend Keys As List(Of TKey)
    Friend Values As List(Of TValue)

    ''' <summary>
    ''' Reports True when Aquire returns False, so callers see an empty collection and an
    ''' unobtainable lock the same way.
    ''' </summary>
    Friend Function IsEmptyConcurrent() As Boolean
      If (Me.Aquire = True) Then
        Try
          Return (Me.Values.Count = 0)
        Finally
          Me.Release()
        End Try
      Else
        Return True
      End If
    End Function
    Friend Function IsEmpty() As Boolean
      Return (Me.Values.Count = 0)
    End Function

    ''' <summary>
    ''' The existence check and the insert happen under one lock hold, so two threads adding the
    ''' same key cannot both succeed. A duplicate key returns False and leaves the stored value as
    ''' it was.
    ''' </summary>
    Friend Function AddUniqueConcurrent(ByVal key As TKey, ByVal value As TValue) As Boolean
      If (Me.Aquire = True) Then
        Dim index As Int32
        Try
          index = Me.Keys.IndexOf(key)
          If (index = -1) Then
            Me.Keys.Add(key)
            Me.Values.Add(value)
            Return True
          Else
            Return False
          End If
        Finally
          Me.Release()
          index = 0
        End Try
      End If
    End Function
    ''' <summary>
    ''' Appends without checking for an existing key. After a duplicate, key lookups only ever find
    ''' the first copy.
    ''' </summary>
    Friend Sub AddConcurrent(ByVal key As TKey, ByVal value As TValue)
      If (Me.Aquire = True) Then
        Try
          Me.Keys.Add(key)
          Me.Values.Add(value)
        Finally
          Me.Release()
        End Try
      End If
    End Sub
    ''' <summary>
    ''' Lock-free version of AddUniqueConcurrent; it is only correct while no other thread changes
    ''' the lists.
    ''' </summary>
    Friend Function AddUnique(ByVal key As TKey, ByVal value As TValue) As Boolean
      Dim index As Int32
      Try
        index = Me.Keys.IndexOf(key)
        If (index = -1) Then
          Me.Keys.Add(key)
          Me.Values.Add(value)
          Return True
        Else
          Return False
        End If
      Finally
        index = 0
      End Try
    End Function
    Friend Sub Clear()
      Me.Values.Clear()
      Me.Keys.Clear()
    End Sub
    Friend ReadOnly Property Count() As Integer
      Get
        Return Me.Keys.Count
      End Get
    End Property
    ''' <summary>
    ''' Adds the value before the key. Count reads Keys, so it reflects the new entry only once both
    ''' appends are done.
    ''' </summary>
    Friend Sub Add(ByVal key As TKey, ByVal value As TValue)
      Me.Values.Add(value)
      Me.Keys.Add(key)
    End Sub

    ''' <summary>
    ''' Linear scan of Values using default equality; it reports presence only, never which key
    ''' holds the value.
    ''' </summary>
    Friend Function ContainsValue(ByRef value As TValue) As Boolean
      Return Me.Values.Contains(value)
    End Function

    Friend Function ContainsKey(ByVal key As TKey) As Boolean
      Return Me.Keys.Contains(key)
    End Function
    Friend Function ContainsKeyConcurrent(ByVal key As TKey) As Boolean
      If (Me.Aquire = True) Then
        Try
          Return Me.Keys.Contains(key)
        Finally
          Me.Release()
        End Try
      End If
    End Function
    Friend Function ContainsValueConcurrent(ByRef value As TValue) As Boolean
      If (Me.Aquire = True) Then
        Try
          Return Me.Values.Contains(value)
        Finally
          Me.Release()
        End Try
      End If
    End Function
    ''' <summary>
    ''' Returns the position found while the lock is held. Once Release runs, other threads may
    ''' shift the lists, so the index stays meaningful only while the caller keeps them unchanged.
    ''' </summary>
    Public Function IndexOfKeyConcurrent(ByVal key As TKey) As Int32
      If (Me.Aquire = True) Then
        Try
          Return Me.Keys.IndexOf(key)
        Finally
          Me.Release()
        End Try
      End If
    End Function
    Public Function IndexOfKey(ByVal key As TKey) As Int32
      Return Me.Keys.IndexOf(key)
    End Function
    ''' <summary>
    ''' Default indexer, so dict(k) always takes the lock. Get returns Nothing for a missing key.
    ''' Set replaces the value of an existing key, otherwise it appends a new pair: setting an
    ''' absent key on a 3-entry dictionary places it at index 3.
    ''' </summary>
    Default Friend Property ItemConcurrent(ByVal key As TKey) As TValue
      Get
        If (Me.Aquire = True) Then
          Dim index As Int32
          Try
            index = Me.Keys.IndexOf(key)
            If (index = -1) Then Return Nothing

            Return Me.Values(index)
          Finally
            Me.Release()
            index = 0
          End Try
        End If
      End Get
      Set(ByVal value As TValue)
        If (Me.Aquire = True) Then
          Dim index As Int32
          Try
            index = Me.Keys.IndexOf(key)
            If (index <> -1) Then
              Me.Values(index) = value
            Else
              Me.Keys.Add(key)
              Me.Values.Add(value)
            End If
          Finally
            Me.Release()
            index = 0
          End Try
        End If
      End Set
    End Property
    ''' <summary>
    ''' Same get-or-Nothing and replace-or-append behaviour as ItemConcurrent, without locking.
    ''' </summary>
    Friend Property Item(ByVal key As TKey) As TValue
      Get
        Dim index As Int32
        Try
          index = Me.Keys.IndexOf(key)
          If (index = -1) Then Return Nothing

          Return Me.Values(index)
        Finally
          index = 0
        End Try
      End Get
      Set(ByVal value As TValue)
        Dim index As Int32
        Try
          index = Me.Keys.IndexOf(key)
          If (index <> -1) Then
            Me.Values(index) = value
          Else
            Me.Keys.Add(key)
            Me.Values.Add(value)
          End If
        Finally
          index = 0
        End Try
      End Set
    End Property
    ''' <summary>
    ''' Reads or overwrites a key by position without any uniqueness check. The index must lie
    ''' between 0 and Count-1, or List throws ArgumentOutOfRangeException.
    ''' </summary>
    Friend Property Key(ByVal index As Integer) As TKey
      Get
        Return Me.Keys(index)
      End Get
      Set(ByVal value As TKey)
        Me.Keys(index) = value
      End Set
    End Property
    ''' <summary>
    ''' Positional key access under the lock; the same index range applies.
    ''' </summary>
    Friend Property KeyConcurrent(ByVal index As Integer) As TKey
      Get
        If (Me.Aquire = True) Then
          Try
            Return Me.Keys(index)
          Finally
            Me.Release()
          End Try
        End If
      End Get
      Set(ByVal value As TKey)
        If (Me.Aquire = True) Then
          Try
            Me.Keys(index) = value
          Finally
            Me.Release()
          End Try
        End If
      End Set
    End Property
    ''' <summary>
    ''' Removes the key first, then reads and removes the value at the same index. Values has not
    ''' shifted yet at that point, so the pair stays matched. With keys {a,b,c}, popping b finds
    ''' index 1, leaves Keys as {a,c}, reads Values(1) and then drops it.
    ''' </summary>
    Friend Function TryPop(ByVal key As TKey, ByRef value As TValue) As Boolean
      Try
        Dim index As Int32 = Me.Keys.IndexOf(key)
        If (index = -1) Then Return False

        Me.Keys.RemoveAt(index)
        value = Me.Values(index)
        Me.Values.RemoveAt(index)

        Return True
      Finally
      End Try
    End Function
    ''' <summary>
    ''' Same key-then-value removal order as TryPop, all inside a single lock hold.
    ''' </summary>
    Friend Function TryPopConcurrent(ByVal key As TKey, ByRef value As TValue) As Boolean
      If (Me.Aquire = True) Then
        Try
          Dim index As Int32 = Me.Keys.IndexOf(key)
          If (index = -1) Then Return False

          Me.Keys.RemoveAt(index)
          value = Me.Values(index)
          Me.Values.RemoveAt(index)

          Return True
        Finally
          Me.Release()
        End Try
      End If
    End Function
    ''' <summary>
    ''' Removes both halves of the pair at the found index, which shifts every later pair down by
    ''' one.
    ''' </summary>
    Friend Function Remove(ByVal key As TKey) As Boolean
      Dim index As Int32
      Try
        index = Me.Keys.IndexOf(key)
        If (index = -1) Then Return False

        Me.Keys.RemoveAt(index)
        Me.Values.RemoveAt(index)

        Return True
      Finally
        index = 0
      End Try
    End Function
    Friend Function RemoveConcurrent(ByVal key As TKey) As Boolean
      If (Me.Aquire = True) Then
        Dim index As Int32
        Try
          index = Me.Keys.IndexOf(key)
          If (index = -1) Then Return False

          Me.Keys.RemoveAt(index)
          Me.Values.RemoveAt(index)

          Return True
        Finally
          Me.Release()
          index = 0
        End Try
      End If
    End Function

    ''' <summary>
    ''' Replaces the key in place and keeps its value and position. new_key is not compared with
    ''' existing keys, so if it already exists, lookups find whichever equal key comes first.
    ''' </summary>
    Friend Function Rename(ByVal key As TKey, ByVal new_key As TKey) As Boolean
      Dim index As Int32
      Try
        index = Me.Keys.IndexOf(key)
        If (index = -1) Then Return False

        Me.Keys(index) = new_key

        Return True
      Finally
        index = 0
      End Try
    End Function
    ''' <summary>
    ''' Rename performed under the lock so the search and the overwrite cannot interleave with other
    ''' writers.
    ''' </summary>
    Friend Function RenameConcurrent(ByVal key As TKey, ByVal new_key As TKey) As Boolean
      If (Me.Aquire = True) Then
        Dim index As Int32
        Try
          index = Me.Keys.IndexOf(key)
          If (index = -1) Then Return False

          Me.Keys(index) = new_key

          Return True
        Finally
          Me.Release()
          index = 0
        End Try
      End If
    End Function
    ''' <summary>
    ''' Writes the value parameter only when the key is found; otherwise the caller's variable is
    ''' left as it was.
    ''' </summary>
    Friend Function TryGetValue(ByVal key As TKey, ByRef value As TValue) As Boolean
      Try
        Dim index As Int32 = Me.Keys.IndexOf(key)
        If (index = -1) Then Return False

        value = Me.Values(index)

        Return True
      Finally
      End Try
    End Function
    Friend Function TryGetConcurrent(ByVal key As TKey, ByRef value As TValue) As Boolean
      If (Me.Aquire = True) Then
        Try
          Dim index As Int32 = Me.Keys.IndexOf(key)
          If (index = -1) Then Return False

          value = Me.Values(index)

          Return True
        Finally
          Me.Release()
        End Try
      End If
    End Function

    ''' <summary>
    ''' capacity only presizes both lists and sets no limit. A negative value makes the List
    ''' constructor throw.
    ''' </summary>
    Friend Sub New(Optional ByVal capacity As Int32 = 8)
      Me.Keys = New List(Of TKey)(capacity)
      Me.Values = New List(Of TValue)(capacity)
    End Sub
  End Class

  ''' <summary>
  ''' Implements IList over a private List. The interface members act without locking, while the
  ''' Concurrent members and the default indexer take the inherited lock.
  ''' </summary>
  Public Class ConcurrentList(Of T)
    Inherits LockableCollection
    Implements IList(Of T)

    Private Data As List(Of T)

    Friend Function ToArray() As T()
      Return Me.Data.ToArray
    End Function
    ''' <summary>
    ''' Returns the internal list itself, not a copy, so changes made through it bypass this wrapper
    ''' and its lock.
    ''' </summary>
    Public ReadOnly Property Items() As List(Of T)
      Get
        Return Me.Data
      End Get
    End Property
    Public Sub Reverse()
      Data.Reverse()
    End Sub
    Public Sub Add(ByVal item As T) Implements ICollection(Of T).Add
      Me.Data.Add(item)
    End Sub
    Public Sub AddConcurrent(ByVal item As T)
      If (Me.Aquire = True) Then
        Try
          Me.Data.Add(item)
        Finally
          Me.Release()
        End Try
      End If
    End Sub
    ''' <summary>
    ''' index may range from 0 to Count; inserting at Count appends the whole collection.
    ''' </summary>
    Public Sub InsertRange(ByVal index As Integer, ByRef collection As System.Collections.Generic.IEnumerable(Of T))
      Me.Data.InsertRange(index, collection)
    End Sub
    ''' <summary>
    ''' GetRange returns a new shallow copy, so the returned list can be used after Release without
    ''' racing later changes to this one.
    ''' </summary>
    Public Function GetRangeConcurrent(ByVal index As Integer, ByVal count As Integer) As List(Of T)
      If (Me.Aquire = True) Then
        Try
          Return Me.Data.GetRange(index, count)
        Finally
          Me.Release()
        End Try
      End If
    End Function
    Public Function GetRange(ByVal index As Integer, ByVal count As Integer) As List(Of T)
      Return Me.Data.GetRange(index, count)
    End Function
    Public Sub AddRange(ByRef collection As IEnumerable(Of T))
      Me.Data.AddRange(collection)
    End Sub
    Public Sub Clear() Implements ICollection(Of T).Clear
      Me.Data.Clear()
    End Sub
    Public Function ContainsConcurrent(ByVal item As T) As Boolean
      If (Me.Aquire = True) Then
        Try
          Return Me.Data.Contains(item)
        Finally
          Me.Release()
        End Try
      End If
    End Function
    Public Function Contains(ByVal item As T) As Boolean Implements ICollection(Of T).Contains
      Return Me.Data.Contains(item)
    End Function
    ''' <summary>
    ''' Requires array to have room from arrayIndex for Count elements, or List throws.
    ''' </summary>
    Public Sub CopyTo(ByVal array() As T, ByVal arrayIndex As Integer) Implements ICollection(Of T).CopyTo
      Me.Data.CopyTo(array, arrayIndex)
    End Sub

    Public ReadOnly Property Count() As Integer Implements ICollection(Of T).Count
      Get
        Return Me.Data.Count
      End Get
    End Property

    ''' <summary>
    ''' Reads the count under the lock and returns True exactly when the list holds no elements.
    ''' </summary>
    Public ReadOnly Property IsEmptyConcurrent() As Boolean
      Get
        If (Me.Aquire = True) Then
          Try
            Return Data.Count = 0
          Finally
            Me.Release()
          End Try
        End If
      End Get
    End Property

    Public ReadOnly Property CountConcurrent() As Integer
      Get
        If (Me.Aquire = True) Then
          Try
            Return Me.Data.Count
          Finally
            Me.Release()
          End Try
        End If
      End Get
    End Property

    Public ReadOnly Property IsReadOnly() As Boolean Implements ICollection(Of T).IsReadOnly
      Get
        Return False
      End Get
    End Property

    Public Function Remove(ByVal item As T) As Boolean Implements ICollection(Of T).Remove
      Return Me.Data.Remove(item)
    End Function
    ''' <summary>
    ''' Calls Take until it returns False, removing from Data the first equal element for each item
    ''' it yields. Items with no match are skipped without error.
    ''' </summary>
    Public Sub Remove(ByRef items As Corral(Of T))
      If (items.IsEmpty = False) Then
        Dim item As T
        Try
          Do While (items.Take(item) = True)
            Me.Data.Remove(item)
          Loop
        Finally
          item = Nothing
        End Try
      End If
    End Sub
    Public Function RemoveConcurrent(ByVal item As T) As Boolean
      If (Me.Aquire = True) Then
        Try
          Return Me.Data.Remove(item)
        Finally
          Me.Release()
        End Try
      End If
    End Function
    Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
      Return Me.Data.GetEnumerator
    End Function
    Public Function IndexOf(ByVal item As T) As Integer Implements IList(Of T).IndexOf
      Return Me.Data.IndexOf(item)
    End Function
    Public Function IndexOfConcurrent(ByVal item As T) As Integer
      If (Me.Aquire = True) Then
        Try
          Return Me.Data.IndexOf(item)
        Finally
          Me.Release()
        End Try
      End If
    End Function
    ''' <summary>
    ''' Clears first, so after the call the list holds exactly the given items in their enumeration
    ''' order.
    ''' </summary>
    Public Sub ReplaceFrom(ByRef items As IEnumerable(Of T))
      Me.Data.Clear()
      Me.Data.AddRange(items)
    End Sub
    ''' <summary>
    ''' Also clears first, so an empty corral leaves the list empty; a non-empty one is copied in
    ''' through its ToArray.
    ''' </summary>
    Public Sub ReplaceFrom(ByRef items As Corral(Of T))
      Me.Data.Clear()
      If (Not items.IsEmpty) Then Me.Data.AddRange(items.ToArray)
    End Sub
    Public Sub Insert(ByVal index As Integer, ByVal item As T) Implements IList(Of T).Insert
      Me.Data.Insert(index, item)
    End Sub
    ''' <summary>
    ''' Appends each item that Take yields to the end of the list, in the order Take returns them,
    ''' rather than at any position.
    ''' </summary>
    Public Sub Insert(ByRef items As Corral(Of T))
      If (items.IsEmpty = False) Then
        Dim item As T
        Try
          Do While (items.Take(item) = True)
            Me.Data.Add(item)
          Loop
        Finally
          item = Nothing
        End Try
      End If
    End Sub
    ''' <summary>
    ''' Uses the default comparer for T; List throws InvalidOperationException if T has no usable
    ''' comparison.
    ''' </summary>
    Public Sub Sort()
      Me.Data.Sort()
    End Sub
    Public Sub Sort(ByRef comparer As Comparison(Of T))
      Me.Data.Sort(comparer)
    End Sub
    ''' <summary>
    ''' Default indexer, so list(i) takes the lock; the index must lie between 0 and Count-1.
    ''' </summary>
    Default Public Property ItemConcurrent(ByVal index As Integer) As T
      Get
        If (Me.Aquire = True) Then
          Try
            Return Me.Data(index)
          Finally
            Me.Release()
          End Try
        End If
      End Get
      Set(ByVal value As T)
        If (Me.Aquire = True) Then
          Try
            Me.Data(index) = value
          Finally
            Me.Release()
          End Try
        End If
      End Set
    End Property
    ''' <summary>
    ''' Interface indexer that takes no lock, for callers already holding it or working on one
    ''' thread.
    ''' </summary>
    Public Property Item(ByVal index As Integer) As T Implements IList(Of T).Item
      Get
        Return Me.Data(index)
      End Get
      Set(ByVal value As T)
        Me.Data(index) = value
      End Set
    End Property
    Public Sub RemoveAt(ByVal index As Integer) Implements IList(Of T).RemoveAt
      Me.Data.RemoveAt(index)
    End Sub
    Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
      Return Me.Data.GetEnumerator
    End Function
    Public Sub New()
      Me.Data = New List(Of T)
    End Sub
    Public Sub New(ByVal capacity As Integer)
      Me.Data = New List(Of T)(capacity)
    End Sub
    ''' <summary>
    ''' Copies the elements into a new internal list, so later changes to the source do not show up
    ''' here.
    ''' </summary>
    Public Sub New(ByRef list As IList(Of T))
      Me.Data = New List(Of T)(list)
    End Sub
  End Class

  ''' <summary>
  ''' Adds Monitor-based locking and update signalling to Corral, using the instance itself as the
  ''' lock object.
  ''' </summary>
  Public Class ConcurrentCorral(Of type)
    Inherits Corral(Of type)
    Implements library.ILockable

    ''' <summary>
    ''' Latches an Updated call that arrives while nobody is waiting, so a later wait returns at
    ''' once instead of missing the signal. The wait that consumes the latch clears it.
    ''' </summary>
    Private WasUpdated As Boolean


    Sub New(Optional ByVal Capacity As Integer = 8)
      MyBase.New(Capacity)
    End Sub

    ''' <summary>
    ''' Must be called while holding the lock, because Monitor.Pulse throws
    ''' SynchronizationLockException otherwise. It pulses once per latch and wakes at most one
    ''' waiter; further calls before a wait clears the flag do nothing.
    ''' </summary>
    Friend Sub Updated() Implements ILockable.Updated
      If (WasUpdated = False) Then
        WasUpdated = True
        Monitor.Pulse(Me)
      End If
    End Sub
    ''' <summary>
    ''' Requires the lock; Monitor.Wait releases it while waiting and retakes it before returning.
    ''' On success the lock is exited here, so the caller continues unlocked. On timeout it returns
    ''' False while still holding the lock, which the caller must then Release.
    ''' </summary>
    Friend Function WaitForUpdateDontReaquire(Optional ByVal millisecondsTimeout As Int32 = -1) As Boolean Implements ILockable.WaitForUpdateDontReaquire
      If WasUpdated = True OrElse Monitor.Wait(Me, millisecondsTimeout) = True Then
        WasUpdated = False
        Monitor.Exit(Me)
        Return True
      Else
        Return False
      End If
    End Function
    ''' <summary>
    ''' Same wait, but it returns with the lock held in both outcomes. The default -1 waits without
    ''' a time limit.
    ''' </summary>
    Friend Function WaitForUpdate(Optional ByVal millisecondsTimeout As Int32 = -1) As Boolean Implements ILockable.WaitForUpdate
      If WasUpdated = True OrElse Monitor.Wait(Me, millisecondsTimeout) = True Then
        WasUpdated = False
        Return True
      Else
        Return False
      End If
    End Function
    ''' <summary>
    ''' A timeout of 0 tests once without blocking. True means the calling thread now owns the lock
    ''' and must Release it.
    ''' </summary>
    Friend Function TryAquire(Optional ByVal millisecondsTimeout As Int32 = 0) As Boolean Implements ILockable.TryAquire
      If Monitor.TryEnter(Me, millisecondsTimeout) = True Then
        Return True
      Else
        Return False
      End If
    End Function
    ''' <summary>
    ''' Passing -1 makes TryEnter wait until the lock is owned. The Boolean result lets callers use
    ''' the same If (Aquire = True) pattern as the other types.
    ''' </summary>
    Friend Function Aquire() As Boolean Implements ILockable.Aquire
      If Monitor.TryEnter(Me, -1) = True Then
        Return True
      Else
        Return False
      End If
    End Function
    ''' <summary>
    ''' Throws SynchronizationLockException if the calling thread does not own the lock.
    ''' </summary>
    Friend Sub Release() Implements ILockable.Release
      Monitor.Exit(Me)
    End Sub
  End Class


  ''' <summary>
  ''' Doubly indexed hash
  ''' </summary>
  ''' <typeparam name="key">Map key</typeparam>
  ''' <typeparam name="type">Value</typeparam>
  Public Class ConcurrentDualCorral(Of key, type)
    Inherits DualCorral(Of key, type)
    Implements library.ILockable

    ''' <summary>
    ''' Drives the same latch-and-pulse protocol as ConcurrentCorral, locking on this instance.
    ''' </summary>
    Private WasUpdated As Boolean

    ''' <summary>
    ''' Passes 8 to the DualCorral constructor, since this type offers no capacity argument.
    ''' </summary>
    Sub New()
      MyBase.New(8)
    End Sub
    Friend Sub Updated() Implements ILockable.Updated
      If (WasUpdated = False) Then
        WasUpdated = True
        Monitor.Pulse(Me)
      End If
    End Sub
    ''' <summary>
    ''' Exits the lock only after a successful wait; on timeout it returns with the lock still held.
    ''' </summary>
    Friend Function WaitForUpdateDontReaquire(Optional ByVal millisecondsTimeout As Int32 = -1) As Boolean Implements ILockable.WaitForUpdateDontReaquire
      If WasUpdated = True OrElse Monitor.Wait(Me, millisecondsTimeout) = True Then
        WasUpdated = False
        Monitor.Exit(Me)
        Return True
      Else
        Return False
      End If
    End Function
    Friend Function WaitForUpdate(Optional ByVal millisecondsTimeout As Int32 = -1) As Boolean Implements ILockable.WaitForUpdate
      If WasUpdated = True OrElse Monitor.Wait(Me, millisecondsTimeout) = True Then
        WasUpdated = False
        Return True
      Else
        Return False
      End If
    End Function
    Friend Function TryAquire(Optional ByVal millisecondsTimeout As Int32 = 0) As Boolean Implements ILockable.TryAquire
      If Monitor.TryEnter(Me, millisecondsTimeout) = True Then
        Return True
      Else
        Return False
      End If
    End Function
    Friend Function Aquire() As Boolean Implements ILockable.Aquire
      If Monitor.TryEnter(Me, -1) = True Then
        Return True
      Else
        Return False
      End If
    End Function
    Friend Sub Release() Implements ILockable.Release
      Monitor.Exit(Me)
    End Sub
  End Class


  ''' <summary>
  ''' Multi-indexed hash
  ''' </summary>
  ''' <typeparam name="key1">Map key 1</typeparam>
  ''' <typeparam name="key2">Map key 2</typeparam>
  ''' <typeparam name="type">Value</typeparam>
  Public Class ConcurrentMultiCorral(Of key1, key2, type)
    Inherits MultiCorral(Of key1, key2, type)
    Implements library.ILockable

    ''' <summary>
    ''' Update latch for this instance, set by Updated and cleared by either wait method.
    ''' </summary>
    Private WasUpdated As Boolean

    ''' <summary>
    ''' Passes 8 to the MultiCorral constructor; no other value can be chosen through this type.
    ''' </summary>
    Sub New()
      MyBase.New(8)
    End Sub
    Friend Sub Updated() Implements ILockable.Updated
      If (WasUpdated = False) Then
        WasUpdated = True
        Monitor.Pulse(Me)
      End If
    End Sub
    ''' <summary>
    ''' The caller must hold the lock on entry. It leaves unlocked only when it returns True.
    ''' </summary>
    Friend Function WaitForUpdateDontReaquire(Optional ByVal millisecondsTimeout As Int32 = -1) As Boolean Implements ILockable.WaitForUpdateDontReaquire
      If WasUpdated = True OrElse Monitor.Wait(Me, millisecondsTimeout) = True Then
        WasUpdated = False
        Monitor.Exit(Me)
        Return True
      Else
        Return False
      End If
    End Function
    Friend Function WaitForUpdate(Optional ByVal millisecondsTimeout As Int32 = -1) As Boolean Implements ILockable.WaitForUpdate
      If WasUpdated = True OrElse Monitor.Wait(Me, millisecondsTimeout) = True Then
        WasUpdated = False
        Return True
      Else
        Return False
      End If
    End Function
    Friend Function TryAquire(Optional ByVal millisecondsTimeout As Int32 = 0) As Boolean Implements ILockable.TryAquire
      If Monitor.TryEnter(Me, millisecondsTimeout) = True Then
        Return True
      Else
        Return False
      End If
    End Function
    Friend Function Aquire() As Boolean Implements ILockable.Aquire
      If Monitor.TryEnter(Me, -1) = True Then
        Return True
      Else
        Return False
      End If
    End Function
    Friend Sub Release() Implements ILockable.Release
      Monitor.Exit(Me)
    End Sub
  End Class


  ''' <summary>
  ''' Holds up to four items in fixed slots. Each flag from A to D marks whether the matching field
  ''' oA to oD currently holds an item.
  ''' </summary>
  Public Class ConcurrentFourStack(Of Type)
    Inherits LockableCollection

    Private A As Boolean
    Private B As Boolean
    Private C As Boolean
    Private D As Boolean

    Private oA As Type
    Private oB As Type
    Private oC As Type
    Private oD As Type

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Passes the timeout to TryAquire and returns False if the lock is not obtained. The default
    ''' -1 is forwarded as is. Slot selection matches TryPop.
    ''' </summary>
    Friend Function TryPopConcurrent(ByRef obj As Type, Optional ByVal millisecondsTimeout As Int32 = -1) As Boolean
      If Me.TryAquire(millisecondsTimeout) Then
        Try
          If A = True Then
            A = False
            obj = oA
          ElseIf B = True Then
            B = False
            obj = oB
          ElseIf C = True Then
            C = False
            obj = oC
          ElseIf D = True Then
            D = False
            obj = oD
          Else
            Return False
          End If
          Return True
        Finally
          Me.Release()
        End Try
      Else
        Return False
      End If
    End Function
    ''' <summary>
    ''' Stores into the first free slot in A, B, C, D order. It returns False when all four are
    ''' full, leaving the stored items untouched. No lock is taken.
    ''' </summary>
    Friend Function Push(ByRef obj As Type) As Boolean

      If (A = False) Then
        A = True
        oA = obj
        Return True
      ElseIf (B = False) Then
        B = True
        oB = obj
        Return True
      ElseIf (C = False) Then
        C = True
        oC = obj
        Return True
      ElseIf (D = False) Then
        D = True
        oD = obj
        Return True
      End If
      Return False
    End Function
    ''' <summary>
    ''' Takes from the first occupied slot in the same order, so retrieval goes by slot rather than
    ''' last-in-first-out. Pushing x then y fills A and B, and the next pop returns x; a following
    ''' push then refills A.
    ''' </summary>
    Friend Function TryPop(ByRef obj As Type) As Boolean
      If (A = True) Then
        A = False
        obj = oA
      ElseIf (B = True) Then
        B = False
        obj = oB
      ElseIf (C = True) Then
        C = False
        obj = oC
      ElseIf (D = True) Then
        D = False
        obj = oD
      Else
        Return False
      End If
      Return True
    End Function

  End Class

  Partial Public Class lib_window_watcher
    ''' <summary>
    ''' The delegates are kept in fields so they stay reachable for the lifetime of this object
    ''' while native enumeration calls back into them.
    ''' </summary>
    Friend deg_EnumProcCallback As New EnumProcCallback(AddressOf EnumProc)
    Friend deg_EnumProcCallbackFilter As New EnumProcCallback(AddressOf EnumProcFilter)
    Friend deg_EnumProcCallbackProcessFilter As New EnumProcCallback(AddressOf EnumProcProcessFilter)

    ''' <summary>
    ''' user32 calls the callback once per top-level window, passing lParam through unchanged.
    ''' </summary>
    <DllImport("user32")> Friend Shared Function EnumWindows(ByVal callback As EnumProcCallback, ByVal lParam As IntPtr) As Integer
    End Function
    ''' <summary>
    ''' Works like EnumWindows but visits the child windows of phnd.
    ''' </summary>
    <DllImport("user32")> Friend Shared Function EnumChildWindows(ByVal phnd As IntPtr, ByVal callback As EnumProcCallback, ByVal lParam As IntPtr) As Integer
    End Function

    <SecurityTreatAsSafe> _
    Friend Function try_get_process_windows(ByVal executable_path As String, ByRef windows As List(Of IntPtr)) As Boolean
      Dim processes As List(Of UInt32) = New List(Of UInt32)(4)
      Try
        ' Reading MainModule can throw for processes of other users or a different bitness. The
        ' inner Catch skips those, so one such process cannot end the scan.
        For Each process As Process In System.Diagnostics.Process.GetProcesses()
          Try
            ' String.Equals compares ordinally and case-sensitively, so executable_path must match
            ' the module path exactly.
            If process.MainModule.FileName.Equals(executable_path) _
            Then processes.Add(CType(process.Id, UInt32))
          Catch
          End Try
          ' Each Process object is disposed whether or not it matched; only its Id is kept.
          process.Dispose()
        Next
        ' Turning the collected process ids into window handles is left to
        ' try_get_processes_handles, whose result is returned.
        If Me.try_get_processes_handles(processes, windows) _
        Then Return True Else Return False
      Catch
        Return False
      Finally
        processes = Nothing
      End Try
    End Function

    ''' <summary>
    ''' filter picks which callback EnumWindows uses, and so which windows end up in the returned
    ''' list.
    ''' </summary>
    Friend Function get_windows(Optional ByVal filter As Boolean = False) As List(Of IntPtr)
      Dim _handles As List(Of IntPtr) = New List(Of IntPtr)(8)

      ' GCHandle turns the managed list into an IntPtr that can travel through EnumWindows' lParam
      ' to every callback invocation.
      Dim _dataptr As GCHandle = GCHandle.Alloc(_handles)
      Try
        If filter = True Then
          EnumWindows(deg_EnumProcCallbackFilter, GCHandle.ToIntPtr(_dataptr))
        Else
          EnumWindows(deg_EnumProcCallback, GCHandle.ToIntPtr(_dataptr))
        End If
      Catch
      Finally
        ' Frees the handle in every case so that the list is not kept alive by an outstanding
        ' GCHandle.
        If _dataptr.IsAllocated = True Then _dataptr.Free()
        _dataptr = Nothing
      End Try
      ' Returns the list even when enumeration threw, so it may be partial or empty.
      Return _handles
    End Function

  End Class

End Module
