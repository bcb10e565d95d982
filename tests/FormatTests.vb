''' <summary>
''' Covers how the handler reads EDDs. After AddDataHandlers, its program codes table and
''' accuracy-unit helpers are ready. Open appends rows from tab, comma, XML, Excel and zip files in
''' call order. A superset workbook is split into samples, results and batches.
''' </summary>
Public Class FormatTests

    <Fact>
    Public Sub AddDataHandlersReadsTheCodesFileAndTheAccuracyUnits()
        Dim efd As EddFormatDefinition = Nothing
        Dim handler As JALLABEX2Handler = Host.Wire(efd)
        Assert.Equal({"program_code", "registry_id", "epa_id"}, handler.ProgramCodes.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Dim row As DataRow = efd.Tables("Location_v4").NewRow()
        row("horz_accuracy_unit") = "ft - feet"
        row("elev_accuracy_unit") = "m - meters"
        ' The description after the unit code is dropped.
        Assert.Equal("ft", handler.GetHorzAccuracyUnit(row))
        Assert.Equal("m", handler.GetElevAccuracyUnit(row))
    End Sub

    <Fact>
    Public Sub OpenReadsEveryKindOfFile()
        Dim efd As EddFormatDefinition = Nothing
        Dim handler As JALLABEX2Handler = Host.Wire(efd)
        Dim location As DataTable = efd.Tables("Location_v4")
        ' For text files, Host.Open passes the last dot part of the name, Location_v4, as the
        ' section.
        Assert.True(Host.Open(handler, efd, "a.Location_v4.txt", "sys_loc_code" & vbTab & "loc_type", "MW-1" & vbTab & "MW"))
        ' The quoted field keeps its comma, as the check on row 1 shows.
        Assert.True(Host.Open(handler, efd, "b.Location_v4.csv", "sys_loc_code,coord_sys_desc", "MW-2,""LAT, LONG"""))
        Assert.True(Host.Open(handler, efd, "c.xml", "<SOLRELIX><Location_v4><sys_loc_code>MW-4</sys_loc_code></Location_v4></SOLRELIX>"))
        Assert.True(handler.Open(Host.Data("site.xlsx"), efd))
        Assert.True(handler.Open(Host.Data("site.zip"), efd))
        ' Rows accumulate across opens, and the last two files add MW-1 again and MW-3.
        Assert.Equal({"MW-1", "MW-2", "MW-4", "MW-1", "MW-3"}, location.Rows.Cast(Of DataRow).Select(Function(r) r("sys_loc_code").ToString))
        Assert.Equal("LAT, LONG", location.Rows(1)("coord_sys_desc"))
        Assert.Equal("WG", efd.Tables("Sample_v4").Rows(0)("sample_matrix_code"))
        Assert.Equal(2, location.Rows(0)("line"))
    End Sub

    <Fact>
    Public Sub LoadSupersetSplitsTheFirstSheetIntoSamplesResultsAndBatches()
        Dim efd As EddFormatDefinition = Nothing
        Dim handler As JALLABEX2Handler = Host.Wire(efd)
        Assert.True(handler.Open(Host.Data("lab.clp.xlsx"), efd))
        Dim samples As DataRow() = efd.Tables("Sample_v4").Select("", "sys_sample_code")
        ' Sorted by code, the workbook yields two samples, three results and two batches.
        Assert.Equal({"LB-1", "MW-01_03052021_soil"}, samples.Select(Function(r) r("sys_sample_code").ToString))
        Assert.Equal("2021-03-09", samples(0)("sample_date"))
        Assert.Equal("SO", samples(1)("sample_matrix_code"))
        Assert.Equal(3, efd.Tables("TestResultQC_v4").Rows.Count)
        Assert.Equal("J", efd.Tables("TestResultQC_v4").Rows(0)("interpreted_qualifiers"))
        Assert.Equal(2, efd.Tables("Batch_v4").Rows.Count)
    End Sub

End Class
