' Reacts to an edit in a location row by passing related cells of the same row back to
' edp.AfterCellUpdate, so they are processed again with the new value in place. Which cells are
' resent depends only on the edited column's key, and columns not named in any branch cause no
' calls.
Imports Microsoft.VisualBasic
Imports System

Imports SyreRa.EDP

Partial Public Class JALLABEX2Handler
	Inherits EddCustomHandler

Private Sub Location_Refresh(sender As Object, e As Object, edp As Object)

	' The key is lowercased so that the match ignores the column's casing, and every branch below
	' compares against lowercase names.
	Dim field As Object = e.Cell.Column.Key.ToLower()

	If field = "alt_x_coord" OrElse field = "alt_y_coord" OrElse _
		field = "alt_identifier" OrElse field = "alt_coord_type_code" Then
		' An edit to any of the four alt columns resends all four, including the cell just edited,
		' so the group is checked together.
		edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("alt_x_coord"))
		edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("alt_y_coord"))
		edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("alt_identifier"))
		edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("alt_coord_type_code"))


	ElseIf field = "datum_unit" OrElse field = "datum_collection_method_code" OrElse _
		field = "datum_desc" OrElse field = "step_or_linear" Then

		edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("datum_start_date"))

	ElseIf field = "datum_value" Then
		edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("datum_start_date"))
		edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("datum_unit"))

	ElseIf field = "depth_to_bottom_of_screen" Then
		edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("depth_to_top_of_screen"))

	ElseIf field = "elev_accuracy_value" Then
		edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("coord_sys_desc"))
		edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("elev_accuracy_unit"))

	ElseIf field = "observation_date" OrElse field = "source_scale" OrElse _
	field = "subcontractor_name_code" OrElse field = "horz_accuracy_value" OrElse _
	field = "horz_accuracy_unit" OrElse field = "horz_datum_code" OrElse _
	field = "horz_collect_method_code" OrElse field = "elev_accuracy_unit" OrElse _
	field = "elev_datum_code" OrElse field = "elev_collect_method_code" OrElse _
	field = "verification_code" OrElse field = "reference_point" OrElse field = "geometric_type_code" OrElse field = "rank" OrElse field = "coord_sys_desc" Then

		' coord_sys_desc is also in this list, so editing it resends that same cell.
		edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("coord_sys_desc"))

	ElseIf field = "longitude" Then
		' Latitude and longitude are paired: changing either one resends the other, plus
		' coord_sys_desc.
		edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("latitude"))
		edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("coord_sys_desc"))

	ElseIf field = "latitude" Then
		edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("longitude"))
		edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("coord_sys_desc"))

	ElseIf field = "loc_type" Then
		edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("total_depth"))

	End If
End Sub


End Class
