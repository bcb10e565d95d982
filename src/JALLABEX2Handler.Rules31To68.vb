' Row-level validation rules that run on a column change. Each rule reads fields of the changed
' row, tests one condition and then either adds or removes one EddErrors code on one column, so
' re-running a rule after an edit clears an error it set before. Most rules pair a value with a
' required unit or companion field. Others look values up in reference tables in
' _formatDefinition.package, in the database through its Connection, or in other rows of the same
' table. ERR33 rewrites values with leading zeros during loading and uses the shared _skipUpdate
' flag to ignore its own writes. Codes found in the database are cached in dbSysLocCodes and
' dbSubfacilities.
Imports SyreRa.Common
Imports SyreRa.EDP

''' <summary>
''' Implements logic specific to SOLRELIX task
''' </summary>
Partial Public Class JALLABEX2Handler
    Inherits EddCustomHandler

    ''' <summary>
    ''' depth_unit is required once start_depth or end_depth holds anything. With both depths null
    ''' the error is cleared whatever depth_unit holds. Example: start_depth 2, end_depth null and
    ''' depth_unit null puts ERR46 on depth_unit.
    ''' </summary>
    Friend Sub ERR31(e As DataColumnChangeEventArgs)

        With e.Row
            ' The test is only against DBNull, so a blank string in a depth column still counts as
            ' present.
            If Not .Item("start_depth") Is DBNull.Value OrElse _
                Not .Item("end_depth") Is DBNull.Value Then
                If .Item("depth_unit") Is DBNull.Value Then
                    AddError(e.Row, .Table.Columns("depth_unit"), EddErrors.ERR46)
                Else
                    RemoveError(e.Row, .Table.Columns("depth_unit"), EddErrors.ERR46)
                End If
            Else
                RemoveError(e.Row, .Table.Columns("depth_unit"), EddErrors.ERR46)
            End If
        End With

    End Sub

    ''' <summary>
    ''' Requires uncertainty when counting_error is filled. Both fields are compared through
    ''' ToString, so DBNull (which converts to an empty string) and a blank string both count as
    ''' missing.
    ''' </summary>
    Friend Sub ERR32(e As DataColumnChangeEventArgs)

        With e.Row
            If Not .Item("counting_error").ToString = String.Empty Then
                If .Item("uncertainty").ToString = String.Empty Then
                    AddError(e.Row, .Table.Columns("uncertainty"), EddErrors.ERR66)
                Else
                    RemoveError(e.Row, .Table.Columns("uncertainty"), EddErrors.ERR66)
                End If
            Else
                RemoveError(e.Row, .Table.Columns("uncertainty"), EddErrors.ERR66)
            End If
        End With

    End Sub


    ''' <summary>
    ''' Left-pads a just-changed value with zeros, but only while isLoading is set, _skipUpdate is
    ''' clear, the value is non-empty and the row is not a comment row. The three listed code
    ''' columns pad to width 3. Any other column pads to its EddColumn.DefinedLength, or is left
    ''' alone if it is not an EddColumn.
    ''' </summary>
    Private Sub ERR33(e As System.Data.DataColumnChangeEventArgs)

        With e.Row
            If isLoading Then
                If Not _skipUpdate Then
                    If Not .IsNull(e.Column.ColumnName) Then
                        If .Item(e.Column.ColumnName).ToString.Length <> 0 Then
                            If Not IsCommentRow(e.Row) Then
                                Dim col As EddColumn
                                Dim number As Double
                                Dim str As String = .Item(e.Column.ColumnName).ToString
                                Select Case e.Column.ColumnName.ToLower
                                    Case "horz_datum_code", "loc_county_code", "county"
                                        ' Only short, non-negative numeric strings are padded
                                        ' here. "7" becomes "007" and ".5" becomes "0.5". "-5"
                                        ' parses but is negative, "1.5" is already three
                                        ' characters and "12a" fails to parse, so all three stay
                                        ' unchanged.
                                        If str.Length < 3 _
                                                    AndAlso Double.TryParse(str, number) _
                                                    AndAlso number >= 0 Then
                                            ' Setting _skipUpdate before the write means any
                                            ' re-entry caused by this assignment's own change
                                            ' event stops at the _skipUpdate check instead of
                                            ' padding again. Clearing it afterwards re-enables
                                            ' padding for the next cell.
                                            _skipUpdate = True
                                            .Item(e.Column.ColumnName) = CreateZeros(3 - str.Length) + str
                                            _skipUpdate = False
                                        End If
                                    ' Here the value is not tested as numeric, so any text shorter
                                    ' than the defined length is padded. With DefinedLength 5,
                                    ' "42" becomes "00042" and "ab" becomes "000ab".
                                    Case Else
                                        If TypeOf (e.Column) Is EddColumn Then
                                            col = e.Column
                                            Dim length As Integer = col.DefinedLength


                                            ' Values at or over the defined length are left as
                                            ' they are and never truncated.
                                            If str.Length < length Then
                                                _skipUpdate = True
                                                .Item(e.Column.ColumnName) = CreateZeros(length - str.Length) + str
                                                _skipUpdate = False
                                            End If
                                        End If
                                End Select
                            End If

                        End If

                    End If
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' Returns a string of length zeros built one character at a time. CreateZeros(3) starts with
    ''' "0", the loop runs for 1 and 2 and adds two more, giving "000".
    ''' </summary>
    Private Function CreateZeros(ByVal length As Integer) As String

        ' Without this guard, a length of 0 would skip the loop but still return "0", adding an
        ' unwanted digit.
        If length < 1 Then Return String.Empty

        Dim result As String = "0"

        For count As Integer = 1 To length - 1
            result += "0"
        Next

        Return result

    End Function

    ''' <summary>
    ''' Checks that the county/state pair exists in the rt_county reference table. The column names
    ''' are passed in, so one rule serves any pair of county and state columns. The county column's
    ''' current error text is parsed into _Err first. If ERR69 is already recorded there, or if
    ''' either value is null, no lookup runs and ERR20 is cleared.
    ''' </summary>
    Private Sub ERR34(e As DataColumnChangeEventArgs, countyName As String, stateName As String)
        With e.Row
            _Err.Parse(e.Row.GetColumnError(e.Row.Table.Columns(countyName)))
            If Not (.IsNull(stateName) OrElse _
                     .IsNull(countyName) OrElse _
                 _Err.Check(EddErrors.ERR69)) Then


                Dim county As New DataView(_formatDefinition.package.Tables("rt_county"))
                ' The DataView filter needs both codes to match on the same reference row, so a
                ' county code valid only under another state still fails.
                county.RowFilter = String.Format("county_code = '{0}' and state_code = '{1}'", e.Row.Item(countyName).ToString, e.Row.Item(stateName).ToString)
                ' ToTable copies the filtered rows. A count of zero means no matching county row,
                ' and the row gets ERR20.
                If county.ToTable.Rows.Count <= 0 Then
                    AddError(e.Row, e.Row.Table.Columns(countyName), EddErrors.ERR20)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns(countyName), EddErrors.ERR20)
                End If
            Else
                RemoveError(e.Row, e.Row.Table.Columns(countyName), EddErrors.ERR20)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Resolves sys_loc_code in steps, stopping at the first hit. It first finds the code by
    ''' primary key in VI_Locations. Without a connection it reports ERR22 at once. Otherwise it
    ''' tries the facility's rows in dt_location, then the dbSysLocCodes cache, and finally a
    ''' database query.
    ''' </summary>
    Private Sub ERR36(e As DataColumnChangeEventArgs)
        With e.Row
            If Not .IsNull("sys_loc_code") Then
                Dim sysLoc As String = .Item("sys_loc_code").ToString
                If Not VI_Locations.Rows.Find(sysLoc) Is Nothing Then
                    RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.ERR22)
                Else

                    ' Exit Sub is needed because every later step reads Connection.FacilityId.
                    If _formatDefinition.package.Connection Is Nothing Then ' Only checking if connected to db
                        AddError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.ERR22)
                        Exit Sub
                    End If

                    Dim dtLocation As DataTable = _formatDefinition.package.Tables("dt_location")

                    ' Single quotes are doubled so a code containing an apostrophe still forms a
                    ' valid filter and query literal.
                    If dtLocation.Select(String.Format("facility_id={0} and sys_loc_code='{1}'", _formatDefinition.package.Connection.FacilityId, sysLoc.Replace("'", "''"))).Length = 0 Then
                        If Not dbSysLocCodes.Contains(sysLoc) Then
                            ' A Nothing result is treated as "not found". Only hits are added to
                            ' dbSysLocCodes, so a missing code is queried again each time the rule
                            ' runs.
                            If _formatDefinition.package.Connection.ExecuteScalar(String.Format("select sys_loc_code from dt_location where facility_id={0} and sys_loc_code='{1}'", _formatDefinition.package.Connection.FacilityId, sysLoc.Replace("'", "''"))) Is Nothing Then
                                AddError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.ERR22)
                            Else
                                dbSysLocCodes.Add(sysLoc)
                                RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.ERR22)
                            End If
                        Else
                            RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.ERR22)
                        End If
                    Else
                        RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.ERR22)
                    End If
                End If
            Else
                RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.ERR22)
            End If
        End With

    End Sub

    ''' <summary>
    ''' Same lookup chain as ERR36, applied to building_code. It tries VI_Bldg_Address by primary
    ''' key, then dt_subfacility rows for the facility, then the dbSubfacilities cache, then a
    ''' database query, and reports ERR23 when none match.
    ''' </summary>
    Friend Sub ERR37(e As DataColumnChangeEventArgs)
        With e.Row
            If Not .IsNull("building_code") Then
                Dim bldgCode As String = .Item("building_code").ToString
                If Not VI_Bldg_Address.Rows.Find(bldgCode) Is Nothing Then
                    RemoveError(e.Row, e.Row.Table.Columns("building_code"), EddErrors.ERR23)
                Else

                    If _formatDefinition.package.Connection Is Nothing Then         ' Only checking if connected to db
                        AddError(e.Row, e.Row.Table.Columns("building_code"), EddErrors.ERR23)
                        Exit Sub
                    End If

                    Dim dtSubfacility As DataTable = _formatDefinition.package.Tables("dt_subfacility")

                    If dtSubfacility.Select(String.Format("facility_id={0} and subfacility_code='{1}'", _formatDefinition.package.Connection.FacilityId, bldgCode.Replace("'", "''"))).Length = 0 Then
                        If Not dbSubfacilities.Contains(bldgCode) Then
                            If _formatDefinition.package.Connection.ExecuteScalar(String.Format("select subfacility_code from dt_subfacility where facility_id={0} and subfacility_code='{1}'", _formatDefinition.package.Connection.FacilityId, bldgCode.Replace("'", "''"))) Is Nothing Then
                                AddError(e.Row, e.Row.Table.Columns("building_code"), EddErrors.ERR23)
                            Else
                                dbSubfacilities.Add(bldgCode)
                                RemoveError(e.Row, e.Row.Table.Columns("building_code"), EddErrors.ERR23)
                            End If
                        Else
                            RemoveError(e.Row, e.Row.Table.Columns("building_code"), EddErrors.ERR23)
                        End If
                    Else
                        RemoveError(e.Row, e.Row.Table.Columns("building_code"), EddErrors.ERR23)
                    End If
                End If
            Else
                RemoveError(e.Row, e.Row.Table.Columns("building_code"), EddErrors.ERR23)
            End If
        End With

    End Sub

    Private Sub ERR38(e As DataColumnChangeEventArgs)
        With e.Row
            If Not (.IsNull("sys_sample_code") OrElse _
                    .IsNull("fraction") OrElse _
                    .IsNull("cas_rn") OrElse _
                    .IsNull("lab_anl_method_name")) Then

                ' A row that is not reportable, or that has no line number, cannot be a duplicate,
                ' so its error is cleared.
                If .Item("reportable_result").ToString.ToLower = "yes" AndAlso
                    Not .IsNull("line") Then
                    Dim sysSampleCode As String = .Item("sys_sample_code").ToString.Replace("'", "''")
                    Dim fraction As String = .Item("fraction").ToString.Replace("'", "''")
                    Dim casRN As String = .Item("cas_rn").ToString.Replace("'", "''")
                    Dim methodName As String = .Item("lab_anl_method_name").ToString.Replace("'", "''")
                    ' line<>{3} keeps the row from matching itself. CInt throws if line holds a
                    ' non-numeric value.
                    Dim selectStr As String = String.Format("sys_sample_code='{0}' and fraction='{1}' and cas_rn='{2}' and line<>{3} and reportable_result='Yes' and lab_anl_method_name='{4}'", sysSampleCode, fraction, casRN, CInt(.Item("line")), methodName)
                    Dim rows() As DataRow = .Table.Select(selectStr)
                    If rows.Length > 0 Then
                        AddError(e.Row, e.Row.Table.Columns("reportable_result"), EddErrors.ERR24)
                    Else
                        RemoveError(e.Row, e.Row.Table.Columns("reportable_result"), EddErrors.ERR24)
                    End If
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("reportable_result"), EddErrors.ERR24)
                End If

            Else
                RemoveError(e.Row, e.Row.Table.Columns("reportable_result"), EddErrors.ERR24)
            End If
        End With
    End Sub

    ''' <summary>
    ''' detection_limit_unit is required when any of the three detection or quantitation limits has
    ''' a value. ERR41 checks the reverse case on the same column with a different code. The two
    ''' cannot both be set, because one needs the unit null and the other needs it present.
    ''' </summary>
    Private Sub ERR39(e As DataColumnChangeEventArgs)
        With e.Row

            If .IsNull("detection_limit_unit") AndAlso _
                (Not .IsNull("method_detection_limit") OrElse _
                 Not .IsNull("reporting_detection_limit") OrElse _
                 Not .IsNull("quantitation_limit")) Then

                AddError(e.Row, e.Row.Table.Columns("detection_limit_unit"), EddErrors.ERR25)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("detection_limit_unit"), EddErrors.ERR25)
            End If
        End With
    End Sub

    ''' <summary>
    ''' For a non-detect (detect_flag "N"), interpreted_qualifiers must contain a U or an R
    ''' somewhere in its text, in any case. "UJ" or "r" passes, while "J" gets ERR26. Null
    ''' qualifiers are never flagged.
    ''' </summary>
    Private Sub ERR40(e As DataColumnChangeEventArgs)
        With e.Row
            If Not .IsNull("interpreted_qualifiers") AndAlso _
                .Item("detect_flag").ToString.ToUpperInvariant = "N" AndAlso _
                Not .Item("interpreted_qualifiers").ToString.ToUpperInvariant.Contains("U") AndAlso _
                Not .Item("interpreted_qualifiers").ToString.ToUpperInvariant.Contains("R") Then
                AddError(e.Row, e.Row.Table.Columns("interpreted_qualifiers"), EddErrors.ERR26)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("interpreted_qualifiers"), EddErrors.ERR26)
            End If
        End With
    End Sub

    ''' <summary>
    ''' A unit given with all three limit columns null gets ERR27. One filled limit is enough to
    ''' clear it.
    ''' </summary>
    Private Sub ERR41(e As DataColumnChangeEventArgs)
        With e.Row
            If Not .IsNull("detection_limit_unit") AndAlso _
                .IsNull("method_detection_limit") AndAlso _
                .IsNull("reporting_detection_limit") AndAlso _
                .IsNull("quantitation_limit") Then
                AddError(e.Row, e.Row.Table.Columns("detection_limit_unit"), EddErrors.ERR27)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("detection_limit_unit"), EddErrors.ERR27)
            End If
        End With
    End Sub

    ''' <summary>
    ''' A non-detect row must not carry a result_value. Any non-null result_value with detect_flag
    ''' "N", in any case, gets ERR28.
    ''' </summary>
    Friend Sub ERR42(e As DataColumnChangeEventArgs)
        With e.Row
            If Not .IsNull("result_value") AndAlso _
                .Item("detect_flag").ToString.ToUpper = "N" Then
                AddError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.ERR28)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.ERR28)
            End If
        End With
    End Sub

    ''' <summary>
    ''' A result_type_code of "TIC" requires tic_retention_time. Other types, including null, clear
    ''' ERR29.
    ''' </summary>
    Friend Sub ERR43(e As DataColumnChangeEventArgs)
        With e.Row
            If .IsNull("tic_retention_time") AndAlso _
                .Item("result_type_code").ToString.ToUpper = "TIC" Then
                AddError(e.Row, e.Row.Table.Columns("tic_retention_time"), EddErrors.ERR29)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("tic_retention_time"), EddErrors.ERR29)
            End If
        End With
    End Sub

    ''' <summary>
    ''' For a non-detect of type TRG, TIC or SC, reporting_detection_limit must be present. The
    ''' error is placed on detect_flag, not on the limit column.
    ''' </summary>
    Friend Sub ERR44(e As DataColumnChangeEventArgs)
        ' The empty default means a null result_type_code matches none of the three types, so only
        ' the clearing path runs.
        Dim resultTypeCode As String = String.Empty
        With e.Row
            If Not .IsNull("result_type_code") Then
                resultTypeCode = Utilities.String.ToUpper(.Item("result_type_code").ToString)
            End If

            If (Not .IsNull("detect_flag")) AndAlso _
                Utilities.String.ToUpper(.Item("detect_flag")) = "N" Then
                If resultTypeCode = "TRG" OrElse _
                    resultTypeCode = "TIC" OrElse _
                    resultTypeCode = "SC" Then
                    If .IsNull("reporting_detection_limit") Then
                        AddError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.ERR30)
                        ' Exit Sub skips the RemoveError below. Every other path falls through to
                        ' it and clears ERR30.
                        Exit Sub
                    End If
                End If
            End If

            RemoveError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.ERR30)
        End With
    End Sub

    ''' <summary>
    ''' validated_yn "Y" requires validation_level. This uses the same EddErrors.ERR66 code as
    ''' ERR32, but on a different column.
    ''' </summary>
    Private Sub ERR45(e As DataColumnChangeEventArgs)
        With e.Row
            If .IsNull("validation_level") AndAlso _
                .Item("validated_yn").ToString.ToUpper = "Y" Then
                AddError(e.Row, e.Row.Table.Columns("validation_level"), EddErrors.ERR66)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("validation_level"), EddErrors.ERR66)
            End If
        End With
    End Sub

    ''' <summary>
    ''' data_provider gets ERR36 when its upper-cased text (current culture) is in
    ''' invalidDataProvider. ERR54 checks the same column against err54DataProviders with a separate
    ''' code, so one value can carry both errors.
    ''' </summary>
    Private Sub ERR46(e As DataColumnChangeEventArgs)
        With e.Row
            If Not .IsNull("data_provider") AndAlso
                invalidDataProvider.Contains(.Item("data_provider").ToString.ToUpper) Then
                AddError(e.Row, e.Row.Table.Columns("data_provider"), EddErrors.ERR36)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("data_provider"), EddErrors.ERR36)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Unit-required rule: a filled datum_value with no datum_unit puts ERR38 on the unit. ERR48
    ''' through ERR53 and ERR56 follow the same shape for their own value/unit columns. In each case
    ''' a unit without a value is accepted.
    ''' </summary>
    Private Sub ERR47(e As DataColumnChangeEventArgs)
        With e.Row
            If .IsNull("datum_unit") AndAlso
                Not .IsNull("datum_value") Then
                AddError(e.Row, e.Row.Table.Columns("datum_unit"), EddErrors.ERR38)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("datum_unit"), EddErrors.ERR38)
            End If
        End With
    End Sub

    Private Sub ERR48(e As DataColumnChangeEventArgs)
        With e.Row
            If .IsNull("thickness_unit") AndAlso _
                Not .IsNull("thickness") Then
                AddError(e.Row, e.Row.Table.Columns("thickness_unit"), EddErrors.ERR39)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("thickness_unit"), EddErrors.ERR39)
            End If
        End With
    End Sub

    Private Sub ERR49(e As DataColumnChangeEventArgs)
        With e.Row
            If .IsNull("slot_size_unit") AndAlso _
                Not .IsNull("slot_size") Then
                AddError(e.Row, e.Row.Table.Columns("slot_size_unit"), EddErrors.ERR40)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("slot_size_unit"), EddErrors.ERR40)
            End If
        End With
    End Sub

    Private Sub ERR50(e As DataColumnChangeEventArgs)
        With e.Row
            If .IsNull("K_unit") AndAlso Not .IsNull("k") Then
                AddError(e.Row, e.Row.Table.Columns("K_unit"), EddErrors.ERR41)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("K_unit"), EddErrors.ERR41)
            End If
        End With
    End Sub

    Private Sub ERR51(e As DataColumnChangeEventArgs)
        With e.Row
            If .IsNull("density_unit") AndAlso Not .IsNull("rel_density") Then
                AddError(e.Row, e.Row.Table.Columns("density_unit"), EddErrors.ERR42)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("density_unit"), EddErrors.ERR42)
            End If
        End With
    End Sub

    Private Sub ERR52(e As DataColumnChangeEventArgs)
        With e.Row
            If .IsNull("organic_carbon_unit") AndAlso Not .IsNull("organic_carbon") Then
                AddError(e.Row, e.Row.Table.Columns("organic_carbon_unit"), EddErrors.ERR43)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("organic_carbon_unit"), EddErrors.ERR43)
            End If
        End With
    End Sub

    Private Sub ERR53(e As DataColumnChangeEventArgs)
        With e.Row
            If .IsNull("capped_pressure_unit") AndAlso Not .IsNull("capped_pressure") Then
                AddError(e.Row, e.Row.Table.Columns("capped_pressure_unit"), EddErrors.ERR44)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("capped_pressure_unit"), EddErrors.ERR44)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Uses ToUpperInvariant, so the comparison does not depend on the current culture.
    ''' </summary>
    Private Sub ERR54(e As DataColumnChangeEventArgs)
        With e.Row
            If (Not .IsNull("data_provider") AndAlso _
                  err54DataProviders.Contains(.Item("data_provider").ToString.ToUpperInvariant)) Then
                AddError(e.Row, e.Row.Table.Columns("data_provider"), EddErrors.ERR48)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("data_provider"), EddErrors.ERR48)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Checks the column that just changed, whichever it is. One double quote, or one character
    ''' from the listed set ($ @ &amp; # % ! = + * &lt; &gt; ' | / \ ? [ ]), is enough for ERR49.
    ''' "A/B" is flagged and "A-B" passes.
    ''' </summary>
    Private Sub ERR55(e As DataColumnChangeEventArgs)

        With e.Row
            If Not .IsNull(e.Column) AndAlso (.Item(e.Column).ToString.Contains(Chr(34)) OrElse _
                 System.Text.RegularExpressions.Regex.Matches(.Item(e.Column).ToString, "\$|@|&|#|%|!|=|\+|\*|<|>|'|\||/|\\|\?|\[|\]").Count > 0) Then

                AddError(e.Row, e.Column, EddErrors.ERR49)
            Else
                RemoveError(e.Row, e.Column, EddErrors.ERR49)
            End If
        End With

    End Sub

    Private Sub ERR56(e As DataColumnChangeEventArgs)

        With e.Row
            If .IsNull("elev_accuracy_unit") AndAlso Not .IsNull("elev_accuracy_value") Then
                AddError(e.Row, e.Row.Table.Columns("elev_accuracy_unit"), EddErrors.ERR50)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("elev_accuracy_unit"), EddErrors.ERR50)
            End If
        End With

    End Sub

    ''' <summary>
    ''' loc_type values SUBSLAB and OUTDOOR, in any case, get ERR51. A null converts to an empty
    ''' string, which matches neither value, so the error is cleared.
    ''' </summary>
    Private Sub ERR57(e As DataColumnChangeEventArgs)
        Dim locType As String = e.Row("loc_type").ToString.ToUpperInvariant

        If locType = "SUBSLAB" OrElse _
             locType = "OUTDOOR" Then
            AddError(e.Row, e.Row.Table.Columns("loc_type"), EddErrors.ERR51)
            Exit Sub
        End If

        RemoveError(e.Row, e.Row.Table.Columns("loc_type"), EddErrors.ERR51)
    End Sub

    ''' <summary>
    ''' A well whose status is "ACTIVE" must have top_casing_elev.
    ''' </summary>
    Private Sub ERR58(e As DataColumnChangeEventArgs)
        With e.Row
            If .IsNull("top_casing_elev") AndAlso _
                .Item("well_status").ToString.ToUpperInvariant = "ACTIVE" Then
                AddError(e.Row, e.Row.Table.Columns("top_casing_elev"), EddErrors.ERR52)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("top_casing_elev"), EddErrors.ERR52)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Two-way pairing: whichever of diameter and diameter_unit is missing gets ERR53, and the
    ''' other column's ERR53 is removed first. Example: diameter 2 with no unit flags the unit. If
    ''' the diameter is then cleared and a unit entered, the error moves to diameter instead of both
    ''' columns staying flagged. Both null or both filled clears both columns.
    ''' </summary>
    Private Sub ERR59(e As DataColumnChangeEventArgs)
        With e.Row
            If .IsNull("diameter") AndAlso _
                Not .IsNull("diameter_unit") Then
                RemoveError(e.Row, e.Row.Table.Columns("diameter_unit"), EddErrors.ERR53)
                AddError(e.Row, e.Row.Table.Columns("diameter"), EddErrors.ERR53)
            ElseIf .IsNull("diameter_unit") AndAlso _
                Not .IsNull("diameter") Then
                RemoveError(e.Row, e.Row.Table.Columns("diameter"), EddErrors.ERR53)
                AddError(e.Row, e.Row.Table.Columns("diameter_unit"), EddErrors.ERR53)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("diameter"), EddErrors.ERR53)
                RemoveError(e.Row, e.Row.Table.Columns("diameter_unit"), EddErrors.ERR53)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Same two-way pairing as ERR59, applied to stickup_height and stickup_unit with ERR54.
    ''' </summary>
    Private Sub ERR60(e As DataColumnChangeEventArgs)
        With e.Row
            If .IsNull("stickup_height") AndAlso _
                Not .IsNull("stickup_unit") Then
                RemoveError(e.Row, e.Row.Table.Columns("stickup_unit"), EddErrors.ERR54)
                AddError(e.Row, e.Row.Table.Columns("stickup_height"), EddErrors.ERR54)
            ElseIf .IsNull("stickup_unit") AndAlso _
                Not .IsNull("stickup_height") Then
                RemoveError(e.Row, e.Row.Table.Columns("stickup_height"), EddErrors.ERR54)
                AddError(e.Row, e.Row.Table.Columns("stickup_unit"), EddErrors.ERR54)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("stickup_height"), EddErrors.ERR54)
                RemoveError(e.Row, e.Row.Table.Columns("stickup_unit"), EddErrors.ERR54)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Same two-way pairing as ERR59, applied to sump_length and sump_unit with ERR55.
    ''' </summary>
    Private Sub ERR61(e As DataColumnChangeEventArgs)
        With e.Row
            If .IsNull("sump_length") AndAlso _
                Not .IsNull("sump_unit") Then
                RemoveError(e.Row, e.Row.Table.Columns("sump_unit"), EddErrors.ERR55)
                AddError(e.Row, e.Row.Table.Columns("sump_length"), EddErrors.ERR55)
            ElseIf .IsNull("sump_unit") AndAlso _
                Not .IsNull("sump_length") Then
                RemoveError(e.Row, e.Row.Table.Columns("sump_length"), EddErrors.ERR55)
                AddError(e.Row, e.Row.Table.Columns("sump_unit"), EddErrors.ERR55)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("sump_length"), EddErrors.ERR55)
                RemoveError(e.Row, e.Row.Table.Columns("sump_unit"), EddErrors.ERR55)
            End If
        End With
    End Sub

    ''' <summary>
    ''' A sample of type "N" must not use a matrix whose rt_matrix class is LAB or null. A matrix
    ''' code missing from rt_matrix gives zero rows, so no error is raised.
    ''' </summary>
    Private Sub ERR62(e As DataColumnChangeEventArgs)
        With e.Row
            If (Not .IsNull("sample_matrix_code")) AndAlso _
                .Item("sample_type_code").ToString.ToUpperInvariant = "N" AndAlso _
                _formatDefinition.package.Tables("rt_matrix").Select(String.Format("matrix_code = '{0}' and (matrix_class = 'LAB' or matrix_class is null)", .Item("sample_matrix_code").ToString)).Length > 0 Then
                AddError(e.Row, e.Row.Table.Columns("sample_matrix_code"), EddErrors.ERR56)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("sample_matrix_code"), EddErrors.ERR56)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Checks the column that just changed. The values "AO" and "AI", in any case, get ERR57.
    ''' </summary>
    Private Sub ERR63(e As DataColumnChangeEventArgs)
        With e.Row
            If Not .IsNull(e.Column) AndAlso
                (.Item(e.Column).ToString.ToUpperInvariant = "AO" OrElse
                .Item(e.Column).ToString.ToUpperInvariant = "AI") Then
                AddError(e.Row, e.Column, EddErrors.ERR57)
            Else
                RemoveError(e.Row, e.Column, EddErrors.ERR57)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Field samples need a sample type whose rt_sample_type class is FQ or NF. Here a type code
    ''' missing from the table gives zero rows and is flagged, which is the opposite of ERR62.
    ''' </summary>
    Private Sub ERR64(e As DataColumnChangeEventArgs)
        With e.Row
            If (Not .IsNull("sample_type_code")) AndAlso _
                .Item("sample_source").ToString.ToUpperInvariant = "FIELD" AndAlso _
                _formatDefinition.package.Tables("rt_sample_type").Select(String.Format("sample_type_code = '{0}' and (sample_type_class = 'FQ' or sample_type_class = 'NF')", .Item("sample_type_code").ToString)).Length = 0 Then
                AddError(e.Row, e.Row.Table.Columns("sample_type_code"), EddErrors.ERR58)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("sample_type_code"), EddErrors.ERR58)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Lab samples need a sample type whose class is LQ. ERR64 and ERR65 put different codes on
    ''' sample_type_code, and a given sample_source value can trigger at most one of them.
    ''' </summary>
    Private Sub ERR65(e As DataColumnChangeEventArgs)
        With e.Row
            If (Not .IsNull("sample_type_code")) AndAlso _
                .Item("sample_source").ToString.ToUpperInvariant = "LAB" AndAlso _
                _formatDefinition.package.Tables("rt_sample_type").Select(String.Format("sample_type_code = '{0}' and sample_type_class = 'LQ'", .Item("sample_type_code").ToString)).Length = 0 Then
                AddError(e.Row, e.Row.Table.Columns("sample_type_code"), EddErrors.ERR59)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("sample_type_code"), EddErrors.ERR59)
            End If
        End With
    End Sub

    ''' <summary>
    ''' A parent_sample_code is rejected when the sample type is marked needs_parent_sample = 'N'.
    ''' Unknown types match no row and are accepted.
    ''' </summary>
    Private Sub ERR66(e As DataColumnChangeEventArgs)
        With e.Row
            If (Not .IsNull("parent_sample_code")) AndAlso _
                (Not .IsNull("sample_type_code")) AndAlso _
                _formatDefinition.package.Tables("rt_sample_type").Select(String.Format("sample_type_code = '{0}' and needs_parent_sample = 'N'", .Item("sample_type_code").ToString)).Length > 0 Then
                AddError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.ERR60)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.ERR60)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Sample types TB, EB and RB must not carry a sys_loc_code. A null type converts to "", so the
    ''' Length check sends it to the clearing path.
    ''' </summary>
    Private Sub ERR67(e As DataColumnChangeEventArgs)
        With e.Row
            Dim sampTypeCode As String = .Item("sample_type_code").ToString.ToUpperInvariant
            If (Not .IsNull("sys_loc_code")) AndAlso _
                sampTypeCode.Length > 0 Then
                If sampTypeCode = "TB" OrElse _
                    sampTypeCode = "EB" OrElse _
                    sampTypeCode = "RB" Then
                    AddError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.ERR61)
                    Exit Sub
                End If
            End If
            RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.ERR61)
        End With
    End Sub

    ''' <summary>
    ''' A TCLP fraction needs both leachate_method and leachate_date. Each is checked on its own, so
    ''' both columns can carry ERR62 at once. Any other fraction clears both.
    ''' </summary>
    Private Sub ERR68(e As DataColumnChangeEventArgs)
        With e.Row
            If .Item("fraction").ToString.ToUpperInvariant = "TCLP" Then
                If .IsNull("leachate_method") Then
                    AddError(e.Row, e.Row.Table.Columns("leachate_method"), EddErrors.ERR62)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("leachate_method"), EddErrors.ERR62)
                End If
                If .IsNull("leachate_date") Then
                    AddError(e.Row, e.Row.Table.Columns("leachate_date"), EddErrors.ERR62)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("leachate_date"), EddErrors.ERR62)
                End If
            Else
                RemoveError(e.Row, e.Row.Table.Columns("leachate_method"), EddErrors.ERR62)
                RemoveError(e.Row, e.Row.Table.Columns("leachate_date"), EddErrors.ERR62)
            End If
        End With
    End Sub

End Class
