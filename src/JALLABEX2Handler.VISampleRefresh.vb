' When a cell in a sample row is edited, related cells in the same row are passed to
' edp.AfterCellUpdate, so each dependent column is processed again after its source column
' changes.
Imports SyreRa.EDP

Partial Public Class JALLABEX2Handler
    Inherits SyreRa.EDP.EddCustomHandler

    ''' <summary>
    ''' sender, e and edp are typed Object, so e.Cell and edp.AfterCellUpdate are resolved only at
    ''' run time; e must expose Cell.Column.Key and Cell.Row.Cells.
    ''' </summary>
    Private Sub VI_Sample_Refresh(sender As Object, e As Object, edp As Object)

        ' The key is lowercased, so matching ignores case; a column not listed here triggers no
        ' refresh.
        Select Case e.Cell.Column.Key.ToLower
            Case "parent_sample_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_sample_code"))
            Case "purge_pid"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("purge_pid_unit"))
            Case "sample_duration"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sample_duration_unit"))
            Case "sample_matrix_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sample_duration"))
            Case "sample_source"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sample_type_code"))
            ' A sample type change refreshes three cells, in this order: location, matrix, then
            ' parent sample.
            Case "sample_type_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_loc_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sample_matrix_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("parent_sample_code"))
            Case "sys_loc_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_sample_code"))
            Case "tracer_test_conducted_yn"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("seal_adequate_yn"))
            ' Either vacuum gauge reading refreshes the same shared unit cell.
            Case "vac_gauge_final", "vac_gauge_initial"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("vac_gauge_unit"))
        End Select
    End Sub

End Class
