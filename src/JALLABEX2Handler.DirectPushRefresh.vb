' Re-runs after-update handling on related cells in the same row when a cell changes in one of
' four tables. Each handler matches the changed cell's column key, lowercased, and passes the
' partner cell to edp.AfterCellUpdate with the original sender. Columns not listed do nothing.
Partial Public Class JALLABEX2Handler
    Inherits EddCustomHandler

#Region "Direct Push Events"
#Region "BasicLocations"
    Private Sub BasicLocations_Refresh(sender As Object, e As Object, edp As Object)
        ' Keys are lowercased first, so "Latitude" and "LATITUDE" both match.
        Select Case e.Cell.Column.Key.ToLower
            Case "depth_to_bottom_of_screen"
                ' This only goes one way: editing the top of screen does not refresh the bottom.
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("depth_to_top_of_screen"))
            Case "latitude"
                ' Latitude and longitude refresh each other, so an edit to either one rechecks the
                ' pair.
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("longitude"))
            Case "longitude"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("latitude"))
        End Select
    End Sub
#End Region
#Region "BasicWater_Level"
    Private Sub BasicWater_Level_Refresh(sender As Object, e As Object, edp As Object)
        If e.Cell.Column.Key.ToLower = "dry_indicator_yn" Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("water_level_depth"))
        End If
    End Sub
#End Region
#Region "DrillActivity"
    Private Sub DrillActivity_Refresh(sender As Object, e As Object, edp As Object)
        Select Case e.Cell.Column.Key.ToLower
            Case "diameter"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("diameter_unit"))
            Case "diameter_unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("diameter"))
        End Select
    End Sub
#End Region
#Region "FieldResults"
    Private Sub FieldResults_Refresh(sender As Object, e As Object, edp As Object)
        Select Case e.Cell.Column.Key.ToLower
            Case "sample_matrix_code"
                ' A matrix change refreshes all three depth cells, while a depth edit below
                ' refreshes only the unit.
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("start_depth"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("end_depth"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("depth_unit"))
            Case "start_depth", "end_depth"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("depth_unit"))
            Case "sys_loc_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_sample_code"))
        End Select
    End Sub
#End Region
#End Region


End Class
