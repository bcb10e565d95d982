' When a cell in a vapour intrusion location row changes, this passes the related cells of that
' same row back through edp.AfterCellUpdate.
Partial Public Class JALLABEX2Handler
  Inherits SyreRa.EDP.EddCustomHandler

#Region "Vapour Intrusion"
  Private Sub VI_Locations_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
    ' Lower-casing the key makes the match case-insensitive, and any column not listed below
    ' triggers nothing.
    Select Case e.Cell.Column.Key.ToLower
      Case "alt_x_coord", _
           "alt_y_coord", _
           "alt_identifier", _
           "alt_coord_type_code"
        ' All four alternate-coordinate cells are sent again as a group, including the one just
        ' edited.
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("alt_x_coord"))
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("alt_y_coord"))
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("alt_identifier"))
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("alt_coord_type_code"))
      Case "loc_type"
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_loc_code"))
      ' Latitude and longitude each resend only the other one.
      Case "longitude"
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("latitude"))
      Case "latitude"
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("longitude"))
    End Select
  End Sub
#End Region

End Class
