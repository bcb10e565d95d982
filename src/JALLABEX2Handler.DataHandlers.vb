' Attaches validation to an EDD format definition: AddDataHandlers caches the format's tables in
' fields, then subscribes each table's column and row events to dispatchers in this class. Each
' ColumnChanged dispatcher lowercases the changed column's name and runs the numbered ERR checks
' for that column, passing a lookup table to ERR06 where a location must be checked. The table
' fields must be set before the subscriptions, because the dispatchers read them when an event
' fires. The same method also reads an optional program-codes XML file and fills the horzUnits and
' elevUnits dictionaries from enumeration facets in the format's included schemas.
Imports SyreRa.EDP
Imports System.IO

Partial Public Class JALLABEX2Handler
    Inherits EddCustomHandler

    ''' <summary>
    ''' Each call adds another set of subscriptions, so calling it twice on one format would run
    ''' every check twice per change.
    ''' </summary>
    Public Overrides Sub AddDataHandlers(ByRef Efd As SyreRa.EDP.EddFormatDefinition)
        ' Stored first because the codes-file lookup below uses this definition's Filename.
        _formatDefinition = Efd
        DataProvider = Efd.Tables("DataProvider_v4")
        Sample = CType(Efd.Tables("Sample_v4"), EddTable)
        SampleParameter = Efd.Tables("SampleParameter_v4")
        TestResultQC = CType(Efd.Tables("TestResultQC_v4"), EddTable)
        Batch = CType(Efd.Tables("Batch_v4"), EddTable)
        Location = Efd.Tables("Location_v4")
        FieldResults = Efd.Tables("FieldResults_v4")
        Files = Efd.Tables("Files_v4")
        BasicLocations = Efd.Tables("BasicLocations_v4")
        BasicChemistry = Efd.Tables("BasicChemistry_v4")
        BasicWaterLevel = Efd.Tables("BasicWater_Level_v4")
        DrillActivity = Efd.Tables("DrillActivity_v4")
        VI_Bldg_Address = CType(Efd.Tables("VI_Bldg_Address_v4"), EddTable)
        VI_Locations = Efd.Tables("VI_Locations_v4")
        VI_Outdoor_Locations = Efd.Tables("VI_Outdoor_Locations_v4")
        VI_Building_Inspection = Efd.Tables("VI_Building_Inspection_v4")
        VI_Sample = Efd.Tables("VI_Samples_v4")
        VI_TestResultQC = Efd.Tables("VI_TestResultsQC_v4")
        VI_Batches = Efd.Tables("VI_Batches_v4")
        Well = Efd.Tables("Well_v4")
        WellConstruction = Efd.Tables("WellConstruction_v4")
        WaterTable = Efd.Tables("WaterTable_v4")
        GeologySamples = Efd.Tables("GeologySamples_v4")
        WaterLevel = Efd.Tables("WaterLevel_v4")

        ' ColumnChanged fires after the new value is stored in the row, so each check sees the new
        ' value. BasicGeology, ExtractionInjectionWells, Lithology, DownholePoint and SoilGas are
        ' subscribed by table name and are not kept in fields.
        AddHandler BasicWaterLevel.ColumnChanged, New DataColumnChangeEventHandler(AddressOf BasicWater_Level_ColumnChanged)
        AddHandler Efd.Tables("BasicGeology_v4").ColumnChanged, AddressOf BasicGeology_ColumnChanged
        AddHandler Sample.ColumnChanged, AddressOf Sample_ColumnChanged
        AddHandler SampleParameter.ColumnChanged, AddressOf SampleParameter_ColumnChanged
        AddHandler TestResultQC.ColumnChanged, AddressOf TestResultQC_ColumnChanged
        AddHandler Location.ColumnChanged, AddressOf Location_ColumnChanged
        AddHandler BasicChemistry.ColumnChanged, AddressOf BasicChemistry_ColumnChanged
        AddHandler BasicLocations.ColumnChanged, AddressOf BasicLocations_ColumnChanged
        AddHandler GeologySamples.ColumnChanged, AddressOf GeologySamples_ColumnChanged
        AddHandler FieldResults.ColumnChanged, AddressOf FieldResults_ColumnChanged
        AddHandler VI_Batches.ColumnChanged, AddressOf VI_Batch_ColumnChanged
        AddHandler VI_Bldg_Address.ColumnChanged, AddressOf VI_Bldg_Address_ColumnChanged
        AddHandler VI_Building_Inspection.ColumnChanged, AddressOf VI_Building_Inspection_ColumnChanged
        AddHandler VI_Locations.ColumnChanged, AddressOf VI_Locations_ColumnChanged
        AddHandler VI_Outdoor_Locations.ColumnChanged, AddressOf VI_Outdoor_Locations_ColumnChanged
        AddHandler VI_Sample.ColumnChanged, AddressOf VI_Samples_ColumnChanged
        AddHandler VI_TestResultQC.ColumnChanged, AddressOf VI_TestResultQC_ColumnChanged
        AddHandler WaterLevel.ColumnChanged, AddressOf WaterLevel_ColumnChanged
        AddHandler Well.ColumnChanged, AddressOf Well_ColumnChanged
        AddHandler Efd.Tables("ExtractionInjectionWells_v4").ColumnChanged, AddressOf ExtractionInjectionWells_ColumnChanged
        AddHandler WellConstruction.ColumnChanged, AddressOf WellConstruction_ColumnChanged
        AddHandler Efd.Tables("Lithology_v4").ColumnChanged, AddressOf Lithology_ColumnChanged
        AddHandler DrillActivity.ColumnChanged, AddressOf DrillActivity_ColumnChanged
        AddHandler Efd.Tables("DownholePoint_v4").ColumnChanged, AddressOf DownholePoint_ColumnChanged
        AddHandler WaterTable.ColumnChanged, AddressOf WaterTable_ColumnChanged
        AddHandler Efd.Tables("SoilGas_v4").ColumnChanged, AddressOf SoilGas_ColumnChanged
        AddHandler Batch.ColumnChanged, AddressOf Batch_ColumnChanged

        ' Row-level events run once the whole row is committed, for checks that need several
        ' columns together.
        AddHandler VI_Batches.RowChanged, AddressOf VI_Batch_RowChanged
        AddHandler Batch.RowChanged, AddressOf Batch_RowChanged

        ' Changes and deletions of provider rows both go to the same cross-check, so deleting a
        ' row also re-runs it.
        AddHandler DataProvider.RowChanged, New DataRowChangeEventHandler(AddressOf DPR_CrossCheck)
        AddHandler DataProvider.RowDeleted, New DataRowChangeEventHandler(AddressOf DPR_CrossCheck)
        AddHandler Sample.RowChanged, New DataRowChangeEventHandler(AddressOf ERR20)

        ' These two events bracket bulk loads into VI_Bldg_Address and toggle isLoading.
        AddHandler VI_Bldg_Address.BeforeDataLoad, New EddTable.BeforeDataLoadEventHandler(AddressOf BeforeDataLoad)
        AddHandler VI_Bldg_Address.AfterDataLoad, New EddTable.AfterDataLoadEventHandler(AddressOf AfterDataLoad)

        ' Relations are looked up once by constraint name and cached for later parent lookups from
        ' test results to samples.
        Smp_TrsQc = TestResultQC.ParentRelations("FK_TestResultQC_Sample")
        ViSmp_TrsQc = CType(VI_TestResultQC, EddTable).ParentRelations("FK_VI_TestResultQC_VI_Samples")

        'read in the program and sample codes
        Try
            ' The executable directory is searched first, then the format file's directory; the
            ' first path that exists is used.
            Dim strFile As String = Nothing
            If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "\SOLRELIX_SignSubmit_Codes.xml") Then
                strFile = AppDomain.CurrentDomain.BaseDirectory & "\SOLRELIX_SignSubmit_Codes.xml"
            ElseIf File.Exists(Path.GetDirectoryName(_formatDefinition.Filename) & "\SOLRELIX_SignSubmit_Codes.xml") Then
                strFile = Path.GetDirectoryName(_formatDefinition.Filename) & "\SOLRELIX_SignSubmit_Codes.xml"
            End If
            ' A missing file only shows a warning. m_programCodes stays unread and setup goes on,
            ' because every handler is already subscribed.
            If strFile Is Nothing Then
                MessageBox.Show(String.Format("File 'SOLRELIX_SignSubmit_Codes.xml' could not be found.  Make sure the file is in the EQuIS/EDP executable directory or in the same directory as the format.{0}Registry ID and EPA ID will not be available on the Sign and Submit tool.", Environment.NewLine), "File Not Found", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Else
                ' Any exception from reading is caught and shown below, so a bad codes file does
                ' not stop the unit dictionaries from loading.
                m_programCodes.ReadXml(strFile)
            End If

        Catch ex As Exception
            SyreRa.Common.Message.Show(ex)
        End Try

        'load the horzUnits and elevUnits dictionaries
        Dim en As System.Xml.Schema.XmlSchemaObjectEnumerator = Efd.Schema.Includes.GetEnumerator()
        ' Only includes whose SchemaLocation contains "-enum", in any case, are scanned for the
        ' two accuracy-unit simple types.
        While en.MoveNext()
            Dim include As System.Xml.Schema.XmlSchemaInclude = CType(en.Current, System.Xml.Schema.XmlSchemaInclude)

            If include.SchemaLocation.ToLower().Contains("-enum") Then
                Dim ea As System.Xml.Schema.XmlSchemaObjectEnumerator = include.Schema.Items.GetEnumerator()
                While ea.MoveNext()
                    Dim schema As System.Xml.Schema.XmlSchemaObject = ea.Current
                    Dim sname As String = CType(schema, System.Xml.Schema.XmlSchemaSimpleType).Name
                    If sname = "horz_accuracy_unit" Then
                        Dim ef As System.Xml.Schema.XmlSchemaObjectEnumerator = CType(CType(schema, System.Xml.Schema.XmlSchemaSimpleType).Content, System.Xml.Schema.XmlSchemaSimpleTypeRestriction).Facets.GetEnumerator()
                        While ef.MoveNext()
                            Dim facet As System.Xml.Schema.XmlSchemaObject = ef.Current
                            If facet.GetType().Name = "XmlSchemaEnumerationFacet" Then
                                Dim val As String = CType(facet, System.Xml.Schema.XmlSchemaEnumerationFacet).Value
                                ' Example: a facet value "ft - feet" gives pos 3, so the key is
                                ' the whole value and the stored value is "ft". Values with no
                                ' hyphen, or with a hyphen as the first character, are skipped.
                                Dim pos As Integer = val.IndexOf("-")
                                If val.Length <> 0 AndAlso pos >= 1 Then
                                    horzUnits.Add(val, val.Substring(0, pos).Trim())
                                End If
                            End If
                        End While
                    ElseIf sname = "elev_accuracy_unit" Then
                        ' Elevation units follow the same rule as horizontal units and fill
                        ' elevUnits.
                        Dim ee As System.Xml.Schema.XmlSchemaObjectEnumerator = CType(CType(schema, System.Xml.Schema.XmlSchemaSimpleType).Content, System.Xml.Schema.XmlSchemaSimpleTypeRestriction).Facets.GetEnumerator()
                        While ee.MoveNext()
                            Dim facet As System.Xml.Schema.XmlSchemaObject = ee.Current
                            If facet.GetType().Name = "XmlSchemaEnumerationFacet" Then
                                Dim val As String = CType(facet, System.Xml.Schema.XmlSchemaEnumerationFacet).Value
                                Dim pos As Integer = val.IndexOf("-")
                                If val.Length <> 0 AndAlso pos >= 1 Then
                                    elevUnits.Add(val, val.Substring(0, pos).Trim())
                                End If
                            End If
                        End While
                    End If
                End While
            End If
        End While

    End Sub

    ''' <summary>
    ''' isLoading stays True from the start of a VI_Bldg_Address bulk load until AfterDataLoad
    ''' resets it.
    ''' </summary>
    Private Sub BeforeDataLoad(eddTable As EddTable)
        isLoading = True
    End Sub

    Private Sub AfterDataLoad(eddTable As EddTable)
        isLoading = False
    End Sub

    ''' <summary>
    ''' Column names are lowercased, so matching ignores case. One column can feed several checks,
    ''' and a check such as ERR39 or ERR14 is listed under every column it reads, so changing any of
    ''' them runs it again. Calls within a case run in the order listed.
    ''' </summary>
    Private Sub BasicChemistry_ColumnChanged(sender As Object, e As DataColumnChangeEventArgs)
        Dim columnname As String = e.Column.ColumnName.ToLower()
        Select Case columnname
            Case "analysis_date"
                ' Both sample_date and analysis_date go to ERR08ForBasicChem, so a change to
                ' either date runs the same check.
                ERR08ForBasicChem(e)
            Case "analysis_location", "lab_name_code", "qc_level", "lab_sample_id", "lab_matrix_code"
                ERR25(e)
            Case "cas_rn"
                LookupChemicalName(e)
                ERR38(e)
            Case "detect_flag"
                ERR22(e)
                ERR23(e)
                ERR42(e)
            Case "detection_limit_unit"
                ERR39(e)
                ERR14(e)
            Case "interpreted_qualifiers"
                ERR30(e)
                VerifyQualifiers(e)
            Case "lab_anl_method_name"
                ERR38(e)
            Case "lab_qualifiers"
                ERR30(e)
            Case "method_detection_limit"
                ERR39(e)
                ERR14(e)
            Case "parent_sample_code"
                ERR21(e)
                ERR24(e)
            Case "quantitation_limit"
                ERR39(e)
                ERR14(e)
            Case "reporting_detection_limit"
                ERR23(e)
                ERR39(e)
                ERR14(e)
            Case "reportable_result", "fraction"
                ERR38(e)
            Case "result_type_code"
                ERR23(e)
            Case "result_unit"
                ERR10(e)
            Case "result_value"
                ERR10(e)
                ERR22(e)
                ERR42(e)
            Case "sample_date"
                ERR08ForBasicChem(e)
            Case "sample_matrix_code"
                ERR12(e)
                ERR13(e)
            Case "sample_type_code"
                ERR12(e)
                ERR19(e)
                ERR21(e)
                ERR13(e)
            Case "start_depth", "end_depth", "depth_unit"
                ERR12(e)
                ERR31(e)
            Case "sys_loc_code"
                ERR19(e)
                ERR05(e)
                ' ERR06 takes the table to search for sys_loc_code; basic-format tables pass
                ' BasicLocations, the others pass Location.
                ERR06(e, BasicLocations)
                ERR55(e)
            Case "sys_sample_code"
                ERR05(e)
                ERR38(e)
                ERR55(e)
            Case "validator_qualifiers", "validated_yn"
                ERR30(e)
        End Select
    End Sub

    ''' <summary>
    ''' Both screen depths run ERR28, and both coordinates run ERR01, so editing either half of a
    ''' pair runs that pair's check again.
    ''' </summary>
    Private Sub BasicLocations_ColumnChanged(sender As Object, e As DataColumnChangeEventArgs)
        Dim columnname As String = e.Column.ColumnName.ToLower()
        Select Case columnname
            Case "depth_to_bottom_of_screen", "depth_to_top_of_screen"
                ERR28(e)
            Case "longitude", "latitude"
                ERR01(e)
            Case "sys_loc_code"
                ERR55(e)
        End Select
    End Sub

    ''' <summary>
    ''' Either the dry indicator or the water level depth runs ERR07, because the check involves
    ''' both.
    ''' </summary>
    Private Sub BasicWater_Level_ColumnChanged(sender As Object, e As DataColumnChangeEventArgs)
        Dim columnname As String = e.Column.ColumnName.ToLower()
        Select Case columnname
            Case "dry_indicator_yn", "water_level_depth"
                ERR07(e)
            Case "sys_loc_code"
                ERR06(e, BasicLocations)
                ERR55(e)
        End Select
    End Sub

    Private Sub BasicGeology_ColumnChanged(sender As Object, e As DataColumnChangeEventArgs)
        Dim columnname As String = e.Column.ColumnName.ToLower()
        Select Case columnname
            Case "sys_loc_code"
                ERR06(e, BasicLocations)
                ERR55(e)
                'modifed error to check against BasicLocation table instead
                'of Location table to resolve bottleneck performance issue
        End Select
    End Sub

    ''' <summary>
    ''' Batch rows only check sys_sample_code at column level; the link to test results is checked
    ''' in Batch_RowChanged.
    ''' </summary>
    Private Sub Batch_ColumnChanged(sender As Object, e As DataColumnChangeEventArgs)
        Dim columnname As String = e.Column.ColumnName.ToLower()
        Select Case columnname
            Case "sys_sample_code"
                ERR55(e)
        End Select
    End Sub

    ''' <summary>
    ''' Detached rows are skipped. The six key values are put into TEST_CRITERIA in this order, with
    ''' single quotes doubled so a value containing an apostrophe keeps the filter expression valid.
    ''' </summary>
    Private Sub Batch_RowChanged(sender As Object, e As DataRowChangeEventArgs)
        Dim row As DataRow = e.Row
        If e.Row.RowState <> DataRowState.Detached Then
            Dim filter As String = String.Format(TEST_CRITERIA, row("sys_sample_code").ToString().Replace("'", "''"), row("lab_anl_method_name").ToString().Replace("'", "''"), row("analysis_date").ToString().Replace("'", "''"), row("fraction").ToString().Replace("'", "''"), row("test_type").ToString().Replace("'", "''"), row("column_number").ToString().Replace("'", "''"))
            ' If a '#' appears anywhere in the filter, no check runs and the row's ERR65 state is
            ' left as it was; '#' delimits date literals in DataTable.Select expressions.
            If filter.IndexOf("#") < 0 Then
                ' ERR65 is removed when at least one TestResultQC row matches the batch keys, and
                ' added when none does.
                If TestResultQC.Select(filter).Length > 0 Then
                    RemoveError(e.Row, EddErrors.ERR65)
                Else
                    AddError(e.Row, EddErrors.ERR65)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' This table is only checked for its location, against Location rather than BasicLocations.
    ''' </summary>
    Private Sub ExtractionInjectionWells_ColumnChanged(sender As Object, e As DataColumnChangeEventArgs)
        Dim columnname As String = e.Column.ColumnName.ToLower()
        Select Case columnname
            Case "sys_loc_code"
                ERR06(e, Location)
        End Select
    End Sub

    ''' <summary>
    ''' Each measured value and its unit share one check, so a change to either the value or the
    ''' unit re-validates the pair.
    ''' </summary>
    Private Sub GeologySamples_ColumnChanged(sender As Object, e As DataColumnChangeEventArgs)
        Dim columnname As String = e.Column.ColumnName.ToLower()
        Select Case columnname
            Case "geo_sample_code"
                ERR05(e)
                ERR55(e)
            Case "k", "k_unit"
                ERR50(e)
            Case "organic_carbon", "organic_carbon_unit"
                ERR52(e)
            Case "rel_density", "density_unit"
                ERR51(e)
            ' sys_loc_code runs the same ERR05 and ERR55 checks as geo_sample_code, and is also
            ' looked up in Location.
            Case "sys_loc_code"
                ERR05(e)
                ERR06(e, Location)
                ERR55(e)
        End Select
    End Sub

    ''' <summary>
    ''' Diameter and diameter_unit both run ERR59, so a change to either one re-checks the pair.
    ''' </summary>
    Private Sub DrillActivity_ColumnChanged(sender As Object, e As DataColumnChangeEventArgs)
        Dim columnname As String = e.Column.ColumnName.ToLower()
        Select Case columnname
            Case "diameter", "diameter_unit"
                ERR59(e)
            Case "sys_loc_code"
                ERR06(e, Location)
                ERR55(e)
        End Select
    End Sub

    ''' <summary>
    ''' Lithology and DownholePoint check only sys_loc_code, against Location and with ERR55.
    ''' </summary>
    Private Sub Lithology_ColumnChanged(sender As Object, e As DataColumnChangeEventArgs)
        Dim columnname As String = e.Column.ColumnName.ToLower()
        Select Case columnname
            Case "sys_loc_code"
                ERR06(e, Location)
                ERR55(e)
        End Select
    End Sub

    Private Sub DownholePoint_ColumnChanged(sender As Object, e As DataColumnChangeEventArgs)
        Dim columnname As String = e.Column.ColumnName.ToLower()
        Select Case columnname
            Case "sys_loc_code"
                ERR06(e, Location)
                ERR55(e)
        End Select
    End Sub

    ''' <summary>
    ''' The depth columns run both ERR11 and ERR31. sample_matrix_code runs only ERR11, so changing
    ''' the matrix re-checks depths without range rule ERR31.
    ''' </summary>
    Private Sub FieldResults_ColumnChanged(sender As Object, e As DataColumnChangeEventArgs)
        Dim columnname As String = e.Column.ColumnName.ToLower()
        Select Case columnname
            Case "depth_unit", "start_depth", "end_depth"
                ERR11(e)
                ERR31(e)
            Case "sample_matrix_code"
                ERR11(e)
            Case "sys_sample_code"
                ERR05(e)
                ERR55(e)
            Case "sys_loc_code"
                ERR05(e)
                ERR06(e, Location)
                ERR55(e)
            Case "qualifier"
                ' The qualifier column goes through the same VerifyQualifiers routine as
                ' interpreted_qualifiers in BasicChemistry.
                VerifyQualifiers(e)
        End Select
    End Sub
End Class
