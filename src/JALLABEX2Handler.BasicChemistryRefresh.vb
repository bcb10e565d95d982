' Keeps dependent cells of an edited grid row consistent. When one column changes, the handler
' asks the edp object to rerun its after-update processing on the columns whose values or checks
' depend on that column. The sender is passed through unchanged, and each target cell is taken
' from the same row as the edited cell. Columns without a matching case fall through and trigger
' nothing.
Imports SyreRa.EDP

Partial Public Class JALLABEX2Handler
    Inherits SyreRa.EDP.EddCustomHandler

    ''' <summary>
    ''' Because e and edp are declared as Object, Cell, Row and AfterCellUpdate are resolved by late
    ''' binding, so a misspelled member shows up only when that branch runs.
    ''' </summary>
    Private Sub BasicChemistry_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)

        ' The key is lower-cased before matching, so a column keyed "CAS_RN" still reaches the
        ' "cas_rn" case.
        Select Case e.Cell.Column.Key.ToLower
            Case "analysis_location"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_name_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("qc_level"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_sample_id"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_matrix_code"))
            Case "cas_rn"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("chemical_name"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reportable_result"))
            ' Any of these four inputs reruns the reporting_detection_limit update on its own.
            Case "counting_error", "critical_value", "minimum_detectable_conc", "uncertainty"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reporting_detection_limit"))
            Case "detect_flag"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_value"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reporting_detection_limit"))
            ' The two qualifier columns refresh each other: an interpreted edit refreshes
            ' validator_qualifiers, and a validator edit refreshes interpreted_qualifiers.
            Case "interpreted_qualifiers"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("validator_qualifiers"))
            Case "lab_anl_method_name"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reportable_result"))
            Case "lab_qualifiers", "validated_yn"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("interpreted_qualifiers"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("validator_qualifiers"))
            Case "method_detection_limit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detection_limit_unit"))
            ' Editing reportable_result reruns its own update, so the new value is re-evaluated;
            ' sys_sample_code and fraction edits share that step.
            Case "reportable_result", "sys_sample_code", "fraction"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reportable_result"))
            Case "sample_matrix_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("start_depth"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("end_depth"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("depth_unit"))
            ' Sample type drives the widest set of updates: the depth columns, then matrix,
            ' location and parent sample, in the listed order.
            Case "sample_type_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("start_depth"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("end_depth"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("depth_unit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sample_matrix_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_loc_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("parent_sample_code"))
            Case "result_value"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_unit"))
            Case "result_type_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_value"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reporting_detection_limit"))
            Case "reporting_detection_limit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detection_limit_unit"))
            Case "sample_date"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("analysis_date"))
            Case "start_depth", "end_depth"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("depth_unit"))
            Case "sys_loc_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_sample_code"))
            Case "validator_qualifiers"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("interpreted_qualifiers"))
            ' As with the other detection limits, a quantitation limit edit refreshes only
            ' detection_limit_unit.
            Case "quantitation_limit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detection_limit_unit"))
        End Select

    End Sub
End Class
