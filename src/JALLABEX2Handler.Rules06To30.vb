' Validation rules for the JALLABEX2Handler partial class. Most rules take a
' DataColumnChangeEventArgs, read the edited row and decide whether to call AddError or
' RemoveError for one column and one EddErrors code. A rule calls RemoveError whenever its
' condition no longer holds, so an error set on an earlier edit clears once the row is corrected.
' ERR20 is the exception: it handles a row change and sets its error on the whole row. The rules
' also share state that is held outside these methods: the DbLocations cache, the sampleRow field,
' err26LocTypes, the BasicChemistry and TestResultQC tables, the Smp_TrsQc relation and
' _formatDefinition.package.
Imports SyreRa.EDP
Imports SyreRa.Common

Partial Public Class JALLABEX2Handler
    Inherits EddCustomHandler

#Region "  AdditionalQCTest Checks "

    ''' <summary>
    ''' Checks that the row's sys_loc_code names a known location. It looks in four places in turn:
    ''' codes cached in DbLocations, non-comment rows of parentTable, the package's dt_location rows
    ''' for the connection's facility, and finally a database query. The error is set only when
    ''' every place comes up empty.
    ''' </summary>
    Friend Sub ERR06(ByVal e As DataColumnChangeEventArgs, ByVal parentTable As DataTable)
        Dim dataRow As DataRow
        dataRow = e.Row
        ' A null value, an empty string or a comment row skips the whole search and clears the
        ' error at the final Else.
        If dataRow.IsNull("sys_loc_code") = False AndAlso _
            dataRow("sys_loc_code").ToString.Length > 0 AndAlso Not IsCommentRow(e.Row) Then
            'ERROR 06 - Select By sys_loc_code
            Dim locCode As String = dataRow("sys_loc_code").ToString
            'check the locations already found in the database
            Dim setError As Boolean = False
            ' DbLocations holds only codes the query below has already confirmed. A repeated code
            ' therefore skips the database round trip.
            If DbLocations.Contains(locCode) Then
                setError = True
            End If

            'get sys_loc_code from the parent table
            If setError = False AndAlso parentTable.Rows.Count > 0 Then
                ' Single quotes are doubled so the code stays a literal inside the filter
                ' expression. For example, A'1 becomes sys_loc_code='A''1'.
                Dim locrows() As DataRow = parentTable.Select(String.Format("sys_loc_code='{0}'", locCode.Replace("'", "''")))
                For Each lr As DataRow In locrows
                    ' Comment rows in the parent table do not count as a definition of the
                    ' location.
                    If Not IsCommentRow(lr) Then
                        setError = True
                        Exit For
                    End If
                Next
            End If
            ' When the location was already found, control goes to the Else branch even without a
            ' connection. Every use of Connection there is guarded by setError = False, so those
            ' uses are skipped and the error is removed.
            If setError = False AndAlso _formatDefinition.package.Connection Is Nothing Then
                If parentTable.Rows.Count > 0 Then
                    'there is no database, only fire an error if there are sample rows, implying that
                    'the sample code combination may be checked against other data.
                    AddError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.LocationDoesntExist)
                Else
                    ' Without a connection and with no parent rows, there is nothing to compare
                    ' against, so the error is cleared instead of raised.
                    RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.LocationDoesntExist)
                End If
            Else
                'there is a db connection
                'are there rows with the location in the format and the facility matches
                If setError = False AndAlso _
                        _formatDefinition.package.Tables("dt_location").Rows.Count > 0 AndAlso _
                        _formatDefinition.package.Tables("dt_location").Select( _
                            String.Format("facility_id={0} and sys_loc_code='{1}'", _
                            _formatDefinition.package.Connection.FacilityId, _
                                  locCode.Replace("'", "''"))).Length > 0 Then
                    ' This matches only locations already loaded into the package for the
                    ' connection's FacilityId; a row for another facility does not count.
                    setError = True
                End If

                'still no
                If setError = False Then
                    'does the db contain the well?
                    Dim ds As New DataSet
                    ' The query selects only sys_loc_code into a fresh DataSet table named
                    ' dt_location. FacilityId is inserted unquoted and the code is quote-escaped
                    ' as above.
                    _formatDefinition.package.Connection.Fill(ds, "dt_location", _
                                                 String.Format("select sys_loc_code from dt_location where facility_id={0} and sys_loc_code='{1}'", _
                                                                _formatDefinition.package.Connection.FacilityId, _
                                                                locCode.Replace("'", "''")))
                    ' Only hits are cached. A code that is missing is queried again on every later
                    ' change to that row.
                    If ds.Tables("dt_location").Rows.Count > 0 Then
                        setError = True
                        DbLocations.Add(locCode)
                    End If

                End If

                If setError = False Then
                    AddError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.LocationDoesntExist)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.LocationDoesntExist)
                End If
            End If
        Else
            ' Empty, null or comment rows never carry this error.
            RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.LocationDoesntExist)
        End If

    End Sub

    ''' <summary>
    ''' water_level_depth is required unless dry_indicator_yn is Y in any case. A null
    ''' dry_indicator_yn becomes "" through ToString, so it counts as not dry and an empty depth is
    ''' flagged.
    ''' </summary>
    Friend Sub ERR07(ByVal e As DataColumnChangeEventArgs)

        Dim dataRow As DataRow
        dataRow = e.Row

        If dataRow.IsNull("water_level_depth") AndAlso dataRow("dry_indicator_yn").ToString.ToUpper <> "Y" Then
            AddError(e.Row, e.Row.Table.Columns("water_level_depth"), EddErrors.MissingDepth)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("water_level_depth"), EddErrors.MissingDepth)
        End If
    End Sub

    ''' <summary>
    ''' Shared by the 08, 09 and 10 rules: the value in date_field must not fall before the parent
    ''' sample's date. The parent row is found through relation.
    ''' </summary>
    Private Sub ERR08_09_10(ByVal e As DataColumnChangeEventArgs, ByVal date_field As String, ByVal relation As EddRelation)
        Dim dataRow As DataRow
        dataRow = e.Row
        'ERROR 08, 09, 10 - Date must not be earlier than the sample date
        If dataRow.IsNull(date_field) OrElse dataRow.IsNull("sys_sample_code") OrElse relation.ParentTable.Rows.Count <= 0 Then
            ''REMOVE ERROR 08/09/10
            RemoveError(e.Row, dataRow.Table.Columns(date_field), EddErrors.BadDate)
        Else

            ' The parent row is reused across calls to save a relation lookup. It is refreshed
            ' when it is missing, detached, deleted, not a row of the relation's parent table or
            ' belongs to a different sys_sample_code than the edited row.
            If sampleRow Is Nothing OrElse sampleRow.RowState = DataRowState.Detached OrElse sampleRow.RowState = DataRowState.Deleted OrElse sampleRow.Table IsNot relation.ParentTable OrElse Not sampleRow.Item("sys_sample_code").ToString.Equals(dataRow.Item("sys_sample_code")) Then
                ' If the edited row has no parent row, the error is cleared and the method
                ' returns. An orphan row is not reported by this rule.
                sampleRow = relation.GetParentRow(e.Row)
                If sampleRow Is Nothing Then
                    RemoveError(e.Row, dataRow.Table.Columns(date_field), EddErrors.BadDate)
                    Exit Sub
                End If
            End If
            Dim sample_date_field As String
            ' Tables whose name starts with VI, in any case, compare against sample_start_date;
            ' all others use sample_date.
            If e.Row.Table.TableName.ToUpper.StartsWith("VI") Then
                sample_date_field = "sample_start_date"
            Else
                sample_date_field = "sample_date"
            End If
            If Not sampleRow.IsNull(sample_date_field) Then
                Dim d1, d2 As Date
                ' Both values go through Date.TryParse. If either fails to parse, the comparison
                ' is skipped and control falls through to RemoveError.
                If Date.TryParse(dataRow(date_field), d2) AndAlso Date.TryParse(sampleRow(sample_date_field), d1) Then
                    ' Only a strictly earlier date is flagged. A value one day before the sample
                    ' date adds the error, while the same date passes.
                    If Date.Compare(d2, d1) < 0 Then

                        AddError(e.Row, dataRow.Table.Columns(date_field), EddErrors.BadDate)
                        Exit Sub
                    End If
                End If
            End If
            'REMOVE ERROR 08/09/10
            RemoveError(e.Row, dataRow.Table.Columns(date_field), EddErrors.BadDate)
        End If
    End Sub

    ''' <summary>
    ''' Compares analysis_date with sample_date inside the same row, so it needs no parent lookup.
    ''' </summary>
    Friend Sub ERR08ForBasicChem(ByVal e As DataColumnChangeEventArgs)
        Dim dataRow As DataRow
        dataRow = e.Row
        ' If either CDate conversion throws, the empty Catch leaves whatever error state the
        ' column already had unchanged.
        Try
            If Not dataRow.Item("sample_date") Is DBNull.Value AndAlso Not dataRow.Item("analysis_date") Is DBNull.Value AndAlso _
                Date.Compare(CDate(dataRow.Item("analysis_date")), CDate(dataRow.Item("sample_date"))) < 0 Then
                AddError(e.Row, dataRow.Table.Columns("analysis_date"), EddErrors.BadDate)
            Else
                RemoveError(e.Row, dataRow.Table.Columns("analysis_date"), EddErrors.BadDate)
            End If
        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' result_value and result_unit must be given together. The error goes on whichever column is
    ''' empty and is removed from the other, so only one of the two columns carries it at a time.
    ''' </summary>
    Friend Sub ERR10(ByVal e As DataColumnChangeEventArgs)

        Dim dataRow As DataRow
        dataRow = e.Row
        'Error 10 - If result_value is Not Null then result_unit
        If Not dataRow.IsNull("result_value") AndAlso dataRow.IsNull("result_unit") Then
            ' For example, value 5 with no unit moves the error from result_value to result_unit.
            RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors._Error_37)
            AddError(e.Row, e.Row.Table.Columns("result_unit"), EddErrors._Error_37)
        ElseIf Not dataRow.IsNull("result_unit") AndAlso dataRow.IsNull("result_value") Then
            RemoveError(e.Row, e.Row.Table.Columns("result_unit"), EddErrors._Error_37)
            AddError(e.Row, e.Row.Table.Columns("result_value"), EddErrors._Error_37)
        Else
            'remove both errors
            RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors._Error_37)
            ' This branch runs when both columns are filled or both are empty; in either case
            ' neither is flagged.
            RemoveError(e.Row, e.Row.Table.Columns("result_unit"), EddErrors._Error_37)
        End If
    End Sub

    Friend Sub ERR11(ByVal e As DataColumnChangeEventArgs)

        ' The Static list is built once and kept across calls. The matrix code is uppercased
        ' first, so wg matches WG.
        Static sample_matrices As New List(Of String)(New String() {"WG", "SO"})
        Dim dataRow As DataRow
        dataRow = e.Row
        'ERROR 11 - Missing start_depth, end_depth, depth_unit for sample_matrix_code 'WG' or 'SO'
        If sample_matrices.Contains(dataRow("sample_matrix_code").ToString.ToUpper) Then
            ' Each of the three columns is flagged on its own, so a row can carry from one to
            ' three NeedsDepth errors.
            If dataRow.IsNull("start_depth") Then
                AddError(e.Row, e.Row.Table.Columns("start_depth"), EddErrors.NeedsDepth)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("start_depth"), EddErrors.NeedsDepth)
            End If

            If dataRow.IsNull("end_depth") Then
                AddError(e.Row, e.Row.Table.Columns("end_depth"), EddErrors.NeedsDepth)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("end_depth"), EddErrors.NeedsDepth)
            End If

            If dataRow.IsNull("depth_unit") Then
                AddError(e.Row, e.Row.Table.Columns("depth_unit"), EddErrors.NeedsDepth)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("depth_unit"), EddErrors.NeedsDepth)
            End If
        Else
            'remove depth errors
            RemoveError(e.Row, e.Row.Table.Columns("start_depth"), EddErrors.NeedsDepth)
            RemoveError(e.Row, e.Row.Table.Columns("end_depth"), EddErrors.NeedsDepth)
            RemoveError(e.Row, e.Row.Table.Columns("depth_unit"), EddErrors.NeedsDepth)
        End If

    End Sub

    ''' <summary>
    ''' Same three depth columns as ERR11, but flagged with _Error_34. It applies only when
    ''' sample_type_code is N or FD and the matrix is WG or SO, so one column can carry both codes
    ''' at once.
    ''' </summary>
    Friend Sub ERR12(ByVal e As DataColumnChangeEventArgs)

        Static sample_types As New List(Of String)(New String() {"N", "FD"})
        Static sample_matrices As New List(Of String)(New String() {"WG", "SO"})
        Dim dataRow As DataRow
        dataRow = e.Row
        'ERROR 12 - Missing start_depth, end_depth, depth_unit for sample_type_code and sample_matrix_code
        If sample_types.Contains(dataRow("sample_type_code").ToString.ToUpper) AndAlso sample_matrices.Contains(dataRow("sample_matrix_code").ToString.ToUpper) Then
            If dataRow.IsNull("start_depth") Then
                AddError(e.Row, e.Row.Table.Columns("start_depth"), EddErrors._Error_34)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("start_depth"), EddErrors._Error_34)
            End If
            If dataRow.IsNull("end_depth") Then
                AddError(e.Row, e.Row.Table.Columns("end_depth"), EddErrors._Error_34)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("end_depth"), EddErrors._Error_34)
            End If
            If dataRow.IsNull("depth_unit") Then
                AddError(e.Row, e.Row.Table.Columns("depth_unit"), EddErrors._Error_34)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("depth_unit"), EddErrors._Error_34)
            End If
        Else
            RemoveError(e.Row, e.Row.Table.Columns("start_depth"), EddErrors._Error_34)
            RemoveError(e.Row, e.Row.Table.Columns("end_depth"), EddErrors._Error_34)
            RemoveError(e.Row, e.Row.Table.Columns("depth_unit"), EddErrors._Error_34)
        End If

    End Sub


    ''' <summary>
    ''' Flags sample_matrix_code when a blank-type sample code (TB, EB or FB) is paired with matrix
    ''' WG or SO, both compared in upper case.
    ''' </summary>
    Friend Sub ERR13(ByVal e As DataColumnChangeEventArgs)

        Static sample_types As New List(Of String)(New String() {"TB", "EB", "FB"})
        Static sample_matrices As New List(Of String)(New String() {"WG", "SO"})
        Dim dataRow As DataRow
        dataRow = e.Row
        'ERROR 13 - Invalid sample_matrix_code 'WG' or 'SO' for sample_type_code 'TB', 'EB' or 'FB'
        If sample_types.Contains(dataRow("sample_type_code").ToString.ToUpper) AndAlso sample_matrices.Contains(dataRow("sample_matrix_code").ToString.ToUpper) Then
            AddError(e.Row, e.Row.Table.Columns("sample_matrix_code"), EddErrors._Error_32)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("sample_matrix_code"), EddErrors._Error_32)
        End If
    End Sub

    ''' <summary>
    ''' A detection_limit_unit with none of the three limit values is flagged. The error clears as
    ''' soon as any one of the three limits is present or the unit is removed.
    ''' </summary>
    Friend Sub ERR14(ByVal e As DataColumnChangeEventArgs)

        Dim dataRow As DataRow
        dataRow = e.Row
        If Not dataRow.IsNull("detection_limit_unit") AndAlso dataRow.IsNull("reporting_detection_limit") AndAlso _
        dataRow.IsNull("method_detection_limit") AndAlso dataRow.IsNull("quantitation_limit") Then
            AddError(e.Row, e.Row.Table.Columns("detection_limit_unit"), EddErrors._Error_33)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("detection_limit_unit"), EddErrors._Error_33)
        End If
    End Sub

    ''' <summary>
    ''' The error is set on depth_unit, not on the value columns, because that is the field the user
    ''' must fill in.
    ''' </summary>
    Friend Sub ERR15(ByVal e As DataColumnChangeEventArgs)

        Dim dataRow As DataRow
        dataRow = e.Row
        'ERROR 15 - Invalid corrected_elev or measured_depth_of_well without depth_unit.
        If dataRow.IsNull("depth_unit") Then
            ' Either corrected_elev or measured_depth_of_well alone is enough to require
            ' depth_unit.
            If Not dataRow.IsNull("corrected_elev") OrElse Not dataRow.IsNull("measured_depth_of_well") Then
                'ERROR 15
                AddError(e.Row, e.Row.Table.Columns("depth_unit"), EddErrors._Error_31)
            Else
                'REMOVE ERROR 15
                RemoveError(e.Row, e.Row.Table.Columns("depth_unit"), EddErrors._Error_31)
            End If
        Else
            'REMOVE ERROR 15
            RemoveError(e.Row, e.Row.Table.Columns("depth_unit"), EddErrors._Error_31)
        End If
    End Sub

    ''' <summary>
    ''' A temperature without temperature_unit is flagged on the unit column; a unit with no
    ''' temperature is allowed.
    ''' </summary>
    Friend Sub ERR16(ByVal e As DataColumnChangeEventArgs)

        Dim dataRow As DataRow
        dataRow = e.Row
        'Error 16 - Missing temperature_unit for temperature
        If dataRow.IsNull("temperature_unit") AndAlso Not dataRow.IsNull("temperature") Then
            AddError(e.Row, e.Row.Table.Columns("temperature_unit"), EddErrors._Error_45)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("temperature_unit"), EddErrors._Error_45)
        End If
    End Sub
    ''' <summary>
    ''' Either diameter alone requires diameter_unit; the error sits on diameter_unit, the column
    ''' that must be filled.
    ''' </summary>
    Friend Sub ERR17(ByVal e As DataColumnChangeEventArgs)

        Dim dataRow As DataRow
        dataRow = e.Row
        'Error 17 - Missing diameter_unit for inner_diameter or outer_diameter
        If dataRow.IsNull("diameter_unit") Then
            If Not dataRow.IsNull("inner_diameter") OrElse Not dataRow.IsNull("outer_diameter") Then
                AddError(e.Row, e.Row.Table.Columns("diameter_unit"), EddErrors._Error_19)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("diameter_unit"), EddErrors._Error_19)
            End If
        Else
            RemoveError(e.Row, e.Row.Table.Columns("diameter_unit"), EddErrors._Error_19)
        End If

    End Sub


    ''' <summary>
    ''' Flags a missing sys_loc_code when sample_type_code, uppercased, is N. Only DBNull counts as
    ''' missing here, so an empty string passes, unlike ERR06, which treats it as blank.
    ''' </summary>
    Friend Sub ERR19(ByVal e As DataColumnChangeEventArgs)
        Dim dataRow As DataRow
        dataRow = e.Row
        'Error 19 - sys_loc_code is mandatory when Sample_Type is "Normal Field Sample".
        If (Not dataRow.Item("sample_type_code") Is DBNull.Value) AndAlso Utilities.String.ToUpper(dataRow("sample_type_code")) = "N" AndAlso (dataRow.Item("sys_loc_code") Is DBNull.Value) Then
            AddError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors._Error_08)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors._Error_08)
        End If
    End Sub

#End Region

#Region "  TestResultQC Checks "
    ''' <summary>
    ''' Row-change handler that flags a sample row with no child rows in TestResultQC. The error is
    ''' set on the row, not on a column. Each GoTo done acts as an early return.
    ''' </summary>
    Public Sub ERR20(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        'ERROR 20
        If e.Row.RowState = DataRowState.Detached Then
            GoTo done
        End If
        ' When TestResultQC is empty, no sample can have children, so the rule is switched off by
        ' clearing the error.
        If TestResultQC.Rows.Count = 0 Then
            'REMOVE ERROR 20
            RemoveError(e.Row, EddErrors._Error_04)
            GoTo done
        End If
        ' A null first column or a comment row is never flagged.
        If e.Row.IsNull(0) OrElse IsCommentRow(e.Row) Then
            'REMOVE ERROR 20
            RemoveError(e.Row, EddErrors._Error_04)
            GoTo done
        End If
        ' Child rows are taken through the Smp_TrsQc relation; one child is enough to clear the
        ' error.
        Dim rows() As DataRow = Smp_TrsQc.GetChildRows(e.Row)
        If rows.Length > 0 Then
            'REMOVE ERROR 20
            RemoveError(e.Row, EddErrors._Error_04)
            GoTo done
        End If
        'ADD ERROR 20
        AddError(e.Row, EddErrors._Error_04)
done:
    End Sub

#End Region
    
#Region "  Sample Checks "

    ''' <summary>
    ''' Flags a missing parent_sample_code when the sample type's rt_sample_type row has
    ''' needs_parent_sample equal to Y.
    ''' </summary>
    Friend Sub ERR21(ByVal e As DataColumnChangeEventArgs)
        Dim dataRow As DataRow
        dataRow = e.Row
        'Error 21 - parent_sample_code missing for QC Samples
        If dataRow.IsNull("parent_sample_code") AndAlso Not dataRow.IsNull("sample_type_code") Then
            ' Rows.Find looks up sample_type_code by the primary key of rt_sample_type. An unknown
            ' code returns Nothing and takes the clearing branch.
            Dim rsType As DataRow = _formatDefinition.package.Tables("rt_sample_type").Rows.Find(dataRow("sample_type_code"))
            If rsType IsNot Nothing AndAlso rsType("needs_parent_sample").ToString.ToUpper = "Y" Then
                AddError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors._Error_10)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors._Error_10)
            End If
        Else
            RemoveError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors._Error_10)
        End If

    End Sub

#End Region

#Region "  BasicChemistry Checks "

    ''' <summary>
    ''' A detected result (detect_flag Y) of type TRG or TIC must have a result_value. Other result
    ''' types, or a missing flag, clear the error.
    ''' </summary>
    Friend Sub ERR22(ByVal e As DataColumnChangeEventArgs)
        Dim dataRow As DataRow
        dataRow = e.Row
        If (Not dataRow.IsNull("detect_flag")) AndAlso Utilities.String.ToUpper(dataRow("detect_flag")) = "Y" AndAlso dataRow.IsNull("result_value") AndAlso _
            (Not dataRow.IsNull("result_type_code")) AndAlso (Utilities.String.ToUpper(dataRow("result_type_code")) = "TRG" Or Utilities.String.ToUpper(dataRow("result_type_code")) = "TIC") Then
            AddError(e.Row, e.Row.Table.Columns("result_value"), EddErrors._Error_06)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors._Error_06)
        End If
    End Sub

    ''' <summary>
    ''' A non-detect (detect_flag N) of type TRG, TIC or SC must have a reporting_detection_limit.
    ''' The only AddError path exits early, and every other path reaches the single RemoveError at
    ''' the end.
    ''' </summary>
    Friend Sub ERR23(ByVal e As DataColumnChangeEventArgs)
        Dim resultTypeCode As String = String.Empty
        Dim dataRow As DataRow
        dataRow = e.Row
        ' A null result_type_code leaves resultTypeCode as the empty string, which matches none of
        ' the three codes.
        If Not dataRow.IsNull("result_type_code") Then
            resultTypeCode = Utilities.String.ToUpper(dataRow("result_type_code").ToString)
        End If
        If (Not dataRow.IsNull("detect_flag")) AndAlso Utilities.String.ToUpper(dataRow("detect_flag")) = "N" Then
            If resultTypeCode = "TRG" OrElse resultTypeCode = "TIC" OrElse resultTypeCode = "SC" Then
                If dataRow.IsNull("reporting_detection_limit") Then
                    AddError(e.Row, e.Row.Table.Columns("reporting_detection_limit"), EddErrors._Error_05)
                    Exit Sub
                End If
            End If
        End If
        RemoveError(e.Row, e.Row.Table.Columns("reporting_detection_limit"), EddErrors._Error_05)
    End Sub

    ''' <summary>
    ''' A non-empty parent_sample_code must match some sys_sample_code in the BasicChemistry table.
    ''' A null value gives "" through ToString and is cleared.
    ''' </summary>
    Friend Sub ERR24(ByVal e As DataColumnChangeEventArgs)
        'Error 24 - parent_sample_code should present in dt_sample of basic checmistry
        If e.Row.Item("parent_sample_code").ToString() <> "" Then
            ' Quotes are doubled so the code stays a literal in the Select filter. A zero-length
            ' result array means no matching sample.
            If BasicChemistry.Select("sys_sample_code='" & e.Row.Item("parent_sample_code").ToString().Replace("'", "''") & "'").Length = 0 Then
                AddError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors._Error_65)
                Exit Sub
            End If
        End If
        RemoveError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors._Error_65)
    End Sub

    ''' <summary>
    ''' Each lab field is flagged on its own when analysis_location is present and not FI in any
    ''' case. A null analysis_location clears them all.
    ''' </summary>
    Friend Sub ERR25(ByVal e As DataColumnChangeEventArgs)
        Dim dataRow As DataRow
        dataRow = e.Row
        'Error 25 - lab_name_code, qc_level, lab_sample_id, lab_matrix_code and dilation_factor is mandatory if analysis_location is not 'FI" 
        If (Not dataRow.IsNull("analysis_location")) AndAlso dataRow("analysis_location").ToString.ToUpper <> "FI" Then
            If dataRow.IsNull("lab_name_code") Then
                AddError(e.Row, e.Row.Table.Columns("lab_name_code"), EddErrors._Error_16)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("lab_name_code"), EddErrors._Error_16)
            End If
            If dataRow.IsNull("qc_level") Then
                AddError(e.Row, e.Row.Table.Columns("qc_level"), EddErrors._Error_16)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("qc_level"), EddErrors._Error_16)
            End If
            If dataRow.IsNull("lab_sample_id") Then
                AddError(e.Row, e.Row.Table.Columns("lab_sample_id"), EddErrors._Error_16)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("lab_sample_id"), EddErrors._Error_16)
            End If
            If dataRow.IsNull("lab_matrix_code") Then
                AddError(e.Row, e.Row.Table.Columns("lab_matrix_code"), EddErrors._Error_16)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("lab_matrix_code"), EddErrors._Error_16)
            End If
            ' dilution_factor is checked only when the table has that column, so the rule also
            ' works on tables without it.
            If (e.Row.Table.Columns.Contains("dilution_factor")) Then
                If dataRow.IsNull("dilution_factor") Then
                    AddError(e.Row, e.Row.Table.Columns("dilution_factor"), EddErrors._Error_16)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("dilution_factor"), EddErrors._Error_16)
                End If
            End If
        Else
            RemoveError(e.Row, e.Row.Table.Columns("lab_name_code"), EddErrors._Error_16)
            RemoveError(e.Row, e.Row.Table.Columns("qc_level"), EddErrors._Error_16)
            RemoveError(e.Row, e.Row.Table.Columns("lab_sample_id"), EddErrors._Error_16)
            RemoveError(e.Row, e.Row.Table.Columns("lab_matrix_code"), EddErrors._Error_16)
            If (e.Row.Table.Columns.Contains("dilution_factor")) Then
                RemoveError(e.Row, e.Row.Table.Columns("dilution_factor"), EddErrors._Error_16)
            End If
        End If
    End Sub

#End Region

    ''' <summary>
    ''' total_depth is required when loc_type, uppercased, is in err26LocTypes. A null loc_type
    ''' becomes "" and only matches if that list holds the empty string.
    ''' </summary>
    Friend Sub ERR26(ByVal e As DataColumnChangeEventArgs)
        Dim dataRow As DataRow = e.Row
        If dataRow.IsNull("total_depth") AndAlso err26LocTypes.Contains(dataRow("loc_type").ToString.ToUpper) Then
            AddError(e.Row, e.Row.Table.Columns("total_depth"), EddErrors._Error_47)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("total_depth"), EddErrors._Error_47)
        End If
    End Sub

    ''' <summary>
    ''' Filling any of the five datum fields makes datum_start_date required; if all five are empty,
    ''' the error clears.
    ''' </summary>
    Friend Sub ERR27(ByVal e As DataColumnChangeEventArgs)
        Dim dataRow As DataRow = e.Row
        If dataRow("datum_value") IsNot DBNull.Value OrElse _
                dataRow("datum_unit") IsNot DBNull.Value OrElse _
                dataRow("step_or_linear") IsNot DBNull.Value OrElse _
                dataRow("datum_collection_method_code") IsNot DBNull.Value OrElse _
                dataRow("datum_desc") IsNot DBNull.Value Then
            If dataRow("datum_start_date") Is DBNull.Value Then
                AddError(e.Row, dataRow.Table.Columns("datum_start_date"), EddErrors._Error_66)
            Else
                RemoveError(e.Row, dataRow.Table.Columns("datum_start_date"), EddErrors._Error_66)
            End If
        Else
            RemoveError(e.Row, dataRow.Table.Columns("datum_start_date"), EddErrors._Error_66)
        End If
    End Sub

    ''' <summary>
    ''' A bottom-of-screen depth without a top-of-screen depth is flagged on the top column. A top
    ''' value alone is allowed.
    ''' </summary>
    Friend Sub ERR28(ByVal e As DataColumnChangeEventArgs)
        Dim dataRow As DataRow = e.Row
        If dataRow("depth_to_bottom_of_screen") IsNot DBNull.Value AndAlso dataRow("depth_to_top_of_screen") Is DBNull.Value Then
            AddError(e.Row, dataRow.Table.Columns("depth_to_top_of_screen"), EddErrors._Error_66)
        Else
            RemoveError(e.Row, dataRow.Table.Columns("depth_to_top_of_screen"), EddErrors._Error_66)
        End If
    End Sub

    ''' <summary>
    ''' Filling any of the 17 coordinate and accuracy fields makes coord_sys_desc required. If all
    ''' of them are empty, the error clears.
    ''' </summary>
    Friend Sub ERR29(ByVal e As DataColumnChangeEventArgs)
        Dim dataRow As DataRow = e.Row
        If dataRow("observation_date") IsNot DBNull.Value OrElse _
                dataRow("Longitude") IsNot DBNull.Value OrElse _
                dataRow("Latitude") IsNot DBNull.Value OrElse _
                dataRow("source_scale") IsNot DBNull.Value OrElse _
                dataRow("subcontractor_name_code") IsNot DBNull.Value OrElse _
                dataRow("horz_accuracy_value") IsNot DBNull.Value OrElse _
                dataRow("horz_accuracy_unit") IsNot DBNull.Value OrElse _
                dataRow("horz_datum_code") IsNot DBNull.Value OrElse _
                dataRow("horz_collect_method_code") IsNot DBNull.Value OrElse _
                dataRow("elev_accuracy_value") IsNot DBNull.Value OrElse _
                dataRow("elev_accuracy_unit") IsNot DBNull.Value OrElse _
                dataRow("elev_datum_code") IsNot DBNull.Value OrElse _
                dataRow("elev_collect_method_code") IsNot DBNull.Value OrElse _
                dataRow("verification_code") IsNot DBNull.Value OrElse _
                dataRow("reference_point") IsNot DBNull.Value OrElse _
                dataRow("geometric_type_code") IsNot DBNull.Value OrElse _
                dataRow("rank") IsNot DBNull.Value Then
            If dataRow("coord_sys_desc") Is DBNull.Value Then
                AddError(e.Row, dataRow.Table.Columns("coord_sys_desc"), EddErrors._Error_66)
            Else
                RemoveError(e.Row, dataRow.Table.Columns("coord_sys_desc"), EddErrors._Error_66)
            End If
        Else
            RemoveError(e.Row, dataRow.Table.Columns("coord_sys_desc"), EddErrors._Error_66)
        End If
    End Sub

    ''' <summary>
    ''' Checks that the qualifier columns agree with validated_yn. At most one of
    ''' validator_qualifiers and interpreted_qualifiers is flagged at a time, and the other is
    ''' cleared in the same branch.
    ''' </summary>
    Friend Sub ERR30(ByVal e As DataColumnChangeEventArgs)
        ' Error 30
        Dim dataRow As DataRow = e.Row
        If Not dataRow.IsNull("validated_yn") Then
            Dim validated_yn As String = dataRow("validated_yn").ToString.ToUpper
            Dim validator_qualifiers_null As Boolean = dataRow.IsNull("validator_qualifiers")
            Dim interpreted_qualifiers_null As Boolean = dataRow.IsNull("interpreted_qualifiers")
            Dim lab_qualifiers_null As Boolean = dataRow.IsNull("lab_qualifiers")

            ' Case one is validated Y, lab and interpreted qualifiers present and validator
            ' qualifiers empty, which flags validator_qualifiers. For example, Y with lab U,
            ' interpreted U and no validator qualifier lands here.
            If validator_qualifiers_null AndAlso Not lab_qualifiers_null AndAlso Not interpreted_qualifiers_null AndAlso validated_yn = "Y" Then
                RemoveError(e.Row, dataRow.Table.Columns("interpreted_qualifiers"), EddErrors._Error_66)
                AddError(e.Row, dataRow.Table.Columns("validator_qualifiers"), EddErrors._Error_66)
            ElseIf interpreted_qualifiers_null AndAlso (Not validator_qualifiers_null OrElse (Not lab_qualifiers_null AndAlso validator_qualifiers_null AndAlso validated_yn = "N")) Then
                RemoveError(e.Row, dataRow.Table.Columns("validator_qualifiers"), EddErrors._Error_66)
                AddError(e.Row, dataRow.Table.Columns("interpreted_qualifiers"), EddErrors._Error_66)
            Else
                RemoveError(e.Row, dataRow.Table.Columns("interpreted_qualifiers"), EddErrors._Error_66)
                RemoveError(e.Row, dataRow.Table.Columns("validator_qualifiers"), EddErrors._Error_66)
            End If
        Else
            ' A null validated_yn turns the rule off for both columns, whatever the qualifiers
            ' hold.
            RemoveError(e.Row, dataRow.Table.Columns("interpreted_qualifiers"), EddErrors._Error_66)
            RemoveError(e.Row, dataRow.Table.Columns("validator_qualifiers"), EddErrors._Error_66)
        End If

    End Sub
End Class
