''' <summary>
''' Puts an SJList on a shown form and sends it mouse and keys through PicDisplay's own On...
''' methods, so the list's Handles wiring runs as it does for a user.
''' </summary>
Module Harness
    Private Const Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

    ''' <summary>A shown 300x200 form holding a docked list with three columns and Rows rows.</summary>
    Function ShowList(Optional ByVal Rows As Integer = 40) As SJList
        Dim F As New Form With {.ClientSize = New Size(300, 200)}
        Dim List As New SJList With {.Dock = DockStyle.Fill}
        F.Controls.Add(List)
        F.Show()
        List.SetHeader(New String() {"Name", "Number", "Text"})
        For i As Integer = 1 To Rows
            Dim Row As clsRow = List.Add("k" & i, "Item " & i.ToString("00"))
            Row.Tag = "t" & i
            Row.Cells.Add(New clsCell((41 - i).ToString("00")))
            Row.Cells.Add(New clsCell("row " & i))
        Next
        List.DrawGrid()
        Application.DoEvents()
        Return List
    End Function

    Function Part(ByVal List As SJList, ByVal Name As String) As Control
        Return GetType(SJList).GetProperty(Name, Flags).GetValue(List)
    End Function

    Function Field(ByVal List As SJList, ByVal Name As String) As Object
        Return GetType(SJList).GetField(Name, Flags).GetValue(List)
    End Function

    ''' <summary>Calls a protected On... method of a control, as the window system would.</summary>
    Sub Send(ByVal Target As Control, ByVal Method As String, ByVal e As EventArgs)
        Target.GetType().GetMethod(Method, Flags, Nothing, New Type() {e.GetType()}, Nothing).Invoke(Target, New Object() {e})
        Application.DoEvents()
    End Sub

    Sub Mouse(ByVal Target As Control, ByVal Method As String, ByVal X As Integer, ByVal Y As Integer, Optional ByVal Button As MouseButtons = MouseButtons.Left, Optional ByVal Delta As Integer = 0)
        Send(Target, Method, New MouseEventArgs(Button, 1, X, Y, Delta))
    End Sub

    ''' <summary>A click at X, Y on the list's display.</summary>
    Sub Click(ByVal List As SJList, ByVal X As Integer, ByVal Y As Integer, Optional ByVal Button As MouseButtons = MouseButtons.Left)
        Dim Pic As Control = Part(List, "PicDisplay")
        Mouse(Pic, "OnMouseDown", X, Y, Button)
        Mouse(Pic, "OnMouseUp", X, Y, Button)
        Mouse(Pic, "OnMouseClick", X, Y, Button)
    End Sub

    ''' <summary>The Y in the middle of the visible row at Position (0 is the top row shown).</summary>
    Function RowY(ByVal List As SJList, ByVal Position As Integer) As Integer
        Dim RowHeight As Integer = List.Font.Height + List.RowPadding
        Return RowHeight + 3 + Position * RowHeight + RowHeight \ 2
    End Function

    Sub Key(ByVal List As SJList, ByVal KeyCode As Keys)
        Send(Part(List, "PicDisplay"), "OnPreviewKeyDown", New PreviewKeyDownEventArgs(KeyCode))
    End Sub

    Function SelectedKeyList(ByVal List As SJList) As String
        Return String.Join(",", List.SelectedKeys())
    End Function

    ''' <summary>What the list shows: its painted canvas.</summary>
    Function Canvas(ByVal List As SJList) As Bitmap
        Return Part(List, "PicDisplay").BackgroundImage
    End Function

    ''' <summary>How many pixels of Colour lie in the visible row at Position.</summary>
    Function CountColour(ByVal List As SJList, ByVal Position As Integer, ByVal Colour As Color) As Integer
        Dim Bmp As Bitmap = Canvas(List)
        Dim Found As Integer = 0
        For Y As Integer = RowY(List, Position) - 4 To RowY(List, Position) + 4
            For X As Integer = 0 To Bmp.Width - 1
                If Bmp.GetPixel(X, Y).ToArgb() = Colour.ToArgb() Then Found += 1
            Next
        Next
        Return Found
    End Function
End Module

''' <summary>Collects what cLog writes to Trace while a test runs.</summary>
Class LogCatcher
    Inherits Diagnostics.TraceListener

    Public Text As New Text.StringBuilder

    Public Sub New()
        Diagnostics.Trace.Listeners.Add(Me)
    End Sub

    Public Overrides Sub Write(ByVal message As String)
        Text.Append(message)
    End Sub

    Public Overrides Sub WriteLine(ByVal message As String)
        Text.AppendLine(message)
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Diagnostics.Trace.Listeners.Remove(Me)
        MyBase.Dispose(disposing)
    End Sub
End Class
