' Propagates an edit in one cell of a test-result QC grid row to the cells in that row that depend
' on it. TestResultQC_Refresh lowercases the edited cell's column key and picks the matching case.
' For each dependent column it passes that row's cell to edp.AfterCellUpdate along with the
' original sender, so the EDP object re-runs its after-update handling on those cells. No state is
' kept between calls; the whole dependency map is the Select Case.
Imports SyreRa.EDP


Partial Public Class JALLABEX2Handler
    Inherits SyreRa.EDP.EddCustomHandler



    ''' <summary>
    ''' Because e and edp are typed Object, e.Cell.Column.Key and edp.AfterCellUpdate are resolved
    ''' by late binding at run time, so a misspelt member fails only when the call runs. The sender
    ''' is passed through unchanged to every refresh call.
    ''' </summary>
    Private Sub TestResultQC_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        ' Keys are lowercased before matching, so a column key such as Analysis_Location still
        ' hits its case. A key with no case, such as lab_sample_id, refreshes nothing.
        Select Case e.Cell.Column.Key.ToLower

            ' Changing where the analysis was done refreshes five lab-side columns of the same
            ' row, one after another in the order listed.
            Case "analysis_location"

                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_name_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("qc_level"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_sample_id"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_matrix_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("dilution_factor"))


            Case "cas_rn"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("chemical_name"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reportable_result"))
            Case "counting_error"

                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("uncertainty"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reporting_detection_limit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("interpreted_qualifiers"))
            Case "critical_value"

                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reporting_detection_limit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("interpreted_qualifiers"))
            ' A detect flag change refreshes the result value first, then the detection limit and
            ' qualifiers. counting_error, critical_value, minimum_detectable_conc and uncertainty
            ' also end on those last two.
            Case "detect_flag"

                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_value"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reporting_detection_limit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("interpreted_qualifiers"))
            ' Value and unit columns are paired both ways, here and for result_value/result_unit
            ' and subsample_amount/subsample_amount_unit, so editing either side refreshes the
            ' other.
            Case "final_volume"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("final_volume_unit"))
            Case "final_volume_unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("final_volume"))
            Case "fraction"

                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reportable_result"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("leachate_method"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("leachate_date"))
            ' This case and validator_qualifiers name each other as dependents, as do
            ' tic_retention_time and result_type_code, so a change to either member of such a pair
            ' refreshes its partner.
            Case "interpreted_qualifiers"

                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("validator_qualifiers"))
            Case "lab_anl_method_name"

                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reportable_result"))
            Case "lab_qualifiers"

                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("interpreted_qualifiers"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("validator_qualifiers"))
            Case "method_detection_limit"

                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detection_limit_unit"))
            Case "minimum_detectable_conc"

                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reporting_detection_limit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("interpreted_qualifiers"))

            Case "quantitation_limit"

                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detection_limit_unit"))

            Case "reporting_detection_limit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detection_limit_unit"))

            Case "result_type_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_value"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reporting_detection_limit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("tic_retention_time"))

            Case "result_unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_value"))
            Case "result_value"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_unit"))
            Case "subsample_amount"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("subsample_amount_unit"))

            Case "subsample_amount_unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("subsample_amount"))
            ' A new sample code refreshes the reportable result and the three date columns tied to
            ' the sample.
            Case "sys_sample_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reportable_result"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("analysis_date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("prep_date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("leachate_date"))
            Case "tic_retention_time"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_type_code"))
            Case "uncertainty"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reporting_detection_limit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("interpreted_qualifiers"))
            ' Toggling validated_yn refreshes validator_qualifiers before interpreted_qualifiers
            ' and validation_level. validator_qualifiers in turn lists validated_yn among its own
            ' dependents.
            Case "validated_yn"

                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("validator_qualifiers"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("interpreted_qualifiers"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("validation_level"))
            Case "validator_qualifiers"

                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("interpreted_qualifiers"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("validated_yn"))

        End Select

    End Sub


End Class
