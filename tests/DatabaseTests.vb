''' <summary>
''' What the handler asks of the host's database and of the target DataSet on commit.
''' </summary>
Public Class DatabaseTests

    ''' <summary>
    ''' Filled by Host.Wire through its ByRef parameter when the handler field is initialized, fresh
    ''' for each test.
    ''' </summary>
    Private efd As EddFormatDefinition
    Private ReadOnly handler As JALLABEX2Handler = Host.Wire(efd)

    <Fact>
    Public Sub SampleAndTestIdsComeFromTheTargetAndNewSampleIdsFromTheDatabase()
        ' The database holds sample OLD with id 9, while the target DataSet holds S-1 with id 7.
        Host.Connect(efd, 1, "create table dt_sample (sample_id integer, sys_sample_code text)", "insert into dt_sample values (9, 'OLD')")
        Dim target As New DataSet
        Dim samples As DataTable = target.Tables.Add("dt_sample")
        samples.Columns.Add("sys_sample_code")
        samples.Columns.Add("sample_id", GetType(Integer))
        samples.Rows.Add("S-1", 7)
        Dim tests As DataTable = target.Tables.Add("dt_test")
        tests.Columns.Add("sample_id", GetType(Integer))
        tests.Columns.Add("analytic_method")
        tests.Columns.Add("analysis_date", GetType(DateTime))
        tests.Columns.Add("fraction")
        tests.Columns.Add("test_type")
        tests.Columns.Add("column_number")
        tests.Columns.Add("test_id", GetType(Integer))
        tests.Rows.Add(7, "8260B", New DateTime(2021, 3, 6), "T", "INITIAL", "NA", 70)
        tests.Rows.Add(7, "FIELD MEASURE", New DateTime(2021, 3, 5, 10, 15, 0), "N", "INITIAL", "NA", 71)
        ' S-1 is found in the target and keeps 7; S-2 is in neither and gets 10, the next number
        ' after the database's 9.
        Assert.Equal(7, handler.GetSampleId(NewRow(efd, "Sample_v4", "sys_sample_code", "S-1"), samples.NewRow()))
        Assert.Equal(10, handler.GetSampleId(NewRow(efd, "Sample_v4", "sys_sample_code", "S-2"), samples.NewRow()))
        ' Given a dt_test row instead of a dt_sample row, the answer is -1.
        Assert.Equal(-1, handler.GetSampleId(NewRow(efd, "Sample_v4", "sys_sample_code", "S-3"), tests.NewRow()))
        ' Sample S-1 resolves to id 7, and the dt_test row with the same method, date, fraction
        ' and test type gives 70.
        Assert.Equal(70, handler.GetTestID(NewRow(efd, "TestResultQC_v4", "sys_sample_code", "S-1", "lab_anl_method_name", "8260B", "analysis_date", "2021-03-06", "fraction", "T", "test_type", "INITIAL"), tests.NewRow()))
        ' Field results have no method columns; result_date and result_time join to 2021-03-05
        ' 10:15, which picks FIELD MEASURE test 71.
        Assert.Equal(71, handler.GetTestID(NewRow(efd, "FieldResults_v4", "sys_sample_code", "S-1", "result_date", "2021-03-05", "result_time", "10:15"), tests.NewRow()))
    End Sub

    <Fact>
    Public Sub DipCaseIsReadFromTheCheckConstraint()
        ' Each case gives the allowed values in the check constraint (quotes doubled for the SQL
        ' literal), then the expected GetDip and GetDipOrElevation answers.
        For Each answer As String() In {New String() {"''DIP'', ''ELEVATION''", "DIP", "DIP"}, New String() {"''dip'', ''elevation''", "dip", "dip"}, New String() {"''Dip''", "ERROR", "Dip"}}
            ' A local efd and handler shadow the fields, so each case connects its own database.
            Dim efd As EddFormatDefinition = Nothing
            Dim handler As JALLABEX2Handler = Host.Wire(efd)
            Host.Connect(efd, 1, "create table all_constraints (owner text, constraint_name text, search_condition text)",
                         "create table all_cons_columns (owner text, constraint_name text, table_name text, column_name text)",
                         "insert into all_constraints values ('main', 'CK_DIP', 'dip_or_elevation in (" & answer(0) & ")')",
                         "insert into all_cons_columns values ('main', 'CK_DIP', 'DT_WATER_LEVEL', 'DIP_OR_ELEVATION')")
            Dim row As DataRow = efd.Tables("WaterLevel_v4").NewRow()
            row("dip_or_elevation") = "Dip"
            ' An all-upper or all-lower list sets the case of the answer; a mixed-case 'Dip' gives
            ' ERROR here, while GetDipOrElevation returns the row's own value.
            Assert.Equal(answer(1), handler.GetDip(row))
            Assert.Equal(answer(2), handler.GetDipOrElevation(row))
        Next
    End Sub

    <Fact>
    Public Sub ConnectedChecksFindLocationsBuildingsAndGroupTypesInTheDatabase()
        ' Facility 1 owns location DB-1 and building BLD-DB only in the database, not in the EDD.
        Host.Connect(efd, 1, "create table dt_location (facility_id integer, sys_loc_code text)", "insert into dt_location values (1, 'DB-1')",
                     "create table dt_subfacility (facility_id integer, subfacility_code text)", "insert into dt_subfacility values (1, 'BLD-DB')",
                     "create table st_group_type (group_type text)")
        Assert.True(Host.OpenXml(handler, efd,
            {"Location_v4", "sys_loc_code", "L-1"},
            {"Well_v4", "sys_loc_code", "DB-1", "L-9"},
            {"VI_Outdoor_Locations_v4", "sys_loc_code building_code", "DB-1|BLD-DB", "V-9|BLD-9"}))
        ' DB-1 passes because the database has it; L-9 is in neither and gets 15.
        Assert.Equal({"", "[15]"}, efd.Tables("Well_v4").Rows.Cast(Of DataRow).Select(Function(r) Codes(r, "sys_loc_code")))
        Dim outdoor As DataRowCollection = efd.Tables("VI_Outdoor_Locations_v4").Rows
        Assert.False(outdoor(0).HasErrors)
        Assert.Equal("[22]", Codes(outdoor(1), "sys_loc_code"))
        Assert.Equal("[23]", Codes(outdoor(1), "building_code"))
        Dim target As New DataSet
        target.Tables.Add("st_group_type").Columns.Add("group_type")
        ' With st_group_type empty the row is populated; once the table holds file_id, it is not.
        Assert.True(handler.Populate_st_group_type(outdoor(0), target.Tables(0).NewRow()))
        efd.package.Connection.ExecuteScalar("insert into st_group_type values ('file_id')")
        Assert.False(handler.Populate_st_group_type(outdoor(0), target.Tables(0).NewRow()))
    End Sub

End Class
