''' <summary>
''' Pins down the project's keyed Collection: string keys match regardless of case, lookup and
''' Remove take one-based indexes, and Before/After placement takes a zero-based position. Keys
''' reports each unkeyed item as "&lt;&lt;no-key&gt;&gt;". A failing Add or lookup throws and adds
''' nothing. The type converts both ways to Microsoft.VisualBasic.Collection, and Equals compares
''' contents with either kind. Abc gives every test a fresh three-item list, so no test sees
''' another's changes.
''' </summary>
Public Class CollectionTests

    Private Shared Function Abc() As Collection
        Dim items As New Collection
        items.Add("A", "a")
        items.Add("B", "b")
        items.Add("C", "c")
        Return items
    End Function

    <Fact>
    Public Sub KeysAreCaseInsensitiveAndIndexesOneBased()
        Dim items As New Collection
        items.Add("first", "Name")
        items.Add("unkeyed")
        items.Add("second unkeyed")
        Assert.Equal("first", items("NAME"))
        Assert.Equal("first", items(CObj("name")))
        Assert.Equal("unkeyed", items(2))
        Assert.True(items.Contains("nAmE"))
        Assert.Equal({"name", "<<no-key>>", "<<no-key>>"}, items.Keys)
    End Sub

    <Fact>
    Public Sub AddPlacesItemsBeforeOrAfterAKeyOrAZeroBasedPosition()
        Dim items = Abc()
        items.Add("before b", "x", Before:="B")
        items.Add("after b", "y", After:="b")
        items.Add("at 0", "z", Before:=0)
        items.Add("behind first", "w", After:=0)
        ' Trace: a,b,c; x before "B" gives a,x,b,c; y after "b" gives a,x,b,y,c; z before position
        ' 0 gives z,a,x,b,y,c; w after position 0 gives z,w,a,x,b,y,c.
        Assert.Equal({"z", "w", "a", "x", "b", "y", "c"}, items.Keys)
        Assert.Equal("after b", items("y"))
    End Sub

    <Fact>
    Public Sub RemoveTakesAKeyOrAOneBasedIndex()
        Dim items = Abc()
        items.Remove("B")
        ' After "b" is removed, index 1 is "a", leaving only "c".
        items.Remove(1)
        Assert.Equal({"c"}, items.Keys)
        Assert.Equal({"C"}, items.Objects)
    End Sub

    <Fact>
    Public Sub InvalidKeysIndexesAndPlacementsThrow()
        Dim items = Abc()
        Assert.Throws(Of ArgumentException)(Sub() items.Add("again", "A"))
        Assert.Throws(Of IndexOutOfRangeException)(Function() items(0))
        ' With three items, only indexes 1 to 3 are valid.
        Assert.Throws(Of IndexOutOfRangeException)(Function() items(4))
        Assert.Throws(Of ArgumentException)(Function() items("missing"))
        Assert.Throws(Of ArgumentException)(Sub() items.Add("x", "x", Before:="missing"))
        ' Position 3 does not exist in a zero-based list of three items.
        Assert.Throws(Of ArgumentException)(Sub() items.Add("x", "x", After:=3))
        Assert.Throws(Of ArgumentException)(Sub() items.Add("x", "x", Before:="a", After:="b"))
        ' None of the failed calls added an item.
        Assert.Equal(3, items.Count)
    End Sub

    <Fact>
    Public Sub ConvertsToAndFromMicrosoftVisualBasicCollection()
        Dim items = Abc()
        items.Add("unkeyed")
        Dim classic = CType(items, Microsoft.VisualBasic.Collection)
        Assert.Equal("B", classic("b"))
        Assert.Equal("unkeyed", classic(4))
        Dim back As Collection = classic
        Assert.Equal({"a", "b", "c", "<<no-key>>"}, back.Keys)
        Assert.True(items.Equals(back))
        Assert.True(items.Equals(classic))
        Assert.False(items.Equals(Nothing))
        back.Remove(4)
        ' Removing the unkeyed item from the converted copy makes the two collections no longer
        ' equal.
        Assert.False(items.Equals(back))
    End Sub

End Class
