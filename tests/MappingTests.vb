''' <summary>
''' The functions the host's commit calls to map EDD rows to database rows.
''' </summary>
Public Class MappingTests

    Private efd As EddFormatDefinition
    ''' <summary>
    ''' Filled by Host.Wire through its ByRef parameter, so each test gets a new definition.
    ''' </summary>
    Private ReadOnly handler As JALLABEX2Handler = Host.Wire(efd)

    <Fact>
    Public Sub PopulateAndHasDecisionsFollowTheirColumns()
        ' Keys are section.column, and each function should turn True once that one column has a
        ' value, with 2021-03-05 standing in as any value.
        Dim decisions As New Dictionary(Of String, Func(Of DataRow, Boolean)) From {
            {"Location_v4.datum_start_date", AddressOf handler.Populate_dt_measure_datum},
            {"GeologySamples_v4.specific_gravity", AddressOf handler.Populate_dt_static_props},
            {"GeologySamples_v4.liquid_limit", AddressOf handler.Populate_dt_atterberg},
            {"Location_v4.alt_identifier", AddressOf handler.Populate_dt_coordinate},
            {"Location_v4.subcontractor_name_code", AddressOf handler.Populate_rt_company},
            {"Well_v4.construct_contractor", AddressOf handler.Populate_construct_contractor},
            {"TestResultQC_v4.lab_name_code", AddressOf handler.Populate_lab_name_code},
            {"Location_v4.depth_to_top_of_screen", AddressOf handler.Populate_dt_well_segment},
            {"Location_v4.depth_to_bedrock", AddressOf handler.Populate_dt_well},
            {"Well_v4.well_status", AddressOf handler.Populate_dt_well},
            {"BasicLocations_v4.well_ID", AddressOf handler.Populate_dt_basic_well},
            {"Sample_v4.task_code", AddressOf handler.HasTaskCode},
            {"Sample_v4.site_task_code", AddressOf handler.HasSiteTaskCode},
            {"Sample_v4.chain_of_custody", AddressOf handler.HasCOC},
            {"TestResultQC_v4.lab_SDG", AddressOf handler.HasLabSdg},
            {"Sample_v4.sample_delivery_group", AddressOf handler.HasSampleDeliveryGroup}}
        For Each decision As KeyValuePair(Of String, Func(Of DataRow, Boolean)) In decisions
            Dim name() As String = decision.Key.Split("."c)
            ' An empty row of the section gives False for every decision.
            Assert.False(decision.Value(NewRow(efd, name(0))), decision.Key)
            Assert.True(decision.Value(NewRow(efd, name(0), name(1), "2021-03-05")), decision.Key)
        Next
        ' datum_value alone does not make a well row, unlike depth_to_bedrock or well_status.
        Assert.False(handler.Populate_dt_well(NewRow(efd, "Well_v4", "datum_value", "1")))
        ' Spaces around the column name are ignored.
        Assert.True(handler.HasValue(NewRow(efd, "Location_v4", "total_depth", "5"), " total_depth "))
    End Sub

    <Fact>
    Public Sub ValueFunctionsBuildDatesNamesUnitsAndFlags()
        ' Date and time are joined, and without a time the result is midnight.
        Assert.Equal(New DateTime(2021, 3, 5, 10, 15, 0), handler.GetResultDate(NewRow(efd, "FieldResults_v4", "result_date", "2021-03-05", "result_time", "10:15")))
        Assert.Equal(New DateTime(2021, 3, 5), handler.GetResultDate(NewRow(efd, "FieldResults_v4", "result_date", "2021-03-05")))
        ' Seconds are dropped, so 10:15:42 gives 10:15.
        Assert.Equal(New DateTime(2021, 3, 5, 10, 15, 0), handler.GetFileDate(NewRow(efd, "Files_v4", "file_date", "2021-03-05 10:15:42")))
        ' A target dt_sample row with no facility, used for the ebatch fallback.
        Dim target As New DataTable("dt_sample")
        target.Columns.Add("facility_id")
        target.Columns.Add("ebatch")
        Dim targetRow As DataRow = target.Rows.Add(DBNull.Value, "3")
        ' With no EDD file name, the group code comes from the target's ebatch, here Ebatch 3.
        Assert.Equal("Ebatch 3", handler.GetGroupCode(NewRow(efd, "Sample_v4"), targetRow))
        efd.EddFilename = Path.Combine("edds", "site.Sample_v4.txt")
        targetRow("facility_id") = "5"
        ' With file edds/site.Sample_v4.txt and facility 5, the first dot part of the name and the
        ' facility join as site*5.
        Assert.Equal("site*5", handler.GetGroupCode(NewRow(efd, "Sample_v4"), targetRow))
        Assert.Equal("site", handler.GetEddIdentifier(NewRow(efd, "Sample_v4"), targetRow))
        ' y and N become Yes and No regardless of case, and other text passes through.
        Assert.Equal({"Yes", "No", "maybe"}, {"y", "N", "maybe"}.Select(Function(v) handler.GetReportableResult(NewRow(efd, "TestResultQC_v4", "reportable_result", v))))
        ' A top casing elevation implies feet, and with no depth-type value the unit is DBNull.
        Assert.Equal("ft", handler.GetDepthUnit(NewRow(efd, "Location_v4", "top_casing_elev", "12")))
        Assert.Equal(DBNull.Value, handler.GetDepthUnit(NewRow(efd, "Location_v4")))
        Assert.Equal("ft", handler.GetLocationUnits(NewRow(efd, "Location_v4", "total_depth", "12")))
        Assert.Equal("report", handler.GetTitle(NewRow(efd, "Files_v4", "file_name", "report.pdf")))
        ' An empty column number defaults to NA.
        Assert.Equal("NA", handler.GetColumnNumber(NewRow(efd, "TestResultQC_v4")))
    End Sub

    <Fact>
    Public Sub ReferenceRowsAreAddedOnce()
        Dim target As New DataSet
        ' Each reference table gets a key column named after it without the rt_ prefix, for
        ' example matrix_class.
        For Each name As String In {"rt_matrix_class", "rt_company_type"}
            Dim table As DataTable = target.Tables.Add(name)
            table.Columns.Add(name.Substring(3))
            table.Columns.Add("description")
            table.Columns.Add("status_flag")
            table.Columns.Add("ebatch")
        Next
        target.Tables.Add("rt_analyte_detail").Columns.Add("cas_rn")
        target.Tables("rt_analyte_detail").Columns.Add("status_flag")
        ' The EDD row passed is Nothing, so the handler can reach these tables only through the
        ' target row's DataSet.
        Dim targetRow As DataRow = target.Tables.Add("dt_sample").NewRow()
        targetRow.Table.Columns.Add("ebatch")
        ' A water level row that names both NAPL analytes by CAS number.
        Dim level As DataRow = NewRow(efd, "WaterLevel_v4", "lnapl_cas_rn", "8006-61-9", "dnapl_cas_rn", "79-01-6")
        ' Two passes, and the second must add nothing new.
        For i As Integer = 1 To 2
            Assert.Equal("LAB", handler.MatrixClass_LAB(Nothing, targetRow))
            Assert.Equal("FIELD", handler.MatrixClass_FIELD(Nothing, targetRow))
            Assert.Equal("CONSULTANT", handler.CompanyType_CONSULTANT(Nothing, targetRow))
            Assert.Equal("8006-61-9", handler.Populate_lnapl_analyte_detail(level, targetRow))
            Assert.Equal("79-01-6", handler.Populate_dnapl_analyte_detail(level, targetRow))
        Next
        Assert.Equal({"LAB", "FIELD"}, target.Tables("rt_matrix_class").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString))
        Assert.Equal(1, target.Tables("rt_company_type").Rows.Count)
        Assert.False(handler.AddFileType(NewRow(efd, "Files_v4", "file_type", ".pdf")))
        Assert.True(handler.AddFileType(NewRow(efd, "Files_v4", "file_type", ".doc")))
        ' Analyte rows added by the NAPL functions carry status R.
        Assert.Equal({"8006-61-9 R", "79-01-6 R"}, target.Tables("rt_analyte_detail").Rows.Cast(Of DataRow).Select(Function(r) r("cas_rn").ToString & " " & r("status_flag").ToString))
    End Sub

    <Fact>
    Public Sub SelectDistinctKeepsTheFirstRowOfEachKey()
        Dim table As New DataTable
        table.Columns.Add("code")
        table.Columns.Add("value")
        table.Rows.Add("B", "1")
        table.Rows.Add("A", "2")
        table.Rows.Add("B", "3")
        ' The result is ordered by code and keeps the first row for each key: B keeps value 1, not
        ' 3.
        Dim distinct As DataTable = JALLABEX2Handler.SelectDistinct(table, "code")
        Assert.Equal({"A 2", "B 1"}, distinct.Rows.Cast(Of DataRow).Select(Function(r) r("code").ToString & " " & r("value").ToString))
        Assert.Throws(Of ArgumentNullException)(Function() JALLABEX2Handler.SelectDistinct(table))
    End Sub

End Class
