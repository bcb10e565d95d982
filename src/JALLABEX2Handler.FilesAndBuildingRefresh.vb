' Keeps grid rows consistent after edits and fills in file details from a chosen file. Each
' Refresh handler looks at the edited column and passes the related cell in the same row to
' edp.AfterCellUpdate. The cell-button handler asks the user for a file, puts the file name in the
' cell, then calls PopulateFileFields with the full path. The _ButtonClicked flag links the two
' steps.
Imports System.Windows.Forms
Imports SyreRa.Common
Imports SyreRa.EDP

Partial Public Class JALLABEX2Handler
    Inherits EddCustomHandler

#Region "Event Handlers"

    Private Sub WellConstruction_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)

        ' The key is lowercased, so column matching ignores case. Columns that are not listed do
        ' nothing.
        Select Case e.Cell.Column.Key.ToLower
            Case "inner_diameter", "outer_diameter"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("diameter_unit"))
            Case "slot_size"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("slot_size_unit"))
            Case "thickness"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("thickness_unit"))
            Case Else
        End Select

    End Sub

    Public Overrides Sub Grid_ClickCellButton(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        Dim fd As New OpenFileDialog

        fd.Title = "Select File"
        fd.Filter = "All Files (*.*)|*.*|PDF Files (*.pdf)|*.pdf|Image Files (*.jpg; *jpeg; *.bmp; *.png; *.gif)|*.jpg; *.jpeg; *.bmp; *.png; *.gif"

        ' Cancelling leaves both the cell and the flag as they were.
        If fd.ShowDialog = DialogResult.Cancel Then Return

        ' The flag allows PopulateFileFields to run only after a file was picked in this dialog.
        ' It is cleared again at the end of that method.
        _ButtonClicked = True

        ' Only the file name is stored in the cell. The full path is still needed below to read
        ' the file.
        e.Cell.Value = System.IO.Path.GetFileName(fd.FileName)

        PopulateFileFields(e, fd.FileName)

    End Sub

    Private Sub PopulateFileFields(ByVal e As Object, ByVal filename As String)
        If _ButtonClicked = False Then Return
        Dim pRow = e.cell.row.cells
        If System.IO.File.Exists(filename) Then
            Dim typeCol As EddColumn = CType(Files.Columns("file_type"), EddColumn)
            If typeCol.Lookup Is Nothing Then
                pRow.Item("file_type").value = System.IO.Path.GetExtension(filename)
            Else
                ' The extension, such as ".pdf", is looked up by the view's sort key. The first
                ' match's file_type is used. With no match, the raw extension is stored, including
                ' its leading dot.
                Dim rows = CType(typeCol.Lookup, DataView).FindRows(System.IO.Path.GetExtension(filename))
                If rows.length > 0 Then
                    pRow.Item("file_type").value = rows(0).Item("file_type")
                Else
                    pRow.Item("file_type").value = System.IO.Path.GetExtension(filename)
                End If
            End If

            ' Uses the file's creation time, not its last-write time.
            pRow.Item("file_date").value = System.IO.File.GetCreationTime(filename)

            Dim file = New System.IO.FileStream(filename, System.IO.FileMode.Open, System.IO.FileAccess.Read)
            Try
                ' The buffer is sized to the whole file. A length beyond Integer range makes CInt
                ' throw, and the Catch shows that error.
                Dim bytes(CInt(file.Length) - 1) As Byte
                file.Read(bytes, 0, file.Length)

                ' The file's bytes are stored as Base64 text.
                pRow.Item("content").value = Convert.ToBase64String(bytes)
            Catch ex As Exception
                SyreRa.Common.Message.Show(ex)
            Finally
                ' Closing in Finally releases the file handle even when reading fails.
                file.Close()
            End Try
        Else
            ' A path that does not exist clears all three file fields.
            pRow.Item("file_type").value = DBNull.Value
            pRow.Item("file_date").value = DBNull.Value
            pRow.Item("content").value = DBNull.Value
        End If
        ' The flag is reset whichever branch ran.
        _ButtonClicked = False
    End Sub

    Private Sub VI_Bldg_Address_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        Select Case e.Cell.Column.Key.ToLower
            Case "state"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("county"))
            Case Else
        End Select
    End Sub

    Private Sub VI_Building_Inspection_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        Select Case e.Cell.Column.Key.ToLower
            Case "foundation_depth"
                ' Depth and its unit refresh each other, whichever of the two is edited.
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("foundation_depth_unit"))
            Case "foundation_depth_unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("foundation_depth"))
            Case "foundation_wall_thickness", "foundation_floor_thickness"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("foundation_thickness_unit"))
            Case Else
        End Select
    End Sub

#End Region

End Class
'end class
