Imports LibLorbeto.cColours.modColours

''' <summary>One test for each job of SJList, through the calls, mouse and keys a caller uses.</summary>
Public Class JobTests
    <Fact>
    Public Sub Job01_ShowPaintsHeaderRowsAndBothBars()
        Dim List As SJList = ShowList()
        ' Pixel (2,2) lies in the header strip, which is expected to be in SystemColors.Control,
        ' the header default.
        Assert.Equal(SystemColors.Control.ToArgb(), Canvas(List).GetPixel(2, 2).ToArgb())
        ' CountColour scans nine lines across row 0, so it can find at most 9 × width pixels. The
        ' upper bound requires at least 50 pixels of another colour, showing that text is drawn
        ' over the body background.
        Assert.InRange(CountColour(List, 0, SystemColors.Window), 1, 9 * Canvas(List).Width - 50)
        Dim V As SJScrollbarV = Part(List, "ScrollV")
        Assert.True(V.Visible)
        ' Both bars are expected to come with images already set; ThumbRightImage reads the base
        ' bar's ThumbBottomImage.
        Assert.NotNull(V.UpArrowImage)
        Assert.NotNull(CType(Part(List, "ScrollH"), SJScrollbarH).ThumbRightImage)
    End Sub

    <Fact>
    Public Sub Job02_HeaderSetsColumnsAndPassesAlignmentToCells()
        ' With zero rows, only the header that ShowList builds decides ColCount.
        Dim List As SJList = ShowList(0)
        Assert.Equal(3, List.ColCount)
        Assert.Equal("Number", List.Header.Cells(1).Text)

        Dim Head As New clsRow
        Head.Cells.Add(New clsCell("Left"))
        Head.Cells.Add(New clsCell("Right") With {.Alignment = CellAlignment.Right})
        ' A header passed as a row is expected to be kept as that same object, which Columns
        ' returns.
        List.SetHeader(Head)
        Dim Row As clsRow = List.Add("a")
        Row.Cells.Add(New clsCell("b"))
        List.DrawGrid()
        Assert.Same(Head, List.Columns)
        Assert.Equal(2, List.ColCount)
        ' The data row's second cell had no alignment of its own; after DrawGrid it is expected to
        ' carry the header column's Right alignment.
        Assert.Equal(CellAlignment.Right, Row.Cells(1).Alignment)
    End Sub

    <Fact>
    Public Sub Job03_AddRowsInEveryForm()
        Dim List As SJList = ShowList(0)
        ' Rows land in call order, except that AddRowAfter puts "one and a half" directly after
        ' Row(0). This gives the sequence asserted below.
        List.Add("one")
        List.Add("k2", "two")
        List.Add(New clsCell("three"))
        Assert.Equal("k4", List.Add(New clsCell("four"), "k4").Key)
        Assert.True(List.AddRow(New clsRow(New clsCell("five"), "k5")))
        ' An empty key means no key, so this row cannot clash with other keyless rows.
        Dim Six As New clsRow(New clsCell("six"), "")
        Assert.True(List.Add(Six, CellAlignment.Right))
        List.AddRowAfter(New clsRow(New clsCell("one and a half"), "k1b"), List.Row(0))
        List.DrawGrid()

        Assert.Equal("one,one and a half,two,three,four,five,six", String.Join(",", List.Select(Function(R) R.Cells(0).Text)))
        Assert.Equal(CellAlignment.Right, Six.DefaultAlignment)
        ' A duplicate key is expected to throw a plain Exception with this message, whereas
        ' clsCollection.Add only returns False.
        Dim Failure As Exception = Assert.Throws(Of Exception)(Function() List.Add("k2", "again"))
        Assert.Equal("Key already present", Failure.Message)
    End Sub

    <Fact>
    Public Sub Job04_FindRows()
        Dim List As SJList = ShowList()
        ' Looking up an unknown key returns Nothing instead of throwing.
        Assert.Null(List.Items("absent"))
        Assert.Equal("Item 05", List.Items("k5").Cells(0).Text)
        Assert.Equal("k5", List.Items(4).Key)
        Assert.Same(List.Row(4), List.Items().Item(4))
        Assert.Equal(40, List.RowCount)
        Assert.Equal(40, List.Count())
        Assert.Equal("k1", List.TopItem().Key)
        ' With no scrolling, the middle of visible row 2 is the third row: k3 at index 2.
        Assert.Equal("k3", List.GetItemAt(RowY(List, 2)).Key)
        Assert.Equal(2, List.RowIndexAt(RowY(List, 2)))
        Dim Seen As Integer = 0
        For Each Row As clsRow In List
            Seen += 1
        Next
        Assert.Equal(40, Seen)
    End Sub

    <Fact>
    Public Sub Job05_RemoveRows()
        Dim List As SJList = ShowList(10)
        ' Traced from ten rows: k1 goes by row and k2 by key, and a second k2 fails. Index 0 is
        ' then k3, and index 50 is out of range and fails. Removing k4 and k5 by key leaves five
        ' rows, headed by k6.
        Assert.True(List.DeleteRow(List.Row(0)))
        Assert.True(List.DeleteRow("k2"))
        Assert.False(List.DeleteRow("k2"))
        Assert.True(List.DeleteRow(0))
        Assert.False(List.DeleteRow(50))
        List.RemoveByKey("k4")
        List.DeleteRowByKey("k5")
        Assert.Equal("k6", List.Row(0).Key)
        Assert.Equal(5, List.Count())

        ' ClearRows keeps the header's three columns; ClearAll drops them too.
        List.ClearRows()
        Assert.Equal(0, List.Count())
        Assert.Equal(3, List.ColCount)
        List.ClearAll()
        Assert.Equal(0, List.ColCount)
    End Sub

    <Fact>
    Public Sub Job06_ColumnWidthsGrowDragAndAutosize()
        Dim List As SJList = ShowList(3)
        Dim Before As Integer = List.ColWidth(2)
        List.Row(0).Cells(2).Text = "a much longer text than before"
        ' The longer text and the wider padding are both expected to widen column 2 at the next
        ' DrawGrid while automatic widths are on.
        List.ChangeWidthPadding(20)
        List.DrawGrid()
        Assert.True(List.ColWidth(2) > Before)

        ' Drag the first splitter 20 pixels right; automatic widths turn off.
        Dim Pic As Control = Part(List, "PicDisplay")
        Dim Width As Integer = List.ColWidth(0)
        Mouse(Pic, "OnMouseDown", Width + 20, 5)
        Mouse(Pic, "OnMouseMove", Width + 40, 5)
        Mouse(Pic, "OnMouseUp", Width + 40, 5)
        ' The column grows by the 20 pixels the pointer moved, not by the point where the press
        ' started.
        Assert.Equal(Width + 20, List.ColWidth(0))
        Assert.False(List.AutoColumnWidths)
        ' With automatic widths off, a header cell's FixedWidth is expected to set that column's
        ' width.
        List.Header.Cells(1).FixedWidth = 77
        List.DrawGrid()
        Assert.Equal(77, List.ColWidth(1))

        ' The header's right-click menu sizes the columns to their text again.
        Click(List, 10, 5, MouseButtons.Right)
        ' The menu is read through reflection. A right click at Y 5 falls in the header and is
        ' expected to open it.
        Dim Menu As ContextMenuStrip = Field(List, "ctxHeader")
        Assert.True(Menu.Visible)
        Menu.Items(0).PerformClick()
        Assert.True(List.AutoColumnWidths)
        ' Menu item 0 turns automatic widths back on, and the short texts then give column 0 less
        ' than its dragged width.
        Assert.True(List.ColWidth(0) < Width)
    End Sub

    <Fact>
    Public Sub Job07_SortByCodeAndByHeaderClicks()
        Dim List As SJList = ShowList()
        ' Column 1 holds 41 − i as two digits, so ascending text order puts row 40 ("01") first
        ' and row 1 ("40") last.
        List.SetupSort(1, SortOrder.Ascending)
        List.DrawGrid()
        Assert.Equal("k40", List.Row(0).Key)

        List.AllowUserSorting = True
        ' X 10, Y 5 hits the header's first column. The first click sorts by "Item NN" ascending
        ' (k1 first), and a second click on the same column reverses the order (k40 first).
        Click(List, 10, 5)
        Assert.Equal("k1", List.Row(0).Key)
        Click(List, 10, 5)
        Assert.Equal("k40", List.Row(0).Key)

        ' The sorted list keeps its place, and a row added later still lands in order.
        Key(List, Windows.Forms.Keys.End)
        ' In the descending order k1 is last, so End is expected to focus it and scroll the view
        ' down.
        Assert.Equal("k1", List.FocusedRow.Key)
        Assert.True(List.TopItem().Index > 0)
        ' The sort is expected to persist for rows added later: "Item 99" is the greatest text, so
        ' it comes first in descending order.
        List.Add("k99", "Item 99")
        List.DrawGrid()
        Assert.Equal("k99", List.Row(0).Key)
    End Sub

    <Fact>
    Public Sub Job08_SelectionByCode()
        Dim List As SJList = ShowList(5)
        ' Selecting by index adds to the selection rather than replacing it, so indexes 1 and 3
        ' give keys k2 and k4 and tags t2 and t4.
        List.SelectRow(1)
        List.SelectRow(3)
        Assert.Equal("k2,k4", SelectedKeyList(List))
        Assert.Equal("t2,t4", String.Join(",", List.SelectedTags()))
        Assert.Equal(2, List.SelectedItems.Count)
        List.DeselectAll()
        Assert.Equal(0, List.SelectedRows.Count)

        List.FocusRow(List.Row(2))
        List.DeselectAllAndDefocus()
        ' A FocusedIndex of -1 means that no row holds the focus.
        Assert.Equal(-1, List.FocusedIndex)
        Assert.Equal("", SelectedKeyList(List))
        List.SelectRow(0)
        List.ClearSelected()
        Assert.Equal("", SelectedKeyList(List))
    End Sub

    <Fact>
    Public Sub Job09_SelectionByMouse()
        Dim List As SJList = ShowList(3)
        Dim Seen As New List(Of String)
        ' The handlers record the order of the list's own events while the calls below reach
        ' PicDisplay.
        AddHandler List.SelectedIndexChanged, Sub(s, e) Seen.Add("changed")
        AddHandler List.MouseClick, Sub(s, e) Seen.Add("click")
        AddHandler List.MouseDoubleclick, Sub(s, e) Seen.Add("mousedouble")
        AddHandler List.Doubleclick, Sub(s, e) Seen.Add("double")
        AddHandler List.GotFocus, Sub(s, e) Seen.Add("got")
        AddHandler List.LostFocus, Sub(s, e) Seen.Add("lost")
        Dim Pic As Control = Part(List, "PicDisplay")

        Click(List, 20, RowY(List, 1))
        Assert.Equal("k2", SelectedKeyList(List))
        Click(List, 20, RowY(List, 0))
        Assert.Equal("k1", SelectedKeyList(List))
        ' A right click is expected to select the row under it as well.
        Click(List, 20, RowY(List, 2), MouseButtons.Right)
        Assert.Equal("k3", SelectedKeyList(List))

        ' A rectangle dragged up from the empty space below the rows keeps its rows.
        Mouse(Pic, "OnMouseDown", 20, RowY(List, 6))
        ' The press at visible position 6 lies below the three rows. Dragging up to position 0 is
        ' expected to select every row the rectangle crosses.
        Mouse(Pic, "OnMouseMove", 40, RowY(List, 0))
        Mouse(Pic, "OnMouseUp", 40, RowY(List, 0))
        Assert.Equal("k1,k2,k3", SelectedKeyList(List))

        Send(Pic, "OnClick", EventArgs.Empty)
        Send(Pic, "OnDoubleClick", EventArgs.Empty)
        Mouse(Pic, "OnMouseDoubleClick", 20, RowY(List, 0))
        Send(Pic, "OnLostFocus", EventArgs.Empty)
        ' Each of the three clicks gives "changed" then "click", and the rectangle drag adds one
        ' more "changed". OnClick is expected to give "got", followed by "double", "mousedouble"
        ' and "lost".
        Assert.Equal("changed,click,changed,click,changed,click,changed,got,double,mousedouble,lost", String.Join(",", Seen))
    End Sub

    <Fact>
    Public Sub Job10_FocusAndKeys()
        Dim List As SJList = ShowList()
        ' FocusedRow and FocusedItem are expected to return the same row.
        List.FocusRow(List.Row(3))
        Assert.Same(List.Row(3), List.FocusedRow)
        Assert.Same(List.Row(3), List.FocusedItem)
        List.FocusRowByKey("k6")
        Assert.Equal(5, List.FocusedIndex)
        List.Row(7).ID = 77
        ' 77 is just an ID set on the row at index 7; finding by it moves the focus there.
        List.FocusRowByID(77)
        Assert.Equal(7, List.FocusedIndex)

        List.StoreFocused()
        List.FocusRow(List.Row(1))
        ' DrawGrid(True) is expected to bring back the focus that StoreFocused kept (index 7),
        ' just as RestoreFocused does below.
        List.DrawGrid(True)
        Assert.Equal(7, List.FocusedIndex)
        List.FocusRow(List.Row(1))
        List.RestoreFocused()
        Assert.Equal(7, List.FocusedIndex)

        ' Arrow keys move the focus one row and select only the focused row: 7 goes to 8 (k9),
        ' then back to 7 (k8).
        Key(List, Windows.Forms.Keys.Down)
        Assert.Equal("k9", SelectedKeyList(List))
        Key(List, Windows.Forms.Keys.Up)
        Assert.Equal("k8", SelectedKeyList(List))
        Key(List, Windows.Forms.Keys.End)
        Assert.Equal("k40", SelectedKeyList(List))
        ' End on 40 rows scrolls the last row into view; Home scrolls back so that k1 is at the
        ' top.
        Assert.True(List.TopItem().Index > 0)
        Key(List, Windows.Forms.Keys.Home)
        Assert.Equal(0, List.FocusedIndex)
        Assert.Equal("k1", SelectedKeyList(List))
        Assert.Equal("k1", List.TopItem().Key)
    End Sub

    <Fact>
    Public Sub Job11_VerticalScrolling()
        Dim List As SJList = ShowList()
        Dim V As SJScrollbarV = Part(List, "ScrollV")
        ' Height − 3 hits the down arrow and scrolls by one row (top k2). Height − 16 is expected
        ' to fall in the channel below the thumb and scroll by a page of 10 (top k12).
        Mouse(V, "OnMouseDown", 5, V.Height - 3)
        Assert.Equal("k2", List.TopItem().Key)
        Mouse(V, "OnMouseDown", 5, V.Height - 16)
        Assert.Equal("k12", List.TopItem().Key)

        ' Drag the thumb down from the top of the track.
        V.Value = 0
        ' At Value 0 the thumb starts right after the top arrow, whose length is the bar's width.
        ' Width + 5 therefore grabs the thumb 5 pixels in, and moving to Width + 70 puts the
        ' thumb's start 65 pixels into the track.
        Mouse(V, "OnMouseDown", 5, V.Width + 5)
        Mouse(V, "OnMouseMove", 5, V.Width + 70)
        Mouse(V, "OnMouseUp", 5, V.Width + 70)
        Assert.True(V.Value > 5)
        ' The bar's value is expected to equal the index of the top row.
        Assert.Equal(V.Value, List.TopItem().Index)

        Dim Pic As Control = Part(List, "PicDisplay")
        V.Value = 0
        ' Delta −120 is one notch down and moves the top from k1 to k11. Delta +240 is two notches
        ' up, which would pass the start, so the top stops at k1.
        Mouse(Pic, "OnMouseWheel", 20, 50, MouseButtons.None, -120)
        Assert.Equal("k11", List.TopItem().Key)
        Mouse(Pic, "OnMouseWheel", 20, 50, MouseButtons.None, 240)
        Assert.Equal("k1", List.TopItem().Key)

        List.EnsureVisible(35)
        ' EnsureVisible only needs the row somewhere in view, so the check allows it to be 0 to 13
        ' rows below the top.
        Assert.InRange(35 - List.TopItem().Index, 0, 13)
        List.EnsureVisibleByKey("k3")
        Assert.InRange(2 - List.TopItem().Index, 0, 13)
        List.EnsureVisibleByRow(List.Row(30))
        Assert.InRange(30 - List.TopItem().Index, 0, 13)
        ' MakeTop puts index 5 (k6) at the top.
        List.MakeTop(5)
        Assert.Equal("k6", List.TopItem().Key)
    End Sub

    <Fact>
    Public Sub Job12_HorizontalBarShowsAndMovesColumns()
        Dim List As SJList = ShowList(5)
        Dim H As SJScrollbarH = Part(List, "ScrollH")
        ' Five short rows fit in 300 pixels, so the horizontal bar starts hidden; a 60-character
        ' cell widens column 2 past the view and shows the bar.
        Assert.False(H.Visible)
        List.Row(0).Cells(2).Text = New String("W"c, 60)
        List.DrawGrid()
        Assert.True(H.Visible)
        Assert.Equal(0, Field(List, "mvarCanvasXLoc"))
        ' X of Width − 20 lies at the bar's right end, either on the right arrow or in the channel
        ' right of the thumb. Either way the value rises, and the canvas is expected to shift
        ' left, making its X negative.
        Mouse(H, "OnMouseDown", H.Width - 20, 5)
        Assert.True(Field(List, "mvarCanvasXLoc") < 0)
    End Sub

    <Fact>
    Public Sub Job13_Appearance()
        Dim List As SJList = ShowList(0)
        List.ClearAll()
        List.SetHeader(New String() {"Name"})
        List.BackColor = Color.Navy
        List.ForeColor = Color.Yellow
        ' Navy (0,0,128) is dark, so DimOrBrighten adds to each channel. The scroll channel
        ' becomes (20,20,148), and the header checked below uses +40, giving (40,40,168).
        Assert.Equal(DimOrBrighten(Color.Navy, 20), CType(Part(List, "ScrollV"), SJScrollbarV).ChannelColor)
        List.Add("k1", "one")
        List.Add("k2", "two").BG = Color.Red
        List.Add("k3", "three").Cells(0).BG = Color.Lime
        List.SelectRow(0)
        List.FocusRow(List.Row(2), False)
        List.FullRowSelect = False
        List.FocusFrameColor = Color.Magenta
        ' LogCatcher listens to Trace, so any cLog entry written during DrawGrid would show up
        ' here; empty text means nothing was logged.
        Using Log As New LogCatcher
            List.DrawGrid()
            Assert.Equal("", Log.Text.ToString())
        End Using

        Assert.Equal(DimOrBrighten(Color.Navy, 40).ToArgb(), Canvas(List).GetPixel(2, 2).ToArgb())
        ' Row 0 is selected (HighlightBG), row 1 has a Red row BG and row 2 a Lime cell BG.
        ' Position 5 lies past the three rows and shows the Navy body.
        Assert.True(CountColour(List, 0, List.HighlightBG) > 100)
        Assert.True(CountColour(List, 1, Color.Red) > 100)
        Assert.True(CountColour(List, 2, Color.Lime) > 100)
        ' The focus frame is drawn at X 0, blended with the background.
        Assert.Contains(Enumerable.Range(RowY(List, 2) - 4, 9), Function(Y) Canvas(List).GetPixel(0, Y).ToArgb() <> Color.Navy.ToArgb())
        Assert.True(CountColour(List, 5, Color.Navy) > 100)
        ' A row clicked in a list that holds the focus (a click hands it to PicDisplay) is drawn
        ' in the HighlightBG the caller set.
        List.HighlightBG = Color.Orange
        ' OnClick first hands the focus to PicDisplay, so the row click is then drawn as in a
        ' focused list.
        Send(Part(List, "PicDisplay"), "OnClick", EventArgs.Empty)
        Click(List, 20, RowY(List, 0))
        Assert.True(CountColour(List, 0, Color.Orange) > 100)

        ' After MakeTransparent the empty area is expected in Magenta, the colour set as
        ' FocusFrameColor; MakeOpaque then fills it with the given White.
        List.MakeTransparent()
        List.DrawGrid()
        Assert.True(CountColour(List, 5, Color.Magenta) > 100)
        List.MakeOpaque(Color.White)
        List.DrawGrid()
        Assert.True(CountColour(List, 5, Color.White) > 100)

        List.RowPadding = 9
        ' RowPadding is expected to be kept within −1..4, so 9 gives 4 and −5 gives −1.
        Assert.Equal(4, List.RowPadding)
        List.RowPadding = -5
        Assert.Equal(-1, List.RowPadding)
        List.Font = New Font(List.Font.FontFamily, 20, FontStyle.Bold)
        Assert.Equal(20, List.Font.Size)
        ' The new size is kept but bold is not, so only the family and size are expected to be
        ' applied.
        Assert.False(List.Font.Bold)
    End Sub

    <Fact>
    Public Sub Job14_BorderlessReportsFrameFit()
        Dim List As SJList = ShowList(5)
        Dim Fit As Size = Size.Empty
        ' FrameFit passes height before width, so the handler swaps them into a Size.
        AddHandler List.FrameFit, Sub(Height, Width) Fit = New Size(Width, Height)
        List.HideBorder()
        Assert.False(Part(List, "ScrollV").Visible)
        List.Height -= 20
        Application.DoEvents()
        ' After the list shrinks, the reported height is expected to match PicDisplay's client
        ' height.
        Assert.Equal(Part(List, "PicDisplay").ClientSize.Height, Fit.Height)
        List.ShowBorder()
        Assert.True(Part(List, "ScrollV").Visible)
    End Sub

    <Fact>
    Public Sub Job15_CellIconIsDrawnBeforeTheText()
        Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "sjlist-icons")
        IO.Directory.CreateDirectory(Folder)
        ' This builds a .resources file holding an 8×8 red bitmap named "red".
        ' CreateFileBasedResourceManager("icons", Folder) reads icons.resources from that folder,
        ' and clsCell.Icon looks the bitmap up by IconName.
        Using Icon As New Bitmap(8, 8), Writer As New Resources.ResourceWriter(IO.Path.Combine(Folder, "icons.resources"))
            Using G As Graphics = Graphics.FromImage(Icon)
                G.Clear(Color.Red)
            End Using
            Writer.AddResource("red", Icon)
        End Using
        Dim List As SJList = ShowList(0)
        List.IconResource = Resources.ResourceManager.CreateFileBasedResourceManager("icons", Folder, Nothing)
        List.Add(New clsCell("with icon") With {.IconName = "red"})
        List.DrawGrid()
        ' More than 20 red pixels within row 0's nine scanned lines shows that the icon was drawn.
        Assert.True(CountColour(List, 0, Color.Red) > 20)
    End Sub

    <Fact>
    Public Sub Job16_DragAndDrop()
        Dim List As SJList = ShowList(5)
        Dim Dragged As Object = Nothing
        AddHandler List.ItemDrag, Sub(s, e)
                                      Dragged = e.Data.GetData(GetType(SJList))
                                      ' Mono's DoDragDrop waits for a real button release, so
                                      ' the test stops here, before the drag is handed over.
                                      Throw New OperationCanceledException()
                                  End Sub
        Dim Pic As Control = Part(List, "PicDisplay")
        Click(List, 20, RowY(List, 1))
        ' With row 1 selected, pressing on it and moving two rows down is expected to start a drag
        ' whose data is the list itself.
        Mouse(Pic, "OnMouseDown", 20, RowY(List, 1))
        Mouse(Pic, "OnMouseMove", 20, RowY(List, 3))
        Assert.Same(List, Dragged)

        Dim Seen As New List(Of String)
        AddHandler List.DragEnter, Sub(s, e) Seen.Add("enter")
        AddHandler List.DragOver, Sub(s, e) Seen.Add("over")
        AddHandler List.DragDrop, Sub(s, e) Seen.Add("drop " & String.Join(",", CType(e.Data.GetData(GetType(SJList)), SJList).SelectedKeys()))
        AddHandler List.DragLeave, Sub(s, e) Seen.Add("leave")
        ' The DataObject wraps the list, so the drop handler reads the list's current selection,
        ' k2.
        Dim Drop As New DragEventArgs(New DataObject(List), 0, 20, 20, DragDropEffects.Move, DragDropEffects.None)
        Send(Pic, "OnDragEnter", Drop)
        Send(Pic, "OnDragOver", Drop)
        Send(Pic, "OnDragDrop", Drop)
        Send(Pic, "OnDragLeave", EventArgs.Empty)
        Assert.Equal("enter,over,drop k2,leave", String.Join(",", Seen))

        Dim Moved As Boolean = False
        AddHandler List.StartFormMove, Sub() Moved = True
        List.AllowMoving = True
        List.AllowSelectableRows = False
        ' With moving allowed and rows not selectable, a press on a row is expected to raise
        ' StartFormMove instead of selecting.
        Mouse(Pic, "OnMouseDown", 20, RowY(List, 1))
        Assert.True(Moved)
    End Sub

    <Fact>
    Public Sub Job17_SuppressUpdateHoldsBackTheScrollMaximum()
        Dim List As SJList = ShowList(20)
        Dim V As SJScrollbarV = Part(List, "ScrollV")
        Dim Maximum As Integer = V.Maximum
        List.SuppressUpdate()
        For i As Integer = 1 To 10
            List.Add("more " & i)
        Next
        ' While updates are suppressed, adding ten rows leaves the scroll maximum unchanged.
        Assert.Equal(Maximum, V.Maximum)
        List.ResumeUpdate()
        List.Add("last")
        ' After ResumeUpdate, one more Add brings in all eleven new rows at once: 10 held back
        ' plus this one.
        Assert.Equal(Maximum + 11, V.Maximum)

        List.SuppressUpdate()
        List.Add("after")
        Assert.Equal(Maximum + 11, V.Maximum)
        ' DrawGrid updates the maximum even while suppressed, counting the twelfth row.
        List.DrawGrid()
        Assert.Equal(Maximum + 12, V.Maximum)
    End Sub

    <Fact>
    Public Sub Job18_ErrorsAreWrittenToTheLog()
        Using Log As New LogCatcher
            Dim List As SJList = ShowList(0)
            ' With no resource manager, the icon "nothere" cannot be found, and DrawGrid is
            ' expected to log that. An unknown key in FocusRowByKey is expected to log an entry
            ' prefixed with class and method, the format cLog.AddAction builds.
            List.IconResource = Nothing
            List.Add(New clsCell("x") With {.IconName = "nothere"})
            List.DrawGrid()
            List.FocusRowByKey("absent")
            Assert.Contains("icon nothere is not in the resource file.", Log.Text.ToString())
            Assert.Contains("SJList.FocusRowByKey: ", Log.Text.ToString())
        End Using
    End Sub
End Class
