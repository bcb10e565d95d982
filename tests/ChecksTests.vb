''' <summary>
''' Each section's rules as they run while an EDD loads through the handler.
''' </summary>
Public Class ChecksTests

    ''' <summary>
    ''' Set through Host.Wire's ByRef parameter when the handler field below is initialized; xUnit
    ''' makes a new instance for each test, so each test gets a fresh definition.
    ''' </summary>
    Private efd As EddFormatDefinition
    Private ReadOnly handler As JALLABEX2Handler = Host.Wire(efd)

    Private Function Rows(ByVal section As String) As DataRowCollection
        Return efd.Tables(section).Rows
    End Function

    <Fact>
    Public Sub LocationSectionsCheckBoundsDepthCoordinatesProviderAndTypes()
        ' L-1 breaks several rules at once, L-2 only has a loc_type that this section rejects, and
        ' L$3 has a bad character in its code.
        Assert.True(Host.OpenXml(handler, efd,
            {"Location_v4", "sys_loc_code data_provider loc_type total_depth latitude longitude coord_sys_desc alt_x_coord",
             "L-1|UNK|MW||10|-75||1", "L-2|ACME|SUBSLAB||18|-66|LL|", "L$3|ACME|SB|5|40|-75|LL|"},
            {"VI_Locations_v4", "sys_loc_code loc_type", "V-1|OUTDOOR", "V-2|OUTDOOR"},
            {"VI_Outdoor_Locations_v4", "sys_loc_code", "V-2"}))
        Dim location As DataRowCollection = Rows("Location_v4")
        ' Latitude 10 with longitude -75 is out of the region, so code 11 lands on both cells.
        Assert.Equal("[11]", Codes(location(0), "latitude"))
        Assert.Equal("[11]", Codes(location(0), "longitude"))
        Assert.Equal("[47]", Codes(location(0), "total_depth"))
        Assert.Equal("[66]", Codes(location(0), "coord_sys_desc"))
        ' alt_x_coord is 1 with no alt_coord_type_code given, so the missing type cell gets 66.
        Assert.Equal("[66]", Codes(location(0), "alt_coord_type_code"))
        Assert.Equal("[48]", Codes(location(0), "data_provider"))
        ' L-2 also leaves total_depth blank, yet only loc_type is in error, so the depth rule does
        ' not apply to that row.
        Assert.Equal({"loc_type"}, location(1).GetColumnsInError().Select(Function(c) c.ColumnName))
        Assert.Equal("[51]", Codes(location(1), "loc_type"))
        Assert.Equal("[49]", Codes(location(2), "sys_loc_code"))
        ' OUTDOOR location V-1 has no VI_Outdoor_Locations_v4 row and gets 108; V-2 has one.
        Assert.Equal("[108]", Codes(Rows("VI_Locations_v4")(0), "sys_loc_code"))
        Assert.False(Rows("VI_Locations_v4")(1).HasErrors)
    End Sub

    <Fact>
    Public Sub SampleAndResultSectionsCheckDepthsTypesDatesLimitsAndBatches()
        Dim results As String = "sys_sample_code lab_anl_method_name analysis_date fraction column_number test_type cas_rn result_value result_unit result_type_code reportable_result detect_flag interpreted_qualifiers reporting_detection_limit detection_limit_unit"
        ' Each batch row must match a result on sample, method, date, fraction, column and test
        ' type, and results are dated against their samples.
        Assert.True(Host.OpenXml(handler, efd,
            {"Location_v4", "sys_loc_code", "L-1"},
            {"VI_Locations_v4", "sys_loc_code loc_type", "SS-1|SUBSLAB"},
            {"Sample_v4", "sys_sample_code sample_type_code sample_matrix_code sample_source parent_sample_code sample_date sys_loc_code sampling_technique",
             "S-1|N|WG|FIELD||2021-03-05|L-1|", "S-2|TB|SO|LAB|S-2|2021-03-05|L-1|grab", "S-3|FD|AO|FIELD||2021-03-05||grab"},
            {"TestResultQC_v4", results,
             "S-2|8260B|2021-03-01|T|NA|INITIAL|71-43-2|5|ug/l|TRG|Yes|N|J|-1|ug/l",
             "S-2|8260B|2021-03-06|T|NA|INITIAL|71-43-2||ug/l|TRG|Yes|Y|UX||",
             "S-3|8260B|2021-03-06|T|NA|INITIAL|108-88-3|1|ug/l|TRG|Yes|Y||1|ug/l"},
            {"TestResultQC_v4", "sys_sample_code analysis_date sys_loc_code", "S-3|2021-03-06|L$1"},
            {"Batch_v4", "sys_sample_code lab_anl_method_name analysis_date fraction column_number test_type", "S-2|8260B|2021-03-06|T|NA|INITIAL", "S-2|8270|2021-03-06|T|NA|INITIAL"},
            {"VI_Samples_v4", "sys_sample_code sample_type_code sample_matrix_code sample_start_date sys_loc_code", "VS-1|N|AI|2021-03-05|SS-1", "VS-2|N|AI|2021-03-05|SS-9", "S-3|N|AI|2021-03-10|SS-1"},
            {"VI_TestResultsQC_v4", "sys_sample_code lab_anl_method_name analysis_date fraction column_number test_type", "S-3|TO-15|2021-03-09|N|NA|INITIAL", "VS-1|TO-15|2021-03-01|N|NA|INITIAL"},
            {"VI_Batches_v4", "sys_sample_code lab_anl_method_name analysis_date fraction column_number test_type", "VS-1|TO-15|2021-03-02|N|NA|INITIAL"},
            {"BasicChemistry_v4", "sys_sample_code parent_sample_code", "BC-1|BC-9"}))
        Dim sample As DataRowCollection = Rows("Sample_v4")
        ' WG sample S-1 has no start depth and no sampling technique, and it also gets row code 4.
        Assert.Equal("[34]", Codes(sample(0), "start_depth"))
        Assert.Equal("[115]", Codes(sample(0), "sampling_technique"))
        Assert.Equal("[4]", Codes(sample(0)))
        Assert.Equal("[32]", Codes(sample(1), "sample_matrix_code"))
        Assert.Equal("[59]", Codes(sample(1), "sample_type_code"))
        ' S-2 names itself as its parent, and the one cell collects two codes in their order in
        ' the error text.
        Assert.Equal("[2] [60]", Codes(sample(1), "parent_sample_code"))
        Assert.Equal("[61]", Codes(sample(1), "sys_loc_code"))
        Assert.Equal("", Codes(sample(1)))
        ' FD sample S-3 has no parent, and its AO matrix is rejected.
        Assert.Equal("[10]", Codes(sample(2), "parent_sample_code"))
        Assert.Equal("[57]", Codes(sample(2), "sample_matrix_code"))
        Dim result As DataRowCollection = Rows("TestResultQC_v4")
        ' Result 0 was analyzed on 2021-03-01, before its sample date of 2021-03-05, hence 9.
        Assert.Equal("[9]", Codes(result(0), "analysis_date"))
        ' Flag N with value 5 and qualifier J gives 28 and 26, and the limit of -1 gives 12.
        Assert.Equal("[28]", Codes(result(0), "result_value"))
        Assert.Equal("[26]", Codes(result(0), "interpreted_qualifiers"))
        Assert.Equal("[12]", Codes(result(0), "reporting_detection_limit"))
        Assert.Equal("[24]", Codes(result(0), "reportable_result"))
        ' Filled during load from cas_rn 71-43-2.
        Assert.Equal("Benzene", result(0)("chemical_name"))
        ' A detect (flag Y) with no value gets two codes, and qualifier UX gets 104.
        Assert.Equal("[37] [6]", Codes(result(1), "result_value"))
        Assert.Equal("[104]", Codes(result(1), "interpreted_qualifiers"))
        Assert.False(result(2).HasErrors)
        ' Row 3 comes from the second TestResultQC_v4 list and is appended after the first three.
        Assert.Equal("[49]", Codes(result(3), "sys_loc_code"))
        ' The 8260B batch matches result 1; the 8270 batch matches no result and gets 65.
        Assert.Equal({"", "[65]"}, Rows("Batch_v4").Cast(Of DataRow).Select(Function(r) Codes(r)))
        Assert.Equal("[110]", Codes(Rows("VI_Samples_v4")(0), "sample_duration"))
        ' Only VS-2 points to SS-9, a code that is in neither location section.
        Assert.Equal({"", "[15]"}, Rows("VI_Samples_v4").Cast(Of DataRow).Take(2).Select(Function(r) Codes(r, "sys_loc_code")))
        ' S-3 was analyzed on 2021-03-09 against a start of 2021-03-10, and VS-1 on 2021-03-01
        ' against 2021-03-05.
        Assert.Equal({"[9]", "[9]"}, Rows("VI_TestResultsQC_v4").Cast(Of DataRow).Select(Function(r) Codes(r, "analysis_date")))
        Assert.Equal("[65]", Codes(Rows("VI_Batches_v4")(0)))
        Dim chemistry As DataRow = Rows("BasicChemistry_v4")(0)
        Assert.Equal("[65]", Codes(chemistry, "parent_sample_code"))
        ' Clearing the parent removes its error, so the check also runs on column changes after
        ' load.
        chemistry("parent_sample_code") = DBNull.Value
        Assert.Equal("", Codes(chemistry, "parent_sample_code"))
    End Sub

    <Fact>
    Public Sub WellGeologyAndWaterSectionsCheckLocationsPairsAndStatus()
        ' L-9 is not loaded, and each later section pairs a value with a missing unit, or a unit
        ' with a missing value.
        Assert.True(Host.OpenXml(handler, efd,
            {"Location_v4", "sys_loc_code", "L-2"},
            {"WaterLevel_v4", "sys_loc_code water_level_depth dry_indicator_yn corrected_elev", "L-9||N|5", "L-2||Y|"},
            {"Well_v4", "sys_loc_code well_status stickup_height", "L-2|ACTIVE|1"},
            {"GeologySamples_v4", "sys_loc_code geo_sample_code k", "L-2|L-2|1"},
            {"WaterTable_v4", "sys_loc_code temperature", "L-2|2"},
            {"DrillActivity_v4", "sys_loc_code diameter_unit", "L-2|in"}))
        Dim level As DataRowCollection = Rows("WaterLevel_v4")
        Assert.Equal("[15]", Codes(level(0), "sys_loc_code"))
        Assert.Equal("[17]", Codes(level(0), "water_level_depth"))
        Assert.Equal("[31]", Codes(level(0), "depth_unit"))
        ' L-2 is marked dry (Y), so its empty depth passes.
        Assert.False(level(1).HasErrors)
        Assert.Equal("[52]", Codes(Rows("Well_v4")(0), "top_casing_elev"))
        Assert.Equal("[54]", Codes(Rows("Well_v4")(0), "stickup_unit"))
        ' geo_sample_code repeats the location code L-2, and the k of 1 has no k_unit.
        Assert.Equal("[14]", Codes(Rows("GeologySamples_v4")(0), "geo_sample_code"))
        Assert.Equal("[41]", Codes(Rows("GeologySamples_v4")(0), "k_unit"))
        Assert.Equal("[45]", Codes(Rows("WaterTable_v4")(0), "temperature_unit"))
        ' Here the unit comes without the value, so 53 goes on diameter.
        Assert.Equal("[53]", Codes(Rows("DrillActivity_v4")(0), "diameter"))
    End Sub

    <Fact>
    Public Sub BuildingSectionsPadCountiesWhileLoadingAndCheckBuildings()
        Assert.True(Host.OpenXml(handler, efd,
            {"VI_Bldg_Address_v4", "building_code county state", "BLD-1|5|NY", "BLD-2|7|NY"},
            {"VI_Outdoor_Locations_v4", "sys_loc_code building_code building_loc_type_code", "V-9|BLD-9|INDOOR"},
            {"VI_Building_Inspection_v4", "building_code foundation_depth foundation_wall_thickness", "BLD-1|3|2"}))
        Dim address As DataRowCollection = Rows("VI_Bldg_Address_v4")
        ' During load, county 5 becomes 005 and the row is clean; county 7 is still rejected.
        Assert.Equal("005", address(0)("county"))
        Assert.False(address(0).HasErrors)
        Assert.Equal("[20]", Codes(address(1), "county"))
        ' A value set after load is not padded, so the same 5 now fails with 20.
        address(0)("county") = "5"
        Assert.Equal("5", address(0)("county"))
        Assert.Equal("[20]", Codes(address(0), "county"))
        Dim outdoor As DataRow = Rows("VI_Outdoor_Locations_v4")(0)
        Assert.Equal("[22]", Codes(outdoor, "sys_loc_code"))
        Assert.Equal("[23]", Codes(outdoor, "building_code"))
        Assert.Equal("[109]", Codes(outdoor, "building_loc_type_code"))
        Assert.Equal("[105]", Codes(Rows("VI_Building_Inspection_v4")(0), "foundation_depth_unit"))
        Assert.Equal("[106]", Codes(Rows("VI_Building_Inspection_v4")(0), "foundation_thickness_unit"))
    End Sub

    <Fact>
    Public Sub FirstProviderRowLinksEveryProviderColumnAndTheLastOneUnlinksIt()
        ' A lookup set before load should give way to a relation while DataProvider_v4 has rows.
        Dim location As EddTable = efd.GetTable("Location_v4")
        Dim column As EddColumn = CType(location.Columns("data_provider"), EddColumn)
        Dim lookup As New EddLookup(efd.Tables("DataProvider_v4"), "data_provider")
        column.Lookup = lookup
        Assert.True(Host.OpenXml(handler, efd, {"DataProvider_v4", "data_provider", "ACME"}))
        Assert.True(location.ParentRelations.Contains("FK_data_provider_Location_v4"))
        ' The first provider row also links VI_Samples_v4, whose lookup this test never set.
        Assert.True(efd.GetTable("VI_Samples_v4").ParentRelations.Contains("FK_data_provider_VI_Samples_v4"))
        Assert.Null(column.Lookup)
        Rows("DataProvider_v4")(0).Delete()
        Assert.False(location.ParentRelations.Contains("FK_data_provider_Location_v4"))
        ' Deleting the only provider row drops the relation and restores the same lookup object.
        Assert.Null(column.ParentRelations)
        Assert.Same(lookup, column.Lookup)
    End Sub

End Class
