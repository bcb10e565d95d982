' Keeps the cross-field rules of one electronic data format in step with each row edit, keeps
' data_provider links across the whole DataSet in step with whether the provider table holds any
' real data, fills chemical names from a reference table, and sends grid cell updates to a
' per-table refresh routine. Each ERR rule both adds and removes its error, so running it after
' any edit leaves the cell errors matching the row's current values. DPR_CrossCheck keeps
' DPR_HasDataRow and DPR_Lookup across calls, so relations are built on the first real row and
' torn down only when none remains. IsEmptyRow and IsCommentRow decide which rows count as real
' data.
Imports System.Windows.Forms
Imports System.Data
Imports SyreRa.EDP
Imports SyreRa.Common
Imports System.IO

Partial Public Class JALLABEX2Handler
    Inherits SyreRa.EDP.EddCustomHandler

    ''' <summary>
    ''' Pairs subsample_amount with its unit. When exactly one of the two is filled, Err63 goes on
    ''' the empty one and is removed from the filled one; when both are filled or both are empty,
    ''' both are cleared. For example, an amount of 5 with no unit flags only the unit column.
    ''' </summary>
    Private Sub ERR69(ByVal e As System.Data.DataColumnChangeEventArgs)
        With e.Row
            If Not .IsNull("subsample_amount") AndAlso .IsNull("subsample_amount_unit") Then
                RemoveError(e.Row, e.Row.Table.Columns("subsample_amount"), EddErrors.Err63)
                AddError(e.Row, e.Row.Table.Columns("subsample_amount_unit"), EddErrors.Err63)
            ElseIf Not .IsNull("subsample_amount_unit") AndAlso .IsNull("subsample_amount") Then
                RemoveError(e.Row, e.Row.Table.Columns("subsample_amount_unit"), EddErrors.Err63)
                AddError(e.Row, e.Row.Table.Columns("subsample_amount"), EddErrors.Err63)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("subsample_amount"), EddErrors.Err63)
                RemoveError(e.Row, e.Row.Table.Columns("subsample_amount_unit"), EddErrors.Err63)
            End If
        End With
    End Sub
    ''' <summary>
    ''' Uses the same pairing as ERR69, applied to final_volume and final_volume_unit with Err100.
    ''' </summary>
    Private Sub ERR70(ByVal e As System.Data.DataColumnChangeEventArgs)
        With e.Row
            If Not .IsNull("final_volume") AndAlso .IsNull("final_volume_unit") Then
                RemoveError(e.Row, e.Row.Table.Columns("final_volume"), EddErrors.Err100)
                AddError(e.Row, e.Row.Table.Columns("final_volume_unit"), EddErrors.Err100)
            ElseIf Not .IsNull("final_volume_unit") AndAlso .IsNull("final_volume") Then
                RemoveError(e.Row, e.Row.Table.Columns("final_volume_unit"), EddErrors.Err100)
                AddError(e.Row, e.Row.Table.Columns("final_volume"), EddErrors.Err100)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("final_volume"), EddErrors.Err100)
                RemoveError(e.Row, e.Row.Table.Columns("final_volume_unit"), EddErrors.Err100)
            End If
        End With
    End Sub
    ''' <summary>
    ''' Flags result_type_code only when both it and tic_retention_time hold values and the code,
    ''' case-insensitively, is not "TIC". A null result_type_code is never flagged here.
    ''' </summary>
    Private Sub ERR71(ByVal e As System.Data.DataColumnChangeEventArgs)
        With e.Row
            If Not .IsNull("tic_retention_time") AndAlso Not .IsNull("result_type_code") AndAlso Not .Item("result_type_code").ToString.ToUpperInvariant = "TIC" Then
                AddError(e.Row, e.Row.Table.Columns("result_type_code"), EddErrors.Err101)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("result_type_code"), EddErrors.Err101)
            End If
        End With
    End Sub

    ''' <summary>
    ''' A null validated_yn reads as an empty string through DBNull.ToString, so it never equals "N"
    ''' and is not flagged.
    ''' </summary>
    Private Sub ERR72(ByVal e As System.Data.DataColumnChangeEventArgs)
        With e.Row
            If Not .IsNull("validator_qualifiers") AndAlso .Item("validated_yn").ToString.ToUpperInvariant = "N" Then
                AddError(e.Row, e.Row.Table.Columns("validated_yn"), EddErrors.Err102)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("validated_yn"), EddErrors.Err102)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Err103 asks for validator_qualifiers when interpreted_qualifiers is set and the row is
    ''' marked validated "Y". Rows not marked "Y", including those with a null flag, always clear
    ''' it.
    ''' </summary>
    Private Sub ERR73(ByVal e As System.Data.DataColumnChangeEventArgs)
        With e.Row
            If .IsNull("validator_qualifiers") AndAlso Not .IsNull("interpreted_qualifiers") AndAlso .Item("validated_yn").ToString.ToUpperInvariant = "Y" Then
                AddError(e.Row, e.Row.Table.Columns("validator_qualifiers"), EddErrors.Err103)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("validator_qualifiers"), EddErrors.Err103)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Uses the same two-way pairing as ERR69 for foundation_depth and its unit with Err105. The
    ''' branches are tested in the reverse order, but the outcome for each combination is the same.
    ''' </summary>
    Private Sub ERR75(ByVal e As System.Data.DataColumnChangeEventArgs)
        With e.Row
            If .IsNull("foundation_depth_unit") AndAlso Not .IsNull("foundation_depth") Then
                RemoveError(e.Row, e.Row.Table.Columns("foundation_depth"), EddErrors.Err105)
                AddError(e.Row, e.Row.Table.Columns("foundation_depth_unit"), EddErrors.Err105)
            ElseIf .IsNull("foundation_depth") AndAlso Not .IsNull("foundation_depth_unit") Then
                RemoveError(e.Row, e.Row.Table.Columns("foundation_depth_unit"), EddErrors.Err105)
                AddError(e.Row, e.Row.Table.Columns("foundation_depth"), EddErrors.Err105)

            Else
                RemoveError(e.Row, e.Row.Table.Columns("foundation_depth"), EddErrors.Err105)
                RemoveError(e.Row, e.Row.Table.Columns("foundation_depth_unit"), EddErrors.Err105)

            End If
        End With
    End Sub

    ''' <summary>
    ''' The unit is required when either thickness is present. For example, a wall thickness of 8
    ''' with a null floor thickness and a null unit flags the unit.
    ''' </summary>
    Private Sub ERR76(ByVal e As System.Data.DataColumnChangeEventArgs)
        With e.Row
            If .IsNull("foundation_thickness_unit") AndAlso
                    Not (.IsNull("foundation_wall_thickness") AndAlso .IsNull("foundation_floor_thickness")) Then
                AddError(e.Row, e.Row.Table.Columns("foundation_thickness_unit"), EddErrors.Err106)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("foundation_thickness_unit"), EddErrors.Err106)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Treats the four alt columns as all-or-nothing. Each empty column gets Err107 as soon as any
    ''' of the other three has a value. If only alt_x_coord is set, the other three are flagged and
    ''' alt_x_coord is not; with all four empty or all four set, every flag clears.
    ''' </summary>
    Private Sub ERR77(ByVal e As System.Data.DataColumnChangeEventArgs)
        With e.Row
            If .IsNull("alt_x_coord") AndAlso Not (.IsNull("alt_y_coord") AndAlso .IsNull("alt_identifier") AndAlso .IsNull("alt_coord_type_code")) Then
                AddError(e.Row, e.Row.Table.Columns("alt_x_coord"), EddErrors.Err107)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("alt_x_coord"), EddErrors.Err107)
            End If

            If .IsNull("alt_y_coord") AndAlso Not (.IsNull("alt_x_coord") AndAlso .IsNull("alt_identifier") AndAlso .IsNull("alt_coord_type_code")) Then
                AddError(e.Row, e.Row.Table.Columns("alt_y_coord"), EddErrors.Err107)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("alt_y_coord"), EddErrors.Err107)
            End If

            If .IsNull("alt_identifier") AndAlso Not (.IsNull("alt_y_coord") AndAlso .IsNull("alt_x_coord") AndAlso .IsNull("alt_coord_type_code")) Then
                AddError(e.Row, e.Row.Table.Columns("alt_identifier"), EddErrors.Err107)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("alt_identifier"), EddErrors.Err107)
            End If

            If .IsNull("alt_coord_type_code") AndAlso Not (.IsNull("alt_y_coord") AndAlso .IsNull("alt_identifier") AndAlso .IsNull("alt_x_coord")) Then
                AddError(e.Row, e.Row.Table.Columns("alt_coord_type_code"), EddErrors.Err107)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("alt_coord_type_code"), EddErrors.Err107)
            End If
        End With
    End Sub


    ''' <summary>
    ''' Single quotes in sys_loc_code are doubled before being placed in the filter, so a code
    ''' containing an apostrophe still forms a valid quoted literal. A null loc_type reads as an
    ''' empty string and never matches "OUTDOOR", so such rows always clear the error.
    ''' </summary>
    Private Sub ERR78(ByVal e As System.Data.DataColumnChangeEventArgs)
        With e.Row
            'If loc_type = Outdoor then sys_loc_code must be present in Outdoor_Locations 
            If Not .IsNull("sys_loc_code") AndAlso .Item("loc_type").ToString.ToUpperInvariant = "OUTDOOR" _
                AndAlso VI_Outdoor_Locations.Select(String.Format("sys_loc_code = '{0}'", .Item("sys_loc_code").ToString.Replace("'", "''"))).Length = 0 Then
                AddError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.Err108)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.Err108)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Any non-null building_loc_type_code other than OUTDOOR, in any letter case, is flagged. A
    ''' null value passes.
    ''' </summary>
    Private Sub ERR79(ByVal e As System.Data.DataColumnChangeEventArgs)
        With e.Row
            If Not .IsNull("building_loc_type_code") AndAlso Not .Item("building_loc_type_code").ToString.ToUpperInvariant = "OUTDOOR" Then
                AddError(e.Row, e.Row.Table.Columns("building_loc_type_code"), EddErrors.Err109)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("building_loc_type_code"), EddErrors.Err109)
            End If
        End With
    End Sub

    ''' <summary>
    ''' sample_duration is required only when the uppercased sample_matrix_code is found in
    ''' err80MatrixCodes. A null matrix code is tested as an empty string.
    ''' </summary>
    Private Sub ERR80(ByVal e As System.Data.DataColumnChangeEventArgs)
        With e.Row
            If .IsNull("sample_duration") AndAlso err80MatrixCodes.Contains(.Item("sample_matrix_code").ToString.ToUpperInvariant) Then
                AddError(e.Row, e.Row.Table.Columns("sample_duration"), EddErrors.Err110)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("sample_duration"), EddErrors.Err110)
            End If
        End With
    End Sub

    ''' <summary>
    ''' The check runs one way only: a unit without a duration is not flagged, unlike the two-way
    ''' pairing in ERR69.
    ''' </summary>
    Private Sub ERR81(ByVal e As System.Data.DataColumnChangeEventArgs)
        With e.Row
            If .IsNull("sample_duration_unit") AndAlso Not .IsNull("sample_duration") Then
                AddError(e.Row, e.Row.Table.Columns("sample_duration_unit"), EddErrors.Err111)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("sample_duration_unit"), EddErrors.Err111)
            End If
        End With
    End Sub

    ''' <summary>
    ''' seal_adequate_yn is required only when tracer_test_conducted_yn is "Y" in any case. A null
    ''' tracer flag never requires it.
    ''' </summary>
    Private Sub ERR82(ByVal e As System.Data.DataColumnChangeEventArgs)
        With e.Row
            If .IsNull("seal_adequate_yn") AndAlso .Item("tracer_test_conducted_yn").ToString.ToUpperInvariant = "Y" Then
                AddError(e.Row, e.Row.Table.Columns("seal_adequate_yn"), EddErrors.Err112)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("seal_adequate_yn"), EddErrors.Err112)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Like ERR81, a purge_pid_unit with no purge_pid is accepted.
    ''' </summary>
    Private Sub ERR83(ByVal e As System.Data.DataColumnChangeEventArgs)
        With e.Row
            If .IsNull("purge_pid_unit") AndAlso Not .IsNull("purge_pid") Then
                AddError(e.Row, e.Row.Table.Columns("purge_pid_unit"), EddErrors.Err113)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("purge_pid_unit"), EddErrors.Err113)
            End If
        End With
    End Sub

    ''' <summary>
    ''' The gauge unit is required when either the initial or the final vacuum reading is present.
    ''' </summary>
    Private Sub ERR84(ByVal e As System.Data.DataColumnChangeEventArgs)
        With e.Row
            If .IsNull("vac_gauge_unit") AndAlso Not (.IsNull("vac_gauge_initial") AndAlso .IsNull("vac_gauge_final")) Then
                AddError(e.Row, e.Row.Table.Columns("vac_gauge_unit"), EddErrors.Err114)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("vac_gauge_unit"), EddErrors.Err114)
            End If
        End With
    End Sub

    ''' <summary>
    ''' sampling_technique is required only for rows whose sample_source is "FIELD", compared
    ''' without regard to case.
    ''' </summary>
    Private Sub ERR85(ByVal e As System.Data.DataColumnChangeEventArgs)
        With e.Row
            If .IsNull("sampling_technique") AndAlso .Item("sample_source").ToString.ToUpperInvariant = "FIELD" Then
                AddError(e.Row, e.Row.Table.Columns("sampling_technique"), EddErrors.Err115)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("sampling_technique"), EddErrors.Err115)
            End If
        End With
    End Sub

    ''' <summary>
    ''' All six conditions must hold. interpreted_qualifiers must equal "U" exactly after
    ''' uppercasing, so a value such as "UJ" is not flagged, and the error clears as soon as any of
    ''' the four measurement columns gets a value.
    ''' </summary>
    Private Sub ERR86(ByVal e As System.Data.DataColumnChangeEventArgs)
        With e.Row
            If .Item("detect_flag").ToString.ToUpperInvariant = "Y" AndAlso
                .Item("interpreted_qualifiers").ToString.ToUpperInvariant = "U" AndAlso
                .IsNull("minimum_detectable_conc") AndAlso
                .IsNull("counting_error") AndAlso
                .IsNull("uncertainty") AndAlso
                .IsNull("critical_value") Then
                AddError(e.Row, e.Row.Table.Columns("interpreted_qualifiers"), EddErrors.Err1)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("interpreted_qualifiers"), EddErrors.Err1)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Runs on each row change. The relation work runs only on a state transition: when the first
    ''' real row appears, or when a deletion leaves no real row.
    ''' </summary>
    Public Sub DPR_CrossCheck(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)
        Dim cancelCheck As Boolean = False
        Try
            ' On delete or detach, the table is rescanned. If any row that is not deleted, not
            ' empty and not a comment still exists, cancelCheck becomes False and the method
            ' exits, leaving the relations in place.
            If (e.Row.RowState = DataRowState.Deleted) OrElse (e.Row.RowState = DataRowState.Detached) Then
                cancelCheck = True
                DPR_HasDataRow = False
                For Each dr As DataRow In e.Row.Table.Rows
                    If dr.RowState <> DataRowState.Deleted AndAlso Not IsEmptyRow(dr) AndAlso Not IsCommentRow(dr) Then
                        cancelCheck = False
                        DPR_HasDataRow = True
                        Exit For
                    End If
                Next
            Else
                ' Once DPR_HasDataRow is True, later edits skip the work entirely. Blank rows and
                ' comment rows never count as the first data row.
                If DPR_HasDataRow OrElse IsEmptyRow(e.Row) _
                        OrElse IsCommentRow(e.Row) Then Exit Sub

                DPR_HasDataRow = True
                cancelCheck = True
            End If

            ' cancelCheck works inverted: True means the relation step below should run.
            If Not cancelCheck Then Exit Sub
            For Each Tbl As EddTable In e.Row.Table.DataSet.Tables
                'Do not check for parent table.
                If Not Tbl.TableName.Equals(DataProvider.TableName) AndAlso Tbl.Columns.Contains("data_provider") Then
                    Dim relationName As String = String.Concat("FK_data_provider_", Tbl.TableName)
                    ' A live triggering row and a non-empty provider table build the links. A
                    ' deleted or detached trigger always takes the teardown branch.
                    If e.Row.RowState <> DataRowState.Detached AndAlso e.Row.RowState <> DataRowState.Deleted AndAlso
                           DataProvider.Rows.Count > 0 Then
                        ' The relation is named FK_data_provider_<table> and created only once. It
                        ' is registered in both the child table's ParentRelations and the
                        ' provider's ChildRelations, and the teardown branch removes it from the
                        ' same two places by that name.
                        If Not DataProvider.DataSet.Relations.Contains(relationName) Then
                            Dim parentColumns() As DataColumn = {DataProvider.Columns("data_provider")}
                            Dim ChildColumns() As DataColumn = {Tbl.Columns("data_provider")}
                            Dim rel As EddRelation = New EddRelation(New DataRelation(relationName, parentColumns, ChildColumns), parentColumns, ChildColumns)
                            Tbl.ParentRelations.Add(rel)
                            CType(DataProvider, EddTable).ChildRelations.Add(rel)
                        End If
                        ' The column's original Lookup is saved only the first time, so a later
                        ' rebuild cannot overwrite the saved value with the Nothing assigned on
                        ' the next line.
                        If Not DPR_Lookup.ContainsKey(Tbl.TableName) Then
                            DPR_Lookup.Add(Tbl.TableName, CType(Tbl.Columns("data_provider"), EddColumn).Lookup)
                        End If
                        CType(Tbl.Columns("data_provider"), EddColumn).Lookup = Nothing
                        'need remove duplicate error message.
                        For Each dr As DataRow In Tbl.Rows
                            ' Err69 is removed from every row of the table, not just the changed
                            ' one.
                            RemoveError(dr, dr.Table.Columns("data_provider"), EddErrors.Err69)
                        Next

                    Else
                        Tbl.ParentRelations.Remove(relationName)
                        CType(DataProvider, EddTable).ChildRelations.Remove(relationName)
                        ' The column-level ParentRelations is reset as well as the table-level
                        ' relations.
                        If CType(Tbl.Columns("data_provider"), EddColumn).ParentRelations IsNot Nothing Then
                            CType(Tbl.Columns("data_provider"), EddColumn).ParentRelations = Nothing
                        End If
                        ' The Lookup saved during setup is restored; a table that was never linked
                        ' keeps its current Lookup.
                        If DPR_Lookup.ContainsKey(Tbl.TableName) Then
                            CType(Tbl.Columns("data_provider"), EddColumn).Lookup = DPR_Lookup.Item(Tbl.TableName)
                        End If
                    End If

                End If
            Next

        Catch ex As Exception
            ' Errors are shown to the user and not rethrown, so any tables handled before the
            ' failure keep their changes.
            SyreRa.Common.Message.Show(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Only EddColumn columns are examined, and whitespace-only text counts as empty. A row whose
    ''' table has no EddColumn is always reported as empty.
    ''' </summary>
    Private Function IsEmptyRow(ByVal dr As DataRow) As Boolean
        For Each dc As DataColumn In dr.Table.Columns
            If TypeOf dc Is EddColumn Then
                If Not dr.IsNull(dc) AndAlso dr.Item(dc).ToString.Trim.Length > 0 Then
                    Return False
                End If
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Copies chemical_name from the first rt_analyte row whose cas_rn matches. With no match, no
    ''' rt_analyte table, or an empty cas_rn, chemical_name is left unchanged. Assigning
    ''' chemical_name raises the DataTable column-change events again for that column.
    ''' </summary>
    Public Sub LookupChemicalName(ByVal e As System.Data.DataColumnChangeEventArgs)
        With e.Row
            If Not .IsNull("cas_rn") AndAlso .Item("cas_rn").ToString.Length > 0 Then
                If _formatDefinition.package.Tables.Contains("rt_analyte") Then
                    Dim rows() As DataRow = _formatDefinition.package.Tables("rt_analyte").Select(String.Format("cas_rn='{0}'", .Item("cas_rn").ToString.Replace("'", "''")))
                    If rows.Length > 0 Then
                        .Item("chemical_name") = rows(0).Item("chemical_name")
                    End If
                End If
            End If
        End With
    End Sub
    ''' <summary>
    ''' Only the first column is examined. A row counts as a comment when its text starts with any
    ''' entry of CommentIndicator; a null first cell reads as an empty string.
    ''' </summary>
    Private Function IsCommentRow(ByVal row As DataRow) As Boolean
        For Each indicator As String In _formatDefinition.CommentIndicator
            If row(0).ToString.StartsWith(indicator) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Invoked method that implements data object's after cell updates.  
    ''' </summary>
    ''' <param name="sender">not used</param>
    ''' <param name="e">AfterCellUpdateEventArgs</param>
    Public Overrides Sub Grid_AfterCellUpdate(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)

        Try
            ' e is a late-bound Object, so cell.row.listObject is resolved at run time. A missing
            ' member or a list object that is not a DataRowView throws and is caught below. Tables
            ' not named in this list get no refresh.
            Select Case CType(e.cell.row.listObject, System.Data.DataRowView).DataView.Table.TableName
                'Call the appropriate Refresh form based on the table name of the clicked data node
                Case BasicChemistry.TableName
                    BasicChemistry_Refresh(sender, e, edp)
                Case BasicLocations.TableName
                    BasicLocations_Refresh(sender, e, edp)
                Case BasicWaterLevel.TableName
                    BasicWater_Level_Refresh(sender, e, edp)
                Case DrillActivity.TableName
                    DrillActivity_Refresh(sender, e, edp)
                Case FieldResults.TableName
                    FieldResults_Refresh(sender, e, edp)
                Case GeologySamples.TableName
                    GeologySamples_Refresh(sender, e, edp)
                Case Location.TableName
                    Location_Refresh(sender, e, edp)
                Case Sample.TableName
                    Sample_Refresh(sender, e, edp)
                Case TestResultQC.TableName
                    TestResultQC_Refresh(sender, e, edp)
                Case WaterLevel.TableName
                    WaterLevel_Refresh(sender, e, edp)
                Case WaterTable.TableName
                    WaterTable_Refresh(sender, e, edp)
                Case Well.TableName
                    Well_Refresh(sender, e, edp)
                Case WellConstruction.TableName
                    WellConstruction_Refresh(sender, e, edp)
                Case VI_Bldg_Address.TableName
                    VI_Bldg_Address_Refresh(sender, e, edp)
                Case VI_Building_Inspection.TableName
                    VI_Building_Inspection_Refresh(sender, e, edp)
                Case VI_Locations.TableName
                    VI_Locations_Refresh(sender, e, edp)
                Case VI_Sample.TableName
                    VI_Sample_Refresh(sender, e, edp)
                Case VI_TestResultQC.TableName
                    VI_TestResultQC_Refresh(sender, e, edp)
            End Select
        Catch ex As Exception
            ' As in DPR_CrossCheck, failures, including those inside a refresh routine, are shown
            ' rather than rethrown.
            SyreRa.Common.Message.Show(ex)
        End Try

    End Sub

End Class
