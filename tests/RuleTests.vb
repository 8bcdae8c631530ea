Imports LibLorbeto.cColours.modColours

''' <summary>The rules the jobs rest on: row keys and order, sorting, colours, the bar's range.</summary>
Public Class RuleTests
    ''' <summary>
    ''' Builds a one-cell row from the text, so Texts can later read the row order back from cell 0.
    ''' </summary>
    Private Shared Function NewRow(ByVal Text As String) As clsRow
        Return New clsRow(New clsCell(Text), Text)
    End Function

    ''' <summary>
    ''' Joins each row's first cell text with commas, so an order can be compared as one string such
    ''' as "a,d,b,c".
    ''' </summary>
    Private Shared Function Texts(ByVal Rows As IEnumerable(Of clsRow)) As String
        Return String.Join(",", Rows.Select(Function(R) R.Cells(0).Text))
    End Function

    <Fact>
    Public Sub GridRows_KeysAndBeforeAfterOrder()
        Dim Rows As New clsGridRows
        Dim A As clsRow = NewRow("a"), B As clsRow = NewRow("b"), C As clsRow = NewRow("c"), D As clsRow = NewRow("d")
        Assert.True(Rows.Add(A, "a"))
        ' A duplicate key is refused with False and the row is not added, as the order checked
        ' below shows.
        Assert.False(Rows.Add(NewRow("again"), "a"))
        Assert.True(Rows.Add(C, "c"))
        ' The third argument inserts B before C, and the fourth inserts D after A: a,c becomes
        ' a,b,c, then a,d,b,c.
        Assert.True(Rows.Add(B, "b", C))
        Assert.True(Rows.Add(D, , , A))
        Assert.Equal("a,d,b,c", Texts(Rows))

        Assert.Equal(2, Rows.IndexOfKey("b"))
        Assert.Equal(-1, Rows.IndexOfKey("zz"))
        Assert.Equal(1, Rows.IndexOfItem(D))
        Assert.True(Rows.Contains("c"))
        ' D was added without a key, so ContainsKey finds nothing for "d" even though its cell
        ' reads d.
        Assert.False(Rows.ContainsKey("d"))
        Rows.RenumberRows()
        ' After renumbering, C's index matches its zero-based position in a,d,b,c.
        Assert.Equal(3, C.Index)
    End Sub

    <Fact>
    Public Sub GridRows_LookupsOutOfRange()
        Dim Rows As New clsGridRows
        Dim A As clsRow = NewRow("a")
        A.ID = 7
        Rows.Add(A, "a")
        Assert.Same(A, Rows.Item("a"))
        Assert.Same(A, Rows.ByID(7))
        ' Item throws on a missing key or index, while the By lookups below return Nothing
        ' instead.
        Assert.Throws(Of KeyNotFoundException)(Function() Rows.Item("zz"))
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() Rows.Item(1))
        Assert.Null(Rows.ByIndex(1))
        Assert.Null(Rows.ByIndex(-1))
        Assert.Null(Rows.ByKey("zz"))
        Assert.Null(Rows.ByID(8))
    End Sub

    <Fact>
    Public Sub GridRows_RemoveFreesTheKey()
        Dim Rows As New clsGridRows
        Dim A As clsRow = NewRow("a"), B As clsRow = NewRow("b")
        Rows.Add(A, "a")
        Rows.Add(B, "b")
        Assert.True(Rows.Remove(A))
        ' Removing an absent row or key returns False rather than throwing.
        Assert.False(Rows.Remove(A))
        Assert.True(Rows.Remove("b"))
        Assert.False(Rows.Remove("b"))
        ' Removal freed key "a", so it can be added again.
        Assert.True(Rows.Add(NewRow("a2"), "a"))
        Assert.Equal(1, Rows.Count)
        Rows.Clear()
        Assert.Equal(0, Rows.Count)
    End Sub

    <Fact>
    Public Sub Comparer_OrdersByColumnTextBothWays()
        Dim Rows() As clsRow = {NewRow("b"), NewRow("a"), NewRow("c")}
        Rows(0).Cells.Add(New clsCell("2"))
        Rows(2).Cells.Add(New clsCell("1"))
        Array.Sort(Rows, New clsRowComparer With {.SortCol = 0})
        Assert.Equal("a,b,c", Texts(Rows))
        Array.Sort(Rows, New clsRowComparer With {.SortCol = 0, .SortOrder = SortOrder.Descending})
        Assert.Equal("c,b,a", Texts(Rows))
        ' The row without a second cell sorts as empty text.
        Array.Sort(Rows, New clsRowComparer With {.SortCol = 1})
        ' Row a has no second cell and sorts first; then c's "1" sorts before b's "2".
        Assert.Equal("a,c,b", Texts(Rows))
    End Sub

    <Fact>
    Public Sub Colours_DimLightBrightenDarkWithinRange()
        ' Light colours are dimmed and dark ones brightened by the amount: white minus 30 gives
        ' 225, black plus 30 gives 30.
        Assert.Equal(Color.FromArgb(225, 225, 225).ToArgb(), DimOrBrighten(Color.White, 30).ToArgb())
        Assert.Equal(Color.FromArgb(30, 30, 30).ToArgb(), DimOrBrighten(Color.Black, 30).ToArgb())
        ' An amount of 300 overshoots, and each channel clamps at 0 or 255.
        Assert.Equal(Color.FromArgb(0, 0, 0).ToArgb(), DimOrBrighten(Color.FromArgb(200, 150, 250), 300).ToArgb())
        Assert.Equal(Color.FromArgb(255, 255, 255).ToArgb(), DimOrBrighten(Color.Navy, 300).ToArgb())
        Assert.Equal(Color.Black, MakeContrast(Color.White))
        Assert.Equal(Color.White, MakeContrast(Color.Navy))
    End Sub

    <Fact>
    Public Sub Scrollbar_ValueStaysInRangeAndReportsChanges()
        Dim Bar As New SJScrollbarV With {.Minimum = 0, .Maximum = 100, .LargeChange = 10}
        Dim Changes As Integer = 0
        AddHandler Bar.ValueChanged, Sub(s, e) Changes += 1
        Bar.Value = 500
        ' The value clamps to 91, which is Maximum minus LargeChange plus one (100 - 10 + 1).
        Assert.Equal(91, Bar.Value)
        Bar.Value = 91
        ' Setting the same value raises no event.
        Assert.Equal(1, Changes)
        Bar.Value -= 200
        Assert.Equal(0, Bar.Value)
        Bar.Value = 50
        Bar.Maximum = 40
        Assert.Equal(Bar.RealMax, Bar.Value)
        ' The events come from the clamp to 91, the drop to 0, the set to 50 and the pull down to
        ' RealMax when Maximum shrinks.
        Assert.Equal(4, Changes)
    End Sub
End Class
