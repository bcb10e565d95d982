' Callbacks for an EDD import handler that turn a source EDD row, and for some calls the target
' row being built, into target keys, derived values and yes/no decisions. GetTestID calls
' GetSampleId first, and both keep Static locals so a run of rows with the same key reuses one
' lookup. GetDipOrElevation and GetDip share the foundCase and dipOrElevationCase fields, so the
' letter-case lookup runs once for whichever of them is called first. Several helpers add a
' missing reference row to an rt_ table of the target DataSet before returning its code. Open
' picks a loader from the file extension, and superset workbooks are recognised by ".clp." in the
' name.
Imports SyreRa.Common
Imports SyreRa.EDP
Imports SyreRa.EDP.IO
Imports System.Data
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.Xml.XPath
Imports SyreRa.Common.Data


Partial Public Class JALLABEX2Handler
    Inherits EddCustomHandler

#Region " Identify Target Sample "

    ''' <summary>
    ''' Looks up sample_id by sys_sample_code in dt_sample, and the Static locals cache the last
    ''' code and its id. For codes A, A, B only the first A and B are looked up. The cache is keyed
    ''' on the code alone, so whatever id the first call for a code produced is returned for later
    ''' calls with that code, whatever the target table.
    ''' </summary>
    Public Function GetSampleId(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As Integer
        Static LastSampleCode As String = String.Empty
        Static CachedSampleId As Integer
        Dim view As DataView
        Dim sampleCode As String = eddRow("sys_sample_code").ToString
        If Not LastSampleCode.Equals(sampleCode) Then
            LastSampleCode = sampleCode
            ' Setting RowFilter on DefaultView changes the table's shared default view, so other
            ' code reading dt_sample.DefaultView sees this filter.
            view = targetRow.Table.DataSet.Tables("dt_sample").DefaultView
            ' Doubling apostrophes keeps the RowFilter expression valid, for example AB'1 becomes
            ' 'AB''1'.
            view.RowFilter = "sys_sample_code = '" & LastSampleCode.Replace("'", "''") & "'"
            If view.Count > 0 Then
                ' Only the first matching row is used if the code occurs more than once.
                CachedSampleId = view.Item(0)("sample_id")
            Else
                ' A new id is drawn only when the row being built is itself a dt_sample row. For
                ' other tables an unknown sample gives -1.
                If targetRow.Table.TableName.ToLower = "dt_sample" Then
                    CachedSampleId = _formatDefinition.package.Connection.NewId(SyreRa.Common.Data.Connection.Ids.Sample)
                Else
                    CachedSampleId = -1
                End If
            End If
        End If
        Return CachedSampleId
    End Function

    ''' <summary>
    ''' Builds a test alternate key from the source row's table type and finds test_id in dt_test.
    ''' If the key equals the previous call's key, the cached id is returned without filtering. Any
    ''' exception returns -1.
    ''' </summary>
    Public Function GetTestID(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As Integer
        Static LastTestKey As EddCustomHandler.TestAlternateKey
        Static CachedTestId As Integer
        Try
            Dim alt_key As New EddCustomHandler.TestAlternateKey
            Dim view As DataView
            ' Calling GetSampleId here also refreshes the sample cache, and a -1 sample id makes
            ' the filter below match nothing.
            alt_key.sample_id = GetSampleId(eddRow, targetRow)
            ' Field results have no method columns, so fixed values are used and the date comes
            ' from result_date plus result_time.
            If eddRow.Table.TableName = FieldResults.TableName Then
                alt_key.analytic_method = "FIELD MEASURE"
                alt_key.analysis_date = GetResultDate(eddRow)
                alt_key.fraction = "N"
                alt_key.test_type = "INITIAL"
                alt_key.column_number = "NA"
            ElseIf eddRow.Table.TableName = BasicChemistry.TableName Then
                alt_key.analytic_method = eddRow("lab_anl_method_name").ToString
                ' CDate on the text of a null cell throws, which the Catch turns into -1.
                alt_key.analysis_date = CDate(eddRow("analysis_date").ToString)
                alt_key.fraction = eddRow("fraction").ToString
                alt_key.test_type = eddRow("test_type").ToString
                alt_key.column_number = "NA"
            ElseIf eddRow.Table.TableName = VI_TestResultQC.TableName OrElse eddRow.Table.TableName = VI_Batches.TableName Then
                alt_key.analytic_method = eddRow("lab_anl_method_name").ToString
                alt_key.analysis_date = CDate(eddRow("analysis_date").ToString)
                alt_key.fraction = eddRow("fraction").ToString
                alt_key.test_type = eddRow("test_type").ToString
                ' QC and batch rows use column_number as given, so an empty value drops the column
                ' clause below. Other tables go through GetColumnNumber, which gives "NA" for
                ' null.
                alt_key.column_number = eddRow("column_number").ToString

            Else
                alt_key.analytic_method = eddRow("lab_anl_method_name").ToString
                alt_key.analysis_date = CDate(eddRow("analysis_date").ToString)

                alt_key.fraction = eddRow("fraction").ToString
                alt_key.test_type = eddRow("test_type").ToString
                alt_key.column_number = GetColumnNumber(eddRow)
            End If
            If Not LastTestKey.Equals(alt_key) Then
                LastTestKey = alt_key
                Dim sb As New StringBuilder(255)
                sb.Append("sample_id = '" & alt_key.sample_id & "' ")
                sb.Append("AND analytic_method = '" & alt_key.analytic_method.Replace("'", "''") & "' ")
                ' DateTime.MinValue is how GetResultDate signals a missing date, so the date
                ' clause is left out and any date matches.
                If Not alt_key.analysis_date.Equals(DateTime.MinValue) Then
                    ' DataView expressions take dates between # signs. The invariant yyyy-MM-dd
                    ' HH:mm:ss form avoids culture-dependent parsing.
                    sb.Append(" AND analysis_date = #" & alt_key.analysis_date.ToString("yyyy-MM-dd HH:mm:ss") & "# ")
                End If

                ' An empty fraction or test_type adds no clause, so the filter accepts any value
                ' in that column.
                If Not alt_key.fraction.Length = 0 Then
                    sb.Append(" AND fraction = '" & alt_key.fraction.Replace("'", "''") & "' ")
                End If
                If Not alt_key.test_type.Length = 0 Then
                    sb.Append(" AND test_type = '" & alt_key.test_type.Replace("'", "''") & "' ")
                End If

                If alt_key.column_number.Length > 0 Then
                    sb.Append(" AND column_number = '" & alt_key.column_number.Replace("'", "''") & "' ")
                End If


                ' Like the sample lookup, this sets RowFilter on dt_test's shared default view.
                view = targetRow.Table.DataSet.Tables("dt_test").DefaultView
                view.RowFilter = sb.ToString
                If view.Count > 0 Then
                    CachedTestId = view.Item(0)("test_id")
                Else
                    CachedTestId = -1
                End If
            End If
        Catch ex As Exception
            ' Errors in building or matching the key return -1.
            CachedTestId = -1
        End Try
        Return CachedTestId
    End Function

#End Region


#Region "Populate Functions"
    ''' <summary>
    ''' Gives True when the row should produce a datum record, which needs a start date.
    ''' </summary>
    Public Function Populate_dt_measure_datum(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("datum_start_date")
    End Function

    ''' <summary>
    ''' Gives True when at least one geotechnical property column holds a value. Every listed column
    ''' must exist in the EDD table, or the indexer throws.
    ''' </summary>
    Public Function Populate_dt_static_props(ByVal eddRow As DataRow) As Boolean

        If Not eddRow("geo_sample_code") Is DBNull.Value _
            OrElse Not eddRow("e") Is DBNull.Value _
            OrElse Not eddRow("e_max") Is DBNull.Value _
            OrElse Not eddRow("e_min") Is DBNull.Value _
            OrElse Not eddRow("n") Is DBNull.Value _
            OrElse Not eddRow("specific_gravity") Is DBNull.Value _
            OrElse Not eddRow("w") Is DBNull.Value _
            OrElse Not eddRow("opt_w") Is DBNull.Value _
            OrElse Not eddRow("s") Is DBNull.Value _
            OrElse Not eddRow("k") Is DBNull.Value _
            OrElse Not eddRow("k_unit") Is DBNull.Value _
            OrElse Not eddRow("unit_wt") Is DBNull.Value _
            OrElse Not eddRow("sat_unit_wt") Is DBNull.Value _
            OrElse Not eddRow("dry_unit_wt") Is DBNull.Value _
            OrElse Not eddRow("dry_unit_wt_max") Is DBNull.Value _
            OrElse Not eddRow("dry_unit_wt_min") Is DBNull.Value _
            OrElse Not eddRow("density_unit") Is DBNull.Value _
            OrElse Not eddRow("rel_density") Is DBNull.Value _
            OrElse Not eddRow("rel_compaction") Is DBNull.Value _
            OrElse Not eddRow("consistency") Is DBNull.Value _
            OrElse Not eddRow("organic_carbon") Is DBNull.Value _
            OrElse Not eddRow("organic_carbon_unit") Is DBNull.Value _
            OrElse Not eddRow("material_type") Is DBNull.Value _
            OrElse Not eddRow("geologic_unit_code") Is DBNull.Value Then

            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Gives True when the sample code or any Atterberg limit value is present.
    ''' </summary>
    Public Function Populate_dt_atterberg(ByVal eddRow As DataRow) As Boolean
        If Not eddRow("geo_sample_code") Is DBNull.Value _
            OrElse Not eddRow("liquid_limit") Is DBNull.Value _
            OrElse Not eddRow("plastic_limit") Is DBNull.Value _
            OrElse Not eddRow("shrinkage_limit") Is DBNull.Value _
            OrElse Not eddRow("flow_index") Is DBNull.Value _
            OrElse Not eddRow("plasticity_index") Is DBNull.Value _
            OrElse Not eddRow("activity") Is DBNull.Value Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Gives True when any alternate coordinate field is filled.
    ''' </summary>
    Public Function Populate_dt_coordinate(ByVal eddRow As DataRow) As Boolean
        If Not eddRow.IsNull("alt_identifier") _
            OrElse Not eddRow.IsNull("alt_x_coord") _
            OrElse Not eddRow.IsNull("alt_y_coord") _
            OrElse Not eddRow.IsNull("alt_coord_type_code") Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function Populate_rt_company(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("subcontractor_name_code")
    End Function

    Public Function Populate_construct_contractor(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("construct_contractor")
    End Function

    Public Function Populate_lab_name_code(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("lab_name_code")
    End Function

    Public Function Populate_dt_well_segment(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("depth_to_top_of_screen")
    End Function

    ''' <summary>
    ''' For the Well table, any non-null EddColumn outside wellExcludeColumns triggers a dt_well
    ''' record. Other tables use four fixed well columns.
    ''' </summary>
    Public Function Populate_dt_well(ByVal eddRow As DataRow) As Boolean
        If eddRow.Table.TableName = Well.TableName Then
            For Each col As DataColumn In eddRow.Table.Columns
                If Not eddRow.IsNull(col) AndAlso Not wellExcludeColumns.Contains(col.ColumnName) Then
                    If TypeOf col Is EddColumn Then
                        Return True
                    End If
                End If
            Next
            Return False
        Else
            If Not eddRow.IsNull("depth_to_bedrock") _
            OrElse Not eddRow.IsNull("top_casing_elev") _
            OrElse Not eddRow.IsNull("depth_to_top_of_screen") _
            OrElse Not eddRow.IsNull("datum_start_date") Then
                Return True
            Else
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' Gives "ft" when any of the three depth or elevation columns exists and holds a value, and
    ''' otherwise DBNull. Columns.Contains lets tables without these columns reach DBNull instead of
    ''' throwing.
    ''' </summary>
    Function GetDepthUnit(ByVal eddRow As DataRow)

        If (eddRow.Table.Columns.Contains("depth_to_bedrock") AndAlso Not eddRow.IsNull("depth_to_bedrock")) _
            OrElse (eddRow.Table.Columns.Contains("top_casing_elev") AndAlso Not eddRow.IsNull("top_casing_elev")) _
            OrElse (eddRow.Table.Columns.Contains("depth_to_bottom_of_well") AndAlso Not eddRow.IsNull("depth_to_bottom_of_well")) Then
            Return "ft"
        End If
        Return DBNull.Value

    End Function

    Function GetHorzAccuracyUnit(ByVal eddRow As DataRow)
        ' Only values longer than one character are looked up in horzUnits. Unmatched values,
        ' single characters and nulls are returned as they are.
        If Not eddRow.IsNull("horz_accuracy_unit") AndAlso eddRow("horz_accuracy_unit").ToString.Length > 1 Then
            If horzUnits.ContainsKey(eddRow("horz_accuracy_unit").ToString) Then
                Return horzUnits.Item(eddRow("horz_accuracy_unit").ToString)
            End If
        End If
        Return eddRow("horz_accuracy_unit")
    End Function


    Function GetElevAccuracyUnit(ByVal eddRow As DataRow)
        ' Same rule as the horizontal unit, using the elevUnits map.
        If Not eddRow.IsNull("elev_accuracy_unit") AndAlso eddRow("elev_accuracy_unit").ToString.Length > 1 Then
            If elevUnits.ContainsKey(eddRow("elev_accuracy_unit").ToString) Then
                Return elevUnits.Item(eddRow("elev_accuracy_unit").ToString)
            End If
        End If
        Return eddRow("elev_accuracy_unit")
    End Function

    Function GetLocationUnits(ByVal eddRow As DataRow)
        ' A total depth implies feet. Without one the unit is DBNull.
        If Not eddRow.IsNull("total_depth") Then
            Return "ft"
        End If
        Return DBNull.Value
    End Function

    Public Function Populate_dt_basic_well(ByVal eddRow As DataRow) As Boolean
        ' Gives True when any basic well identifier or depth is present.
        If Not eddRow.IsNull("well_ID") _
            OrElse Not eddRow.IsNull("top_casing_elev") _
            OrElse Not eddRow.IsNull("depth_to_bottom_of_well") _
            OrElse Not eddRow.IsNull("depth_to_top_of_screen") Then
            Return True
        Else
            Return False
        End If

    End Function


    ''' <summary>
    ''' Joins the date part of result_date with the result_time text, e.g. the date as yyyy-MM-dd
    ''' followed by " 14:30", and parses the result. A null time leaves a trailing space, which
    ''' Parse accepts, and the result is midnight. A time that cannot be parsed throws.
    ''' </summary>
    Public Function GetResultDate(ByVal eddRow As DataRow) As DateTime
        If eddRow.IsNull("result_date") Then
            Return DateTime.MinValue
        Else
            Return DateTime.Parse(String.Format("{0:yyyy-MM-dd} {1}", CDate(eddRow("result_date")), eddRow("result_time")))
        End If
    End Function

    ''' <summary>
    ''' Drops seconds and fractions, so 10:15:42.5 becomes 10:15:00.
    ''' </summary>
    Public Function GetFileDate(ByVal eddRow As DataRow)
        If eddRow.IsNull("file_date") Then Return DBNull.Value
        Dim datetimeValue As DateTime = CDate(eddRow("file_date"))
        Return New DateTime(datetimeValue.Year, datetimeValue.Month, datetimeValue.Day, datetimeValue.Hour, datetimeValue.Minute, 0)
    End Function

    ''' <summary>
    ''' The group code is the EDD file name up to its first dot, plus "*" and facility_id when
    ''' present. For example site.clp.xlsx with facility 12 gives "site*12". Without a file name it
    ''' is "Ebatch " plus the ebatch value.
    ''' </summary>
    Function GetGroupCode(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String
        Dim fileName As String = ""
        If Not _formatDefinition.EddFilename = "" Then

            fileName = Path.GetFileName(_formatDefinition.EddFilename)
            fileName = fileName.Split("."c)(0)
        Else
            fileName = "Ebatch " & targetRow("ebatch").ToString
        End If
        If Not targetRow.IsNull("facility_id") Then
            fileName = fileName & "*" & targetRow("facility_id")
        End If
        Return fileName
    End Function

    ''' <summary>
    ''' Same naming rule as GetGroupCode, without the facility suffix.
    ''' </summary>
    Function GetEddIdentifier(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String
        Dim fileName As String = ""
        If Not _formatDefinition.EddFilename = "" Then

            fileName = Path.GetFileName(_formatDefinition.EddFilename)
            fileName = fileName.Split("."c)(0)
        Else
            fileName = "Ebatch " & targetRow("ebatch").ToString
        End If

        Return fileName
    End Function
    ''' <summary>
    ''' Gives True only when 'file_id' is missing from both the loaded st_group_type table and the
    ''' database. With no connection, or on any error, it gives False.
    ''' </summary>
    Public Function Populate_st_group_type(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As Boolean
        Dim configureNewGroupType As Boolean = False
        If Not _formatDefinition.package.Connection Is Nothing Then
            Try
                If targetRow.Table.DataSet.Tables("st_group_type").Select("group_type = 'file_id'").Length = 0 Then
                    Dim query As String = "select group_type from st_group_type where group_type = 'file_id'"
                    Dim dataset As New DataSet
                    ' The database is queried only when the in-memory table lacks the row.
                    _formatDefinition.package.Connection.Fill(dataset, "group_type", query)
                    If dataset.Tables("group_type").Rows.Count = 0 Then
                        'target connection does not have a file_id group_type config
                        'trigger configuration
                        configureNewGroupType = True
                    End If
                Else
                    configureNewGroupType = False
                End If
            Catch ex As Exception
            End Try
        End If
        Return configureNewGroupType
    End Function

    ''' <summary>
    ''' The database's letter case for dip_or_elevation is looked up at most once. foundCase and
    ''' dipOrElevationCase keep the answer for later rows. When the constraint shows no single case,
    ''' values pass through unchanged.
    ''' </summary>
    Public Function GetDipOrElevation(ByVal eddrow As DataRow)
        Try
            If eddrow.IsNull("dip_or_elevation") Then Return DBNull.Value

            ' After a case is known, values are converted without further queries.
            Select Case dipOrElevationCase.ToUpper
                Case "UPPER"
                    Return eddrow("dip_or_elevation").ToString().ToUpper
                Case "LOWER"
                    Return eddrow("dip_or_elevation").ToString().ToLower
                Case Else
                    ' A lookup that found no single case is not repeated, and values pass through.
                    If foundCase Then
                        Return eddrow("dip_or_elevation")
                    End If
                    Dim result As String = GetCaseSensitivity()

                    ' foundCase is set only after GetCaseSensitivity returns. If it throws, the
                    ' Catch returns the raw value and the next row tries again.
                    foundCase = True
                    Select Case result.ToUpper
                        Case "UPPER"
                            dipOrElevationCase = "UPPER"
                            Return eddrow("dip_or_elevation").ToString().ToUpper
                        Case "LOWER"
                            dipOrElevationCase = "LOWER"
                            Return eddrow("dip_or_elevation").ToString().ToLower
                        Case Else
                            Return eddrow("dip_or_elevation")
                    End Select
            End Select

        Catch ex As Exception

            Return eddrow("dip_or_elevation")

        End Try
    End Function


    ''' <summary>
    ''' Reads the check constraint on DT_WATER_LEVEL.DIP_OR_ELEVATION from the Oracle dictionary
    ''' views, with the connection's Database as owner. It reports "UPPER" or "LOWER" when the
    ''' constraint text lists the two words in that case, and otherwise returns an empty string.
    ''' </summary>
    Private Function GetCaseSensitivity() As String
        Dim result As String = String.Empty
        Dim schema As String = _formatDefinition.package.Connection.Database
        Dim constraintQuery As String = String.Format("select c.search_condition from all_constraints c inner join all_cons_columns cc on c.constraint_name = cc.constraint_name and c.owner = cc.owner where c.owner='{0}' and cc.table_name='DT_WATER_LEVEL' and cc.column_name='DIP_OR_ELEVATION'", If(schema, String.Empty).Replace("'", "''"))

        Dim searchCondition As Object = _formatDefinition.package.Connection.ExecuteScalar(constraintQuery)
        Dim dipOrElevationValues As String = "'dip', 'elevation'"

        ' A non-string result, such as no constraint found, leaves the result empty.
        If TypeOf searchCondition Is String Then
            ' The match needs the exact text 'DIP', 'ELEVATION' including the comma and space, so
            ' other spacing gives no case.
            If searchCondition.ToString.Contains(dipOrElevationValues.ToUpper) Then
                result = "UPPER"
            ElseIf searchCondition.ToString.Contains(dipOrElevationValues.ToLower) Then
                result = "LOWER"
            Else
                'not worried about mix match
            End If

        End If

        Return result
    End Function

    ''' <summary>
    ''' Returns the word dip in the letter case the database constraint uses, sharing the cached
    ''' case with GetDipOrElevation. It returns "ERROR" when the case cannot be found.
    ''' </summary>
    Public Function GetDip(ByVal eddRow As DataRow)
        Dim dip As String = String.Empty
        Try

            Select Case dipOrElevationCase.ToUpper
                Case "UPPER"
                    dip = "DIP"
                Case "LOWER"
                    dip = "dip"
                Case Else
                    ' An earlier inconclusive lookup gives "ERROR" without querying again.
                    If foundCase Then Return "ERROR"

                    Dim result As String = GetCaseSensitivity()
                    foundCase = True
                    Select Case result.ToUpper
                        Case "UPPER"
                            dipOrElevationCase = "UPPER"
                            dip = "DIP"
                        Case "LOWER"
                            dipOrElevationCase = "LOWER"
                            dip = "dip"
                        Case Else
                            dip = "ERROR"
                    End Select
            End Select

        Catch ex As Exception

            dip = "ERROR"

        End Try
        Return dip
    End Function

    Public Function GetColumnNumber(ByVal eddRow As DataRow) As String
        ' "NA" matches the fixed column_number used in the field and chemistry test keys, so null
        ' and "NA" look up the same tests.
        If eddRow.IsNull("column_number") Then Return "NA"
        Return eddRow("column_number").ToString
    End Function

    ''' <summary>
    ''' These Has checks give True when the named column holds a value.
    ''' </summary>
    Public Function HasTaskCode(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("task_code")
    End Function

    Public Function HasSiteTaskCode(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("site_task_code")
    End Function

    Public Function HasCOC(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("chain_of_custody")
    End Function

    Public Function HasLabSdg(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("lab_SDG")
    End Function

    Public Function HasSampleDeliveryGroup(ByVal eddrow As DataRow) As Boolean
        Return Not eddrow.IsNull("sample_delivery_group")
    End Function

    ''' <summary>
    ''' Adds a LAB row to rt_matrix_class if none exists, then returns "LAB". The array fills
    ''' columns by position: code, code, 'A', then the target row's ebatch. If the table is absent,
    ''' only the code is returned.
    ''' </summary>
    Public Function MatrixClass_LAB(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String
        Dim rt As DataTable = targetRow.Table.DataSet.Tables("rt_matrix_class")
        If Not rt Is Nothing Then
            If rt.Select(" matrix_class = 'LAB' ").Length = 0 Then
                rt.Rows.Add(New Object() {"LAB", "LAB", "A", targetRow("ebatch")})
            End If
        End If
        Return "LAB"
    End Function

    ''' <summary>
    ''' Same pattern as MatrixClass_LAB, for FIELD.
    ''' </summary>
    Public Function MatrixClass_FIELD(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String
        Dim rt As DataTable = targetRow.Table.DataSet.Tables("rt_matrix_class")
        If Not rt Is Nothing Then
            If rt.Select(" matrix_class = 'FIELD' ").Length = 0 Then
                rt.Rows.Add(New Object() {"FIELD", "FIELD", "A", targetRow("ebatch")})
            End If
        End If
        Return "FIELD"
    End Function

    ''' <summary>
    ''' Gives True when the row's file_type is not yet in the package's rt_file_type table.
    ''' </summary>
    Public Function AddFileType(ByVal eddRow As DataRow) As Boolean

        If _formatDefinition.package.Tables("rt_file_type").Select(String.Format("file_type='{0}'", eddRow("file_type").ToString.Replace("'", "''"))).Length = 0 Then
            Return True
        End If
        Return False
    End Function

    Public Function GetTitle(ByVal eddRow As DataRow) As String
        If eddRow.IsNull("title") Then
            ' Without a title, the file name without its extension is used, so report.pdf gives
            ' "report".
            Return Path.GetFileNameWithoutExtension(eddRow("file_name").ToString)
        Else
            Return eddRow("title").ToString
        End If
    End Function

    ''' <summary>
    ''' Y and N in either case become "Yes" and "No". Other values pass unchanged, and null gives an
    ''' empty string.
    ''' </summary>
    Public Function GetReportableResult(ByVal eddRow As DataRow) As String
        Dim result As String = eddRow("reportable_result").ToString
        Select Case result.ToUpper
            Case "Y"
                result = "Yes"
            Case "N"
                result = "No"
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Same pattern as MatrixClass_LAB, adding CONSULTANT to rt_company_type.
    ''' </summary>
    Public Function CompanyType_CONSULTANT(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String
        Dim rt As DataTable = targetRow.Table.DataSet.Tables("rt_company_type")
        If Not rt Is Nothing Then
            If rt.Select(" company_type = 'CONSULTANT' ").Length = 0 Then
                rt.Rows.Add(New Object() {"CONSULTANT", "CONSULTANT", "A", targetRow("ebatch")})
            End If
        End If
        Return "CONSULTANT"
    End Function

    Public Function Populate_lnapl_analyte_detail(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String
        Dim rt As DataTable = targetRow.Table.DataSet.Tables("rt_analyte_detail")
        ' The new row is filled before the check but attached only when no row has that cas_rn. A
        ' missing rt_analyte_detail table throws here.
        Dim r As DataRow = rt.NewRow
        r("cas_rn") = eddRow("Lnapl_cas_rn")
        r("status_flag") = "R"

        ' The reference row is added once per CAS number; the CAS number is returned either way
        ' so the mapped column receives it.
        If rt.Select(String.Format("cas_rn='{0}'", eddRow("Lnapl_cas_rn").ToString.Replace("'", "''"))).Length = 0 Then
            rt.Rows.Add(r)
        End If
        Return eddRow("Lnapl_cas_rn")
    End Function

    ''' <summary>
    ''' Same as the LNAPL version, reading Dnapl_cas_rn.
    ''' </summary>
    Public Function Populate_dnapl_analyte_detail(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String
        Dim rt As DataTable = targetRow.Table.DataSet.Tables("rt_analyte_detail")
        Dim r As DataRow = rt.NewRow
        r("cas_rn") = eddRow("Dnapl_cas_rn")
        r("status_flag") = "R"
        If rt.Select(String.Format("cas_rn='{0}'", eddRow("Dnapl_cas_rn").ToString.Replace("'", "''"))).Length = 0 Then
            rt.Rows.Add(r)
        End If
        Return eddRow("Dnapl_cas_rn")
    End Function

    Function HasValue(ByVal eddRow As DataRow, ByVal column As String) As Boolean
        ' Trimming lets column names with stray spaces, such as " task_code ", still resolve.
        Return Not eddRow.IsNull(column.Trim)
    End Function
#End Region
#Region " File Dialog Handling "

    ''' <summary>
    ''' Sets up the open file dialog
    ''' </summary>
    ''' <param name="dialog">The open file dialog</param>
    ''' <param name="FormatName">The name of the format (You used this name in your EDP registration)</param>
    ''' <remarks>This method is called before the open file dialog is shown</remarks>
    Public Overrides Sub SetupOpenFileDialog(ByVal dialog As Object, ByVal FormatName As String)
        ' The dialog is typed Object, so these property sets are late-bound.
        dialog.Title = String.Format("Select {0} Data File", FormatName)
        dialog.MultiSelect = False
        ' Appends the superset filter to whatever filter the dialog already has.
        dialog.Filter &= "|Superset EDDs (*.clp.xls, *.clp.xlsx)|*.clp.xls;*.clp.xlsx"

        dialog.FilterIndex = 0

        ' Keeps the dialog in OpenDialog for later use.
        OpenDialog = dialog
    End Sub

    Public Overrides Function Open(ByVal filename As String, ByRef Efd As SyreRa.EDP.EddFormatDefinition, Optional ByVal tablename As String = "") As Boolean

        Dim result As Boolean = False
        ' Lower-casing makes the extension match case-insensitive.
        Dim ext As String = Path.GetExtension(filename).ToLower

        Select Case ext
            Case ".xls", ".xlsx"
                ' ".clp." anywhere in the name, as offered by the dialog filter, sends the
                ' workbook to LoadSuperset. Other workbooks use the generic Excel loader.
                If filename.ToLower.Contains(".clp.") Then
                    result = LoadSuperset(filename, Efd)
                Else
                    result = ExcelFile.LoadWorkbook(filename, Efd)
                End If

            Case ".xml"
                result = XmlFile.LoadFile(filename, Efd)
            Case ".csv"
                ' CSV is read with comma delimiters and double-quote text qualifiers into the
                ' single table named by tablename.
                result = TextFile.LoadFile(filename, Efd.GetTable(tablename), ","c, """"c)
            Case ".zip", ".edd"
                result = ZipFile.LoadFile(filename, Efd)
            Case ".mdb"
                result = MdbFile.LoadDatabase(filename, Efd)
            Case Else
                ' Any other extension is read as text into the table named by tablename, using
                ' TextFile's default delimiters.
                result = TextFile.LoadFile(filename, Efd.GetTable(tablename))
        End Select
        Return result
    End Function

#End Region

End Class
