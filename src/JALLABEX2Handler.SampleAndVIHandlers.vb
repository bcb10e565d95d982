' Routes edits on the location, sample, sample parameter, soil gas, test result, and vapor
' intrusion tables to numbered validation checks. Each ColumnChanged handler matches the
' lowercased name of the changed column and runs every check tied to that column in the listed
' order. Because a check is listed under each column it reads, editing any of those fields reruns
' it for the row. VI_Batch_RowChanged instead inspects the whole row and sets or clears ERR65
' depending on whether VI_TestResultQC holds a matching test row. The handlers keep no state of
' their own and work only through the class's tables and its AddError and RemoveError helpers.
Imports SyreRa.EDP
Imports SyreRa.Common
Partial Public Class JALLABEX2Handler
    Inherits EddCustomHandler

#Region "Custom Handlers"
    ''' <summary>
    ''' Column names are lowercased before matching, so the Case labels must be written in lowercase
    ''' to ever match.
    ''' </summary>
    Private Sub Location_ColumnChanged(sender As Object, e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower()
            ' All four alternate coordinate fields feed ERR04, so changing any one of them
            ' re-evaluates the group as a whole.
            Case "alt_x_coord", "alt_y_coord", "alt_identifier", "alt_coord_type_code"
                ERR04(e)
            Case "data_provider"
                ERR54(e)
            Case "datum_start_date", "step_or_linear", "datum_collection_method_code", "datum_desc"
                ERR27(e)
            ' Datum value and unit share ERR27 with the other datum fields but are split out so
            ' that only these two also rerun ERR47.
            Case "datum_value", "datum_unit"
                ERR27(e)
                ERR47(e)
            Case "depth_to_bottom_of_screen", "depth_to_top_of_screen"
                ERR28(e)
            Case "elev_accuracy_value", "elev_accuracy_unit"
                ERR29(e)
                ERR56(e)
            ' Each of these horizontal and elevation metadata fields reruns only ERR29, which the
            ' elevation accuracy, coordinate, and loc_type groups also reach through their own
            ' cases.
            Case "coord_sys_desc", "observation_date", "source_scale", "subcontractor_name_code", "horz_accuracy_value", "horz_accuracy_unit",
                 "horz_datum_code", "horz_collect_method_code", "elev_datum_code", "elev_collect_method_code", "verification_code", "reference_point", "geometric_type_code", "rank"
                ERR29(e)
            Case "loc_type"
                ERR26(e)
                ERR57(e)
            Case "longitude", "latitude"
                ERR01(e)
                ERR29(e)
            Case "sys_loc_code"
                ERR55(e)
            Case "total_depth"
                ERR26(e)

        End Select
    End Sub
    ''' <summary>
    ''' A sample row's checks are keyed by column, and sample_type_code fans out to the most checks
    ''' because the most rules read it.
    ''' </summary>
    Private Sub Sample_ColumnChanged(sender As Object, e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "depth_unit", "start_depth", "end_depth"
                ERR12(e)
                ERR31(e)
            Case "parent_sample_code"
                ERR02(e)
                ERR21(e)
                ERR66(e)
            ' sample_date matches a case with no body, so a date edit runs no check and leaves the
            ' row's existing errors unchanged.
            Case "sample_date"
            Case "sample_matrix_code"
                ERR12(e)
                ERR13(e)
                ERR62(e)
                ERR63(e)
            Case "sys_sample_code"
                ERR02(e)
                ERR05(e)
                ERR55(e)
            Case "sample_source"
                ERR64(e)
                ERR65(e)
                ERR85(e)
            Case "sample_type_code"
                ERR12(e)
                ERR13(e)
                ERR19(e)
                ERR21(e)
                ERR62(e)
                ERR64(e)
                ERR65(e)
                ERR66(e)
                ERR67(e)
            Case "sampling_technique"
                ERR85(e)
            Case "sys_loc_code"
                ERR19(e)
                ERR05(e)
                ' ERR06 receives the Location table as an argument, so its outcome depends on the
                ' rows in Location as well as on this sample row.
                ERR06(e, Location)
                ERR55(e)
                ERR67(e)
        End Select
    End Sub
    Private Sub SampleParameter_ColumnChanged(sender As Object, e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "sys_sample_code"
                ERR55(e)
        End Select
    End Sub
    Private Sub SoilGas_ColumnChanged(sender As Object, e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "sys_loc_code"
                ERR06(e, Location)
                ERR55(e)
        End Select
    End Sub
    ''' <summary>
    ''' Test result edits are routed by column, and several dependent checks, such as ERR38, ERR86,
    ''' and ERR30, are listed under every field they read.
    ''' </summary>
    Private Sub TestResultQC_ColumnChanged(sender As Object, e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "analysis_date"
                ' For a date column, the edited column's own name is passed with Smp_TrsQc, so the
                ' shared date check knows which date to test.
                ERR08_09_10(e, e.Column.ColumnName, Smp_TrsQc)
            Case "analysis_location", "lab_name_code", "qc_level", "lab_sample_id", "dilution_factor"
                ERR25(e)
            Case "cas_rn"
                ' The chemical name lookup runs before ERR38 for a CAS number change.
                LookupChemicalName(e)
                ERR38(e)
            Case "counting_error", "uncertainty"
                ERR03(e)
                ERR32(e)
                ERR86(e)
            Case "critical_value"
                ERR03(e)
                ERR86(e)
            Case "detect_flag"
                ERR22(e)
                ERR23(e)
                ERR40(e)
                ERR42(e)
            Case "detection_limit_unit"
                ERR39(e)
                ERR14(e)
            Case "final_volume", "final_volume_unit"
                ERR70(e)
            Case "fraction"
                ERR38(e)
                ERR68(e)
            Case "interpreted_qualifiers"
                ERR30(e)
                ERR40(e)
                ERR73(e)
                ERR86(e)
                VerifyQualifiers(e)
            Case "lab_anl_method_name"
                ERR38(e)
            Case "lab_matrix_code"
                ERR25(e)
                ERR63(e)
            Case "lab_qualifiers"
                ERR30(e)
            Case "leachate_date"
                ERR08_09_10(e, e.Column.ColumnName, Smp_TrsQc)
                ERR68(e)
            Case "leachate_method"
                ERR68(e)
            Case "method_detection_limit", "quantitation_limit"
                ERR39(e)
                ERR14(e)
            Case "minimum_detectable_conc"
                ERR03(e)
                ERR86(e)
            Case "prep_date"
                ERR08_09_10(e, e.Column.ColumnName, Smp_TrsQc)
            Case "reportable_result"
                ERR38(e)
            Case "reporting_detection_limit"
                ERR03(e)
                ERR23(e)
                ERR39(e)
                ERR14(e)
            Case "result_type_code"
                ERR43(e)
                ERR23(e)
                ERR71(e)
            Case "result_unit"
                ERR10(e)
            Case "result_value"
                ERR22(e)
                ERR42(e)
                ERR10(e)
            Case "subsample_amount", "subsample_amount_unit"
                ERR69(e)
            Case "sys_sample_code"
                ERR38(e)
                ' A new sample code can change the outcome of every date check, so each date
                ' column is named explicitly here, because e.Column is sys_sample_code rather than
                ' a date.
                ERR08_09_10(e, "analysis_date", Smp_TrsQc)
                ERR08_09_10(e, "prep_date", Smp_TrsQc)
                ERR08_09_10(e, "leachate_date", Smp_TrsQc)
                ERR55(e)
            Case "sys_loc_code"
                ERR55(e)
            Case "tic_retention_time"
                ERR43(e)
                ERR71(e)
            Case "validated_yn"
                ERR30(e)
                ERR45(e)
                ERR72(e)
                ERR73(e)
            Case "validation_level"
                ERR45(e)
            Case "validator_qualifiers"
                ERR30(e)
                ERR72(e)
                ERR73(e)
        End Select
    End Sub
    Private Sub VI_Batch_ColumnChanged(sender As Object, e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "sys_sample_code"
                ERR55(e)
        End Select
    End Sub
    ''' <summary>
    ''' Unlike the other handlers, this fires on row changes and decides ERR65 from six key fields
    ''' taken together.
    ''' </summary>
    Private Sub VI_Batch_RowChanged(sender As Object, e As System.Data.DataRowChangeEventArgs)
        With e.Row
            ' Detached rows belong to no table, so they are skipped and their errors are left as
            ' they are.
            If e.Row.RowState <> DataRowState.Detached Then
                ' If any of the six key fields is null, no lookup can be built, so ERR65 is
                ' cleared rather than raised.
                If .IsNull("sys_sample_code") OrElse .IsNull("lab_anl_method_name") OrElse .IsNull("analysis_date") OrElse
                   .IsNull("fraction") OrElse .IsNull("test_type") OrElse .IsNull("column_number") Then
                    RemoveError(e.Row, EddErrors.ERR65)
                Else
                    ' Single quotes are doubled so each value can sit inside a quoted literal of
                    ' the DataTable.Select expression. For example, O'Neil becomes O''Neil.
                    ' VI_TEST_CRITERIA supplies placeholders {0} to {5} in this field order.
                    Dim filter As String = String.Format(VI_TEST_CRITERIA, .Item("sys_sample_code").ToString.Replace("'", "''"),
                                                        .Item("lab_anl_method_name").ToString.Replace("'", "''"), .Item("analysis_date").ToString.Replace("'", "''"), .Item("fraction").ToString.Replace("'", "''"), .Item("test_type").ToString.Replace("'", "''"), .Item("column_number").ToString.Replace("'", "''"))

                    ' A row whose sample code begins with a comment indicator returns before ERR65
                    ' is touched, so any error it already had stays.
                    For Each c As String In _formatDefinition.CommentIndicator
                        If .Item("sys_sample_code").ToString.StartsWith(c) Then Exit Sub
                    Next
                    ' Any matching test row clears ERR65, and no match raises it, so the flag
                    ' tracks VI_TestResultQC as this row changes.
                    If VI_TestResultQC.Select(filter).Length > 0 Then
                        RemoveError(e.Row, EddErrors.ERR65)
                    Else
                        AddError(e.Row, EddErrors.ERR65)
                    End If
                End If
            End If
        End With
    End Sub
    ''' <summary>
    ''' ERR34 gets the county and state column names in the same order whichever one changed, so the
    ''' pair is rechecked together.
    ''' </summary>
    Private Sub VI_Bldg_Address_ColumnChanged(sender As Object, e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "county"
                ERR33(e)
                ERR34(e, e.Column.ColumnName, "state")
            Case "state"
                ERR34(e, "county", e.Column.ColumnName)
        End Select
    End Sub
    ''' <summary>
    ''' Depth and its unit feed ERR75, and the three thickness fields feed ERR76, so a value and its
    ''' unit are checked as a unit.
    ''' </summary>
    Private Sub VI_Building_Inspection_ColumnChanged(sender As Object, e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "foundation_depth", "foundation_depth_unit"
                ERR75(e)
            Case "foundation_wall_thickness", "foundation_floor_thickness", "foundation_thickness_unit"
                ERR76(e)
        End Select
    End Sub
    ''' <summary>
    ''' Vapor intrusion locations use their own checks, ERR77 and ERR78, for alternate coordinates
    ''' and location type, and share ERR01, ERR54, and ERR55 with Location.
    ''' </summary>
    Private Sub VI_Locations_ColumnChanged(sender As Object, e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "alt_x_coord", "alt_y_coord", "alt_coord_type_code", "alt_identifier"
                ERR77(e)
            Case "data_provider"
                ERR54(e)
            Case "loc_type"
                ERR78(e)
            Case "longitude", "latitude"
                ERR01(e)
            Case "sys_loc_code"
                'ensures record re-evaluates when parent is changed or deleted
                ERR55(e)
                ERR78(e)
        End Select
    End Sub

    ''' <summary>
    ''' Outdoor locations check the building fields separately, and a change to the location code
    ''' reruns ERR36 along with the parent check.
    ''' </summary>
    Private Sub VI_Outdoor_Locations_ColumnChanged(sender As Object, e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "building_code"
                ERR37(e)
            Case "building_loc_type_code"
                ERR79(e)
            Case "sys_loc_code"
                'ensures record re-evaluates when parent is changed or deleted
                ERR36(e)
                ERR55(e)
        End Select
    End Sub

#End Region

End Class
