' Holds the setup side of an EDD custom handler: it exposes a submit URL, an error property and an
' optional program-code table, and maps EddErrors codes to message text. Any code without its own
' Case here falls back to the base handler's message. The constructor fills two coordinate boxes,
' a result checker bound to this instance, and several string lists whose contents echo rules in
' the message texts. Many fields are declared without initial values. The DataTable, EddTable and
' EddRelation fields stay Nothing until assigned.
Imports SyreRa.EDP
Imports SyreRa.Common

Partial Public Class JALLABEX2Handler
    Inherits EddCustomHandler

#Region " Private Variables "

    ''' <summary>
    ''' Starts as an empty string rather than Nothing, so edpSubmit_Url returns "" until something
    ''' assigns this field.
    ''' </summary>
    Private m_Url As String = ""
    ''' <summary>
    ''' Created empty at construction, so ProgramCodes can call Tables.Contains without first
    ''' checking for Nothing.
    ''' </summary>
    Private m_programCodes As New DataSet
    Private _formatDefinition As EddFormatDefinition
    Private DataProvider As DataTable
    Private Sample As EddTable
    Private SampleParameter As DataTable
    Private TestResultQC As EddTable
    Private Batch As EddTable
    Private Location As DataTable
    Private BasicChemistry As DataTable
    Private BasicWaterLevel As DataTable
    Private DrillActivity As DataTable
    Private FieldResults As DataTable
    Private Files As DataTable
    Private BasicLocations As DataTable
    Private VI_TestResultQC As DataTable
    Private VI_Sample As DataTable
    Private VI_Bldg_Address As EddTable
    Private VI_Locations As DataTable
    Private VI_Outdoor_Locations As DataTable
    Private VI_Building_Inspection As DataTable
    Private VI_Batches As DataTable
    Private Well As DataTable
    Private WellConstruction As DataTable
    Private WaterTable As DataTable
    Private GeologySamples As DataTable
    Private WaterLevel As DataTable

    Private Smp_TrsQc As EddRelation
    Private ViSmp_TrsQc As EddRelation
    Private sampleRow As DataRow
    ''' <summary>
    ''' Assigned once in the constructor with Me, so the checker is tied to this handler instance.
    ''' </summary>
    Private resultChecker As Checks.Result
    ''' <summary>
    ''' Filled with exactly two boxes by the constructor. The Err11 message text describes a
    ''' latitude and longitude bounds rule for the region.
    ''' </summary>
    Private CoordBounds As New List(Of BoundingBox)
    ''' <summary>
    ''' Composite format template with six placeholders. For example, String.Format(TEST_CRITERIA,
    ''' "S1", "8260B", d, "T", "INITIAL", "1") yields "sys_sample_code = 'S1' AND
    ''' lab_anl_method_name = '8260B' AND analysis_date = '…' AND fraction = 'T' AND test_type =
    ''' 'INITIAL' and column_number = '1'", which is DataTable filter syntax. Every value is wrapped
    ''' in single quotes, so each one is compared as a string.
    ''' </summary>
    Private Const TEST_CRITERIA As String = "sys_sample_code = '{0}' AND lab_anl_method_name = '{1}' AND analysis_date = '{2}' AND fraction = '{3}' AND test_type = '{4}' and column_number = '{5}'"
    ''' <summary>
    ''' Same text as TEST_CRITERIA but kept as a separate constant, so editing one template leaves
    ''' the other unchanged.
    ''' </summary>
    Private Const VI_TEST_CRITERIA As String = "sys_sample_code = '{0}' AND lab_anl_method_name = '{1}' AND analysis_date = '{2}' AND fraction = '{3}' AND test_type = '{4}' and column_number = '{5}'"

#End Region

#Region " Public Properties "

    ''' <summary>
    ''' Read-only override that simply hands back m_Url. Nothing in this class assigns m_Url after
    ''' its empty-string initializer.
    ''' </summary>
    Public Overrides ReadOnly Property edpSubmit_Url() As String
        Get
            Return m_Url
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes are asymmetric: Get goes through the base class property, while Set writes
    ''' the inherited _Err field directly.
    ''' </summary>
    Public Overrides Property [Err]() As EddError
        Get
            Return MyBase.Err
        End Get
        Set(ByVal Value As EddError)
            _Err = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the "SignSubmit" table only when the data set contains it, and Nothing otherwise.
    ''' Callers must handle a Nothing result.
    ''' </summary>
    Public ReadOnly Property ProgramCodes As DataTable
        Get
            If m_programCodes.Tables.Contains("SignSubmit") Then
                Return m_programCodes.Tables("SignSubmit")
            Else
                Return Nothing
            End If
        End Get
    End Property

#End Region

#Region "Misc. Lists/Dictionaries to hold values to help perform checks or store corresponding qualified field values"

    ''' <summary>
    ''' Both dictionaries start empty, and nothing in this class adds entries to them.
    ''' </summary>
    Dim horzUnits As New Dictionary(Of String, String)
    Dim elevUnits As New Dictionary(Of String, String)

    ''' <summary>
    ''' A class-level Dim is Private in Visual Basic, so this flag and the other Dim fields are as
    ''' private as the Private ones.
    ''' </summary>
    Dim isLoading As Boolean = False
    Private _skipUpdate As Boolean = False

    ''' <summary>
    ''' Both lists start empty, and nothing in this class adds entries to them.
    ''' </summary>
    Private dbSysLocCodes As New List(Of String)
    Private dbSubfacilities As New List(Of String)
    ''' <summary>
    ''' The constructor fills this with six column names, all prefixed "datum_" or datum-related.
    ''' </summary>
    Private wellExcludeColumns As New List(Of String)

    ''' <summary>
    ''' The constructor loads 17 location type codes. They are the same 17 codes, in the same order,
    ''' that the Err47 message lists for the total_depth rule.
    ''' </summary>
    Private err26LocTypes As New List(Of String)
    ''' <summary>
    ''' The constructor gives this list the same five entries as invalidDataProvider. List(Of
    ''' String).Contains uses default string equality, which is case-sensitive, so "unk" would not
    ''' match "UNK".
    ''' </summary>
    Private err54DataProviders As New List(Of String)
    ''' <summary>
    ''' Holds "AS", "AO" and "AI", the same three matrix codes named in the Err110 sample_duration
    ''' message.
    ''' </summary>
    Private err80MatrixCodes As New List(Of String)
    ''' <summary>
    ''' A separate list object with the same contents as err54DataProviders, so changing one list's
    ''' entries does not change the other.
    ''' </summary>
    Private invalidDataProvider As New List(Of String)
#End Region

    ''' <summary>
    ''' MyBase.New runs first, so base-class initialization is complete before any list or checker
    ''' here is filled.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ' Two boxes are added in this order, and each box's four numbers are passed straight to
        ' the BoundingBox constructor.
        CoordBounds.Add(New BoundingBox(36.505, 44.991, -83.691, -71.827))
        CoordBounds.Add(New BoundingBox(17.669, 18.53, -67.948, -64.5515))
        ' Passing Me hands the checker a reference to this handler, whose lists and bounds have
        ' partly been set up by this point.
        resultChecker = New SyreRa.EDP.Checks.Result(Me)

        ' These six names are the datum columns excluded from the well column set.
        wellExcludeColumns.Add("datum_value")
        wellExcludeColumns.Add("datum_unit")
        wellExcludeColumns.Add("datum_desc")
        wellExcludeColumns.Add("step_or_linear")
        wellExcludeColumns.Add("datum_start_date")
        wellExcludeColumns.Add("datum_collection_method_code")

        ' Codes are stored in upper case exactly as written, including "BORING/WELL" with its
        ' slash. A lookup must therefore match that text exactly.
        err26LocTypes.Add("MW")
        err26LocTypes.Add("EXWELL")
        err26LocTypes.Add("RW")
        err26LocTypes.Add("SVE")
        err26LocTypes.Add("BORING/WELL")
        err26LocTypes.Add("IW")
        err26LocTypes.Add("OB")
        err26LocTypes.Add("SVM")
        err26LocTypes.Add("DIRPUSH")
        err26LocTypes.Add("SOILBORE")
        err26LocTypes.Add("SVP")
        err26LocTypes.Add("WSWELL")
        err26LocTypes.Add("BEDROCK")
        err26LocTypes.Add("GP")
        err26LocTypes.Add("SB")
        err26LocTypes.Add("SED")
        err26LocTypes.Add("PZ")

        ' "12543" and "12013" are stored as strings, so only string comparisons against these
        ' entries can match.
        err54DataProviders.Add("UNK")
        err54DataProviders.Add("UNKNOWN")
        err54DataProviders.Add("UNKNOWNX")
        err54DataProviders.Add("12543")
        err54DataProviders.Add("12013")

        ' These three entries are the only contents of err80MatrixCodes.
        err80MatrixCodes.Add("AS")
        err80MatrixCodes.Add("AO")
        err80MatrixCodes.Add("AI")

        ' Same five values as err54DataProviders, built up independently.
        invalidDataProvider.Add("UNK")
        invalidDataProvider.Add("UNKNOWN")
        invalidDataProvider.Add("UNKNOWNX")
        invalidDataProvider.Add("12543")
        invalidDataProvider.Add("12013")

    End Sub

    ''' <summary>
    ''' Each Case returns fixed text for one code. The listed codes skip some numbers: Err17 is
    ''' followed by Err19, Err20 by Err22, Err63 by Err100, and Err103 by Err105. Any code without a
    ''' Case, such as Err18 if defined, reaches Case Else and gets the base class's message.
    ''' </summary>
    Public Overrides Function ErrorMessage(ByVal err As EddErrors) As String
        Select Case err
            Case EddErrors.Err1
                Return "Detectable results should not contain a 'U' interpreted qualifier, unless reporting Radiation data. For Radiation data, one of the following fields must be populated minimum_detectable_conc, counting_error, uncertainty, critical_value."
            Case EddErrors.Err2
                Return "Parent_sample_code and sys_sample_code cannot be the same value."
            Case EddErrors.Err3
                Return "Measurement_date cannot precede calibration_date."
            Case EddErrors.Err4
                Return "Sample must have related test/result."
            Case EddErrors.Err5
                Return "If detect_flag='N' and result_type_code='SC', 'TRG' or 'TIC' then reporting_detection_limit is required."
            Case EddErrors.Err6
                Return "If detect_flag='Y' and result_type_code='TRG' or 'TIC' then result_value is required."
            Case EddErrors.Err7
                Return "Cannot be less than the original concentration."
            Case EddErrors.Err8
                Return "Sys_loc_code is required where sample_type_code=N."
            Case EddErrors.Err9
                Return "Date cannot precede sample_date."
            Case EddErrors.Err10
                Return "Parent sample code is required for the associated sample type."
            Case EddErrors.Err11
                Return "Latitude and Longitude must be within bounds of the region."
            Case EddErrors.Err12
                Return "Reporting_detection_limit cannot be negative unless one of the radiological fields (minimum_detectable_conc, counting_error, uncertainty, critical_value) are populated."
            Case EddErrors.Err13
                Return "Sys_sample_code must be unique and cannot equal sys_loc_code.  Unique sys_sample_code example: MW-01_20110127 (sys_sample_code + sample_date)  See documentation for additional examples."
            Case EddErrors.Err14
                Return "Geo_sample_code must be unique and cannot equal sys_loc_code.  Unique geo_sample_code example: MW-01_20110127 (geo_sample_code + sample_date)  See documentation for additional examples."
            Case EddErrors.Err15
                Return "Sys_loc_code must exist in the parent table, package, or database."
            Case EddErrors.Err16
                Return "If analysis_location is not 'FI' then field is required."
            Case EddErrors.Err17
                Return "If dry_indicator_yn='N' or is null then water_level_depth is required."
            Case EddErrors.Err19
                Return "If inner_diameter or outer_diameter is populated then diameter_unit is required."
            Case EddErrors.Err20
                Return "County code does not belong to the selected state code."
            Case EddErrors.Err22
                Return "Sys_loc_code must exist in the VI_Locations section or the database."
            Case EddErrors.Err23
                Return "Building_code must exist in the VI_Bldg_Address section, package, or the database."
            Case EddErrors.Err24
                Return "Samples with more than one result with the same cas_rn and lab_anl_method_name cannot have reportable_result = Yes."
            Case EddErrors.Err25
                Return "If method_detection_limit, reporting_detection_limit, or quantitation_limit is populated then detection_limit_unit is required."
            Case EddErrors.Err26
                Return "If detect_flag = 'N', then interpreted_qualifiers must contain 'U' or 'R'."
            Case EddErrors.Err27
                Return "If detection_limit_unit is populated then reporting_detection_limit, method_detection_limit, or quantitation_limit is required."
            Case EddErrors.Err28
                Return "If detect_flag='N' then result_value should be null."
            Case EddErrors.Err29
                Return "If result_type_code='TIC' then tic_retention_time is required."
            Case EddErrors.Err30
                Return "Reporting_detection_limit cannot be null when detect_flag=N."
            Case EddErrors.Err31
                Return "If corrected_elev or measured_depth_of_well is populated then depth_unit is required"
            Case EddErrors.Err32
                Return "If sample_type_code = TB, EB, or FB then sample_matrix_code cannot be WG or SO."
            ' Returns exactly the same text as Err27, so two different codes produce identical
            ' messages.
            Case EddErrors.Err33
                Return "If detection_limit_unit is populated then reporting_detection_limit, method_detection_limit, or quantitation_limit is required."
            Case EddErrors.Err34
                Return "If sample_matrix_code = 'SO' or 'WG' and sample_type_code = 'N' or 'FD' then start_depth, end_depth, and depth_unit are required."
            Case EddErrors.Err35
                Return "If sample_matrix_code = 'SO' or 'WG' then start_depth, end_depth, and depth_unit are required."
            Case EddErrors.Err36
                Return "A valid Data Provider must be entered."
            Case EddErrors.Err37
                Return "If result_value or result_unit is populated then other is required."
            Case EddErrors.Err38
                Return "If datum_value is populated then datum_unit is required."
            Case EddErrors.Err39
                Return "If thickness is populated then thickness_unit is required."
            Case EddErrors.Err40
                Return "If slot_size is populated then slot_size_unit is required."
            Case EddErrors.Err41
                Return "If K is populated then K_unit is required."
            Case EddErrors.Err42
                Return "If rel_density is populated then density_unit is required."
            Case EddErrors.Err43
                Return "If organic_carbon is populated then organic_carbon_unit is required."
            Case EddErrors.Err44
                Return "If capped_pressure is populated then capped_pressure_unit is required."
            Case EddErrors.Err45
                Return "If temperature is populated then temperature_unit is required."
            Case EddErrors.Err46
                Return "If start_depth or end_depth is populated then depth_unit is required."
            Case EddErrors.Err47
                Return "Total_depth is required when loc_type = 'MW', 'EXWELL', 'RW', 'SVE', 'BORING/WELL', 'IW', 'OB', 'SVM', 'DIRPUSH', 'SOILBORE', 'SVP', 'WSWELL', 'BEDROCK', 'GP', 'SB', 'SED', 'PZ'"
            ' Same text as Err36, so the two codes cannot be told apart by their message.
            Case EddErrors.Err48
                Return "A valid Data Provider must be entered."
            Case EddErrors.Err49
                ' The doubled quote inside the literal is an escaped double-quote character, so
                ' the message lists " among the disallowed characters.
                Return "Value cannot contain any of the following special characters: $ @ & # % ! = + * < > "" ' | / \ ? [ ]."
            Case EddErrors.Err50
                Return "If elev_accuracy_value is populated, then elev_accuracy_unit is required."
            Case EddErrors.Err51
                Return "SUBSLAB and OUTDOOR sample locations should be reported in the VI_Locations EDD section."
            Case EddErrors.Err52
                Return "If well_status='ACTIVE', then top_casing_elev is required."
            Case EddErrors.Err53
                Return "If diameter or diameter_unit is populated, then the other is required."
            Case EddErrors.Err54
                Return "If stickup_height or stickup_unit is populated, then the other is required."
            Case EddErrors.Err55
                Return "If sump_length or sump_unit is populated, then the other is required."
            Case EddErrors.Err56
                Return "If sample_type_code = 'N', then sample_matrix_code cannot have rt_matrix.matrix_class equal to NULL or LAB."
            Case EddErrors.Err57
                Return "SVI data should be entered in the corresponding VI section."
            Case EddErrors.Err58
                Return "If sample_source = 'FIELD', then sample_type_code should have rt_sample_type.type_class equal to 'FQ' or 'NF'."
            Case EddErrors.Err59
                Return "If sample_source = 'LAB', then sample_type_code should have rt_sample_type.type_class equal to 'LQ'."
            Case EddErrors.Err60
                Return "If sample_type_code is populated and rt_sample_type.needs_parent_sample = 'N', then parent_sample_code must be NULL."
            Case EddErrors.Err61
                Return "If sample_type_code = 'TB', 'EB', 'RB', then sys_loc_code cannot be populated."
            Case EddErrors.Err62
                Return "If fraction = 'TCLP', then leachate_method and leachate_date are required."
            Case EddErrors.Err63
                Return "If subsample_amount or subsample_amount_unit is populated then the other is required."
            Case EddErrors.Err100
                Return "If final_volume or final_volume_unit is populated then the other is required."
            Case EddErrors.Err101
                Return "If tic_retention_time is populated, then result_type_code should equal TIC."
            Case EddErrors.Err102
                Return "Review validated data. For data that has been validated, validated_yn should equal Y. For data that has not been validated, the validator_qualifier should not be populated."
            Case EddErrors.Err103
                Return "If validated_yn = 'Y' and interpreted_qualifiers is populated, then validator_qualifiers is required."
            Case EddErrors.Err105
                Return "If foundation_depth or foundation_depth_unit is populated, then the other is required."
            Case EddErrors.Err106
                Return "If foundation_wall_thickness or foundation_floor_thickness are populated, then foundation_thickness_unit is required."
            Case EddErrors.Err107
                Return "If alt_x_coord, alt_y_coord, alt_identifier, or alt_coord_type_code are populated, then the others are required."
            Case EddErrors.Err108
                Return "If loc_type = 'OUTDOOR' then the location must be present in VI_Outdoor_Locations."
            Case EddErrors.Err109
                Return "'OUTDOOR' is the only allowed value."
            Case EddErrors.Err110
                Return "If sample_matrix_code = 'AS', 'AO', or 'AI' then sample_duration is required."
            Case EddErrors.Err111
                Return "If sample_duration is populated, then sample_duration_unit is required."
            Case EddErrors.Err112
                Return "If tracer_test_conducted_yn = 'Y', then seal_adequate_yn is required."
            Case EddErrors.Err113
                Return "If purge_pid is populated, then purge_pid_unit is required."
            Case EddErrors.Err114
                Return "If vac_gauge_initial or vac_gauge_final is populated, then vac_gauge_unit is required."
            Case EddErrors.Err115
                Return "If sample_source = FIELD then sampling_technique is required."
            ' Delegating here means a code with no Case above still gets a message rather than an
            ' empty result.
            Case Else
                Return MyBase.ErrorMessage(err)
        End Select
    End Function

    ''' <summary>
    ''' Starts empty, and nothing in this class adds entries to it.
    ''' </summary>
    Private DbLocations As New List(Of String)

    ''' <summary>
    ''' Keyed by string, with an EddLookup per key. It starts empty, and DPR_HasDataRow starts
    ''' False.
    ''' </summary>
    Dim DPR_Lookup As New Dictionary(Of String, EddLookup)
    Dim DPR_HasDataRow As Boolean = False

    Dim _ButtonClicked As Boolean = False

    ''' <summary>
    ''' These start as False and an empty string, and nothing in this class changes them.
    ''' </summary>
    Dim foundCase As Boolean = False
    Dim dipOrElevationCase As String = String.Empty
    ''' <summary>
    ''' With no As clause and no initializer, this field is typed Object where Option Strict allows
    ''' it, and it starts as Nothing.
    ''' </summary>
    Dim OpenDialog
End Class
