' Routes column-change events from the sample, test result/QC, water level, water table, well and
' well construction tables to rule checks, and defines several of those checks. Each dispatcher
' lowercases the changed column's name and calls every rule that reads that column, so a rule
' spanning two columns is re-run when either one is edited. The checks defined here read the
' current values of the whole row and then call AddError or RemoveError for one error code on
' named columns. Because of this, a later edit that corrects the data clears a flag that an
' earlier edit raised. The error code a check sets does not always match its method name; for
' example, ERR01 sets ERR.ERR11.
Imports EDP = SyreRa.EDP

Partial Public Class JALLABEX2Handler
    Inherits EDP.EddCustomHandler

#Region "COLUMN_CODE"
    ''' <summary>
    ''' Sample table dispatcher. sys_loc_code passes VI_Locations to ERR06 as the table to check
    ''' against, while the well and water tables pass Location. ERR19 and ERR67 are listed under
    ''' both sample_type_code and sys_loc_code, so changing either column re-evaluates them.
    ''' </summary>
    Private Sub VI_Samples_ColumnChanged(sender As Object, e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower()
            Case "data_provider"
                Me.ERR46(e)
            Case "parent_sample_code"
                Me.ERR02(e)
                Me.ERR66(e)
            Case "purge_pid", "purge_pid_unit"
                Me.ERR83(e)
            Case "sample_duration"
                Me.ERR80(e)
                Me.ERR81(e)
            Case "sample_duration_unit"
                Me.ERR81(e)
            Case "sample_matrix_code"
                Me.ERR62(e)
                Me.ERR80(e)
            Case "sample_source"
                Me.ERR64(e)
                Me.ERR65(e)
            Case "sample_type_code"
                Me.ERR19(e)
                Me.ERR62(e)
                Me.ERR64(e)
                Me.ERR65(e)
                Me.ERR66(e)
                Me.ERR67(e)
            Case "seal_adequate_yn"
                Me.ERR82(e)
            Case "sys_sample_code"
                Me.ERR02(e)
                Me.ERR05(e)
                Me.ERR55(e)
            Case "sys_loc_code"
                Me.ERR05(e)
                Me.ERR06(e, Me.VI_Locations)
                Me.ERR19(e)
                Me.ERR55(e)
                Me.ERR67(e)
            Case "tracer_test_conducted_yn"
                Me.ERR82(e)
            Case "vac_gauge_initial", "vac_gauge_final", "vac_gauge_unit"
                Me.ERR84(e)
        End Select
    End Sub
    ''' <summary>
    ''' Test result/QC dispatcher. Several rules, such as ERR30, ERR38, ERR44 and ERR86, appear
    ''' under many columns, because each one reads several fields of the row and must be re-run
    ''' whenever any of those fields changes.
    ''' </summary>
    Private Sub VI_TestResultQC_ColumnChanged(sender As Object, e As DataColumnChangeEventArgs)

        Select Case e.Column.ColumnName.ToLower()
            Case "analysis_date"
                ' The changed column's own name is passed, so the same routine serves both
                ' analysis_date and prep_date.
                Me.ERR08_09_10(e, e.Column.ColumnName, Me.ViSmp_TrsQc)
            Case "analysis_location", "lab_name_code", "qc_level", "lab_sample_id", "lab_matrix_code",
                 "dilution_factor"
                Me.ERR25(e)
            Case "cas_rn"
                Me.LookupChemicalName(e)
                Me.ERR38(e)
            Case "counting_error", "uncertainty"
                Me.ERR03(e)
                Me.ERR32(e)
                Me.ERR86(e)
            Case "critical_value", "minimum_detectable_conc"
                Me.ERR03(e)
                Me.ERR86(e)
            Case "detect_flag"
                Me.ERR40(e)
                Me.ERR22(e)
                Me.ERR44(e)
                Me.ERR42(e)
                Me.ERR86(e)
            Case "final_volume", "final_volume_unit"
                Me.ERR70(e)
            Case "interpreted_qualifiers"
                Me.VerifyQualifiers(e)
                Me.ERR30(e)
                Me.ERR40(e)
                Me.ERR73(e)
                Me.ERR86(e)
            Case "lab_anl_method_name"
                Me.ERR38(e)
            Case "lab_qualifiers"
                Me.ERR30(e)
            Case "method_detection_limit", "quantitation_limit", "detection_limit_unit"
                Me.ERR39(e)
                Me.ERR41(e)
            Case "prep_date"
                Me.ERR08_09_10(e, e.Column.ColumnName, Me.ViSmp_TrsQc)
            Case "reportable_result", "fraction"
                Me.ERR38(e)
            Case "reporting_detection_limit"
                Me.ERR39(e)
                Me.ERR03(e)
                Me.ERR41(e)
                Me.ERR44(e)
            Case "result_type_code"
                Me.ERR43(e)
                Me.ERR22(e)
                Me.ERR44(e)
                Me.ERR71(e)
            Case "result_unit"
                Me.ERR10(e)
            Case "result_value"
                Me.ERR10(e)
                Me.ERR22(e)
                Me.ERR42(e)
            Case "subsample_amount", "subsample_amount_unit"
                Me.ERR69(e)
            Case "sys_sample_code"
                ' Here e.Column is the sample code rather than a date, so both date rules are
                ' re-run by passing their column names explicitly.
                Me.ERR08_09_10(e, "analysis_date", Me.ViSmp_TrsQc)
                Me.ERR08_09_10(e, "prep_date", Me.ViSmp_TrsQc)
                Me.ERR38(e)
                Me.ERR55(e)
            Case "tic_retention_time"
                Me.ERR43(e)
                Me.ERR71(e)
            Case "validated_yn"
                Me.ERR30(e)
                Me.ERR45(e)
                Me.ERR72(e)
                Me.ERR73(e)
            Case "validation_level"
                Me.ERR45(e)
            Case "validator_qualifiers"
                Me.ERR30(e)
                Me.ERR72(e)
                Me.ERR73(e)
        End Select
    End Sub
    ''' <summary>
    ''' Water level dispatcher. Any of the three depth or elevation columns re-runs ERR15, and
    ''' either the dry flag or the level depth re-runs ERR07.
    ''' </summary>
    Private Sub WaterLevel_ColumnChanged(sender As Object, e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower()
            Case "corrected_elev", "measured_depth_of_well", "depth_unit"
                Me.ERR15(e)
            Case "dry_indicator_yn", "water_level_depth"
                Me.ERR07(e)
            Case "sys_loc_code"
                Me.ERR06(e, Me.Location)
                Me.ERR55(e)
        End Select
    End Sub
    ''' <summary>
    ''' Water table dispatcher. A value and its unit column share one rule, so editing either one
    ''' re-checks the pair.
    ''' </summary>
    Private Sub WaterTable_ColumnChanged(sender As Object, e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower()
            Case "sys_loc_code"
                Me.ERR06(e, Me.Location)
                Me.ERR55(e)
            Case "capped_pressure", "capped_pressure_unit"
                Me.ERR53(e)
            Case "temperature", "temperature_unit"
                Me.ERR16(e)
        End Select
    End Sub

    ''' <summary>
    ''' Well dispatcher. The datum columns all feed ERR27, and datum_value and datum_unit also feed
    ''' ERR47.
    ''' </summary>
    Private Sub Well_ColumnChanged(sender As Object, e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower()
            Case "datum_start_date", "step_or_linear", "datum_collection_method_code", "datum_desc"
                Me.ERR27(e)
            Case "datum_value", "datum_unit"
                Me.ERR27(e)
                Me.ERR47(e)
            Case "stickup_height", "stickup_unit"
                Me.ERR60(e)
            Case "sump_length", "sump_unit"
                Me.ERR61(e)
            Case "sys_loc_code"
                Me.ERR06(e, Me.Location)
                Me.ERR55(e)
            Case "top_casing_elev", "well_status"
                Me.ERR58(e)
        End Select
    End Sub
    ''' <summary>
    ''' Well construction dispatcher. Each measurement is paired with its unit column, in the same
    ''' way as the other tables.
    ''' </summary>
    Private Sub WellConstruction_ColumnChanged(sender As Object, e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower()
            Case "inner_diameter", "outer_diameter", "diameter_unit"
                Me.ERR17(e)
            Case "slot_size", "slot_size_unit"
                Me.ERR49(e)
            Case "thickness", "thickness_unit"
                Me.ERR48(e)
            Case "sys_loc_code"
                Me.ERR06(e, Me.Location)
                Me.ERR55(e)
        End Select
    End Sub

#End Region

    ''' <summary>
    ''' Delegates the qualifier check to resultChecker and then removes ERR.ERR69 from the changed
    ''' column of this row. Because the removal runs after the delegate, that code never remains on
    ''' the column when this method returns.
    ''' </summary>
    Private Sub VerifyQualifiers(ByVal e As DataColumnChangeEventArgs)
        'Make sure all of the qualifiers are there
        resultChecker.VerifyQualifiers(e)

        'Remove the error from the data changed event
        MyBase.RemoveError(e.Row, e.Column, ERR.ERR69)

    End Sub

#Region "ERROR HANDLERS"
#Region "Location"

    ' Check Lat/Long basic range (valid cases only)
    Friend Sub ERR01(ByVal e As DataColumnChangeEventArgs)
        ' Sets or clears ERR.ERR11 on both Latitude and Longitude together, so the two columns
        ' always carry the same flag state.
        Dim dRow As DataRow
        dRow = e.Row

        Dim lat As Double
        Dim lon As Double

        'See if we have both lon and lat coords to work with
        If dRow.IsNull("Latitude") OrElse dRow.IsNull("Longitude") OrElse
            Not Double.TryParse(dRow("Latitude").ToString(), lat) OrElse Not Double.TryParse(dRow("Longitude").ToString(), lon) Then
            ' If either value is missing or is not a number, the flag is cleared instead of set,
            ' so this rule judges only pairs that parse.
            Me.RemoveError(e.Row, e.Row.Table.Columns("Latitude"), ERR.ERR11)
            Me.RemoveError(e.Row, e.Row.Table.Columns("Longitude"), ERR.ERR11)
            Exit Sub
        End If

        'If later we find a bounding box that's proved to be OK then we should change this back to False
        Dim outOfBounds As Boolean = False

        'Loop through the bounds and flag lat/long as error if outside of ALL bounding boxes (look for fails only)
        For Each bb In CoordBounds
            ' Bounds are inclusive, and one containing box is enough to pass. Example: with boxes
            ' lat 10–20 and lat 30–40 and a latitude of 35, the first box sets outOfBounds to
            ' True, the second box resets it to False, and the loop exits.
            If lat < bb.lat_min OrElse lat > bb.lat_max OrElse
                lon < bb.long_min OrElse lon > bb.long_max Then
                outOfBounds = True
            Else
                outOfBounds = False
                Exit For
            End If
        Next

        ' If CoordBounds is empty, the loop body never runs, outOfBounds stays False, and the
        ' flags are cleared.
        If outOfBounds Then
            Me.AddError(e.Row, e.Row.Table.Columns("Latitude"), ERR.ERR11)
            Me.AddError(e.Row, e.Row.Table.Columns("Longitude"), ERR.ERR11)
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns("Latitude"), ERR.ERR11)
            Me.RemoveError(e.Row, e.Row.Table.Columns("Longitude"), ERR.ERR11)
        End If
    End Sub

    'ERR#02 Check for a parent sample code equal to the sample code (a circular reference should be flagged)
    Private Sub ERR02(ByVal e As DataColumnChangeEventArgs)

        Dim dRow As DataRow
        dRow = e.Row
        'Only perform this test if both parent (sample) code and sample code (primary key) are not null
        If Not dRow.IsNull("parent_sample_code") AndAlso Not dRow.IsNull("sys_sample_code") Then
            ' The comparison ignores case, so "ABC-1" and "abc-1" count as a circular reference.
            If dRow("sys_sample_code").ToString().ToLower() = dRow("parent_sample_code").ToString().ToLower() Then
                'This relationship should not be circular
                'flag parent code to error field if it matches the sample code
                Me.AddError(e.Row, e.Row.Table.Columns("parent_sample_code"), ERR.ERR02)
            Else
                Me.RemoveError(e.Row, e.Row.Table.Columns("parent_sample_code"), ERR.ERR02)
            End If
        Else
            ' A null in either column clears the flag, because no self-reference can be judged.
            Me.RemoveError(e.Row, e.Row.Table.Columns("parent_sample_code"), ERR.ERR02)
        End If

    End Sub

    ' Check for negative reporting detection limits
    Private Sub ERR03(ByVal e As DataColumnChangeEventArgs)
        Dim dRow As DataRow
        Dim value As Double
        dRow = e.Row


        ' The negative check applies only when reporting_detection_limit has a value and all four
        ' of minimum_detectable_conc, counting_error, uncertainty and critical_value are null. If
        ' any of those four is present, ERR.ERR12 is cleared.
        If Not dRow.IsNull("reporting_detection_limit") AndAlso
            dRow.IsNull("minimum_detectable_conc") AndAlso
            dRow.IsNull("counting_error") AndAlso
            dRow.IsNull("uncertainty") AndAlso
            dRow.IsNull("critical_value") Then

            ' Text that does not parse is not flagged here. "-0.5" sets ERR.ERR12, while "abc" or
            ' "0" clears it.
            If Double.TryParse(dRow("reporting_detection_limit").ToString(), value) AndAlso value < 0 Then
                Me.AddError(e.Row, e.Row.Table.Columns("reporting_detection_limit"), ERR.ERR12)
            Else
                Me.RemoveError(e.Row, e.Row.Table.Columns("reporting_detection_limit"), ERR.ERR12)
            End If
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns("reporting_detection_limit"), ERR.ERR12)
        End If
    End Sub

    ' Check for incomplete coordinates in sample_location table record
    Friend Sub ERR04(ByVal e As DataColumnChangeEventArgs)
        ' alt_x_coord, alt_y_coord, alt_identifier and alt_coord_type_code form a group that must
        ' be all null or all filled. Each one gets ERR.ERR66 when it is null while any of the
        ' other three is set. Example: if only alt_x_coord is filled, the other three are flagged
        ' and alt_x_coord is not.
        Dim dRow As DataRow
        dRow = e.Row

        'All of these should set/clear at the same time
        If dRow.IsNull("alt_x_coord") AndAlso (Not dRow.IsNull("alt_y_coord") OrElse
                                               Not dRow.IsNull("alt_identifier") OrElse
                                               Not dRow.IsNull("alt_coord_type_code")) Then
            Me.AddError(e.Row, e.Row.Table.Columns("alt_x_coord"), ERR.ERR66)
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns("alt_x_coord"), ERR.ERR66)
        End If


        If dRow.IsNull("alt_y_coord") AndAlso (Not dRow.IsNull("alt_x_coord") OrElse
                                               Not dRow.IsNull("alt_identifier") OrElse
                                               Not dRow.IsNull("alt_coord_type_code")) Then
            Me.AddError(e.Row, e.Row.Table.Columns("alt_y_coord"), ERR.ERR66)
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns("alt_y_coord"), ERR.ERR66)
        End If

        If dRow.IsNull("alt_identifier") AndAlso (Not dRow.IsNull("alt_y_coord") OrElse
                                                  Not dRow.IsNull("alt_x_coord") OrElse
                                                  Not dRow.IsNull("alt_coord_type_code")) Then
            Me.AddError(e.Row, e.Row.Table.Columns("alt_identifier"), ERR.ERR66)
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns("alt_identifier"), ERR.ERR66)
        End If

        If dRow.IsNull("alt_coord_type_code") AndAlso (Not dRow.IsNull("alt_y_coord") OrElse
                                                       Not dRow.IsNull("alt_identifier") OrElse
                                                       Not dRow.IsNull("alt_x_coord")) Then
            Me.AddError(e.Row, e.Row.Table.Columns("alt_coord_type_code"), ERR.ERR66)
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns("alt_coord_type_code"), ERR.ERR66)
        End If

    End Sub

    'ERR#05 Sample code must be unique in terms of the location code. 
    'If a sample ID and location ID are equal, it's most likely the sample code has just been copied into the location code, in which case this check will catch it
    Friend Sub ERR05(ByVal e As DataColumnChangeEventArgs)

        ' Called from the sample dispatcher for both sys_sample_code and sys_loc_code, so editing
        ' either side of the comparison re-evaluates the rule.
        Dim dRow As DataRow
        dRow = e.Row

        ' Geology sample rows compare geo_sample_code and set ERR.ERR14. Rows from every other
        ' table compare sys_sample_code and set ERR.ERR13.
        If dRow.Table.TableName = GeologySamples.TableName Then


            If Not dRow.IsNull("geo_sample_code") AndAlso Not dRow.IsNull("sys_loc_code") Then
                ' The ToUpper comparison ignores case, so "MW-1" matches "mw-1".
                If dRow("geo_sample_code").ToString().ToUpper() = dRow("sys_loc_code").ToString().ToUpper() Then
                    Me.AddError(e.Row, e.Row.Table.Columns("geo_sample_code"), ERR.ERR14)
                Else
                    Me.RemoveError(e.Row, e.Row.Table.Columns("geo_sample_code"), ERR.ERR14)
                End If
            Else
                Me.RemoveError(e.Row, e.Row.Table.Columns("geo_sample_code"), ERR.ERR14)
            End If

        Else


            ' Rows from non-geology tables are read by the names sys_sample_code and sys_loc_code,
            ' so the calling table must contain both columns. If either value is null, the flag is
            ' cleared.
            If Not dRow.IsNull("sys_sample_code") AndAlso Not dRow.IsNull("sys_loc_code") Then
                If dRow("sys_sample_code").ToString().ToUpper() = dRow("sys_loc_code").ToString().ToUpper() Then
                    Me.AddError(e.Row, e.Row.Table.Columns("sys_sample_code"), ERR.ERR13)
                Else
                    Me.RemoveError(e.Row, e.Row.Table.Columns("sys_sample_code"), ERR.ERR13)
                End If
            Else
                Me.RemoveError(e.Row, e.Row.Table.Columns("sys_sample_code"), ERR.ERR13)
            End If


        End If
    End Sub

#End Region

#End Region

End Class
