' When a geology samples cell changes, reruns edp's after-update handling on one dependent cell in
' the same row, picked by the edited column.
Imports System.Data.OleDb
Imports SyreRa.EDP
Imports SyreRa.Common

Partial Public Class JALLABEX2Handler
    Inherits EddCustomHandler

    Private Sub GeologySamples_Refresh(sender As Object, e As Object, edp As Object)
        ' The key is lowercased so matching ignores case; any other column does nothing.
        Select Case (e.Cell.Column.Key).ToLower
            Case "sys_loc_code"
                ' A location change cascades to the sample code cell.
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("geo_sample_code"))
            Case "rel_density"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("density_unit"))
            Case "k"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("k_unit"))
            Case "organic_carbon"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("organic_carbon_unit"))
        End Select
    End Sub

End Class
