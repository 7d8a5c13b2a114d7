' Keyed, ordered collection that stands in for the Visual Basic Collection and also exposes its
' keys. Items live in two parallel lists, p_Objects and p_Keys, where position i in one goes with
' position i in the other; the add, insert and remove members here change both together. Keys are
' stored lower-cased, and the text "<<no-key>>" marks unkeyed items. Public members lock on the
' instance itself, which is also the SyncRoot. Conversion operators and BuildFromVBCollection move
' data to and from Microsoft.VisualBasic.Collection, reading its keys by reflection in
' CollectionKeys.
Imports System
Imports System.Collections
Imports System.ComponentModel
Imports System.Collections.Generic
Imports System.Reflection
Imports System.Runtime.InteropServices

<Serializable()>
<ComClass(Collection.ClassId, Collection.InterfaceId, Collection.EventsId)>
<Description("Substitute for Microsoft.VisualBasic.Collection that implements a keys property.")>
Public Class Collection
    Implements IList

#Region " COM GUIDs "
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "398140dd-c747-4d04-9257-52c3514ba686"
    Public Const InterfaceId As String = "53e05ab1-7e0f-498e-ad8b-f278d7d30680"
    Public Const EventsId As String = "7994fcf3-4de8-479b-b589-63175ba77aa9"
#End Region

#Region " Private Parameters "

    ''' <summary>
    ''' Parallel lists: p_Objects(i) is the item whose lower-cased key is p_Keys(i). Both are
    ''' created here, and members below recreate them if they are ever Nothing.
    ''' </summary>
    Private p_Objects As New List(Of Object)
    Private p_Keys As New List(Of String)

#End Region

#Region " Constructors "

    Sub New()

    End Sub

#End Region

#Region " Properties "

    Public ReadOnly Property Count As Integer
        Get
            SyncLock Me
                ' Recreating the list rather than failing means a reader sees an empty collection
                ' if the field is Nothing.
                If p_Objects Is Nothing Then p_Objects = New List(Of Object)
                Return p_Objects.Count
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' One-based, as in the Visual Basic Collection: Item(1) is p_Objects(0). Any failure,
    ''' including an index of 0 or one above Count, is reported as IndexOutOfRangeException.
    ''' </summary>
    Default Public ReadOnly Property Item(Index As Integer) As Object
        Get
            SyncLock Me
                Try
                    If p_Objects Is Nothing Then p_Objects = New List(Of Object)
                    Return p_Objects(Index - 1)
                Catch ex As Exception
                    Throw New IndexOutOfRangeException("Collection index must be in the range 1 to the size of the collection.")
                End Try
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Dispatches on the run-time type of Index. A String goes to the key lookup and anything
    ''' numeric goes to the one-based lookup, so "3" finds the item keyed "3" while 3 or 3.0 finds
    ''' the third item. Any other type raises ArgumentException.
    ''' </summary>
    Default Public ReadOnly Property Item(Index As Object) As Object
        Get
            SyncLock Me
                If p_Objects Is Nothing Then p_Objects = New List(Of Object)

                If Index.GetType.ToString = GetType(String).ToString Then
                    ' The lock on Me is re-entrant for the same thread, so calling the other
                    ' indexer from inside it does not block.
                    Return Me(Convert.ToString(Index))
                ElseIf IsNumeric(Index) Then
                    Return Me(Convert.ToInt32(Index))
                End If

                Throw New ArgumentException("Argument 'Index' is not a valid value.")
            End SyncLock
        End Get
    End Property

    Default Public ReadOnly Property Item(Key As String) As Object
        Get
            SyncLock Me
                Try
                    If p_Objects Is Nothing Then p_Objects = New List(Of Object)
                    If p_Keys Is Nothing Then p_Keys = New List(Of String)

                    ' Lookup is case-insensitive because keys are stored lower-cased. A missing
                    ' key makes IndexOf return -1, the list access then fails, and the catch
                    ' reports that as ArgumentException.
                    Return p_Objects(p_Keys.IndexOf(Key.ToLower))

                Catch ex As Exception
                    Throw New ArgumentException("Argument 'Index' is not a valid value.")
                End Try
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Returns the internal key list itself rather than a copy, so changes made through it apply to
    ''' this collection and must be matched in Objects to keep positions paired.
    ''' </summary>
    Public ReadOnly Property Keys As List(Of String)
        Get
            SyncLock Me
                If p_Keys Is Nothing Then p_Keys = New List(Of String)
                Return p_Keys
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Like Keys, this returns the live item list, which is paired by position with Keys.
    ''' </summary>
    Public ReadOnly Property Objects As List(Of Object)
        Get
            SyncLock Me
                If p_Objects Is Nothing Then p_Objects = New List(Of Object)
                Return p_Objects
            End SyncLock
        End Get
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' Appends by default, or inserts next to an existing entry named by Before or After. Either
    ''' may be a key (a string) or a zero-based list position; unlike Item, numeric positions here
    ''' are not one-based.
    ''' </summary>
    Public Sub Add(Item As Object, Optional Key As String = "<<no-key>>", Optional Before As Object = Nothing, Optional After As Object = Nothing)
        SyncLock Me
            ' Keys are lower-cased before the duplicate check, so "Name" and "NAME" clash. The
            ' placeholder key is exempt from the check, so any number of unkeyed items may be
            ' added.
            Key = Key.ToLower
            If Key <> "<<no-key>>" Then
                If Keys.Contains(Key) Then
                    Throw New ArgumentException("Add failed. Duplicate key value supplied.")
                End If
            End If

            If p_Objects Is Nothing Then p_Objects = New List(Of Object)
            If p_Keys Is Nothing Then p_Keys = New List(Of String)

            ' Supplying both is rejected before anything is inserted.
            If Before IsNot Nothing And After IsNot Nothing Then
                Throw New ArgumentException("'Before' and 'After' arguments cannot be combined.")
            End If

            If Before IsNot Nothing Then
                If Before.GetType.ToString = GetType(String).ToString Then
                    If p_Keys.IndexOf(Before.ToLower) = -1 Then
                        Throw New ArgumentException("Argument 'Before' is not a valid value.")
                    End If
                Else
                    If IsNumeric(Before) Then
                        ' A numeric Before must be below Count to pass this check.
                        If Before >= p_Keys.Count Then
                            Throw New ArgumentException("Argument 'Before' is not a valid value.")
                        End If
                    End If
                End If
            End If

            If After IsNot Nothing Then
                If After.GetType.ToString = GetType(String).ToString Then
                    If p_Keys.IndexOf(After.ToLower) = -1 Then
                        Throw New ArgumentException("Argument 'After' is not a valid value.")
                    End If
                Else
                    If IsNumeric(After) Then
                        If After >= p_Keys.Count Then
                            Throw New ArgumentException("Argument 'After' is not a valid value.")
                        End If
                    End If
                End If
            End If

            ' Example with keys a, b, c: Before:="b" finds i = 1 and inserts at 1, giving a, new,
            ' b, c; Before:=0 inserts at the front.
            If Before IsNot Nothing Then
                Dim position As Integer = 0
                If Before.GetType.ToString = GetType(String).ToString Then
                    For i = 0 To Keys.Count - 1
                        Try
                            If Keys(i) = Before.ToLower Then
                                position = i
                                Exit For
                            End If
                        Catch ex As Exception

                        End Try
                    Next
                Else
                    position = Before
                End If
                ' The key and the item go in at the same position, so the pairing holds.
                Keys.Insert(position, Key)
                p_Objects.Insert(position, Item)
            ElseIf After IsNot Nothing Then
                ' After places the item one past the match: After:="b" on a, b, c gives position
                ' 2, that is a, b, new, c. A numeric After:=2 with three items gives position 3,
                ' the end.
                Dim position As Integer = 0
                If After.GetType.ToString = GetType(String).ToString Then
                    For i = 0 To Keys.Count - 1
                        Try
                            If Keys(i) = After.ToLower Then
                                position = i + 1
                                Exit For
                            End If
                        Catch ex As Exception

                        End Try
                    Next
                Else
                    position = After + 1
                End If
                Keys.Insert(position, Key)
                p_Objects.Insert(position, Item)
            Else
                ' Unkeyed items are appended with the placeholder as their key.
                Keys.Add(Key)
                p_Objects.Add(Item)
            End If

        End SyncLock
    End Sub

    ''' <summary>
    ''' Empties both lists; the Keys property recreates p_Keys if it is Nothing before it is
    ''' cleared.
    ''' </summary>
    Sub Clear()
        SyncLock Me
            If p_Objects Is Nothing Then p_Objects = New List(Of Object)
            p_Objects.Clear()
            Keys.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Case-insensitive key test. The placeholder text counts as a key here, so
    ''' Contains("&lt;&lt;no-key&gt;&gt;") is True once any unkeyed item exists.
    ''' </summary>
    Public Function Contains(Key As String) As Boolean
        SyncLock Me
            Return p_Keys.Contains(Key.ToLower)
        End SyncLock
    End Function

    ''' <summary>
    ''' A Visual Basic Collection is converted first, so it can equal one of these when keys and
    ''' items match in order. Otherwise the types must match, and both lists are compared element by
    ''' element with SequenceEqual, which uses each element's Equals; order matters.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        SyncLock Me
            If obj Is Nothing Then Return False
            If obj.GetType.ToString = GetType(Microsoft.VisualBasic.Collection).ToString Then
                Dim c As New Collection
                c.BuildFromVBCollection(obj)
                obj = c
            End If

            If obj.GetType.ToString <> Me.GetType.ToString Then Return False

            ' obj is typed Object, so obj.Keys and obj.Objects are bound at run time. And
            ' evaluates both comparisons even when the first is False.
            Return Me.Keys.SequenceEqual(obj.Keys) And Me.Objects.SequenceEqual(obj.Objects)
        End SyncLock
    End Function

    ''' <summary>
    ''' Enumerates only the items, in stored order; keys are not included.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        SyncLock Me
            If p_Objects Is Nothing Then p_Objects = New List(Of Object)
            Return p_Objects.GetEnumerator
        End SyncLock
    End Function

    Public Overrides Function GetHashCode() As Integer
        SyncLock Me
            ' Built from the keys and objects that Equals compares, so equal collections hash alike.
            Dim hash1 As Integer = String.Join(vbNullChar, Me.Keys).GetHashCode
            ' XOR ignores order, so hash2 is the same for the same items in any order, and Nothing
            ' items leave it unchanged.
            Dim hash2 As Integer = 0
            For Each entry In Me.Objects
                If entry IsNot Nothing Then hash2 = hash2 Xor entry.GetHashCode
            Next
            ' (hash1 << 5) Xor hash1 mixes hash1 without the overflow that + can raise, and is then
            ' XORed with hash2. Example: hash1 = 2 and hash2 = 3 give 66 Xor 3 = 65.
            Return ((hash1 << 5) Xor hash1) Xor hash2
        End SyncLock
    End Function

    ''' <summary>
    ''' Unkeyed items cannot be removed by key, because the placeholder text returns without any
    ''' change. Lookup is case-insensitive.
    ''' </summary>
    Public Sub Remove(Key As String)
        SyncLock Me
            Key = Key.ToLower
            If Key = "<<no-key>>" Then Exit Sub

            If p_Objects Is Nothing Then p_Objects = New List(Of Object)
            ' An unknown key gives -1, and RemoveAt then raises ArgumentOutOfRangeException before
            ' either list changes.
            Dim idx As Integer = p_Keys.IndexOf(Key)
            Keys.RemoveAt(idx)
            Objects.RemoveAt(idx)
        End SyncLock
    End Sub

    ''' <summary>
    ''' One-based like Item, so Remove(1) removes the first entry. Objects is changed first, so an
    ''' out-of-range index raises before Keys is touched.
    ''' </summary>
    Public Sub Remove(Index As Integer)
        SyncLock Me
            Objects.RemoveAt(Index - 1)
            Keys.RemoveAt(Index - 1)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Replaces the contents with those of a Visual Basic Collection, keeping order and keys.
    ''' Nested Visual Basic Collections are converted into this class recursively. A key read as
    ''' "&lt;&lt;no-key&gt;&gt; " plus the item number marks an unkeyed item, which is added without
    ''' a key; for example, an unkeyed second item reads "&lt;&lt;no-key&gt;&gt; 2".
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Sub BuildFromVBCollection(Collection As Microsoft.VisualBasic.Collection)
        SyncLock Me
            Me.Clear()
            If Collection IsNot Nothing Then
                Dim colk() As String = CollectionKeys(Collection)
                For i = 1 To Collection.Count
                    Dim itm = Collection(i)
                    If itm IsNot Nothing Then
                        If itm.GetType.ToString = GetType(Microsoft.VisualBasic.Collection).ToString Then
                            Dim c As New Collection
                            c.BuildFromVBCollection(itm)
                            itm = c
                        End If
                    End If
                    If colk(i - 1) = "<<no-key>> " & i.ToString Then
                        Add(itm)
                    Else
                        Add(itm, colk(i - 1))
                    End If
                Next
            End If
        End SyncLock
    End Sub

#End Region

#Region " Shared Methods "

    ''' <summary>
    ''' Converts back to a Visual Basic Collection in the same order. Entries with the placeholder
    ''' key are added without a key, and others under their stored lower-cased key; nested items are
    ''' passed through as they are.
    ''' </summary>
    Public Shared Narrowing Operator CType(collection As Collection) As Microsoft.VisualBasic.Collection
        Dim c As New Microsoft.VisualBasic.Collection
        For i = 0 To collection.Keys.Count - 1
            If collection.Keys(i) = "<<no-key>>" Then
                c.Add(collection.Objects(i))
            Else
                c.Add(collection.Objects(i), collection.Keys(i))
            End If
        Next
        Return c
    End Operator

    ''' <summary>
    ''' Nothing converts to Nothing. Items are copied in order with their keys, but unlike
    ''' BuildFromVBCollection, nested Visual Basic Collections are not converted.
    ''' </summary>
    Public Shared Widening Operator CType(collection As Microsoft.VisualBasic.Collection) As Collection
        Dim c As Collection = Nothing
        If collection IsNot Nothing Then
            c = New Collection
            Dim colk() As String = CollectionKeys(collection)
            For i = 1 To collection.Count
                If colk(i - 1) = "<<no-key>> " & i.ToString Then
                    c.Add(collection.Item(i))
                Else
                    c.Add(collection(i), colk(i - 1))
                End If
            Next
        End If
        Return c
    End Operator

    ''' <summary>
    ''' Reads the keys of a Visual Basic Collection through reflection on its non-public
    ''' InternalItemsList method and each node's m_Key field. The array is zero-based, so keys(i -
    ''' 1) belongs to item i, and an empty collection gives a zero-length array.
    ''' </summary>
    Private Shared Function CollectionKeys(ByVal collection As Microsoft.VisualBasic.Collection) As String()
        Dim flags As BindingFlags = (BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim items = collection.GetType.GetMethod("InternalItemsList", flags).Invoke(collection, Nothing)
        Dim keys() As String = Nothing
        If Not collection Is Nothing Then
            ReDim Preserve keys(collection.Count - 1)
            For i As Integer = 1 To collection.Count
                Dim key As String = Nothing
                If items IsNot Nothing Then
                    ' A failed read leaves key as Nothing, so the item gets the placeholder
                    ' below.
                    Try
                        Dim item = items.GetType.GetProperty("Item", flags).GetValue(items, New Object() {i - 1})
                        key = item.GetType.GetField("m_Key", flags).GetValue(item)
                    Catch ex As Exception

                    End Try
                End If
                If key Is Nothing Then
                    ' The item number keeps placeholders distinct and records which item had no
                    ' key. Callers compare against this exact text.
                    key = "<<no-key>> " & i.ToString
                End If
                keys(i - 1) = key
            Next
        End If
        Return keys
    End Function

#End Region

#Region " IList Implementation "
    ''' <summary>
    ''' Copies only the items, starting at index in the target array.
    ''' </summary>
    Private Sub CopyTo(array As System.Array, index As Integer) Implements System.Collections.ICollection.CopyTo
        For Each i In Me.Objects
            array(index) = i
            index += 1
        Next i
    End Sub

    Private ReadOnly Property Count1 As Integer Implements System.Collections.ICollection.Count
        Get
            Return Me.Objects.Count
        End Get
    End Property

    Private ReadOnly Property IsSynchronized As Boolean Implements System.Collections.ICollection.IsSynchronized
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' The instance itself is the same object each member locks, so a caller holding a lock on
    ''' SyncRoot keeps those members waiting until it releases it.
    ''' </summary>
    Private ReadOnly Property SyncRoot As Object Implements System.Collections.ICollection.SyncRoot
        Get
            Return Me
        End Get
    End Property

    ''' <summary>
    ''' Appends without a key and returns the zero-based index that IList expects, which is Count -
    ''' 1 after the add.
    ''' </summary>
    Public Function IListAdd(value As Object) As Integer Implements IList.Add
        SyncLock Me
            Me.Add(value)
            Return Me.Objects.Count - 1
        End SyncLock
    End Function

    ''' <summary>
    ''' Looks for the item itself, not a key, using the list's default equality.
    ''' </summary>
    Private Function Contains(value As Object) As Boolean Implements System.Collections.IList.Contains
        SyncLock Me
            Return Me.Objects.Contains(value)
        End SyncLock
    End Function

    Private Sub IListClear() Implements System.Collections.IList.Clear
        SyncLock Me
            Me.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Zero-based, unlike the one-based indexer, and returns -1 when the item is absent.
    ''' </summary>
    Private Function IndexOf(value As Object) As Integer Implements System.Collections.IList.IndexOf
        SyncLock Me
            Return Me.Objects.IndexOf(value)
        End SyncLock
    End Function

    ''' <summary>
    ''' Inserts an unkeyed item at the zero-based position through Add's numeric Before argument.
    ''' </summary>
    Private Sub Insert(index As Integer, value As Object) Implements System.Collections.IList.Insert
        SyncLock Me
            Me.Add(value, Before:=index)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Removes only the first item whose Equals returns True, then stops. A Nothing entry throws
    ''' when Equals is called on it; the catch skips that entry and the search goes on.
    ''' </summary>
    Private Sub Remove(value As Object) Implements System.Collections.IList.Remove
        SyncLock Me
            For i = 0 To Me.Objects.Count - 1
                Try
                    If Me.Objects(i).Equals(value) Then
                        Me.Objects.RemoveAt(i)
                        Me.Keys.RemoveAt(i)
                        Return
                    End If
                Catch ex As Exception

                End Try
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Zero-based here, while the public Remove(Integer) is one-based.
    ''' </summary>
    Private Sub RemoveAt(index As Integer) Implements System.Collections.IList.RemoveAt
        SyncLock Me
            Me.Objects.RemoveAt(index)
            Me.Keys.RemoveAt(index)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Zero-based access. The setter replaces the item and leaves its key in place.
    ''' </summary>
    Private Property Item1(index As Integer) As Object Implements System.Collections.IList.Item
        Get
            SyncLock Me
                Return Me.Objects(index)
            End SyncLock
        End Get
        Set(value As Object)
            SyncLock Me
                Me.Objects(index) = value
            End SyncLock
        End Set
    End Property

    Private ReadOnly Property IsReadOnly As Boolean Implements System.Collections.IList.IsReadOnly
        Get
            Return False
        End Get
    End Property

    Private ReadOnly Property IsFixedSize As Boolean Implements System.Collections.IList.IsFixedSize
        Get
            Return False
        End Get
    End Property

#End Region

End Class
