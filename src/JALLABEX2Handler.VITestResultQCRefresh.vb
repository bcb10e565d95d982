' Refreshes the dependent columns of a grid row after one of its columns changes. The edited
' cell's column key, lowercased, selects a case. Each case passes sender and a sibling cell from
' the same row to edp.AfterCellUpdate, in the order listed. Columns not named below cause no
' calls. Because e and edp are typed Object and Option Strict is not turned on, every member
' access here is late-bound and resolved at run time.
Option Explicit On
Imports SyreRa.EDP
Partial Public Class JALLABEX2Handler
 Inherits SyreRa.EDP.EddCustomHandler

  ''' <summary>
  ''' e must expose Cell.Column.Key and Cell.Row.Cells, and edp must expose AfterCellUpdate(sender,
  ''' cell); these members are looked up only when each call runs.
  ''' </summary>
  Private Sub VI_TestResultQC_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
    ' Lowercasing makes the match case-insensitive, so a key of "CAS_RN" reaches the "cas_rn"
    ' case.
    Select Case e.Cell.Column.Key.ToLower
      ' A change of analysis location spreads to five lab-side columns of the same row.
      Case "analysis_location"
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_name_code"))
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("qc_level"))
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_sample_id"))
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_matrix_code"))
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("dilution_factor"))

      Case "cas_rn"
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("chemical_name"))
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reportable_result"))

      ' counting_error, critical_value, minimum_detectable_conc and uncertainty all end by
      ' refreshing reporting_detection_limit and then interpreted_qualifiers; counting_error
      ' refreshes uncertainty first.
      Case "counting_error"
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("uncertainty"))
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reporting_detection_limit"))
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("interpreted_qualifiers"))

      Case "critical_value"
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reporting_detection_limit"))
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("interpreted_qualifiers"))

      Case "detect_flag"
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_value"))
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("interpreted_qualifiers"))

      ' Several columns refresh each other in pairs: final_volume and final_volume_unit,
      ' result_value and result_unit, subsample_amount and subsample_amount_unit, and
      ' result_type_code and tic_retention_time.
      Case "final_volume"
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("final_volume_unit"))

      Case "final_volume_unit"
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("final_volume"))

      Case "fraction"
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reportable_result"))

      Case "interpreted_qualifiers"
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("validator_qualifiers"))

      Case "lab_anl_method_name"
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reportable_result"))

      Case "lab_qualifiers"
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("interpreted_qualifiers"))
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("validator_qualifiers"))

      ' Because this case label lists two keys, editing either limit refreshes
      ' detection_limit_unit; reporting_detection_limit does the same further down.
      Case "method_detection_limit", "quantitation_limit"
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detection_limit_unit"))

      Case "minimum_detectable_conc"
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reporting_detection_limit"))
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("interpreted_qualifiers"))

      Case "result_type_code"
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("tic_retention_time"))
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_value"))

      Case "result_unit"
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_value"))

      Case "result_value"
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_unit"))

      Case "subsample_amount"
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("subsample_amount_unit"))

      Case "subsample_amount_unit"
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("subsample_amount"))

      ' A new sample code refreshes reportable_result and both date columns.
      Case "sys_sample_code"
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reportable_result"))
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("analysis_date"))
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("prep_date"))

      Case "reporting_detection_limit"
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detection_limit_unit"))

      Case "tic_retention_time"
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_type_code"))

      Case "uncertainty"
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reporting_detection_limit"))
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("interpreted_qualifiers"))

      Case "validated_yn"
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("validation_level"))
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("interpreted_qualifiers"))
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("validator_qualifiers"))

      ' validated_yn and validator_qualifiers refresh each other, and both also refresh
      ' interpreted_qualifiers.
      Case "validator_qualifiers"
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("interpreted_qualifiers"))
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("validated_yn"))

    End Select
  End Sub


End Class
