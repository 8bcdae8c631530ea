' Implements an owner-drawn list control: rows live in a clsGridRows collection, column widths are
' measured into ColWidths, and the header and visible rows are painted into two off-screen bitmaps
' that PaintGrid composites onto PicDisplay's background image at the current horizontal scroll
' offset. The public DrawGrid call sorts if the row collection asks for it, then measures columns,
' draws the header and finally draws and paints the body; the header has to be drawn first because
' header height is read back from the header bitmap's size. Scroll position, visible row count,
' the focused index, the last paint offsets (BitmapY, CanvasXLoc) and ColWidths are shared by
' drawing and hit-testing, so RowIndexAt and ColIndexAt answer in terms of the last paint. Mouse
' handling is a small state machine: MouseDown picks a MouseTask, MouseMove carries it out
' (rectangle select, drag start, column resize) and MouseUp finishes it.
Imports System.Runtime.InteropServices
Imports LibLorbeto.cColours.modColours
Imports LibLorbeto.Extensions
Imports LibLorbeto.Globals.modGlobals
Imports LibLorbetoControls.CustomControls.modGridGlobals

''' <summary>
''' Enumerating the control walks the internal row collection directly, so a For Each over the list
''' visits rows in the same order they are drawn.
''' </summary>
Public Class SJList
    Implements IEnumerable(Of clsRow)

#Region "Public events"
    ''' <summary>
    ''' Raised by the mouse and keyboard handlers and by ToggleRowAndFocus; SelectRow, FocusRow and
    ''' DeselectAll change the selection without raising it.
    ''' </summary>
    Public Event SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
    ''' <summary>
    ''' The drag events shadow the base control's events and are re-raised from the PicDisplay
    ''' handlers, because the inner picture box is what actually receives the drag.
    ''' </summary>
    Public Shadows Event DragDrop(sender As Object, e As DragEventArgs)
    Public Shadows Event DragEnter(sender As Object, e As DragEventArgs)
    Public Shadows Event DragOver(sender As Object, e As DragEventArgs)
    Public Shadows Event DragLeave(sender As Object, e As DragEventArgs)
    ''' <summary>
    ''' Raised from MouseMove just before DoDragDrop starts, with a DataObject that carries this
    ''' control itself.
    ''' </summary>
    Public Shadows Event ItemDrag(sender As Object, e As DragEventArgs)
    Public Shadows Event MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event MouseDoubleclick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Shadows Event Doubleclick(ByVal sender As Object, ByVal e As System.EventArgs)
    ''' <summary>
    ''' GotFocus is re-raised when PicDisplay is clicked, and LostFocus when PicDisplay loses focus.
    ''' </summary>
    Public Event GotFocus(ByVal sender As Object, ByVal e As System.EventArgs)
    Public Event LostFocus(ByVal sender As Object, ByVal e As System.EventArgs)
#End Region

#Region "Enums"
    ''' <summary>
    ''' The task the mouse is currently performing: PicDisplay_MouseDown chooses one,
    ''' PicDisplay_MouseMove acts on it and PicDisplay_MouseUp ends it.
    ''' </summary>
    Private Enum MouseTask
        None
        StartedDrag
        InDrag
        DragSelect
        Splittermove
        HighlightRect
        Multiselect
    End Enum
#End Region

#Region "Private vars"
    Private DefaultRowPadding As Integer = 0
    ''' <summary>
    ''' Starts at DefaultRowPadding; the RowPadding setter keeps it within -1 to 4.
    ''' </summary>
    Private mvarRowPadding As Integer = DefaultRowPadding
    ''' <summary>
    ''' Holds a private copy built from only the name and size of the base font, so the Font
    ''' property returns a regular-style font.
    ''' </summary>
    Private mvarFont As Font = New Font(MyBase.Font.Name, MyBase.Font.Size)
    Private GridRows As New clsGridRows
    ''' <summary>
    ''' Reset to None on every MouseDown, and by MouseMove whenever the left button is not held.
    ''' </summary>
    Private DoingWhat As MouseTask
    Private ctxHeader As ContextMenuStrip
    ''' <summary>
    ''' Total width the columns need, including WidthPadding, and never less than PicDisplay's
    ''' client width; set by MeasureColumns and used to size both bitmaps.
    ''' </summary>
    Private GridWidthRequired As Integer
    Public Title As String
    ''' <summary>
    ''' Extra width added to a measured cell when the cell has an icon; the Font setter resets it to
    ''' the font height minus 2.
    ''' </summary>
    Private Property ListIconWidth As Integer = 14
    Private mvarFocused As Boolean = False
    ''' <summary>
    ''' Nesting counter for SuppressUpdate/ResumeUpdate; while it is non-zero UpdateScrollbarMax and
    ''' ScrollH_ValueChanged do nothing.
    ''' </summary>
    Private SuppressCount As Integer = 0
    ''' <summary>
    ''' Highlight colours used while the control has focus; HighlightBG and HighlightFG derive other
    ''' colours when it does not.
    ''' </summary>
    Private mvarHLBG As Color = SystemColors.Highlight
    Private mvarHLFG As Color = SystemColors.HighlightText
    Private mvarFocusColor As Color = SystemColors.GrayText
#End Region

    ''' <summary>
    ''' Out-of-range values are clamped instead of rejected: 7 is stored as 4 and -3 as -1. The
    ''' value is added to Font.Height to give the row height.
    ''' </summary>
    Public Overloads Property RowPadding As Integer
        Get
            Return mvarRowPadding
        End Get
        Set(value As Integer)
            If value < -1 Then
                mvarRowPadding = -1
                Return
            End If

            If value > 4 Then
                mvarRowPadding = 4
                Return
            End If

            mvarRowPadding = value
        End Set
    End Property

    Public AllowMoving As Boolean = False
    ''' <summary>
    ''' Where the left button went down; MouseMove needs the pointer to move more than 3 pixels from
    ''' here before a drag or rectangle selection begins.
    ''' </summary>
    Private DragFromPoint As Point = Point.Empty

    ''' <summary>
    ''' Set by a plain click on a row when other rows are already selected, so the old selection
    ''' survives while a drag may start and is replaced only on MouseUp.
    ''' </summary>
    Private DeselectIfNotDragging As Boolean = False
    Public Event StartFormMove()

    ''' <summary>
    ''' Y position at which PaintGrid last drew the body bitmap (header height plus 1, or 0);
    ''' RowIndexAt uses it to turn pointer Y into a row.
    ''' </summary>
    Private BitmapY As Integer = 0
    ''' <summary>
    ''' Index into GridRows of the focused row, or -1 for none. It is not range-checked on
    ''' assignment; readers such as FocusedRow check the range themselves.
    ''' </summary>
    Private mvarFocusedIndex As Integer = -1
    Private DragDropIndex As Integer = -1
    Private DragDropPrevX As Integer = 0
    Private DragDropPrevY As Integer = 0
    ''' <summary>
    ''' Horizontal offset (zero or negative) at which the body bitmap was last painted; column and
    ''' splitter hit tests start counting from here.
    ''' </summary>
    Private mvarCanvasXLoc As Integer = 0
    Public FullRowSelect As Boolean = True
    ''' <summary>
    ''' Index of the column whose right-hand splitter is being dragged, taken from MouseOnSplitter
    ''' when MouseDown lands on a splitter.
    ''' </summary>
    Private CurrentSplitter As Integer = -1
    Public AutoColumnWidths As Boolean = True
    ''' <summary>
    ''' Anchor row for shift-click range selection, set by each plain MouseUp on a row and cleared
    ''' to -1 when an empty area is clicked.
    ''' </summary>
    Private TempFirstSelected As Integer = -1
    Public AllowMultiSelect As Boolean = False
    Public AllowSelectableRows As Boolean = True

    'Scroll indexes
    Private TopRowIndex As Integer = 0
    ''' <summary>
    ''' How many whole rows fit in the body area; recalculated by CalcVisibleRows on every body draw
    ''' and resize.
    ''' </summary>
    Private VisibleRows As Integer = 0

    ''' <summary>
    ''' The bitmap to which we draw the header
    ''' </summary>
    ''' <remarks></remarks>
    Private HeaderBitmap As New Bitmap(50, 50)

    ''' <summary>
    ''' The bitmap to which the body is drawn
    ''' </summary>
    ''' <remarks></remarks>
    Private GridBitmap As New Bitmap(50, 50)

    ''' <summary>
    ''' Total horizontal padding per column, split evenly on both sides; with 12, text starts 6
    ''' pixels inside its column and the next column begins 6 pixels after this one's width.
    ''' </summary>
    Private WidthPadding As Integer = 12

    ''' <summary>
    ''' Only SetHeader turns this on; while it is off the header takes no height and no header
    ''' bitmap is drawn or composited.
    ''' </summary>
    Private UseHeaderRow As Boolean = False
    Private mvarHeaderRow As New clsRow

    ''' <summary>
    ''' When set, MakeTransparent's magenta is used as the background for brushes and colours, and
    ''' text is drawn without anti-aliasing so no pixels are blended with that background.
    ''' </summary>
    Private Transparent As Boolean

    ''' <summary>
    ''' One entry per column; only the Width of each SizeF is read by this class. Entries are grown
    ''' or replaced by MeasureColumns and by the splitter drag.
    ''' </summary>
    Private ColWidths As New List(Of SizeF)

    ''' <summary>
    ''' Used to paint the header text
    ''' </summary>
    ''' <remarks></remarks>
    Private HeaderFGBrush As New SolidBrush(modGridGlobals.clr_DefaultHeaderFG)

    ''' <summary>
    ''' Used to paint the header background
    ''' </summary>
    ''' <remarks></remarks>
    Private mvarHeaderBGBrush As SolidBrush = New SolidBrush(modGridGlobals.clr_DefaultHeaderBG)

    ''' <summary>
    ''' Used to paint the body text
    ''' </summary>
    ''' <remarks></remarks>
    Private GridFGBrush As New SolidBrush(modGridGlobals.clr_GridFG)

    ''' <summary>
    ''' Used to paint the body background
    ''' </summary>
    ''' <remarks></remarks>
    Private mvarGridBGBrush As SolidBrush = New SolidBrush(modGridGlobals.clr_GridBG)

    Private mvarBodyFG As Color = SystemColors.WindowText
    Private mvarBodyBG As Color = SystemColors.Window

    Private mvarHeaderBG As Color = SystemColors.Control
    Private mvarHeaderFG As Color = SystemColors.ControlText

    ''' <summary>
    ''' When set, the vertical scrollbar is hidden and ResizeBody raises FrameFit so the host can
    ''' resize its frame to fit the content.
    ''' </summary>
    Private BorderLess As Boolean = False

    ''' <summary>
    ''' Used for row sorting
    ''' </summary>
    ''' <remarks></remarks>
    Private CurrentSort As SortOrder = SortOrder.None

    ''' <summary>
    ''' Used for row sorting
    ''' </summary>
    ''' <remarks></remarks>
    Private CurrentSortCol As Integer = 0
    ''' <summary>
    ''' Set by SetupSort; Sort does nothing until this is on.
    ''' </summary>
    Private KeepSorted As Boolean = False
    Public AllowUserSorting As Boolean = False


    ''' <summary>
    ''' Row index saved by StoreFocused and read back by RestoreFocused and DrawGrid(True); -1 means
    ''' nothing was stored.
    ''' </summary>
    Private FocusedRowIndexBackup As Integer = -1

    Private TopRowIndexBackup As Integer

#Region "Properties"

    ''' <summary>
    ''' Icon resource
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property IconResource As Resources.ResourceManager
        Get
            ' Reads and writes modLocal.IconResource rather than a field of this instance.
            Return modLocal.IconResource
        End Get
        Set(ByVal value As Resources.ResourceManager)
            modLocal.IconResource = value
        End Set
    End Property

    ''' <summary>
    ''' PicDisplay.AllowDrop is set together with the base property, because the drag handlers are
    ''' attached to PicDisplay and only receive drag events when it accepts drops.
    ''' </summary>
    Public Overrides Property AllowDrop As Boolean
        Set(value As Boolean)
            'careful changing this - otherwise events crash and die!
            Me.PicDisplay.AllowDrop = value
            MyBase.AllowDrop = value
        End Set
        Get
            Return MyBase.AllowDrop
        End Get
    End Property

    ''' <summary>
    ''' Gives the height of the header plus the body (at least one row) and the body bitmap width,
    ''' raised only when the control is borderless.
    ''' </summary>
    Public Event FrameFit(ByVal Height As Integer, ByVal Width As Integer)

    Public ReadOnly Property FocusedIndex As Integer
        Get
            Return mvarFocusedIndex
        End Get
    End Property

    ''' <summary>
    ''' Index-based: the getter returns Nothing when the stored index is outside the rows, and the
    ''' setter stores the row's Index, so it relies on Index matching the row's position.
    ''' </summary>
    Public Property FocusedRow As clsRow
        Get
            If (mvarFocusedIndex >= 0 And mvarFocusedIndex < GridRows.Count()) Then
                Return GridRows.ByIndex(mvarFocusedIndex)
            Else
                Return Nothing
            End If
        End Get
        Set(value As clsRow)
            If value IsNot Nothing Then
                mvarFocusedIndex = value.Index
            Else
                mvarFocusedIndex = -1
            End If
        End Set
    End Property

    Public Property FocusedItem As clsRow
        Get
            Return FocusedRow
        End Get
        Set(value As clsRow)
            If value IsNot Nothing Then
                mvarFocusedIndex = value.Index
            Else
                mvarFocusedIndex = -1
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same object as Header; column definitions are the header row's cells.
    ''' </summary>
    Public ReadOnly Property Columns As clsRow
        Get
            Return Header
        End Get
    End Property

    Private Property CanvasXLoc As Integer
        Get
            Return mvarCanvasXLoc
        End Get
        Set(value As Integer)
            mvarCanvasXLoc = value
        End Set
    End Property

    ''' <summary>
    ''' Calls nest: each SuppressUpdate needs a matching ResumeUpdate, and the row collection keeps
    ''' its own count alongside this one.
    ''' </summary>
    Public Sub SuppressUpdate()
        SuppressCount += 1
        GridRows.SuppressUpdate()
    End Sub

    Public Sub ResumeUpdate()
        SuppressCount -= 1
        GridRows.ResumeUpdate()
    End Sub

    ''' <summary>
    ''' Called at the start of every RedrawBody, so any outstanding suppression is dropped both here
    ''' and in the row collection whenever the body is redrawn.
    ''' </summary>
    Private Sub ClearSuppressCount()
        SuppressCount = 0 'Until we can trust the suppression mechanism, we'll do this hack
        GridRows.ClearSuppressCount()
    End Sub

    ''' <summary>
    ''' True whenever at least one SuppressUpdate call is still outstanding.
    ''' </summary>
    Private Function Suppressed() As Boolean
        If SuppressCount = 0 Then Return False Else Return True
    End Function

    ''' <summary>
    ''' While focus is outside the control the stored highlight is ignored and the body background
    ''' passed through DimOrBrighten with 30 is used, so selected rows look muted.
    ''' </summary>
    Public Property HighlightBG As Color
        Get
            If ContainsFocus = True Then
                Return mvarHLBG
            Else

                Return DimOrBrighten(mvarBodyBG, 30)
            End If
        End Get
        Set(value As Color)
            mvarHLBG = value
        End Set
    End Property

    ''' <summary>
    ''' Without focus the text colour comes from MakeContrast applied to the unfocused HighlightBG,
    ''' so it matches that muted background instead of the stored colour.
    ''' </summary>
    Public Property HighlightFG As Color
        Get
            If ContainsFocus Then
                Return mvarHLFG
            Else
                Return MakeContrast(HighlightBG)
            End If
        End Get
        Set(value As Color)
            mvarHLFG = value
        End Set
    End Property

    Public Property FocusFrameColor As Color
        Get
            Return mvarFocusColor
        End Get
        Set(value As Color)
            mvarFocusColor = value
        End Set
    End Property
#End Region

#Region "Event handlers"
    ''' <summary>
    ''' The horizontal bar counts from 1, which PaintGrid treats as the left edge; both bars and the
    ''' bottom panel are capped at 12 pixels thick.
    ''' </summary>
    Private Sub SJList_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.ScrollH.Minimum = 1
        ScrollH.Maximum = 100
        ScrollH.LargeChange = 10
        ScrollH.SmallChange = 1

        tlpBottom.Height = 12
        ScrollV.Width = 12
        ScrollH.Height = 12

        Me.tlpBottom.MaximumSize = New Size(0, 12)
        ScrollH.MaximumSize = New Size(0, 12)
        ScrollV.MaximumSize = New Size(12, 0)

        ' Header context menu with a single Autosize item, shown by a right-click in the header
        ' and hidden again when the pointer leaves the item.
        ctxHeader = New ContextMenuStrip

        Dim Autosize As New ToolStripMenuItem("Autosize")
        ctxHeader.Items.Add(Autosize)

        AddHandler Autosize.Click, AddressOf Autosize_Click
        AddHandler Autosize.MouseLeave, AddressOf Autosize_Mouseleave
    End Sub

#End Region

#Region "Row and itemlevel methods"
    ''' <summary>
    ''' Returns the row drawn at the top of the body, or Nothing when the top index is outside the
    ''' rows.
    ''' </summary>
    Public Function TopItem() As clsRow
        If TopRowIndex >= 0 And TopRowIndex < GridRows.Count() Then
            Return GridRows.Item(TopRowIndex)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Height of one row in pixels; for example a 15-pixel font with padding 2 gives 17, which is
    ''' also the step used for hit-testing and header height.
    ''' </summary>
    Private Function RowHeight() As Integer
        Return Font.Height + RowPadding
    End Function

    ''' <summary>
    ''' Builds a new collection on every access by scanning all rows for Selected, so it is a
    ''' snapshot and changing it does not change the list's selection.
    ''' </summary>
    Public ReadOnly Property SelectedRows() As clsGridRows
        Get
            SelectedRows = New clsGridRows
            For Each Row As clsRow In GridRows
                If Row.Selected Then SelectedRows.Add(Row)
            Next
        End Get
    End Property

    Public ReadOnly Property SelectedItems() As clsGridRows
        Get
            Return SelectedRows()
        End Get
    End Property

    ''' <summary>
    ''' With nothing selected R is declared with upper bound -1, which is an empty array, and that
    ''' is returned; any exception returns Nothing instead.
    ''' </summary>
    Public Function SelectedKeys() As String()
        Try
            Dim R(SelectedRows.Count() - 1) As String
            If SelectedRows.Count() >= 1 Then
                For i = 0 To SelectedRows.Count() - 1
                    R(i) = SelectedRows.Item(i).Key
                Next i
            End If

            Return R
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same shape as SelectedKeys but without the exception guard: an empty array when nothing is
    ''' selected, otherwise one Tag per selected row in row order.
    ''' </summary>
    Public Function SelectedTags() As String()
        Dim R(SelectedRows.Count() - 1) As String
        If SelectedRows.Count() >= 1 Then
            For i = 0 To SelectedRows.Count() - 1
                R(i) = SelectedRows.Item(i).Tag
            Next i
        End If

        Return R
    End Function

#End Region

#Region "Properties"
    Private Property HeaderFG As Color
        Get
            Return mvarHeaderFG
        End Get
        Set(ByVal value As Color)
            mvarHeaderFG = value
        End Set
    End Property

    Private Property BodyFG As Color
        Get
            Return mvarBodyFG
        End Get
        Set(ByVal value As Color)
            mvarBodyFG = value
        End Set
    End Property

    ''' <summary>
    ''' While transparent each read returns a new magenta brush, leaving the stored brush untouched
    ''' for when the control is opaque again.
    ''' </summary>
    Private Property HeaderBGBrush() As SolidBrush
        Get
            If Transparent Then
                Return New SolidBrush(Color.Magenta)
            Else
                Return mvarHeaderBGBrush
            End If

        End Get
        Set(ByVal value As SolidBrush)
            mvarHeaderBGBrush = value
        End Set
    End Property

    ''' <summary>
    ''' Only name and size are copied, so a bold or italic font given here is drawn regular. The
    ''' icon width follows the new font's height.
    ''' </summary>
    Public Shadows Property Font() As Font
        Get
            Return mvarFont
        End Get
        Set(ByVal value As Font)
            mvarFont = New Font(value.Name, value.Size)
            ListIconWidth = value.Height - 2
        End Set
    End Property

    'Our default brush to paint the body
    Private Property GridBGBrush() As SolidBrush
        Get
            If Transparent Then
                Return New SolidBrush(Color.Magenta)
            Else
                Return mvarGridBGBrush
            End If
        End Get
        Set(ByVal value As SolidBrush)
            mvarGridBGBrush = value
        End Set
    End Property

    'Background color depends on whether we're transparent or not
    Private Property HeaderBG() As Color
        Get
            If Transparent Then
                Return Color.Magenta
            Else
                Return mvarHeaderBG
            End If
        End Get
        Set(ByVal value As Color)
            mvarHeaderBG = value
        End Set
    End Property

    'Background color depends on whether we're transparent or not
    Private Property BodyBG() As Color
        Get
            If Transparent Then
                Return Color.Magenta
            Else
                Return mvarBodyBG
            End If
        End Get
        Set(ByVal value As Color)
            mvarBodyBG = value
        End Set
    End Property

    ''' <summary>
    ''' Setting the background rebuilds the background brushes, derives the header background from
    ''' it and recolours both scrollbars.
    ''' </summary>
    Public Overrides Property BackColor As Color
        Get
            Return mvarBodyBG
        End Get
        Set(ByVal value As Color)
            mvarBodyBG = value

            'Necessary since we can't change brush on transparency color
            CreateBGBrushes()

            UpdateScrollbarBG()
        End Set
    End Property

    ''' <summary>
    ''' Setting the text colour rebuilds the foreground brushes and derives a header text colour
    ''' from it.
    ''' </summary>
    Public Overrides Property ForeColor As Color
        Get
            Return mvarBodyFG
        End Get
        Set(ByVal value As Color)
            mvarBodyFG = value
            CreateFGBrushes()
        End Set
    End Property

    Public ReadOnly Property Header() As clsRow
        Get
            Return mvarHeaderRow
        End Get
    End Property

    ''' <summary>
    ''' Counts header cells only, so it stays 0 until a header is set even when rows have cells.
    ''' </summary>
    Public ReadOnly Property ColCount() As Integer
        Get
            Return Header.Cells.Count
        End Get
    End Property

    ''' <summary>
    ''' Reading an index past the last measured column gives 0; writing outside the range is
    ''' ignored. Values are overwritten by the next MeasureColumns when AutoColumnWidths is on and
    ''' the new measurement is wider.
    ''' </summary>
    Default Public Property ColWidth(Index As Integer) As Integer
        Get
            If Index < ColWidths.Count Then
                Return ColWidths(Index).Width
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As Integer)
            If Index >= 0 And Index < ColWidths.Count Then
                Dim Temp As SizeF = ColWidths(Index)
                Temp.Width = value
                ColWidths.Item(Index) = Temp
            End If
        End Set
    End Property

    Public Function Count() As Integer
        Return GridRows.Count()
    End Function

    ''' <summary>
    ''' Takes effect on the next MeasureColumns and draw; nothing is redrawn here.
    ''' </summary>
    Public Sub ChangeWidthPadding(NewPadding As Integer)
        WidthPadding = NewPadding
    End Sub

    ''' <summary>
    ''' The background is switched to magenta before the flag is set; BodyBG and the brush
    ''' properties then report magenta while Transparent stays on.
    ''' </summary>
    Public Sub MakeTransparent()
        BackColor = Color.Magenta
        Transparent = True
    End Sub

    Public Sub MakeOpaque(ByVal BGColor As Color)
        BackColor = BGColor
        Transparent = False
    End Sub

    ''' <summary>
    ''' Any failure in the keyed lookup is turned into Nothing.
    ''' </summary>
    Public Overloads ReadOnly Property Items(Key As String) As clsRow
        Get
            Try
                Return Me.GridRows.Item(Key)
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' A lookup failure returns a fresh empty clsRow instead of Nothing, and a found row whose
    ''' Index has drifted from its position is renumbered on the way out.
    ''' </summary>
    Public Overloads ReadOnly Property Items(Index As Integer) As clsRow
        Get
            Try
                Dim Row As clsRow = Me.GridRows.Item(Index)
                If Row.Index <> Index Then Row.Index = Index
                Return Row
            Catch ex As Exception
                Return New clsRow
            End Try
        End Get
    End Property

    Public Sub BeginUpdate()
    End Sub

    Public Sub EndUpdate()
    End Sub

    Public Overloads ReadOnly Property Items() As clsGridRows
        Get
            Return GridRows
        End Get
    End Property

    ''' <summary>
    ''' Hides the vertical scrollbar and makes ResizeBody raise FrameFit; DrawBodyInternal sets the
    ''' scrollbar's visibility again on its next run.
    ''' </summary>
    Public Sub HideBorder()
        BorderLess = True
        ScrollV.Visible = False
    End Sub

    Public Sub ShowBorder()
        BorderLess = False
        ScrollV.Visible = True
    End Sub
#End Region

    Public Sub New()
        MyBase.new()

        InitializeComponent()

    End Sub

#Region "Adding content"
    ''' <summary>
    ''' Header cells are replaced, while ColWidths gets one 50-pixel placeholder per header added to
    ''' its end. With AutoColumnWidths on, MeasureColumns only widens a column, so a short header
    ''' such as "ID" keeps the 50-pixel width.
    ''' </summary>
    Public Sub SetHeader(ByVal HeaderRow() As String)
        UseHeaderRow = True

        Try
            Me.mvarHeaderRow.Cells.Clear()
            For Each Header As String In HeaderRow
                Dim C As New clsCell
                C.Text = Header
                Me.mvarHeaderRow.Cells.Add(C)
                ColWidths.Add(New SizeF(50, 10))
            Next Header
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Swaps in the given row object as the header without touching ColWidths; later changes to
    ''' that row show up on the next draw.
    ''' </summary>
    Public Sub SetHeader(ByVal HeaderRow As clsRow)
        UseHeaderRow = True
        mvarHeaderRow = HeaderRow
    End Sub


#End Region

#Region "Measuring columns and column widths"
    ''' <summary>In case default header font is changed, we remeasure the headers.</summary>
    ''' <remarks></remarks>
    Public Sub RecalcHeader()
        MeasureColumns()
    End Sub

    ''' <summary>
    ''' Same work as RecalcHeader: every column is measured again from header and rows.
    ''' </summary>
    Public Sub RecalcColumnWidths()
        MeasureColumns()
    End Sub
    ''' <summary>
    ''' Not called by RedrawGrid because we only want to measure when necessary
    ''' In testing background recalc it was about 3% of time to do this.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub MeasureColumns()
        ' The graphics object is only used to measure text, so any bitmap will do; the grid bitmap
        ' is at hand.
        Dim G As Graphics = Graphics.FromImage(GridBitmap)
        Dim NewSize As SizeF
        Dim CurrentCol As Integer = 0

        'First measure the headers
        Try
            ' Header cells are measured first, so a header text can widen its column before any
            ' row is looked at.
            If UseHeaderRow Then
                For Each Head As clsCell In Header.Cells
                    NewSize = G.MeasureString(Head.Text, Font)
                    ' A column with no width entry yet: autosize uses the measured text unless the
                    ' header text is empty, and without autosize the header's FixedWidth is used.
                    If CurrentCol >= ColWidths.Count Then 'We haven't got any measurement, so add it
                        If AutoColumnWidths = False Then
                            NewSize.Width = Head.FixedWidth
                        Else
                            If Head.Text.Length = 0 Then
                                NewSize.Width = Head.FixedWidth
                            End If
                        End If

                        ColWidths.Add(NewSize)
                    Else 'We already have a measurement for this width
                        If AutoColumnWidths Then
                            ' Records the measured header text width as the cell's FixedWidth, so
                            ' switching autosize off later starts from the header text width.
                            Head.FixedWidth = NewSize.Width
                            If NewSize.Width > ColWidths(CurrentCol).Width Then
                                ColWidths(CurrentCol) = NewSize
                            End If
                        Else 'Autolsize is off
                            NewSize.Width = Head.FixedWidth
                            ColWidths(CurrentCol) = NewSize
                        End If

                    End If
                    CurrentCol += 1
                Next
            End If
        Catch ex As Exception
            Throw ex
        End Try

        Try
            ' Every row is measured on every call, so this costs time in proportion to the total
            ' cell count.
            For Each Row As clsRow In GridRows
                CurrentCol = 0
                For Each Cell As clsCell In Row.Cells
                    If Cell IsNot Nothing Then
                        NewSize = G.MeasureString(Cell.Text, Font)
                        ' Icon cells are widened by ListIconWidth so the icon and text fit
                        ' together.
                        If Cell.HasIcon() Then NewSize.Width += ListIconWidth

                        If CurrentCol >= ColWidths.Count Then
                            If Me.AutoColumnWidths = False Then
                                NewSize.Width = Cell.FixedWidth
                            End If
                            ColWidths.Add(NewSize)
                        Else 'we already have a measurement for this width

                            ' With autosize on, widths only grow. With autosize off and a header,
                            ' row cells never change an existing width; without a header each
                            ' cell's FixedWidth overwrites it, so the last row's value wins.
                            If AutoColumnWidths Then
                                If NewSize.Width > ColWidths(CurrentCol).Width Then
                                    ColWidths(CurrentCol) = NewSize
                                End If
                            ElseIf Me.UseHeaderRow = False Then  'Autosize off, no Header
                                'If we're not using a header, we should respect the fixed widths
                                NewSize.Width = Cell.FixedWidth
                                ColWidths(CurrentCol) = NewSize
                            End If
                        End If
                    End If
                    CurrentCol += 1
                Next Cell
            Next Row
        Catch ex As Exception
            Throw ex
        End Try


        Try
            ' Each column contributes its width plus WidthPadding: widths 50 and 80 with padding
            ' 12 give 154, raised to the client width when that is larger, for example 300.
            Dim WidestRow As Single = 0
            For i As Integer = 0 To ColWidths.Count - 1
                WidestRow += ColWidths(i).Width + WidthPadding
            Next
            If WidestRow < PicDisplay.ClientSize.Width Then
                WidestRow = PicDisplay.ClientSize.Width
            End If
            GridWidthRequired = WidestRow
            G.Dispose()
        Catch ex As Exception
            Throw ex
        End Try

    End Sub
#End Region

#Region "Adding rows"
    ''' <summary>
    ''' Unlike Add, the row's Index is not set here; UpdateRowIndices renumbers all rows on the next
    ''' RedrawBody.
    ''' </summary>
    Public Function AddRowAfter(ByVal Row As clsRow, ByVal AfterRow As clsRow) As Boolean
        Try
            If Row.Key.Length > 0 Then
                GridRows.Add(Row, Row.Key, , AfterRow)
            Else
                GridRows.Add(Row, , , AfterRow)
            End If
            UpdateScrollbarMax()
            Return True
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' All the single-cell Add overloads funnel into Add(Cell, Key), which builds a one-cell row
    ''' and passes it to AddRow.
    ''' </summary>
    Public Overloads Function Add(ByVal Text As String) As clsRow
        Try
            Return Add("", Text)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Overloads Function Add(ByVal Key As String, ByVal Text As String) As clsRow
        Dim Cell As New clsCell(Text)
        Try
            Return Add(Cell, Key)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Overloads Function Add(ByVal Cell As clsCell) As clsRow
        Try
            Return Add(Cell, "")
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns the new row on success; AddRow either returns True or throws, so a duplicate key
    ''' reaches the caller as an exception.
    ''' </summary>
    Public Overloads Function Add(ByVal Cell As clsCell, ByVal Key As String) As clsRow
        Dim Row As New clsRow(Cell, Key)

        Try
            If AddRow(Row) Then
                Return Row
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

#Region "Add row overloads"
    Public Function AddRow(ByVal Row As clsRow) As Boolean
        Try
            Return Add(Row, CellAlignment.None)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Every added row gets this DefaultAlignment, and AddRow always passes None, so cells then
    ''' inherit their column's header alignment in DrawRow.
    ''' </summary>
    Public Overloads Function Add(ByVal Row As clsRow, ByVal Alignment As CellAlignment) As Boolean
        Try
            Row.DefaultAlignment = Alignment
            ' Rows still on the default grid background take this control's background, so a
            ' changed BackColor shows on newly added rows.
            If Row.BG = modGridGlobals.clr_GridBG Then Row.BG = Me.BodyBG

            ' Keyed rows are rejected with "Key already present" when the collection refuses the
            ' key; unkeyed failures report the first cell's text.
            If Row.Key.Length > 0 Then
                If GridRows.Add(Row, Row.Key) = False Then
                    Throw New Exception("Key already present")
                End If
            Else
                If GridRows.Add(Row) = False Then Throw New Exception("Failed to add row to list: " & Row.Cells(0).Text)
            End If

            ' Assumes the collection appends at the end, so the new row's Index is the last
            ' position.
            Row.Index = GridRows.Count() - 1

            UpdateScrollbarMax()
            Return True
        Catch ex As Exception
            Throw ex
        End Try
    End Function
#End Region

#End Region

#Region "Removing Rows"
    ''' <summary>
    ''' Any exception during removal is reported as False. Nothing is redrawn; only the scrollbar
    ''' range is updated.
    ''' </summary>
    Public Function DeleteRow(ByVal R As clsRow) As Boolean
        Try
            If GridRows.Remove(R) Then
                UpdateScrollbarMax()
                Return True
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Missing keys return False without touching the collection.
    ''' </summary>
    Public Function DeleteRow(ByVal Key As String) As Boolean
        If GridRows.ContainsKey(Key) Then
            Dim Row As clsRow = GridRows.ByKey(Key)
            Return DeleteRow(Row)
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Row numbers outside the list return False.
    ''' </summary>
    Public Function DeleteRow(ByVal RowNum As Integer) As Boolean
        If RowNum >= 0 And RowNum < GridRows.Count Then
            Dim Row As clsRow = GridRows.Item(RowNum)
            Return DeleteRow(Row)
        Else
            Return False
        End If
    End Function

    Public Sub RemoveByKey(ByVal Key As String)
        DeleteRowByKey(Key)
    End Sub
    ''' <summary>
    ''' Does nothing when the key is absent; otherwise removes by key and updates the scrollbar
    ''' range without a redraw.
    ''' </summary>
    Public Sub DeleteRowByKey(ByVal Key As String)
        If GridRows.Contains(Key) Then
            GridRows.Remove(Key)
            UpdateScrollbarMax()
        End If
    End Sub

    ''' <summary>
    ''' Maximum is row count minus (VisibleRows - LargeChange) plus 1, floored at 0; with 50 rows,
    ''' 10 visible and a LargeChange of 10 it becomes 51. Skipped while updates are suppressed, and
    ''' any scrollbar exception is ignored.
    ''' </summary>
    Private Sub UpdateScrollbarMax()
        If Suppressed() Then Return

        Try
            Dim NewMax As Integer = GridRows.Count() - (VisibleRows - Me.ScrollV.LargeChange) + 1
            If NewMax <= 0 Then NewMax = 0
            Me.ScrollV.Maximum = NewMax
            ScrollV.Invalidate()
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "Measuring Rows"
    ''' <summary>
    ''' Clears rows, header cells and all column widths and forgets both the focused index and its
    ''' backup, leaving an empty control with no columns. Without WithRedraw only the scrollbar
    ''' range is refreshed.
    ''' </summary>
    Public Sub ClearAll(Optional WithRedraw As Boolean = False)
        GridRows.Clear()
        Header.Cells.Clear()
        Me.ColWidths.Clear()

        mvarFocusedIndex = -1
        FocusedRowIndexBackup = -1

        CanvasXLoc = 0

        If WithRedraw Then
            DrawGrid()
        Else
            UpdateScrollbarMax()
        End If
    End Sub

    ''' <summary>
    ''' Keeps the header and column widths; only rows and focus are cleared and the view is scrolled
    ''' back to the left.
    ''' </summary>
    Public Sub ClearRows(Optional WithRedraw As Boolean = False)
        GridRows.Clear()
        mvarFocusedIndex = -1
        CanvasXLoc = 0
        If WithRedraw Then
            DrawGrid()
        Else
            UpdateScrollbarMax()
        End If
    End Sub
#End Region

#Region "Resizing"

    'Sets the header bitmap to the header height, necessary after loading column widths and size changes
    Private Sub ResizeHeader()
        ' Width is GridWidthRequired but never less than the client width; any failure leaves a
        ' 50x50 bitmap, whose height then becomes the reported header height.
        Try
            Dim NewHeight As Integer = GetRequiredHeaderHeight()
            Dim NewWidth As Integer = GridWidthRequired
            If NewWidth < PicDisplay.ClientSize.Width Then NewWidth = PicDisplay.ClientSize.Width
            HeaderBitmap.Dispose()
            HeaderBitmap = New Bitmap(NewWidth, NewHeight)

        Catch ex As Exception
            HeaderBitmap = New Bitmap(50, 50)
        End Try
    End Sub

    'Sets the body bitmap to the correct size
    Private Sub ResizeBody()
        ' The body bitmap is exactly GridWidthRequired by the body height; sizes below 1 pixel
        ' become a 1x1 bitmap.
        Try
            Dim NewHeight As Integer = GetRequiredBodyHeight()
            Dim NewWidth As Integer = GridWidthRequired


            VisibleRows = CalcVisibleRows()
            Try
                GridBitmap.Dispose()
                If NewHeight < 1 Or NewWidth < 1 Then
                    GridBitmap = New Bitmap(1, 1)
                Else
                    GridBitmap = New Bitmap(NewWidth, NewHeight)
                End If
            Catch ex As Exception
                GridBitmap = New Bitmap(50, 50)
            End Try


            ' The horizontal scrollbar and its panel appear only when the body is wider than the
            ' visible area.
            If GridBitmap.Width > PicDisplay.ClientSize.Width Then
                tlpBottom.Visible = True
                ScrollH.Visible = True
            Else
                tlpBottom.Visible = False
                ScrollH.Visible = False
            End If

            ' A borderless list asks its host for room: an empty body still reserves one row,
            ' otherwise the full body height is reported.
            If BorderLess Then
                If GridBitmap.Height < RowHeight() Then
                    RaiseEvent FrameFit(HeaderHeight() + RowHeight(), GridBitmap.Width)
                Else
                    RaiseEvent FrameFit(HeaderHeight() + GridBitmap.Height, GridBitmap.Width)
                End If

            End If
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region "Draw grid"
    ''' <summary>
    ''' Rows that fit below the header; for example 200 pixels with a 19-pixel header and 17-pixel
    ''' rows gives 181 \ 17 = 10. If the division throws, 1 is used.
    ''' </summary>
    Private Function CalcVisibleRows() As Integer
        Dim V As Integer
        Dim Available As Integer = PicDisplay.ClientSize.Height
        If UseHeaderRow Then Available -= HeaderHeight()
        Try
            V = Available \ RowHeight()
        Catch ex As Exception
            V = 1
        End Try

        Return V
    End Function

    ''' <summary>
    ''' Draws only the rows currently in view into the body bitmap; PaintGrid later copies the
    ''' bitmap to the screen.
    ''' </summary>
    Private Sub DrawBodyInternal()
        'First, clear out any traces of weirdness
        If GridRows.Count() = 0 Then
            mvarFocusedIndex = -1
            SelectedItems.Clear()
        End If

        'Do we need to resize?
        If BodyResizeRequired() Then ResizeBody()
        ' Recomputed after a possible resize so the later clamping uses the current area.
        VisibleRows = CalcVisibleRows()

        'At this point, the scrollbar's max value could be silly, so it's checked for that
        '---------------------------------------------------------------------------------
        If VisibleRows > GridRows.Count() Then
            ' The vertical bar is hidden only when there is room for more rows than exist; an
            ' exact fit keeps it visible.
            ScrollV.Visible = False
        Else
            ScrollV.Visible = True
        End If

        'The scroll value will be the index of the top-most row
        CalcTopRowIndex(ScrollV.Value)
        ' The bar's value is turned into TopRowIndex before drawing, and its range is refreshed
        ' from the current row count.
        UpdateScrollbarMax()

        'We paint the body to this graphics object
        '-----------------------------------------
        Try
            Dim G As Graphics = Graphics.FromImage(GridBitmap)
            G.Clear(Me.BodyBG)

            If Me.Count() = 0 Then
                G.Dispose()
                Return
            End If

            PicDisplay.SuspendLayout()

            'Now let's start drawing the rows ---------------------------
            Dim ToDraw As Integer = VisibleRows

            ' Clamps the top row so the last screen is full: with 50 rows, 10 visible and a top of
            ' 45, the top becomes 40 and rows 40 to 49 are drawn. When every row fits, drawing
            ' starts at row 0.
            If ToDraw >= GridRows.Count() Then 'There are fewer rows than visible, draw them all
                ToDraw = GridRows.Count()
                TopRowIndex = 0
            ElseIf TopRowIndex + ToDraw >= GridRows.Count() Then 'There are more rows, but we scrolled below the end
                TopRowIndex = GridRows.Count() - ToDraw
            End If

            ' A failure on one row is swallowed so the remaining rows are still drawn.
            For i = 0 To ToDraw - 1
                Try
                    DrawRow(G, i, GridRows.Item(i + TopRowIndex))
                Catch ex As Exception
                End Try
            Next i

            G.Dispose()
            PicDisplay.ResumeLayout()

        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
            PicDisplay.ResumeLayout()
        End Try
    End Sub

    ''' <summary>
    ''' Follows the parent's font whenever its size or name differs from the list's font; style
    ''' differences alone are not picked up.
    ''' </summary>
    Private Sub GetFontIfNeeded()
        Try
            If Me.Parent IsNot Nothing Then
                If Me.Parent.Font.Size <> Me.Font.Size Then
                    Me.Font = Me.Parent.Font
                ElseIf Me.Parent.Font.Name <> Me.Font.Name Then
                    Me.Font = Me.Parent.Font
                End If
            End If
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Client height minus the header height when a header is used.
    ''' </summary>
    Private Function GetRequiredBodyHeight() As Integer
        Dim AvailHeight As Integer = PicDisplay.ClientSize.Height

        If UseHeaderRow Then AvailHeight -= HeaderHeight()

        Return AvailHeight

    End Function

    ''' <summary>
    ''' Indexes outside the rows are ignored. The row's selection is flipped, focus moves to it
    ''' without selecting, SelectedIndexChanged is raised and the body is redrawn.
    ''' </summary>
    Private Sub ToggleRowAndFocus(RowIndex As Integer, WithDeselect As Boolean)
        If RowIndex < 0 Or RowIndex >= GridRows.Count Then Return
        Try
            If WithDeselect Then DeselectAll(False)
            ToggleRow(RowIndex)
            FocusRow(GridRows.ByIndex(RowIndex), False)

            RaiseEvent SelectedIndexChanged(Me, New EventArgs)

            RedrawBody()
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub

#Region "Locating rows"
    Public Function GetItemAt(Y As Integer) As clsRow
        Return GetItemAt(0, Y)
    End Function

    ''' <summary>
    ''' X is not used; the row comes from Y alone, and Nothing is returned when Y is outside the
    ''' rows.
    ''' </summary>
    Public Function GetItemAt(X As Integer, Y As Integer) As clsRow
        Dim RowNum As Integer = RowIndexAt(Y, False)
        RowNum = IsValidRow(RowNum)

        If RowNum < 0 Then
            Return Nothing
        Else
            Return GridRows.Item(RowNum)
        End If
    End Function


    ''' <summary>
    ''' Y is in PicDisplay coordinates. With a 19-pixel header, 17-pixel rows and the body painted
    ''' at 20, Y=60 gives (41 - 8.5 - 2) / 17 = 1.79, rounded to 2, which is row 2 of the view plus
    ''' TopRowIndex. The result can fall outside the rows unless ValidOnly clamps it.
    ''' </summary>
    Public Function RowIndexAt(ByVal Y As Integer, Optional ByVal ValidOnly As Boolean = False) As Integer

        Dim EstimatedRow As Integer = ((Y - HeaderHeight()) - (RowHeight() / 2) - 2) / RowHeight()
        ' Corrects for where PaintGrid last placed the body bitmap; with the body just below the
        ' header this rounds to 0.
        Dim DrawStartIndex As Integer = (BitmapY - HeaderHeight()) / RowHeight()
        Dim R As Integer = EstimatedRow - DrawStartIndex + TopRowIndex

        If ValidOnly Then R = RestrictToValid(R)

        Return R

    End Function

    Public Function RowIndexAt_ValidOnly(ByVal Y As Integer) As Integer
        Return RowIndexAt(Y, True)
    End Function

#End Region

#Region "Selecting and Toggling rows"
    ''' <summary>
    ''' Selects the row under the point and returns its index, or -1 when no row is there.
    ''' </summary>
    Private Function SelectRowAt(ByVal Location As Point) As Integer
        Dim Idx As Integer = RowIndexAt(Location.Y)

        Idx = IsValidRow(Idx)

        If Idx >= 0 Then GridRows.Item(Idx).Selected = True
        Return Idx
    End Function

    ''' <summary>
    ''' Flips the selection of the row under the point and returns its index, or -1 when none is
    ''' there.
    ''' </summary>
    Private Function ToggleRowAt(ByVal Location As Point) As Integer
        Dim Idx As Integer = RowIndexAt(Location.Y)
        Idx = IsValidRow(Idx)

        ToggleRow(Idx)

        Return Idx
    End Function

    ''' <summary>
    ''' Negative indexes are ignored; indexes at or past the end are not checked here.
    ''' </summary>
    Private Sub ToggleRow(ByVal RowIndex As Integer)
        If RowIndex < 0 Then Return

        If GridRows.Item(RowIndex).Selected Then
            GridRows.Item(RowIndex).Selected = False
        Else
            GridRows.Item(RowIndex).Selected = True
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Composites the body and header bitmaps onto PicDisplay's background image and refreshes the
    ''' screen; it draws no rows itself.
    ''' </summary>
    Private Sub PaintGrid()
        Try
            CreateBackgroundIfNeeded()
            Dim G As Graphics = Graphics.FromImage(PicDisplay.BackgroundImage)
            G.Clear(BodyBG)

            'Calculate the point to begin printing the body
            '----------------------------------------------
            Dim DestY As Integer = 0
            ' The body starts one pixel below the header.
            If UseHeaderRow Then DestY = HeaderHeight() + 1

            'Calculate the X position on the canvas
            '--------------------------------------
            Dim DestX As Integer = 0
            If GridBitmap.Width > PicDisplay.ClientSize.Width Then
                Dim Diff As Integer = GridBitmap.Width - PicDisplay.ClientSize.Width
                ' ScrollH.Minimum is set to 1 in SJList_Load, so a value of 1 is the left
                ' edge.
                If ScrollH.Value = 1 Then
                    DestX = 0 'We're at the left edge, which is x=0
                Else
                    ' The offset is a whole percentage of the overflow: body 900 wide in a
                    ' 600-wide view gives 300 overflow, and a value of 50 out of RealMax 100 is
                    ' 50%, so the body is drawn at X = -150.
                    Dim Percentage As Integer = ScrollH.Value / ScrollH.RealMax * 100
                    Dim Offset As Single = (Diff / 100) * Percentage
                    DestX = -Offset
                End If
            Else
                DestX = 0
                ' Setting the value would otherwise fire ScrollH_ValueChanged and call back into
                ' PaintGrid.
                SuppressUpdate()
                ScrollH.Value = 1
                ResumeUpdate()
            End If
            CanvasXLoc = DestX

            'Draw the grid
            '-------------
            G.DrawImage(GridBitmap, CanvasXLoc, DestY)


            ' Stored so RowIndexAt knows where the rows were put on screen.
            BitmapY = DestY 'Remember this from last time, used for calculating RowIndexAt()
            ' The header is drawn last and shares the body's horizontal offset so columns stay
            ' aligned.
            If UseHeaderRow Then G.DrawImage(HeaderBitmap, DestX, 0)

            G.Dispose()

            PicDisplay.Refresh()

            ScrollV.Refresh()
            ScrollH.Refresh()

        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub


    ''' <summary>
    ''' Paints one row into the body bitmap at slot ListIndex of the view, walking cells left to
    ''' right with X as the running pen position.
    ''' </summary>
    Private Sub DrawRow(ByVal G As Graphics, ByVal ListIndex As Integer, ByVal Row As clsRow)



        Try
            Dim T As String = ""

            ' Holds the current icon scaled to the row height; the same image is reused for
            ' further cells in this row with the same icon name.
            Dim BuildIcon As New Bitmap(RowHeight() - 2, RowHeight - 1)

            Dim IconName As String = ""

            Dim BaseFont As Font = Font
            Dim vFont As Font = Font

            ' Transparent lists draw text without anti-aliasing; opaque lists use ClearType.
            If Transparent Then
                G.TextRenderingHint = Drawing.Text.TextRenderingHint.SingleBitPerPixelGridFit
            Else
                G.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            End If
            G.SmoothingMode = Drawing.Drawing2D.SmoothingMode.AntiAlias

            Dim Offset As Single
            Dim CalloutEnd As Single

            Dim X As Single = 0

            ' Rows are placed by their slot in the view, not by their index in the list.
            Dim Y As Single = RowHeight() * ListIndex
            Dim ColWidth As Single
            Dim CurrentCol As Integer = 0

            Dim RowBGColor As Color = Row.BG
            Dim RowFGColor As Color = Row.FG

            ' A row with no colours of its own uses the control's colours; selected rows are
            ' overridden with the highlight pair, which depends on whether the control has focus.
            If RowBGColor = Nothing Then RowBGColor = BackColor
            If RowFGColor = Nothing Then RowFGColor = ForeColor

            If Row.Selected Then
                RowBGColor = HighlightBG
                RowFGColor = HighlightFG
            Else
                If RowBGColor = Nothing Then RowBGColor = BodyBG
                If RowFGColor = Nothing Then RowFGColor = BodyFG
            End If
            Dim RowBG As New SolidBrush(RowBGColor)
            Dim RowFG As New SolidBrush(RowFGColor)
            Dim CellBG As New SolidBrush(RowBGColor)

            ' Three translucent copies of the row background (alpha 100, 170 and 230) make the
            ' fade strip drawn over text cut off at a column's right edge.
            Dim Callout1 As New SolidBrush(Color.FromArgb(100, RowBGColor))
            Dim Callout2 As New SolidBrush(Color.FromArgb(170, RowBGColor))
            Dim Callout3 As New SolidBrush(Color.FromArgb(230, RowBGColor))

            Dim ThisCallout1 As SolidBrush = Callout1
            Dim ThisCallout2 As SolidBrush = Callout2
            Dim ThisCallout3 As SolidBrush = Callout3

            Dim CellFG As SolidBrush = RowFG
            Dim FocusPen As New Pen(Me.FocusFrameColor, 1)
            FocusPen.DashStyle = Drawing2D.DashStyle.Dot

            Dim BGRect As New Rectangle(0, Y, GridBitmap.Width - 1, RowHeight() - 1)
            G.FillRectangle(RowBG, BGRect)

            ' Bounds are in body-bitmap coordinates for the view slot, not list or screen
            ' coordinates.
            Row.Bounds = BGRect

            Dim TextShift As Single = 0
            Dim CurrentWidth As Single = 0
            If Row.RowFont IsNot Nothing Then
                BaseFont = Row.RowFont
            Else
                BaseFont = Font
            End If

            For Each Cell As clsCell In Row.Cells
                If Cell IsNot Nothing Then
                    TextShift = 0
                    ' A cell with no alignment inherits its column's header alignment, or the row
                    ' default when there is no header cell for it; the chosen value is written
                    ' into the cell.
                    If Cell.Alignment = CellAlignment.None Then
                        If UseHeaderRow And Header.Cells.Count > CurrentCol Then
                            Cell.Alignment = Header.Cells(CurrentCol).Alignment
                        Else
                            Cell.Alignment = Row.DefaultAlignment
                        End If
                    End If

                    T = Cell.Text
                    ' Moves the pen past the left half of the column padding.
                    X += WidthPadding / 2

                    If Cell.HasIcon() Then
                        If Cell.Icon IsNot Nothing Then
                            ' The icon image is only rebuilt when the icon name changes from the
                            ' previous icon cell in this row.
                            If Cell.IconName <> IconName Then
                                Dim GNew As Graphics = Graphics.FromImage(BuildIcon)
                                GNew.DrawImage(Cell.Icon, 0, CSng(RowPadding / 2), BuildIcon.Width, BuildIcon.Height)
                                GNew.Dispose()
                                IconName = Cell.IconName
                            End If
                            ' The icon width plus 2 pixels pushes the text right of the icon and
                            ' is added to the measured width.
                            TextShift = BuildIcon.Width + 2
                        Else
                            cLog.Add("icon " & Cell.IconName & " is not in the resource file.")
                        End If
                    End If



                    If Cell.Font IsNot Nothing Then
                        vFont = Cell.Font
                    Else
                        vFont = BaseFont
                    End If

                    CurrentWidth = G.MeasureString(T, vFont).Width + TextShift
                    ' Cells beyond the measured columns are not painted.
                    If CurrentCol < ColWidths.Count Then
                        ColWidth = ColWidths(CurrentCol).Width
                        ' Selected rows keep one text colour across all cells; only unselected
                        ' rows honour a cell's own colour.
                        If Me.AllowSelectableRows And Row.Selected Then
                            CellFG = RowFG
                        Else
                            If Cell.FG = Nothing Then
                                CellFG = RowFG
                            Else
                                CellFG = New SolidBrush(Cell.FG)
                            End If
                        End If


                        ' A cell background is only painted when the list is opaque, but the fade
                        ' strip still takes on the cell's colour.
                        If Cell.BG <> Nothing Then
                            ThisCallout1 = New SolidBrush(Color.FromArgb(100, Cell.BG))
                            ThisCallout2 = New SolidBrush(Color.FromArgb(170, Cell.BG))
                            ThisCallout3 = New SolidBrush(Color.FromArgb(230, Cell.BG))

                            If Transparent = False Then 'Only draw background if we're not using transparency
                                CellBG.Dispose()
                                CellBG = New SolidBrush(Cell.BG)
                                G.FillRectangle(CellBG, X, Y, ColWidth, RowHeight() - 1)
                            End If
                        Else
                            ' Repaints from this column's left padding to the right edge with the
                            ' row background, covering any text the previous cell drew past its
                            ' column.
                            G.FillRectangle(RowBG, CSng(X - WidthPadding / 2), Y, CSng(GridBitmap.Width - (X + WidthPadding / 2)), RowHeight() - 1)
                            ThisCallout1 = Callout1
                            ThisCallout2 = Callout2
                            ThisCallout3 = Callout3
                        End If

                        ' Alignment is only applied when the text fits; wider text starts at the
                        ' column's left edge.
                        If CurrentWidth < ColWidth Then
                            Offset = GetOffset(CurrentCol, CurrentWidth, Cell.Alignment)
                        Else 'No point aligning if text is too wide
                            Offset = Nothing
                        End If

                        If Cell.HasIcon() Then
                            G.DrawImage(BuildIcon, X + Offset + 1, Y)
                        End If

                        G.DrawString(T, vFont, CellFG, X + Offset + TextShift, Y + (RowPadding / 2))

                        'Right hand side callout
                        If AutoColumnWidths = False And CurrentWidth > ColWidth Then
                            ' The fade strip ends where the next column's text starts: with X at
                            ' 6, width 50 and padding 12 it ends at 68, with strips at 59, 62 and
                            ' 65. It is drawn only when autosize is off.
                            CalloutEnd = X + ColWidths(CurrentCol).Width + WidthPadding
                            G.FillRectangle(ThisCallout1, CalloutEnd - 9, Y, 3, RowHeight() - 1)
                            G.FillRectangle(ThisCallout2, CalloutEnd - 6, Y, 3, RowHeight() - 1)
                            G.FillRectangle(ThisCallout3, CalloutEnd - 3, Y, 3, RowHeight() - 1)
                        End If

                        ' Brushes made for this cell alone are freed once it is drawn.
                        If CellFG IsNot RowFG Then CellFG.Dispose()
                        If ThisCallout1 IsNot Callout1 Then
                            ThisCallout1.Dispose()
                            ThisCallout2.Dispose()
                            ThisCallout3.Dispose()
                        End If
                    End If


                    ' Advances past this column's width and the right half of its padding.
                    X = X + ColWidth + (WidthPadding / 2)
                End If

                CurrentCol += 1 'Will stay synce with Cells collection
            Next

            ' Clears everything right of the last cell so text from the final column cannot spill
            ' into the empty area.
            If Transparent = False Then
                G.FillRectangle(RowBG, CSng(X - WidthPadding / 2), Y, CSng(GridBitmap.Width - (X + WidthPadding / 2)), RowHeight() - 1)
            End If

            'Draw a focus rectangle if we want
            '---------------------------------
            If (AllowSelectableRows AndAlso ListIndex + TopRowIndex = mvarFocusedIndex) Then
                ' The dotted focus frame spans the whole row or only the first column, and only
                ' when the row in this slot is the focused one.
                If FullRowSelect Then
                    G.DrawRectangle(FocusPen, 0, Y, GridBitmap.Width - 1, RowHeight() - 1)
                Else
                    Try
                        G.DrawRectangle(FocusPen, 0, Y, ColWidths(0).Width, RowHeight() - 1)
                    Catch ex As Exception
                        cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
                    End Try

                End If
            End If

            BuildIcon.Dispose()
            RowBG.Dispose()
            RowFG.Dispose()
            CellBG.Dispose()
            Callout1.Dispose()
            Callout2.Dispose()
            Callout3.Dispose()
            FocusPen.Dispose()

        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' One row height plus 2 pixels with a header, otherwise 0; for a 17-pixel row that gives 19.
    ''' </summary>
    Private Function GetRequiredHeaderHeight() As Integer
        Dim HeaderHeight As Integer = 0

        If UseHeaderRow Then HeaderHeight += RowHeight() + 2
        Return HeaderHeight
    End Function

#Region "Focus and selection shortcuts for programmatic use"

    ''' <summary>
    ''' Ignored when rows are not selectable or the index is outside the rows; it does not redraw or
    ''' raise an event.
    ''' </summary>
    Public Sub SelectRow(ByVal RowIndex As Integer)
        Try
            If AllowSelectableRows = False Then Return
            If RowIndex >= 0 And RowIndex < GridRows.Count() Then GridRows.Item(RowIndex).Selected = True
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' A key lookup failure is logged rather than thrown.
    ''' </summary>
    Public Sub FocusRowByKey(ByVal Key As String, Optional ByVal WithSelect As Boolean = True)
        Try
            Dim R As clsRow = GridRows.ByKey(Key)
            FocusRow(R, WithSelect)
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    Public Sub FocusRowByID(ByVal ID As Integer, Optional ByVal WithSelect As Boolean = True)
        Try
            Dim R As clsRow = GridRows.ByID(ID)
            FocusRow(R, WithSelect)
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Focus is stored as the row's Index, so the row must belong to this list with a current
    ''' Index. Nothing is redrawn.
    ''' </summary>
    Public Sub FocusRow(ByVal R As clsRow, Optional ByVal WithSelect As Boolean = True)
        mvarFocusedIndex = R.Index

        If WithSelect Then
            Try : R.Selected = True
            Catch ex As Exception
                cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
        End If

    End Sub

#End Region

#Region "Entry point for public calls - the only one!"
    ''' <summary>
    ''' Restores the focused index from the StoreFocused backup and redraws without sorting.
    ''' </summary>
    Public Sub DrawGrid(ByVal RestoreFocused As Boolean)
        If RestoreFocused Then
            mvarFocusedIndex = FocusedRowIndexBackup
        End If
        RedrawNoSort()
    End Sub
    ''' <summary>
    ''' The normal redraw entry: sorts first when the row collection flags it, then measures and
    ''' draws everything.
    ''' </summary>
    Public Sub DrawGrid()
        If GridRows.NeedsSort Then
            Sort()
        End If
        RedrawNoSort()
    End Sub

    ''' <summary>
    ''' Columns are measured before anything is drawn, because both bitmaps are sized from
    ''' GridWidthRequired.
    ''' </summary>
    Private Sub RedrawNoSort()
        MeasureColumns()

        If UseHeaderRow Then DrawHeader() 'Need to draw Header before Body, because Body calculates VisibleRows
        RedrawBody()
    End Sub
#End Region

    ''' <summary>
    ''' The header bitmap is recreated whenever its height differs from one row plus 2 or its width
    ''' differs from the required grid width.
    ''' </summary>
    Private Function HeaderResizeRequired() As Boolean
        'Check if we need to resize the header. If not mark it to not be recalculated
        ' --------------------------------------------------------------------------
        If HeaderBitmap Is Nothing Then Return True
        If (HeaderBitmap.Height <> GetRequiredHeaderHeight()) Or (HeaderBitmap.Width <> GridWidthRequired) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' The body bitmap is recreated whenever its size differs from the available body height or the
    ''' required grid width.
    ''' </summary>
    Private Function BodyResizeRequired() As Boolean
        'Check if we need to resize the body. If not, mark it to not be recalculated
        ' --------------------------------------------------------------------------
        If GridBitmap Is Nothing Then Return True
        If (GridBitmap.Height <> GetRequiredBodyHeight()) Or (GridBitmap.Width <> GridWidthRequired) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Draws all header cells into the header bitmap; PaintGrid composites it later.
    ''' </summary>
    Private Sub DrawHeader()
        GetFontIfNeeded()

        'First, resize header if needed
        '------------------------------
        If HeaderResizeRequired() Then ResizeHeader()

        'Now draw it
        '-----------
        Dim Cellcontents As String
        Try
            Dim G As Graphics = Graphics.FromImage(HeaderBitmap)

            Dim HeaderTop As New Pen(Color.Gray, 1)
            Dim HeaderDown As New Pen(Color.LightGray, 1)

            Dim BaseFont As Font = Font
            Dim vFont As Font = Font
            If Header.RowFont IsNot Nothing Then BaseFont = Header.RowFont

            If Transparent Then
                G.TextRenderingHint = Drawing.Text.TextRenderingHint.SingleBitPerPixelGridFit
            Else
                G.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAliasGridFit
            End If
            G.SmoothingMode = Drawing.Drawing2D.SmoothingMode.HighQuality
            G.Clear(HeaderBG)

            Dim X As Single = 0
            Dim Y As Single = 1

            Dim Offset As Integer
            Dim CurrentCol As Integer = 0

            For Each Cell As clsCell In Header.Cells
                If Cell.Font IsNot Nothing Then
                    vFont = Cell.Font
                Else
                    vFont = BaseFont
                End If

                If Cell.Alignment = CellAlignment.None Then Cell.Alignment = Header.DefaultAlignment

                Cellcontents = Cell.Text

                ' Each cell first repaints from its left edge to the bitmap's right edge, covering
                ' any text the previous header cell drew past its column.
                G.FillRectangle(HeaderBGBrush, X, Y, HeaderBitmap.Width - X, HeaderHeight)

                ' Offset is computed from the measured text width, whether or not the text fits
                ' the column.
                Offset = GetOffset(CurrentCol, G.MeasureString(Cellcontents, vFont).Width, Cell.Alignment)

                X = X + (WidthPadding / 2)
                G.DrawString(Cellcontents, vFont, HeaderFGBrush, X + Offset, Y + (RowPadding / 2))

                X += ColWidths(CurrentCol).Width + (WidthPadding / 2)
                ' Each column ends with a two-pixel splitter, gray then light gray, which
                ' MouseOnSplitter finds within 3 pixels.
                G.DrawLine(HeaderTop, X, Y, X, Y + RowHeight())
                G.DrawLine(HeaderDown, X + 1, Y, X + 1, Y + RowHeight())

                CurrentCol += 1
            Next
            ' Clears the area right of the last column.
            G.FillRectangle(HeaderBGBrush, X, Y, HeaderBitmap.Width - X, HeaderHeight)

            HeaderTop.Dispose()
            HeaderDown.Dispose()
            G.Dispose()
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Right alignment returns the spare width and centring half of it: a column 80 wide with text
    ''' 30 wide gives 50 right-aligned and 25 centred; Left and None give 0.
    ''' </summary>
    Private Function GetOffset(ByVal Col As Integer, ByVal TextWidth As Integer, ByVal Align As CellAlignment) As Integer
        If Align = modGridGlobals.CellAlignment.Left Or Align = modGridGlobals.CellAlignment.None Then
            Return 0
        ElseIf Align = modGridGlobals.CellAlignment.Right Then
            Return ColWidths.Item(Col).Width - TextWidth
        Else
            Return ((ColWidths.Item(Col).Width - TextWidth) / 2)
        End If
    End Function

    ''' <summary>
    ''' Fills both bitmaps with their background colours.
    ''' </summary>
    Private Sub ClearBGandHG()
        Try
            Dim G As Graphics = Graphics.FromImage(HeaderBitmap)
            G.Clear(Me.HeaderBG)
            G.Dispose()

            G = Graphics.FromImage(GridBitmap)
            G.Clear(Me.BodyBG)
            G.Dispose()
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' PicDisplay's background image is rebuilt to match its client size; a zero-sized client or
    ''' any failure gets a 50x50 image instead.
    ''' </summary>
    Private Sub CreateBackgroundIfNeeded()
        Try
            Dim ResizeNeeded As Boolean = False
            If PicDisplay.BackgroundImage Is Nothing Then
                ResizeNeeded = True
            ElseIf PicDisplay.BackgroundImage.Width <> PicDisplay.ClientSize.Width Then
                ResizeNeeded = True
            ElseIf PicDisplay.BackgroundImage.Height <> PicDisplay.ClientSize.Height Then
                ResizeNeeded = True
            End If

            If ResizeNeeded Then
                If PicDisplay.BackgroundImage IsNot Nothing Then PicDisplay.BackgroundImage.Dispose()
                If PicDisplay.ClientSize.Width < 1 Or PicDisplay.ClientSize.Height < 1 Then
                    PicDisplay.BackgroundImage = New Bitmap(50, 50)
                Else
                    PicDisplay.BackgroundImage = New Bitmap(PicDisplay.ClientSize.Width, PicDisplay.ClientSize.Height)
                End If
            End If
        Catch ex As Exception
            PicDisplay.BackgroundImage = New Bitmap(50, 50)
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub
#End Region

#Region "Sorting"
    ''' <summary>
    ''' Only records the sort; the rows are reordered on the next DrawGrid or Sort call.
    ''' </summary>
    Public Sub SetupSort(ByVal ColNum As Integer, ByVal Order As SortOrder)
        CurrentSortCol = ColNum
        CurrentSort = Order
        KeepSorted = True
        GridRows.NeedsSort = True
    End Sub

    ''' <summary>
    ''' Copies rows to an array, sorts it with clsRowComparer, then empties the collection and adds
    ''' the rows back in the new order.
    ''' </summary>
    Private Sub SortRowsOnColumn(ByVal ColNum As Integer, ByVal Order As SortOrder)
        Dim SortedList(GridRows.Count() - 1) As clsRow
        Dim RowComparer As clsRowComparer

        'Copy rows to an array
        For i As Integer = 0 To GridRows.Count() - 1 : SortedList(i) = GridRows.Item(i) : Next

        'Create comparer object
        RowComparer = New clsRowComparer()
        RowComparer.SortOrder = Order
        RowComparer.SortCol = ColNum

        'Sort array
        Try : Array.Sort(SortedList, RowComparer)
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try

        'Add back to GridRows
        GridRows.Clear()
        GridRows.SuppressUpdate()
        ' Going back through AddRow sets each row's Index again, resets its DefaultAlignment to
        ' None and re-applies the default background rule; a duplicate key would throw here.
        For Each Row As clsRow In SortedList : Me.AddRow(Row) : Next
        GridRows.ClearSuppressCount()
        ' Indexes are renumbered to match the new order, and the sort flag is cleared so DrawGrid
        ' will not sort again until it is set.
        GridRows.RenumberRows()
        GridRows.NeedsSort = False
    End Sub

    ''' <summary>
    ''' Sorts only when SetupSort has been called and the first row has at least as many cells as
    ''' the sort column number.
    ''' </summary>
    Public Sub Sort()
        If KeepSorted Then
            If GridRows.Count() > 0 AndAlso GridRows.Item(0).Cells.Count >= CurrentSortCol Then
                SortRowsOnColumn(CurrentSortCol, CurrentSort)
            End If
        End If
    End Sub

#End Region

#Region "Mouse direction"
    ''' <summary>
    ''' Returns the column whose right edge lies within 3 pixels of the pointer, or -1 below the
    ''' header. Columns 50 and 80 wide with padding 12 have edges at 62 and 154, so X=60 or X=64
    ''' both find splitter 0.
    ''' </summary>
    Private Function MouseOnSplitter(ByVal MouseLoc As Point) As Integer
        If MouseLoc.Y > HeaderHeight() Then Return -1

        Dim Scan As Integer = -1
        Dim CurColumn As Integer = ColIndexAt(MouseLoc.X)

        If CurColumn >= 0 Then
            Dim CurPixelX As Integer = CanvasXLoc
            For i As Integer = 0 To CurColumn
                CurPixelX += ColWidths.Item(i).Width + WidthPadding
                If MouseLoc.X >= CurPixelX - 3 And MouseLoc.X <= CurPixelX + 3 Then 'We've found the splitter
                    Scan = i
                    Exit For
                End If
            Next
        End If

        Return Scan
    End Function

    ''' <summary>
    ''' Screen X of the right edge of the given column, using the same width-plus-padding steps as
    ''' ColIndexAt.
    ''' </summary>
    Private Function GetSplitterLoc(ByVal SplitterNumber As Integer) As Integer
        Dim CurPixelX As Integer = CanvasXLoc
        For i As Integer = 0 To SplitterNumber
            CurPixelX += ColWidths.Item(i).Width + WidthPadding
        Next
        Return CurPixelX
    End Function
#End Region

#Region "Private Scroll routines"
    ''' <summary>
    ''' Every scrollbar change recomputes the top row and redraws the body.
    ''' </summary>
    Private Sub ScrollV_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ScrollV.ValueChanged
        CalcTopRowIndex(ScrollV.Value)
        RedrawBody()
    End Sub

    ''' <summary>
    ''' The bar value becomes the top row, pulled back near the end: with 50 rows, 10 visible and
    ''' value 45 it becomes 41, and negatives become 0. DrawBodyInternal clamps it again when
    ''' drawing.
    ''' </summary>
    Private Sub CalcTopRowIndex(ByVal ScrollValue As Integer)
        If GridRows.Count() < VisibleRows Then 'There's less rows than visible
            TopRowIndex = 0
        Else
            TopRowIndex = ScrollValue
            If TopRowIndex + VisibleRows >= GridRows.Count() Then 'Can't scroll past the end of the list
                TopRowIndex = GridRows.Count() - VisibleRows + 1
            End If
            If TopRowIndex < 0 Then TopRowIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Read from the header bitmap's size, so it is only accurate once DrawHeader has sized that
    ''' bitmap; before that it is 50.
    ''' </summary>
    Private Function HeaderHeight() As Integer
        If UseHeaderRow = True Then Return HeaderBitmap.Height Else Return 0
    End Function

#End Region

#Region "To be sorted"

    ''' <summary>
    ''' A resize recreates the canvas and runs a full redraw, sort included.
    ''' </summary>
    Private Sub SJList_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        CreateBackgroundIfNeeded()
        DrawGrid()
    End Sub

    ''' <summary>
    ''' Walks the column edges from the current horizontal offset: widths 50 and 80 with padding 12
    ''' end at 62 and 154, so X=100 gives column 1 and X=200 gives -1.
    ''' </summary>
    Private Function ColIndexAt(ByVal MouseX As Integer) As Integer
        Dim CurrentPosition As Integer = CanvasXLoc
        Dim ColIndex As Integer = 0

        For Each ColWidth As SizeF In ColWidths
            CurrentPosition += CInt(ColWidth.Width + WidthPadding)
            If MouseX <= CurrentPosition Then
                Return ColIndex
            End If

            ColIndex += 1
        Next

        Return -1 'We're out of rows
    End Function

    Public ReadOnly Property RowCount() As Integer
        Get
            Return GridRows.Count()
        End Get
    End Property

    Public ReadOnly Property Row(ByVal RowIndex As Integer) As clsRow
        Get
            Return GridRows.Item(RowIndex)
        End Get
    End Property

    ''' <summary>
    ''' Clears focus as well as selection; the body is redrawn only if asked.
    ''' </summary>
    Public Sub DeselectAllAndDefocus(Optional WithRedraw As Boolean = False)
        mvarFocusedIndex = -1
        DeselectAll(WithRedraw)
    End Sub

    Public Sub DeselectAll(Optional ByVal WithRedraw As Boolean = False)
        For Each Row As clsRow In GridRows
            Row.Selected = False
        Next
        If WithRedraw Then RedrawBody()
    End Sub

    ''' <summary>
    ''' Invalidating the control passes the same area on to PicDisplay, which holds the drawn image.
    ''' </summary>
    Private Sub SJList_Invalidated(sender As Object, e As InvalidateEventArgs) Handles MyBase.Invalidated
        PicDisplay.Invalidate(e.InvalidRect)
    End Sub

    ''' <summary>
    ''' Moves focus down by HowMuch, stopping at the last row; a target below 0 leaves focus
    ''' unchanged. With no rows, or no focused row, nothing moves.
    ''' </summary>
    Private Sub IncrementFocused(ByVal HowMuch As Integer)

        Try
            If NoRows() Then FocusedItem = Nothing
            If NoFocus() Then Return
            Dim CurrentIndex As Integer = GridRows.IndexOfItem(FocusedRow) + HowMuch


            If CurrentIndex < 0 Then Return
            If CurrentIndex >= GridRows.Count Then CurrentIndex = GridRows.Count - 1 'Cannot exceed

            FocusedItem = GridRows.ByIndex(CurrentIndex)
            EnsureFocusedVisible()

        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try

    End Sub

    Private Function NoRows() As Boolean
        If GridRows.Count() = 0 Then Return True Else Return False
    End Function

    Private Function NoFocus() As Boolean
        If FocusedRow Is Nothing Then Return True Else Return False
    End Function

    ''' <summary>
    ''' Moves focus up, stopping at the first row, then scrolls so the focused row is visible.
    ''' </summary>
    Private Sub DecrementFocused(ByVal HowMuch As Integer)
        If NoRows() Then FocusedItem = Nothing
        If NoFocus() Then Return

        Dim CurrentIndex As Integer = GridRows.IndexOfItem(FocusedRow) - HowMuch

        If CurrentIndex < 0 Then CurrentIndex = 0

        FocusedItem = GridRows.ByIndex(CurrentIndex)
        EnsureFocusedVisible()
    End Sub

    Private Sub EnsureFocusedVisible()
        EnsureVisible(FocusedIndex)
    End Sub

    ''' <summary>
    ''' A key that is not found produces whatever index the collection returns, and EnsureVisible
    ''' ignores out-of-range indexes once the list needs scrolling.
    ''' </summary>
    Public Sub EnsureVisibleByKey(ByVal Key As String)
        EnsureVisible(GridRows.IndexOfKey(Key))
    End Sub

    Public Sub EnsureVisibleByRow(ByVal Row As clsRow)
        If Row Is Nothing Then Return

        Try
            Dim Index As Integer = GridRows.IndexOfItem(Row)
            EnsureVisible(Index)
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub

    ''' <summary>
    ''' When every row fits, the list scrolls to the top regardless of RowIndex. Setting
    ''' ScrollV.Value goes through ScrollV_ValueChanged, which recalculates TopRowIndex and
    ''' redraws.
    ''' </summary>
    Public Sub EnsureVisible(ByVal RowIndex As Integer)
        Try
            If VisibleRows >= GridRows.Count() Then
                ScrollV.Value = ScrollV.Minimum 'If we can see all rows, don't scroll
            Else
                If RowIndex < 0 Or RowIndex >= GridRows.Count() Then Return 'Invalid index?
                ' The last visible slot counts as not visible, so a row there still scrolls. With
                ' top 10 and 10 visible, rows 10 to 18 are left alone.
                If RowIndex >= TopRowIndex And RowIndex < TopRowIndex + VisibleRows - 1 Then Return ' We can already see the row
                If RowIndex < TopRowIndex Then 'We've scrolled above the top row
                    ScrollV.Value = RowIndex
                ElseIf RowIndex >= TopRowIndex + VisibleRows - 1 Then

                    'Calc scroll position so we can see the row and top row is not last one
                    Dim Rowdiff = RowIndex - TopRowIndex - VisibleRows
                    ' Scrolls just far enough down: top 10, 10 visible and row 25 gives a
                    ' difference of 5 and a new top of 16, capped at row count minus visible rows.
                    Dim NewTop As Integer = TopRowIndex + Rowdiff + 1
                    If NewTop > GridRows.Count() - VisibleRows Then NewTop = GridRows.Count() - VisibleRows
                    ScrollV.Value = NewTop
                End If

            End If
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Returns -1 when the key is absent, otherwise the row's stored Index.
    ''' </summary>
    Private Function IndexFromKey(ByVal Key As String) As Integer
        Dim Idx As Integer = -1
        If GridRows.ContainsKey(Key) Then Idx = GridRows.ByKey(Key).Index
        Return Idx
    End Function

    'Scrlooll to the topmost row
    Public Sub MakeTop(ByVal RowIndex As Integer)
        ' Normalises the requested top row, then sets the bar to it, which fires
        ' ScrollV_ValueChanged and redraws before the explicit redraw below.
        CalcTopRowIndex(RowIndex)
        ' RedrawBody takes the top row from the bar's value, so the bar is moved there as well.
        ScrollV.Value = TopRowIndex
        RedrawBody()
    End Sub

#End Region

#Region "Public Drawing Routines"
    ''' <summary>
    ''' Draws the visible rows, renumbers every row's Index to its position, then paints to screen;
    ''' pending suppression is cleared first.
    ''' </summary>
    Public Sub RedrawBody()
        GetFontIfNeeded()
        ClearSuppressCount()
        Me.DrawBodyInternal()
        UpdateRowIndices()
        PaintGrid()
    End Sub

    ''' <summary>
    ''' Keeps each row's Index equal to its position, which FocusRow, FocusedRow and the focus frame
    ''' rely on.
    ''' </summary>
    Private Sub UpdateRowIndices()
        Dim i As Integer = 0
        For Each row As clsRow In GridRows
            row.Index = i
            i += 1
        Next
    End Sub

#End Region

#Region "Mouse Routines"
    Private Sub ResetMouseCursor()
        If Cursor <> Cursors.Default Then Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Decides the mouse task from button, modifiers and whether the press is in the header, on a
    ''' row or on empty space.
    ''' </summary>
    Private Sub PicDisplay_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PicDisplay.MouseDown
        DeselectIfNotDragging = False

        DragFromPoint = e.Location
        DoingWhat = MouseTask.None

        Try
            'Detect what kind of click this is
            '---------------------------------
            If e.Button = Windows.Forms.MouseButtons.Right And Me.AllowSelectableRows = True Then
                ' Right-click targets the nearest valid row.
                Dim Idx As Integer = RowIndexAt(e.Y)
                Idx = RestrictToValid(Idx)
                If Idx < 0 Then Return
                ' A single existing selection is replaced by the right-clicked row; a multiple
                ' selection is kept and the row is added to it.
                If SelectedRows.Count() = 1 Then DeselectAll()
                FocusRow(GridRows.ByIndex(Idx), True)
                RedrawBody()
            ElseIf e.Button = Windows.Forms.MouseButtons.Left And AllowMoving And AllowSelectableRows = False Then

                ' Lists without selectable rows act as a handle for moving the host form; this
                ' branch is checked before the header one, so such lists never sort from a header
                ' click.
                RaiseEvent StartFormMove()
            ElseIf e.Button = Windows.Forms.MouseButtons.Left And (e.Y < HeaderHeight()) Then 'we are in the header
                CurrentSplitter = MouseOnSplitter(e.Location)
                If CurrentSplitter >= 0 Then
                    Me.DoingWhat = MouseTask.Splittermove
                    If Me.AutoColumnWidths Then 'We change autocolumns to false as soon as resizing starts
                        ' Every other column's FixedWidth is frozen at its current width, so
                        ' turning autosize off does not make them jump; the dragged column gets
                        ' its width during the move.
                        For i = 0 To Header.Cells.Count - 1
                            If i <> CurrentSplitter Then
                                Header.Cells(i).FixedWidth = ColWidths.Item(i).Width
                            End If
                        Next
                        Me.AutoColumnWidths = False
                    End If
                Else
                    Dim ColIndex As Integer = ColIndexAt(e.X)
                    If ColIndex >= 0 And Me.AllowUserSorting Then ' We clicked on the header, but not on a splitter
                        ' Clicking the current sort column flips the direction; a different column
                        ' always starts ascending.
                        If ColIndex = CurrentSortCol Then
                            If CurrentSort = SortOrder.Ascending Then
                                CurrentSort = SortOrder.Descending
                            Else
                                CurrentSort = SortOrder.Ascending
                            End If
                        Else
                            CurrentSort = SortOrder.Ascending
                        End If

                        SetupSort(ColIndex, CurrentSort)

                        Sort()

                        RedrawBody()
                    ElseIf AllowMoving Then 'If we can't click on header for sorting, but we can shift, shift!
                        RaiseEvent StartFormMove()
                    End If


                End If
            ElseIf e.Button = Windows.Forms.MouseButtons.Left Then
                'If we clicked on an empty area, deselect all rows
                Dim Idx As Integer = IsValidRow(RowIndexAt(e.Y))
                ' A press on empty space clears selection and focus, drops the shift anchor and
                ' starts rectangle selection.
                If Idx < 0 Then
                    DeselectAllAndDefocus(True)
                    TempFirstSelected = -1
                    DoingWhat = MouseTask.HighlightRect
                    DeselectIfNotDragging = True
                Else
                    If AllowSelectableRows Then
                        ' Shift-click selects the range from the anchor to the clicked row
                        ' inclusive in either direction, for example anchor 3 and click 1 selects
                        ' 3, 2 and 1. Without multi-select or an anchor it does nothing.
                        If My.Computer.Keyboard.ShiftKeyDown Then
                            If AllowMultiSelect And TempFirstSelected > -1 Then
                                DoingWhat = MouseTask.Multiselect
                                DeselectAll() 'Deselect all currently selected rows
                                SelectRow(TempFirstSelected) 'Reselect the one we've chosen

                                'Then if we click with ctrl itll start on the first one we selected
                                Dim Inc As Integer = 1
                                If Idx >= GridRows.Count() Then Idx = GridRows.Count() - 1

                                If Idx < TempFirstSelected Then Inc = -1 Else Inc = 1

                                For i = TempFirstSelected To Idx Step Inc
                                    Try : GridRows.Item(i).Selected = True
                                    Catch ex As Exception
                                        cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
                                    End Try
                                Next
                                RedrawBody()
                            End If
                        ElseIf My.Computer.Keyboard.CtrlKeyDown Then
                            ' Ctrl-click flips just that row and moves focus to it, keeping the
                            ' rest of the selection.
                            If Idx >= 0 Then ToggleRowAndFocus(Idx, False)
                        Else 'No shift or ctrl pressed
                            ' With rows already selected, the clicked row is focused and selected
                            ' but the old selection stays until MouseUp, so a multi-row drag can
                            ' start from it.
                            If SelectedRows.Count() >= 1 Then
                                DeselectIfNotDragging = True
                                If Idx >= 0 Then FocusRow(GridRows.ByIndex(Idx))
                            ElseIf Idx >= 0 Then
                                DeselectAllAndDefocus()
                                FocusRow(GridRows.ByIndex(Idx))
                            End If
                        End If
                    End If
                    ' When drops are allowed any press on a row may turn into a drag once the
                    ' pointer moves far enough.
                    If AllowDrop Then
                        DoingWhat = MouseTask.StartedDrag
                    End If

                End If
            End If
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub

    Private Sub PicDisplay_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PicDisplay.MouseMove
        ' Releasing the left button outside the control would leave a stale task, so any move
        ' without the left button resets it.
        If e.Button <> MouseButtons.Left Then DoingWhat = MouseTask.None 'Lost track, reset

        Try
            Select Case DoingWhat
                Case MouseTask.None
                    If e.Y <= HeaderHeight() Then
                        If MouseOnSplitter(e.Location) >= 0 Then Cursor = Cursors.SizeWE
                    ElseIf e.Button = MouseButtons.Left Then

                    End If

                ' Rectangle selection reselects from scratch on every move once the pointer has
                ' gone more than 3 pixels.
                Case MouseTask.HighlightRect 'User selecting rows with a rectangle
                    ResetMouseCursor()

                    If Math.Abs(e.Location.X - DragFromPoint.X) > 3 Or Math.Abs(e.Location.Y - DragFromPoint.Y) > 3 Then
                        Dim Size As New Size
                        Size.Height = e.Y - DragFromPoint.Y
                        Size.Width = e.X - DragFromPoint.X

                        Dim Origin As Point = DragFromPoint
                        ' The rectangle is normalised so dragging up or left still gives a
                        ' positive size.
                        If Size.Height < 0 Then
                            Origin.Y += Size.Height
                            Size.Height = 0 - Size.Height
                        End If

                        If Size.Width < 0 Then
                            Origin.X += Size.Width
                            Size.Width = 0 - Size.Width
                        End If

                        Dim DragRect As New Rectangle(Origin, Size)
                        DeselectAll() 'Deselect all rows

                        Dim LastIndex As Integer = -1
                        Dim ThisIndex As Integer = -1

                        ThisIndex = RowIndexAt(DragRect.Y)
                        SelectRow(ThisIndex)

                        LastIndex = ThisIndex

                        ' Samples the rectangle every row height: from Y=30 with height 50 and
                        ' 17-pixel rows it checks Y=30, 47 and 64, selecting each new row; indexes
                        ' outside the list are ignored by SelectRow.
                        For i = 0 To DragRect.Height - 1 Step RowHeight()
                            ThisIndex = RowIndexAt(DragRect.Y + i)
                            If ThisIndex <> LastIndex Then
                                SelectRow(ThisIndex)
                                LastIndex = ThisIndex
                            End If
                        Next

                        RedrawBody()
                    End If

                ' A drag only starts with something selected and after more than 3 pixels of
                ' movement; the data object carries this control, so drop targets fetch the rows
                ' from it.
                Case MouseTask.StartedDrag
                    If SelectedRows.Count() = 0 Then
                        DoingWhat = MouseTask.None
                        Return
                    End If

                    If Math.Abs(e.Location.X - DragFromPoint.X) > 3 Or Math.Abs(e.Location.Y - DragFromPoint.Y) > 3 Then
                        DoingWhat = MouseTask.InDrag

                        Dim IDataObj As IDataObject = New DataObject()
                        IDataObj.SetData(Me)

                        RaiseEvent ItemDrag(Me, New DragEventArgs(IDataObj, 0, e.X, e.Y, DragDropEffects.Move, DragDropEffects.Move))
                        DoDragDrop(IDataObj, DragDropEffects.Move)
                    End If

                ' The dragged column's new width is its current width plus the distance from the
                ' splitter to the pointer: splitter at 62, pointer at 70 and width 50 give 58.
                ' Widths that would not be positive are ignored.
                Case MouseTask.Splittermove
                    Me.Cursor = Cursors.SizeWE
                    Dim NewLoc As Integer = e.X
                    Dim CurLoc As Integer = GetSplitterLoc(CurrentSplitter)
                    Dim DiffLoc As Integer = NewLoc - CurLoc
                    Dim NewWidth As Single = Me.ColWidths.Item(CurrentSplitter).Width + DiffLoc
                    If NewWidth > 0 Then Header.Cells(CurrentSplitter).FixedWidth = NewWidth
                    RedrawNoSort()

            End Select

        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Ends the current task; for plain clicks and drags this is where single selection is settled.
    ''' </summary>
    Private Sub PicDisplay_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PicDisplay.MouseUp
        Try
            Select Case DoingWhat
                Case MouseTask.Splittermove
                    DoingWhat = MouseTask.None
                    If e.Button = Windows.Forms.MouseButtons.Left Then RedrawNoSort()
                Case MouseTask.HighlightRect
                    ' The rows the rectangle selected in MouseMove stay selected.
                    RaiseEvent SelectedIndexChanged(Me, New EventArgs)
                Case Else
                    If AllowSelectableRows = False Then Exit Select
                    If My.Computer.Keyboard.ShiftKeyDown Then Exit Select
                    ' Ctrl-release keeps the toggle that MouseDown made.
                    If My.Computer.Keyboard.CtrlKeyDown Then Exit Select
                    ' Shift and Ctrl releases were handled in MouseDown. Otherwise the row under
                    ' the pointer becomes the only selected and focused row and the anchor for the
                    ' next shift-click.
                    TempFirstSelected = RowIndexAt(e.Y)
                    If TempFirstSelected >= 0 And TempFirstSelected < GridRows.Count() Then
                        ' Applies the deselect deferred by MouseDown.
                        If DeselectIfNotDragging = True Then
                            DeselectAllAndDefocus()
                            DeselectIfNotDragging = False
                        End If

                        GridRows.Item(TempFirstSelected).Selected = True
                        mvarFocusedIndex = TempFirstSelected

                        RaiseEvent SelectedIndexChanged(Me, New EventArgs)
                    Else
                        ' Releasing outside the rows clears selection and focus.
                        DeselectAllAndDefocus(False)
                    End If
                    RedrawBody()

            End Select
            If e.Button = Windows.Forms.MouseButtons.Left Then ResetMouseCursor()

        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Wheel up moves toward the top by LargeChange and wheel down away from it; the value change
    ''' and the explicit call both redraw the body.
    ''' </summary>
    Private Sub PicDisplay_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PicDisplay.MouseWheel
        'While the form is animating, this event will not fire
        Try : If e.Delta > 0 Then ScrollV.Value -= ScrollV.LargeChange Else ScrollV.Value += ScrollV.LargeChange
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
        RedrawBody()
    End Sub

#Region "Drag and drop handlers"
    ''' <summary>
    ''' Accepts any effect when drops are allowed and lets subscribers inspect the drag.
    ''' </summary>
    Private Sub PicDisplay_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles PicDisplay.DragEnter
        If AllowDrop Then
            e.Effect = DragDropEffects.All
            RaiseEvent DragEnter(sender, e)
        End If
    End Sub

    ''' <summary>
    ''' Drops are passed on only when the source allows exactly Move or exactly Copy.
    ''' </summary>
    Private Sub PicDisplay_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles PicDisplay.DragDrop
        If Not AllowDrop Then Return
        If (e.AllowedEffect = DragDropEffects.Move) Or (e.AllowedEffect = DragDropEffects.Copy) Then
            HandleDragDrop(e)
        End If
    End Sub

    Private Sub HandleDragDrop(ByVal e As System.Windows.Forms.DragEventArgs)
        RaiseEvent DragDrop(Me, e)
    End Sub

    Private Sub PicDisplay_DragLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles PicDisplay.DragLeave
        ' A leave carries no drag data, so no DragEventArgs is passed on.
        RaiseEvent DragLeave(sender, Nothing)
    End Sub

    Private Sub PicDisplay_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles PicDisplay.DragOver

        RaiseEvent DragOver(sender, e)
    End Sub
#End Region
#End Region

#Region "Drawing"

    ''' <summary>
    ''' Header text colour is derived from the body text colour through DimOrBrighten with 40.
    ''' </summary>
    Private Sub CreateFGBrushes()
        GridFGBrush = New SolidBrush(Me.BodyFG)
        Me.HeaderFG = DimOrBrighten(BodyFG, 40)
        HeaderFGBrush = New SolidBrush(mvarHeaderFG)
    End Sub

    ''' <summary>
    ''' Header background is derived from the body background the same way; the derived header
    ''' colour is stored directly and not through the transparency-aware property.
    ''' </summary>
    Private Sub CreateBGBrushes()
        GridBGBrush = New SolidBrush(BodyBG)
        mvarHeaderBG = DimOrBrighten(BodyBG, 40)
        mvarHeaderBGBrush = New SolidBrush(HeaderBG)
    End Sub

    ''' <summary>
    ''' Both scrollbars take the body background passed through DimOrBrighten with 20.
    ''' </summary>
    Private Sub UpdateScrollbarBG()
        ScrollV.SetBarBG(DimOrBrighten(BodyBG, 20))
        ScrollH.SetBarBG(DimOrBrighten(BodyBG, 20))
    End Sub
#End Region

#Region "Context Menu"
    Private Sub Autosize_Mouseleave(sender As Object, e As EventArgs)
        Me.ctxHeader.Visible = False
    End Sub

    ''' <summary>
    ''' Clearing ColWidths lets every column shrink as well as grow, since autosize otherwise only
    ''' widens columns.
    ''' </summary>
    Private Sub Autosize_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            AutoColumnWidths = True
            ColWidths.Clear()
            RecalcHeader()
            DrawGrid()
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' The row is taken from the current pointer position rather than the event location, and focus
    ''' moves to it before the event is raised; selection is not changed.
    ''' </summary>
    Private Sub PicDisplay_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles PicDisplay.MouseDoubleClick
        Dim MP As Point = Me.PicDisplay.PointToClient(Control.MousePosition)
        Dim RowIndex As Integer

        If MP.Y > HeaderHeight() Then
            RowIndex = RowIndexAt(MP.Y)
            Dim Row As Integer = IsValidRow(RowIndex)

            If Row >= 0 Then
                mvarFocusedIndex = Row
            End If
        End If

        RaiseEvent MouseDoubleclick(Me, e)
    End Sub

#Region "Validation"
    ''' <summary>
    ''' Clamps into the row range; with no rows, non-negative input gives -1 and negative input
    ''' gives 0.
    ''' </summary>
    Private Function RestrictToValid(ByVal Value As Integer) As Integer
        If Value < 0 Then
            Return 0
        ElseIf Value >= GridRows.Count() Then
            Return GridRows.Count() - 1
        Else
            Return Value
        End If
    End Function

    ''' <summary>
    ''' Passes the index through unchanged when it points at a row, otherwise returns -1.
    ''' </summary>
    Private Function IsValidRow(ByVal Value As Integer) As Integer
        If GridRows.Count() = 0 Then
            Return -1
        ElseIf (Value >= 0) And (Value < GridRows.Count()) Then
            Return Value
        Else
            Return -1
        End If
    End Function
#End Region

    ''' <summary>
    ''' Ignored while suppressed so PaintGrid's own reset of the bar does not re-enter painting.
    ''' </summary>
    Private Sub ScrollH_ValueChanged(sender As Object, e As EventArgs) Handles ScrollH.ValueChanged
        If Suppressed() Then Return

        PaintGrid()
    End Sub

    Private Sub PicDisplay_MouseClick(sender As Object, e As MouseEventArgs) Handles PicDisplay.MouseClick
        If e.Button = MouseButtons.Right Then
            If e.Y <= HeaderHeight() Then
                ' The header menu opens 10 pixels up and left of the pointer, so the pointer is
                ' already over it and leaving it hides it.
                ctxHeader.Show(Cursor.Position - New Size(10, 10))
            End If
        End If

        RaiseEvent MouseClick(sender, e)
    End Sub

    Private Sub ScrollH_Load(sender As Object, e As EventArgs) Handles ScrollH.Load

    End Sub

    ''' <summary>
    ''' Clicking the canvas takes keyboard focus so arrow keys reach PreviewKeyDown.
    ''' </summary>
    Private Sub PicDisplay_Click(sender As Object, e As EventArgs) Handles PicDisplay.Click
        PicDisplay.Focus()
        RaiseEvent GotFocus(sender, e)
    End Sub

    ''' <summary>
    ''' Full redraw, so a pending sort runs too.
    ''' </summary>
    Public Sub ClearSelected()
        DeselectAll()
        DrawGrid()
    End Sub

    ''' <summary>
    ''' The stored backup index resolved to a row, or Nothing when it no longer points inside the
    ''' list.
    ''' </summary>
    Private ReadOnly Property FocusedRowBackup As clsRow
        Get
            If FocusedRowIndexBackup >= 0 And FocusedRowIndexBackup < GridRows.Count() Then
                Return GridRows.ByIndex(FocusedRowIndexBackup)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Keeps the old backup when nothing is focused.
    ''' </summary>
    Public Sub StoreFocused()
        Try
            If FocusedRow Is Nothing Then Return
            FocusedRowIndexBackup = FocusedIndex
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' An invalid backup falls back to the first row when nothing is focused; if a row is focused,
    ''' or the list is empty, focus and backup are both cleared.
    ''' </summary>
    Public Sub RestoreFocused()
        If FocusedRowBackup Is Nothing Then
            If FocusedItem Is Nothing And GridRows.Count > 0 Then
                FocusRow(GridRows.Item(0))
                FocusedRowIndexBackup = 0
            Else
                mvarFocusedIndex = -1
                FocusedRowIndexBackup = -1
            End If
        Else
            FocusRow(FocusedRowBackup)
        End If

        EnsureFocusedVisible()
    End Sub


    Private Sub SJList_MouseMove(sender As Object, e As MouseEventArgs) Handles MyBase.MouseMove

    End Sub

    Private Sub HighlightTargetRow(ByVal Y As Integer)
        HighlightTargetRow(New Point(0, Y))
    End Sub

    Private Sub HighlightTargetRow(ByVal Loc As Point)
        Dim CursorLoc As Point = Me.PointToClient(New Point(Loc.X, Loc.Y))
        Dim Row As clsRow = GetItemAt(CursorLoc.Y)
    End Sub

    Private Sub SJList_GotFocus(sender As Object, e As EventArgs) Handles Me.GotFocus
        PicDisplay.Focus()
        RedrawBody()
    End Sub

    Private Sub SJList_LostFocus(sender As Object, e As EventArgs) Handles Me.LostFocus

    End Sub

    Private Sub PicDisplay_LostFocus(sender As Object, e As EventArgs) Handles PicDisplay.LostFocus
        RaiseEvent LostFocus(sender, e)
    End Sub

    Private Sub PicDisplay_Resize(sender As Object, e As EventArgs) Handles PicDisplay.Resize


    End Sub

    Private Sub HandleKeyDown(sender As Object, e As KeyEventArgs)
        HandleKeyDown(e.KeyCode)
    End Sub

    ''' <summary>
    ''' Arrow, Home and End keys move focus; without Shift the selection collapses to the focused
    ''' row, with Shift the focused row is added to it.
    ''' </summary>
    Private Sub HandleKeyDown(KeyCode As Keys)
        Dim ShiftDown As Boolean = False
        If My.Computer.Keyboard.ShiftKeyDown Then ShiftDown = True

        Dim RedrawNeeded As Boolean

        Dim OldFocusedRow As clsRow = FocusedRow

        If KeyCode = Keys.Down Then
            IncrementFocused(1)
            RedrawNeeded = True
        ElseIf KeyCode = Keys.Up Then
            DecrementFocused(1)
            RedrawNeeded = True
        ElseIf KeyCode = Keys.Home Then
            FocusedItem = GridRows.ByIndex(0)
            EnsureFocusedVisible()
            RedrawNeeded = True
        ElseIf KeyCode = Keys.End Then
            Me.FocusedItem = GridRows.ByIndex(GridRows.Count() - 1)
            EnsureFocusedVisible()
            RedrawNeeded = True
        End If


        If RedrawNeeded Then
            ' Done after focus has moved, so only the newly focused row ends up selected.
            If ShiftDown = False Then DeselectAll()

            If FocusedRow IsNot Nothing Then FocusedRow.Selected = True

            DrawGrid()
            Try
                ' The event is raised only when focus lands on a different row, or when nothing
                ' was focused before.
                If OldFocusedRow Is Nothing OrElse OldFocusedRow.Equals(FocusedRow) = False Then
                    RaiseEvent SelectedIndexChanged(Me, New EventArgs)
                End If
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' PreviewKeyDown is used so arrow keys reach the list before focus navigation can take them.
    ''' </summary>
    Private Sub PicDisplay_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles PicDisplay.PreviewKeyDown
        HandleKeyDown(e.KeyCode)
    End Sub


    Private Sub HandleKeyUp(sender As Object, e As KeyEventArgs)
    End Sub

    Private Sub ScrollH_GotFocus(sender As Object, e As EventArgs) Handles ScrollH.GotFocus

    End Sub

    Private Sub ScrollV_GotFocus(sender As Object, e As EventArgs) Handles ScrollV.GotFocus

    End Sub

    Private Sub PicDisplay_GotFocus(sender As Object, e As EventArgs) Handles PicDisplay.GotFocus

    End Sub

    Private Sub ScrollV_LostFocus(sender As Object, e As EventArgs) Handles ScrollV.LostFocus

    End Sub

    Private Sub ScrollH_LostFocus(sender As Object, e As EventArgs) Handles ScrollH.LostFocus

    End Sub

    Private Sub PanelMain_GotFocus(sender As Object, e As EventArgs) Handles PanelMain.GotFocus

    End Sub

    Private Sub PanelMain_LostFocus(sender As Object, e As EventArgs) Handles PanelMain.LostFocus

    End Sub

    ''' <summary>
    ''' Re-raised with PicDisplay as the sender.
    ''' </summary>
    Private Sub PicDisplay_DoubleClick(sender As Object, e As EventArgs) Handles PicDisplay.DoubleClick
        RaiseEvent Doubleclick(sender, e)
    End Sub

    Private Sub SJList_KeyPress(sender As Object, e As KeyPressEventArgs) Handles MyBase.KeyPress

    End Sub

    Private Sub ScrollV_Load(sender As Object, e As EventArgs) Handles ScrollV.Load

    End Sub

#Region "Enumerator"
    ''' <summary>
    ''' Returns the row collection's enumerator directly, so changing the rows during a For Each
    ''' depends on how that collection handles it.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator(Of clsRow) Implements IEnumerable(Of clsRow).GetEnumerator
        Return GridRows.GetEnumerator
    End Function

    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GridRows.GetEnumerator
    End Function
#End Region
End Class
