''' <summary>
''' Orders rows by the text of cell SortCol; Descending reverses the order. A row without that
''' cell sorts as empty text.
''' </summary>
Public Class clsRowComparer
    Implements IComparer(Of clsRow)

    Public Property SortCol As Integer
    Public Property SortOrder As SortOrder = SortOrder.Ascending

    Public Function Compare(ByVal x As clsRow, ByVal y As clsRow) As Integer Implements IComparer(Of clsRow).Compare
        Dim Result As Integer = String.Compare(CellText(x), CellText(y))
        If SortOrder = SortOrder.Descending Then Result = -Result
        Return Result
    End Function

    Private Function CellText(ByVal Row As clsRow) As String
        If SortCol < Row.Cells.Count AndAlso Row.Cells(SortCol) IsNot Nothing Then Return Row.Cells(SortCol).Text
        Return ""
    End Function
End Class
