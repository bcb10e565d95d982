' Re-runs cell-update handling on related cells of the same row after a cell in a water-level,
' water-table or well grid is edited. Each routine lowercases the edited column's key, maps it to
' partner columns and hands each partner cell, with the original sender, to edp.AfterCellUpdate;
' unlisted columns do nothing.
Imports SyreRa.EDP

Partial Public Class JALLABEX2Handler
    Inherits EddCustomHandler


#Region " Form Events"

#Region " Tables "

    Private Sub WaterLevel_Refresh(sender As Object, e As Object, edp As Object)
        ' Lowercasing lets mixed-case keys such as "Dry_Indicator_YN" match the lowercase labels.
        Select Case e.Cell.Column.Key.ToLower()
            Case "dry_indicator_yn"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("water_level_depth"))
            Case "corrected_elev",
                 "measured_depth_of_well"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("depth_unit"))
        End Select
    End Sub

    Private Sub WaterTable_Refresh(sender As Object, e As Object, edp As Object)
        Select Case e.Cell.Column.Key.ToLower()
            Case "capped_pressure"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("capped_pressure_unit"))
            Case "temperature"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("temperature_unit"))
        End Select
    End Sub

    Private Sub Well_Refresh(sender As Object, e As Object, edp As Object)
        Select Case e.Cell.Column.Key.ToLower()
            ' Each datum field routes to datum_start_date; datum_value below also refreshes
            ' datum_unit afterwards.
            Case "datum_unit", "step_or_linear", "datum_collection_method_code", "datum_desc"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("datum_start_date"))
            Case "datum_value"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("datum_start_date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("datum_unit"))
            Case "stickup_height"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("stickup_unit"))
            ' Height and unit refresh each other, so editing either re-processes its partner; the
            ' sump columns pair the same way.
            Case "stickup_unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("stickup_height"))
            Case "sump_length"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sump_unit"))
            Case "sump_unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sump_length"))
            ' A status change re-processes top_casing_elev.
            Case "well_status"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("top_casing_elev"))
        End Select
    End Sub

#End Region

#End Region

End Class
