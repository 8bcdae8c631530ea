Public Class clsRow
    Public Property Cells As New List(Of clsCell)
    Public Property Key As String = ""
    Public Property Tag As String
    Public Property ID As Integer
    ''' <summary>Position in the list; SJList renumbers it on each redraw.</summary>
    Public Property Index As Integer
    Public Property Selected As Boolean
    ''' <summary>SJList.Add replaces this default with the list's body colour.</summary>
    Public Property BG As Color = modGridGlobals.clr_GridBG
    Public Property FG As Color = Color.Empty
    Public Property RowFont As Font
    Public Property DefaultAlignment As CellAlignment = CellAlignment.None
    ''' <summary>Where the row was last drawn, in the body bitmap's coordinates.</summary>
    Public Property Bounds As Rectangle

    Public Sub New()
    End Sub

    Public Sub New(ByVal Cell As clsCell, ByVal Key As String)
        Cells.Add(Cell)
        Me.Key = Key
    End Sub
End Class
