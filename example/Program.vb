''' <summary>
''' Shows an SJList docked on a form: three columns, 40 rows with keys and tags, multiselect and
''' sorting by a header click. Selections and drops are written to the console.
''' </summary>
Module Program
    Private WithEvents List As SJList

    Sub Main()
        Dim MainForm As New Form With {.Text = "SJList example", .ClientSize = New Size(300, 220)}
        List = New SJList With {.Dock = DockStyle.Fill, .AllowMultiSelect = True, .AllowUserSorting = True}
        MainForm.Controls.Add(List)

        List.SetHeader(New String() {"Name", "Number", "Description of the row"})
        For i As Integer = 1 To 40
            Dim Row As clsRow = List.Add("key" & i, "Item " & i.ToString("00"))
            Row.Tag = "tag" & i
            Row.Cells.Add(New clsCell((i * 37 Mod 100).ToString()))
            Row.Cells.Add(New clsCell("A longer description for row number " & i))
        Next
        List.DrawGrid()

        Application.Run(MainForm)
    End Sub

    Private Sub List_SelectedIndexChanged(sender As Object, e As EventArgs) Handles List.SelectedIndexChanged
        Console.WriteLine("Selected: " & String.Join(", ", List.SelectedKeys()))
    End Sub

    Private Sub List_DragDrop(sender As Object, e As DragEventArgs) Handles List.DragDrop
        Dim Source As SJList = e.Data.GetData(GetType(SJList))
        If Source IsNot Nothing Then Console.WriteLine("Dropped: " & String.Join(", ", Source.SelectedKeys()))
    End Sub
End Module
