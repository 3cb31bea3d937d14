' Sets up the state of a custom EDD handler built on EddCustomHandler: table references for each
' EDD section, relations between them, current-row holders, lists of codes that rules test
' against, and options that its checks read. The constructor fills those lists, a single
' coordinate bounding box and one elevation limit pair, an empty schema for database samples, and
' three late-bound DotSpatial coordinate systems, then copies options from My.Settings. It throws
' if the projections assembly cannot be loaded, so no instance exists without it. ErrorMessage
' turns each EddErrors code into the text shown to the submitter, and the Err setter lowers four
' of those rules to warnings each time an error object is assigned.
Imports EarthSoft.EDP
Imports EarthSoft.EDP.Checks
Imports System.Text.RegularExpressions
Imports System.Net.Http
Imports System.Reflection
Imports log4net
Imports System.Data
Imports System.Drawing
Imports EarthSoft.Common
Imports System.Windows.Forms
Imports EarthSoft.EDP.VERUtilities
Imports System.Threading.Tasks

Partial Public Class WELVORAHandler
    Inherits EddCustomHandler

    ''' <summary>
    ''' One shared logger for every instance of the handler, keyed by this type so its entries can
    ''' be filtered by class name.
    ''' </summary>
    Private Shared Log As ILog = LogManager.GetLogger(GetType(WELVORAHandler))

    ''' <summary>
    ''' Starts empty but is always overwritten from My.Settings in the constructor, and
    ''' edpSubmit_Url returns it unchanged.
    ''' </summary>
    Private m_Url As String = ""
    ''' <summary>
    ''' Only read through ProgramCodes, which looks inside it for a table named SignSubmit.
    ''' </summary>
    Private m_programCodes As New DataSet
    Private _formatDefinition As EddFormatDefinition = Nothing

    ''' <summary>
    ''' One field per EDD section. The five typed as EddTable (Location, Well, BasicWell,
    ''' VI_Locations, VI_Outdoor_Locations) expose EddTable members directly, while the rest are
    ''' plain DataTables.
    ''' </summary>
    Private DataProvider As DataTable
    Private Subfacility As DataTable
    Private Location As EddTable
    Private LocationParameter As DataTable
    Private Files As DataTable
    Private Task As DataTable
    Private DrillActivity As DataTable
    Private DownholePoint As DataTable
    Private Lithology As DataTable
    Private Well As EddTable
    Private WellConstruction As DataTable
    Private GeologySamples As DataTable
    Private FieldSample As DataTable
    Private COC As DataTable
    Private SampleParameter As DataTable
    Private WaterLevel As DataTable
    Private ExtractionInjectionWells As DataTable
    Private SoilGas As DataTable
    Private FieldResults As DataTable
    Private Sample As DataTable
    Private TestResultQC As DataTable
    Private Batch As DataTable
    Private BasicLoc As DataTable
    Private BasicWell As EddTable
    Private BasicWaterLevel As DataTable
    Private BasicChemistry As DataTable
    Private BasicGeology As DataTable
    Private VI_Bldg_Address As DataTable
    Private VI_Building_Inspection As DataTable
    Private VI_BuildingParams As DataTable
    Private VI_Locations As EddTable
    Private VI_Outdoor_Locations As EddTable
    Private VI_Samples As DataTable
    Private VI_TestResultsQC As DataTable
    Private VI_Batches As DataTable

    ''' <summary>
    ''' Relations between sections. The constructor assigns none of them, so each is Nothing until
    ''' it is set.
    ''' </summary>
    Private samplesToTestResults As EddRelation
    Private viSamplesToTestResults As EddRelation

    Private Well_Location As EddRelation
    Private BasicWell_Location As EddRelation

    Private BasicLoc_Geology As EddRelation

    ''' <summary>
    ''' Current-row holders. wellRows and basicWellRows are DataRow arrays, the shape
    ''' DataTable.Select returns, and all four are Nothing until assigned.
    ''' </summary>
    Private sampleRow As DataRow
    Private viSampleRow As DataRow
    Private wellRows() As DataRow
    Private basicWellRows() As DataRow

    ''' <summary>
    ''' Created in the constructor with the handler itself passed in, so every instance has one
    ''' before any check runs.
    ''' </summary>
    Private resultChecker As Result

    ''' <summary>
    ''' Both flags start False on each new instance.
    ''' </summary>
    Private isLoading As Boolean = False
    Private _skipUpdate As Boolean = False

    ''' <summary>
    ''' These initial values never survive construction, because the constructor overwrites all six
    ''' from My.Settings after the coordinate systems load.
    ''' </summary>
    Private generateEquipment As Boolean = False
    Private qcUpdateSysLocCode As Boolean = False
    Private cocCreateEnum As String = String.Empty
    Private schemaCOCId As String = String.Empty
    ''' <summary>
    ''' Four tokens, kept in this order, that a COC id setting can be made of.
    ''' </summary>
    Private COCIdSettingsIndicators() As String = {"DATETIME", "SAMPLER", "LOC", "LAB"}
    Private cocDate As String = String.Empty
    Private samplerResource As String = String.Empty

    ''' <summary>
    ''' Kept as lists so more than one region could be checked, but the constructor adds exactly one
    ''' entry to each.
    ''' </summary>
    Private CoordBounds As New List(Of BoundingBox)
    Private SurfElevBounds As New List(Of surfElevLimits)

    ''' <summary>
    ''' Starts empty; duplicates are allowed in a List, so a code added twice appears twice.
    ''' </summary>
    Private duplicateSamples As New List(Of String)
    Private dbSysLocCodes As New List(Of String)
    Private dbSubfacilities As New List(Of String)
    ''' <summary>
    ''' Gets its columns in the constructor: sys_sample_code as primary key plus sample_date, the
    ''' same pair that the Err25 and Err26 messages name. A second row with the same sample code
    ''' raises a ConstraintException, and Rows.Find can look rows up by code.
    ''' </summary>
    Private dbSamples As New DataTable
    Private dbTasks As New List(Of String)
    ''' <summary>
    ''' A plain Dictionary compares keys by ordinal, case-sensitive equality, and Add throws
    ''' ArgumentException when the key is already present.
    ''' </summary>
    Private accuracyUnits As New Dictionary(Of String, String)
    Private err40LocTypes As New List(Of String)
    Private err54DataProviders As New List(Of String)
    Private err80MatrixCodes As New List(Of String)
    Private err72LocTypes As New List(Of String)
    ''' <summary>
    ''' Starts False on each new instance.
    ''' </summary>
    Private IsEdge As Boolean = False

    ''' <summary>
    ''' _Assembly and the three system fields are typed Object and Assembly because they are loaded
    ''' by reflection, so every member access on them is bound at run time.
    ''' </summary>
    Private _Assembly As Reflection.Assembly
    Private _LatLong As Object = Nothing
    Private _StatePlane83 As Object = Nothing
    Private _StatePlane27 As Object = Nothing
    ''' <summary>
    ''' Typed Object, so calls on it are late bound. Each handler instance creates its own
    ''' HttpClient.
    ''' </summary>
    Private http As Object = New HttpClient
    ''' <summary>
    ''' A DataTable.Select filter with six placeholders, filled in this order: sample code, method,
    ''' analysis date, fraction, test type, column number. For example, String.Format(TEST_CRITERIA,
    ''' "S-1", "8260B", "2020-01-02", "T", "INITIAL", "1") gives a filter that matches one test on
    ''' all six columns. Every value is wrapped in single quotes, so each is compared as text.
    ''' </summary>
    Private Const TEST_CRITERIA As String = "sys_sample_code = '{0}' AND lab_anl_method_name = '{1}' AND analysis_date = '{2}' AND fraction = '{3}' AND test_type = '{4}' and column_number = '{5}'"

    Private skipStatePopulate As Boolean = False
    Private PerformLookup As Boolean = True
    ''' <summary>
    ''' Built with an empty string and this handler, so it exists before any row is checked.
    ''' </summary>
    Private RowError As EddError = New EddError(String.Empty, Me)
    ''' <summary>
    ''' Eleven sample type codes; List.Contains matches them exactly, including case.
    ''' </summary>
    Private sampleTypeCode_for_ERR21 As New List(Of String)(New String() {"BD", "FD", "FR", "FS", "LR", "SD", _
                                                           "SPD", "RD", "MSD", "LCD", "MS"})

    ''' <summary>
    ''' Starts empty on each instance.
    ''' </summary>
    Private DbLocations As New List(Of String)
    ''' <summary>
    ''' The same three type classes that the Err37 message lists for field samples.
    ''' </summary>
    Private err50SampleTypeClass As New List(Of String)(New String() {"FQ", "NF", "NFQ"})
    ''' <summary>
    ''' The same eight sample types that the Err40 message lists as not allowed to carry a
    ''' sys_loc_code.
    ''' </summary>
    Private err53SampleTypes As New List(Of String)(New String() {"AB", "EB", "FR", "FS", "MB", "RB", "SB", "TB"})
    ''' <summary>
    ''' Holds the same five values, in the same order, that the constructor adds to
    ''' err54DataProviders.
    ''' </summary>
    Private err86DataProviders As New List(Of String)(New String() {"UNK", "UNKNOWN", "UNKNOWNX", "12543", "12013"})
    ''' <summary>
    ''' Starts True, so conversion is on unless it is switched off.
    ''' </summary>
    Private _DoConversion As Boolean = True

    ''' <summary>
    ''' A two-level map: a string key selects an inner dictionary, which maps a second string to an
    ''' EddLookup. TC_Lookup has the same shape, and both start empty.
    ''' </summary>
    Private DP_Lookup As New Dictionary(Of String, Dictionary(Of String, EddLookup))
    Private DP_HasDataRow As Boolean = False

    Private TC_Lookup As New Dictionary(Of String, Dictionary(Of String, EddLookup))
    Private Task_HasDataRow As Boolean = False

    Private _ButtonClicked As Boolean = False
    ''' <summary>
    ''' Starts empty; keys are compared ordinally and are case-sensitive.
    ''' </summary>
    Private companyCodes As Dictionary(Of String, String) = New Dictionary(Of String, String)
    Private foundCase As Boolean = False
    Private dipOrElevationCase As String = String.Empty

    ''' <summary>
    ''' A class-level Dim is Private. Typed Object, so it is late bound and stays Nothing until
    ''' assigned.
    ''' </summary>
    Dim OpenDialog As Object
    Private x As Object

    ''' <summary>
    ''' Overrides the base property and has no setter, so the value comes only from the settings
    ''' copy made in the constructor.
    ''' </summary>
    Public Overrides ReadOnly Property edpSubmit_Url As String
        Get
            Return m_Url
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing rather than throwing when the SignSubmit table is absent, so callers must
    ''' check for Nothing before using it.
    ''' </summary>
    Public ReadOnly Property ProgramCodes As DataTable
        Get
            ' Tables.Contains is tested first so the indexer is only read for a table that exists.
            If m_programCodes.Tables.Contains("SignSubmit") = True Then Return m_programCodes.Tables("SignSubmit")
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Runs its steps in this order: fixed bounds and limits, the dbSamples schema, the result
    ''' checker, the coordinate systems, the code lists, then the settings. A failure in the
    ''' assembly load leaves the code lists and settings unfilled, but the exception also prevents
    ''' the instance from being returned.
    ''' </summary>
    Sub New()

        ' The only bounding box that coordinates are tested against; its four numbers are passed
        ' as they stand.
        CoordBounds.Add(New BoundingBox(50000, 218000, 167500, 232200))  'delaware state bounds

        ' The single elevation limit pair, -500 and 500, tied to the range named in the Err176
        ' message.
        SurfElevBounds.Add(New surfElevLimits(-500, 500))

        ' The sample_date column is typed Date, so any value stored there must be a date or
        ' DBNull.
        dbSamples.Columns.Add("sys_sample_code", GetType(String))
        dbSamples.Columns.Add("sample_date", GetType(Date))
        ' Setting the primary key makes sys_sample_code unique and enables Rows.Find by code.
        dbSamples.PrimaryKey = {dbSamples.Columns("sys_sample_code")}

        resultChecker = New Result(Me)

        ' Any exception from loading or instantiating the projection types ends construction.
        Try
            ' Loads the assembly by its simple name, so it has to be resolvable from the
            ' application's probing paths.
            _Assembly = Assembly.Load("DotSpatial.Projections")

            ' CreateInstance returns Nothing when the type name is not found; the late-bound
            ' member access that follows would then throw, and the Catch below handles that.
            _LatLong = _Assembly.CreateInstance("DotSpatial.Projections.GeographicSystems").World.WGS1984
            _StatePlane83 = _Assembly.CreateInstance("DotSpatial.Projections.ProjectedSystems").StatePlaneNad1983
            _StatePlane27 = _Assembly.CreateInstance("DotSpatial.Projections.ProjectedSystems").StatePlaneNad1927
        Catch ex As Exception
            ' Only an exception whose message is exactly this text is replaced by the clearer
            ' file-not-found message. Any other failure goes to the Else branch.
            If ex.Message = "Could not load file or assembly 'DotSpatial.Projections' or one of its dependencies. The system cannot find the file specified." Then
                Throw New Exception("The file DotSpatial.Projections.dll may not be found and therefor the coordinate conversion will not work.")
            Else
                ' Re-throws every other failure unchanged in type and message.
                Throw ex
            End If

        End Try

        ' Seventeen loc_type codes, added in this fixed order.
        err40LocTypes.Add("MW")
        err40LocTypes.Add("EXWELL")
        err40LocTypes.Add("RW")
        err40LocTypes.Add("SVE")
        err40LocTypes.Add("BORING/WELL")
        err40LocTypes.Add("IW")
        err40LocTypes.Add("OB")
        err40LocTypes.Add("SVM")
        err40LocTypes.Add("DIRPUSH")
        err40LocTypes.Add("SOILBORE")
        err40LocTypes.Add("SVP")
        err40LocTypes.Add("WSWELL")
        err40LocTypes.Add("BEDROCK")
        err40LocTypes.Add("GP")
        err40LocTypes.Add("SB")
        err40LocTypes.Add("SED")
        err40LocTypes.Add("PZ")

        ' Five data provider values; the Err54 message shows that a data_provider of UNKNOWN is
        ' refused.
        err54DataProviders.Add("UNK")
        err54DataProviders.Add("UNKNOWN")
        err54DataProviders.Add("UNKNOWNX")
        err54DataProviders.Add("12543")
        err54DataProviders.Add("12013")

        ' Four matrix codes; the Err110 message ties AS, AO and AI to a required sample_duration.
        err80MatrixCodes.Add("AS")
        err80MatrixCodes.Add("AO")
        err80MatrixCodes.Add("AI")
        err80MatrixCodes.Add("AT")

        ' The create settings and the submission address come from the project's settings.
        generateEquipment = My.Settings.generateEquipment
        qcUpdateSysLocCode = My.Settings.qcUpdateSysLocCode
        cocCreateEnum = My.Settings.cocCreateEnum
        schemaCOCId = My.Settings.schemaCOCId
        cocDate = My.Settings.cocDate
        samplerResource = My.Settings.samplerResource
        ' Copied last, so edpSubmit_Url reflects the settings value from the moment construction
        ' ends.
        m_Url = My.Settings.edpSubmit_Url

    End Sub


#Region "Error Handling"
    ''' <summary>
    ''' Maps an EddErrors code to the message shown for a failed rule. The Error or Warning prefix
    ''' is only text; the severity actually applied is set through the Err setter, as for Err26,
    ''' Err186, Err189 and Err192.
    ''' </summary>
    Public Overrides Function ErrorMessage(ByVal err As EddErrors) As String
        ' A code that has no Case here, such as Err56 or Err106, drops to Case Else.
        Select Case err
            Case EddErrors.Err1
                Return "Error: If result_value is populated then result_unit is required."
            Case EddErrors.Err2
                Return "Error: If method_detection_limit, reporting_detection_limit, or quantitation_limit is populated then detection_limit_unit is required."
            Case EddErrors.Err3
                Return "Error: Measurement_date cannot precede calibration_date."
            Case EddErrors.Err4
                Return "Error: Sample must have related test/result."
            Case EddErrors.Err5
                Return "Error: Reporting_detection_limit cannot be null when detect_flag=N."
            Case EddErrors.Err6
                Return "Error: Result_value is required where detect_flag=Y."
            Case EddErrors.Err7
                Return "Error: Cannot be less than the original concentration."
            Case EddErrors.Err8
                Return "Error: Sys_loc_code is required where sample_type_code=N or SCR."
            Case EddErrors.Err9
                Return "Error: Date cannot precede sample_date."
            Case EddErrors.Err10
                Return "Error: Parent_sample_code is required where sample_type_code = BD, FD, FR, FS, LR, SD, SPD, RD, MS, or MSD."
            Case EddErrors.Err11
                Return "Error: If analysis_location does not equal 'FI', then lab_name_code, qc_level, lab_sample_id, lab_matrix_code and dilution_factor are required."
            Case EddErrors.Err12
                Return "Error: If material_name is populated then end_depth is required."
            Case EddErrors.Err13
                Return "Error: Reporting_detection_limit cannot be negative unless one of the radiological fields (minimum_detectable_conc, counting_error, uncertainty, critical_value) are populated."
            Case EddErrors.Err14
                Return "Error: Coordinates must be within bounds of the region."
            Case EddErrors.Err15
                Return "Error: If result_type_code='TIC' then tic_retention_time is required."
            Case EddErrors.Err16
                Return "Error: If x_coord or y_coord is zero then remark_1 is required."
            Case EddErrors.Err17
                Return "Error: If surf_elev is populated then elev_collect_method_code, elev_accuracy_value, elev_accuracy_unit and elev_datum_code are required."
            Case EddErrors.Err18
                Return "Error: If sample_matrix_code='SO', 'WG', 'WO', or 'WS' and sample_type_code='N' or 'FD' then start_depth, end_depth and depth_unit are required."
            Case EddErrors.Err19
                Return "Error: If detect_flag='N' then result_value should be null."
            Case EddErrors.Err20
                Return "Error: Samples with more than one result with the same cas_rn cannot have reportable_result='Yes'."
            Case EddErrors.Err21
                Return "Error: If inner_diameter or outer_diameter is populated then diameter_unit is required"
            Case EddErrors.Err22
                Return "Error: If water_level_depth, water_level_elev, corrected_depth, corrected_elev, measured_depth_of_well, lnapl_depth, or dnapl_depth is populated then depth_unit is required."
            Case EddErrors.Err23
                Return "Error: If sample_matrix_code='SO' or 'WG' then start and end depth are required."
            Case EddErrors.Err24
                Return "Error: If depth_of_well is populated then depth_unit and depth_measure_method are required."
            Case EddErrors.Err25
                Return "Error: Sys_sample_code and sample_date combination needs to exist in the database or current EDD package."
            Case EddErrors.Err26
                Return "Warning: Sys_sample_code and sample_date combination exists in the database.  Please use Insert and Merge as the commit type."
            Case EddErrors.Err27
                Return "Error: If easting or northing is zero then remark_1 is required."
            Case EddErrors.Err28
                Return "Error: Coordinates must be valid."
            Case EddErrors.Err29
                Return "Error: The same location with the same start depth and end depth cannot have different segment types."
            Case EddErrors.Err30
                Return "Error: If well_status = 'Abandoned/Sealed', then abandonment_date is required."
            Case EddErrors.Err31
                Return "Error: If well_status = 'ACTIVE', then top_casing_elev and datum_collection_method_code are required."
            Case EddErrors.Err32
                Return "Error: Subfacility_v5 section needs to be populated."
            Case EddErrors.Err33
                Return "Error: Either water_level_depth or water_level_elev are required."
            Case EddErrors.Err34
                Return "Error: Parent_sample_code is required where rt_sample_type.needs_parent_sample='Y' and must be empty where rt_sample_type.needs_parent_sample='N'."
            Case EddErrors.Err35
                Return "Error: If sample_type_code = 'N', then sample_matrix_code cannot have rt_matrix.matrix_class='LAB' or NULL."
            Case EddErrors.Err36
                Return "Error: If sample_matrix_code = WG, SO, then sample_type_code cannot be TB, EB, or FB."
            Case EddErrors.Err37
                Return "Error: If sample_source = 'FIELD', then sample_type_code should have rt_sample_type.type_class = 'FQ', 'NF', or 'NFQ'."
            Case EddErrors.Err38
                Return "Error: If sample_source = 'LAB', then sample_type_code must have rt_sample_type.type_class = 'LQ'."
            Case EddErrors.Err39
                Return "Error: If rt_sample_type.sample_type_class = 'NF' or 'NFQ', then sample_method is required."
            Case EddErrors.Err40
                Return "Error: If sample_type_code = AB, EB, FR, FS, MB, RB, SB, or TB then sys_loc_code cannot be populated."
            Case EddErrors.Err41
                Return "Error: If sys_sample_code and parent_sample_code are populated then they cannot be the same value."
            Case EddErrors.Err42
                Return "Error: If sys_sample_code and sys_loc_code are populated then they cannot be the same value."
            Case EddErrors.Err43
                Return "Error: If fraction = 'TCLP', then leachate_method and leachate_date are required."
            Case EddErrors.Err44
                Return "Error: If validated_yn='N' then validator_qualifiers field must be empty."
            Case EddErrors.Err45
                Return "Error: If tic_retention_time is populated, then result_type_code must equal TIC."
            Case EddErrors.Err46
                Return "Error: If detection_limit_unit is populated then reporting_detection_limit, method_detection_limit, or quantitation_limit is required."
            Case EddErrors.Err47
                Return "Error: If detect_flag = 'Y', then result_value is required."
            Case EddErrors.Err48
                Return "Error: Result_value should not be zero if the analyte was detected"
            Case EddErrors.Err49
                Return "Error: Date cannot precede sample_date and cannot come after analysis_date."
            Case EddErrors.Err50
                Return "Error: Detectable results should not contain a 'U' Interpreted Qualifier, unless reporting Radiation data.  For Radiation data, one of the following fields must be populated minimum_detectable_conc, counting_error, uncertainty, critical_value."
            Case EddErrors.Err51
                Return "Error: Non-detect results should contain a 'U' in the Interpreted Qualifier unless it is a flashpoint or coliform result."
            Case EddErrors.Err52
                Return "Error: Validator Qualifier or Laboratory Qualifier must be populated."
            Case EddErrors.Err53
                Return "Error: For validated data where the Interpreted Qualifier is populated, the Validator Qualifier OR the Laboratory Qualifier must be populated."
            Case EddErrors.Err54
                Return "Error: data_provider cannot equal 'UNKNOWN'."
            Case EddErrors.Err55
                Return "Error: Value cannot contain any of the following special characters: $ @ & # % ! = + * < > "" ' | \ ? [ ] { }."
            Case EddErrors.Err57
                Return "Error: Validator Qualifier should not be populated for data which is not validated."
            Case EddErrors.Err58
                Return "Error: Validator Qualifier should be NULL if validator is removing the qualifier OR Validator Qualifier should be NULL and Laboratory Qualifier should equal Interpreted Qualifier, OR the Validator Qualifier should be populated into the Interpreted Qualifier."
            Case EddErrors.Err59
                Return "Error: Sys_loc_code must exist in the VI_Locations section or the database."
            Case EddErrors.Err60
                Return "Error: Building_code must exist in the VI_Bldg_Address section, package, or the database."
            Case EddErrors.Err61
                Return "Error: Locations with 0, 0 coordinates are not allowed."
            Case EddErrors.Err62
                Return "Error: A valid Data Provider must be entered."
            Case EddErrors.Err63
                Return "Error: If sample_type_class = LQ or FQ, then sys_loc_code is not required."
            Case EddErrors.Err100
                Return "Error: A child record in the Well or Basic Well sections is required when loc_type contains 'Well' or 'PZMTR'."
            Case EddErrors.Err101
                Return "Error: If the length/amount or unit is populated then the other is required."
            Case EddErrors.Err102
                Return "Error: Interpreted_qualifiers is required if lab_qualifiers is populated and validated_yn='N'."
            Case EddErrors.Err103
                Return "Error: If loc_type contains 'Well' or 'PZMTR', then reference_point is required."
            Case EddErrors.Err104
                Return "Error: If coord_sys_desc = 'SP NAD 27 DE 0700', then observation_date is required."
            Case EddErrors.Err105
                Return "Error: Sys_loc_code must exist in the parent table or already exist in the database for this facility."
            Case EddErrors.Err107
                Return "Error: If longitude, latitude, alt_identifier, or alt_coord_type_code are populated, then the others are required."
            Case EddErrors.Err108
                Return "Error: If loc_type = 'OUTDOOR' then the location must be present in VI_Outdoor_Locations."
            Case EddErrors.Err109
                Return "Error: 'OUTDOOR' is the only allowed value."
            Case EddErrors.Err110
                Return "Error: If sample_matrix_code = 'AS', 'AO', or 'AI' then sample_duration is required."
            Case EddErrors.Err111
                Return "Error: If detect_flag = 'Y' or 'N' and validated_yn = 'Y' and validator_qualifiers or lab_qualifiers is populated then it must match interpreted_qualifiers."
            Case EddErrors.Err112
                Return "Error: If tracer_test_conducted_yn = 'Y', then seal_adequate_yn is required."
            Case EddErrors.Err113
                Return "Error: A unit conversion does not exist between the result unit and detection limit unit. If this is a valid unit conversion, submit a reference values request to WELVORA."
            Case EddErrors.Err114
                Return "Error: If vac_gauge_initial or vac_gauge_final is populated, then vac_gauge_unit is required."
            Case EddErrors.Err119
                Return "Error: If dry_indicator_yn='N' then water_level_depth is required."
            Case EddErrors.Err120
                Return "Error: If measurement_method does not equal 'NM' for 'Not Measured' then dry_indicator_yn column is required to be populated with a 'Y' or 'N'."
            Case EddErrors.Err121
                Return "Error: End_measure_date cannot be before start_measure_date."
            Case EddErrors.Err122
                Return "Error: If dry_indicator_yn = 'Y' or measurement_method is 'NM' then water_level_depth should be null."
            Case EddErrors.Err123
                Return "Error: If measurement_method equals 'NM' for 'Not Measured' then dry_indicator_yn column is required to be blank."
            Case EddErrors.Err124
                Return "Error: If measurement_method equals 'NM' for 'Not Measured' then water_level_depth is required to be blank."
            Case EddErrors.Err125
                Return "Error: If Measurement_Method equals 'NM' For 'Not Measured' Then remark field Is required To be populated With a reason why a water level couldn't be measured."
            Case EddErrors.Err126
                Return "Error: If the task_code field is populated then a corresponding parent record must exist on the Task_v5 EDD section with task code and task description populated."
            Case EddErrors.Err127
                Return "Error: Value in subfacility_code must exist as a complete entry in the Subfacility_v5 section of this EDD or in the database for this facility."
            Case EddErrors.Err128
                Return "Error: End_depth must be greater than or equal to the start_depth."
            Case EddErrors.Err129
                Return "Error: End_measure_date cannot be before start_measure_date."
            Case EddErrors.Err130
                Return "Error: If depth_to_top_of_screen is not null, then depth_to_bottom_of_screen must be greater than depth_to_top_of_screen."
            Case EddErrors.Err176
                Return "Error: Surface elevation should be within the min and max topography elevation range for the State of Delaware."
            Case EddErrors.Err186
                Return "Warning: 'SP NAD 83 DE 0700' is required for all current data. 'SP NAD 27 DE 0700' is intended for historical data and should only be used with the approval of the WELVORA Project Officer."
            Case EddErrors.Err187 'Invalid or conflicting field location type designation
                Return "Error: If LOC_TYPE is PZMTR, or contains 'WELL', row must exist in Well or Basic Well sections."
            Case EddErrors.Err188 'If Vapor Intrusion (VI) sample
                Return "Error: Vapor Intrusion (VI) sample locations should be reported in the VI_Location EDD section."
            Case EddErrors.Err189 'Contact PO
                Return "Warning: Contact your direct PO when using this loc_type."
            Case EddErrors.Err190
                Return "Error: If surf_elev value is unknown, don't use zero ('0') use '9999' as SURF_ELEV value and 'ft' as ELEV_UNIT."
            Case EddErrors.Err191
                Return "Error: The sys_loc_code is neither in the database or EDD"
            Case EddErrors.Err192
                Return "Warning: Verify that Field Duplicate samples have a sample type of ‘FD’."
            Case EddErrors.Err193
                Return "Warning: Verify that a field sample matrix type is assigned to normal field samples."
            Case EddErrors.Err195
                Return "Error: Coordinates are unable to be converted at this time."
            Case EddErrors.Err196
                Return "Error: Sys_loc_code must be populated for normal samples."
            Case EddErrors.Err197
                Return "Error: If surf_elev is zero then remark_1 is required."
            ' Lets the base class supply the text for every code this handler does not redefine,
            ' so adding a new Case overrides the base text for that code only.
            Case Else
                Return MyBase.ErrorMessage(err)
        End Select
    End Function

    ''' <summary>
    ''' The getter reads the base property, while the setter writes _Err, so the demotions below
    ''' apply to whatever object the base exposes only if both refer to the same field.
    ''' </summary>
    Public Overrides Property Err As EddError
        Get
            Return MyBase.Err
        End Get
        Set(ByVal value As EddError)
            ' The object is stored before any SetStatus call, because each call acts on _Err. A
            ' value of Nothing would make the first SetStatus throw NullReferenceException.
            ' Assigning a new error object runs all four demotions again, so they cannot be lost
            ' by replacing it.
            _Err = value

            'Raised to a warning per RPO, but this comes to a error level so we need to set it here.
            _Err.SetStatus(EddErrors.Err26, EddError.ErrorStatus.WARNING)

            'Demoted this rule to a warning, please do not reset.
            _Err.SetStatus(EddErrors.Err186, EddError.ErrorStatus.WARNING)

            'Demoted this rule to a warning, please do not reset.
            _Err.SetStatus(EddErrors.Err189, EddError.ErrorStatus.WARNING)

            'All EDDs Demoted
            _Err.SetStatus(EddErrors.Err192, EddError.ErrorStatus.WARNING)
        End Set
    End Property
#End Region

End Class
