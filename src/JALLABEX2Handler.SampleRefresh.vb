' When a cell in a sample row changes, this asks the edp object to re-run its after-update
' handling on the cells of the same row that depend on the changed column, so an edit to one field
' refreshes the fields linked to it.
Partial Public Class JALLABEX2Handler
    Inherits SyreRa.EDP.EddCustomHandler

    Private Sub Sample_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        ' The key is lower-cased so that matching ignores case; a column with no case here
        ' refreshes nothing.
        Select Case e.Cell.Column.Key.ToLower()

            Case Is = "sample_matrix_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("start_depth"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("end_depth"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("depth_unit"))

            Case Is = "sample_source"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sample_type_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sampling_technique"))

            ' A sample type change touches the widest set of cells, six in all, including the
            ' matrix code, which has its own case.
            Case Is = "sample_type_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("start_depth"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("end_depth"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("depth_unit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_loc_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("parent_sample_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sample_matrix_code"))

            ' Either depth edit refreshes only the unit cell.
            Case "start_depth", "end_depth"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("depth_unit"))

            Case Is = "sys_loc_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_sample_code"))

            ' The parent sample code is refreshed whenever the system sample code changes.
            Case Is = "sys_sample_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("parent_sample_code"))
        End Select
    End Sub

End Class
