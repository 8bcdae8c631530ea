Public Class clsGridRows
    Inherits LibLorbeto.clsCollection(Of clsRow)

    ''' <summary>
    ''' Set by SJList.SetupSort and by every Add; cleared once a sort has put the rows back.
    ''' DrawGrid sorts while it is set.
    ''' </summary>
    Public NeedsSort As Boolean = False

    Private SuppressCount As Integer = 0

    Public Overrides Function Add(ByVal Item As clsRow, Optional ByVal Key As String = "", Optional ByVal Before As clsRow = Nothing, Optional ByVal After As clsRow = Nothing) As Boolean
        NeedsSort = True
        Return MyBase.Add(Item, Key, Before, After)
    End Function

    Public Function ByID(ByVal ID As Integer) As clsRow
        For Each Row As clsRow In Me
            If Row.ID = ID Then Return Row
        Next
        Return Nothing
    End Function

    Public Sub SuppressUpdate()
        SuppressCount += 1
    End Sub

    Public Sub ResumeUpdate()
        SuppressCount -= 1
    End Sub

    Public Sub ClearSuppressCount()
        SuppressCount = 0
    End Sub

    ''' <summary>Sets each row's Index to its position.</summary>
    Public Sub RenumberRows()
        For i As Integer = 0 To Count - 1
            Item(i).Index = i
        Next
    End Sub
End Class
