Imports EarthSoft.EDP
Imports Xunit

''' <summary>
''' The create step as the processor runs it, against the database replacement.
''' </summary>
Public Class CreateTests
    Implements IDisposable

    Public Sub New()
        Environment.SetEnvironmentVariable("WELVORA_DB", Environment.GetEnvironmentVariable("WELVORA_TEST_DB"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("WELVORA_DB", Nothing)
        My.MySettings.Default.Reload()
    End Sub

    Private Shared Function Create(ByVal efd As EddFormatDefinition) As DataSet
        Return efd.Create(System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "WELVORA.create.txt"), 1)
    End Function

    Private Shared Function Rows(ByVal target As DataSet, ByVal table As String, ByVal filter As String) As DataRow()
        Return target.Tables(table).Select(filter)
    End Function

    ' A new sample gets a sample id from the database; its results find it, and each result
    ' row carries the id of its test (a field result through GetResultTestID); two results of
    ' one test write that test once.
    <Fact>
    Public Sub Ids()
        Dim efd As EddFormatDefinition = LoadData("Location_v5.txt", "Sample_v5.txt", "TestResultQC_v5.txt", "FieldResults_v5.txt")
        Dim results As DataTable = efd.Tables("TestResultQC_v5")
        results.Rows.InsertAt(results.NewRow, 1)
        results.Rows(1).ItemArray = results.Rows(0).ItemArray
        results.Rows(1)("cas_rn") = "108-88-3"
        Dim target As DataSet = Create(efd)
        Dim sampleId As Integer = CInt(Rows(target, "dt_sample", "sys_sample_code = 'S-1'").Single()("sample_id"))
        Assert.True(sampleId >= 1000)
        Dim labTest As DataRow = Rows(target, "dt_test", "analytic_method = 'SW8260' and sample_id = " & sampleId).Single()
        Assert.Equal({"71-43-2", "108-88-3"}, Rows(target, "dt_result", "test_id = " & labTest("test_id").ToString).Select(Function(r) r("cas_rn")))
        Dim fieldTest As DataRow = Rows(target, "dt_test", "analytic_method = 'FIELD MEASURE'").Single()
        Assert.Equal(sampleId, fieldTest("sample_id"))
        Assert.Equal(fieldTest("test_id"), Rows(target, "dt_result", "cas_rn = 'PH'").Single()("test_id"))
    End Sub

    ' A sample already in the database is not written again; its results take its id.
    <Fact>
    Public Sub NewRecordChecks()
        Dim db As New EarthSoft.Common.Data.Connection(Environment.GetEnvironmentVariable("WELVORA_TEST_DB"), 1, EarthSoft.Common.Data.Connection.SecurityModes.Unrestricted)
        db.ExecuteScalar("insert into dt_sample values (5, 1, 'S-2', '2026-01-05')")
        Try
            Dim target As DataSet = Create(LoadData("Location_v5.txt", "Sample_v5.txt", "TestResultQC_v5.txt"))
            Assert.Empty(target.Tables("dt_sample").Select("sys_sample_code = 'S-2'", "", DataViewRowState.Added))
            Assert.Single(Rows(target, "dt_sample", "sys_sample_code = 'S-1'"))
            Assert.Single(Rows(target, "dt_test", "sample_id = 5"))
        Finally
            db.ExecuteScalar("delete from dt_sample")
        End Try
    End Sub

    ' A row whose gated column is empty writes no target row.
    <Fact>
    Public Sub Gates()
        Dim target As DataSet = Create(LoadData("Location_v5.txt", "Lithology_v5.txt"))
        Assert.Equal("SAND", target.Tables("dt_lithology").Rows.Cast(Of DataRow).Single()("material_name"))
    End Sub

    ' Small dates drop the seconds; a surface elevation of 9999 means none, and an empty one
    ' passes as empty; the group code and EDD identifier come from the EDD file name.
    <Fact>
    Public Sub DerivedValues()
        Dim efd As EddFormatDefinition = LoadData("Location_v5.txt", "Sample_v5.txt", "FieldResults_v5.txt", "Files_v5.txt")
        Dim locations As DataRowCollection = efd.Tables("Location_v5").Rows
        locations(1)("surf_elev") = "9999"
        locations(2)("surf_elev") = DBNull.Value
        Dim target As DataSet = Create(efd)
        Assert.Equal(#1/5/2026 9:30:00 AM#, Rows(target, "dt_sample", "sys_sample_code = 'S-4'").Single()("sample_date"))
        Assert.Equal(#1/5/2026 10:15:00 AM#, Rows(target, "dt_test", "analytic_method = 'FIELD MEASURE'").Single()("analysis_date"))
        Dim well As DataRow = Rows(target, "dt_location", "sys_loc_code = 'MW-1'").Single()
        Assert.True(well.IsNull("surf_elev") AndAlso well.IsNull("elev_unit"))
        Assert.True(Rows(target, "dt_location", "sys_loc_code = 'SB-2'").Single().IsNull("surf_elev"))
        Dim file As DataRow = target.Tables("dt_file").Rows(0)
        Assert.Equal("Files_v5*1", file("group_code"))
        Assert.Equal("Files_v5", file("edd_identifier"))
    End Sub

    ' Every data provider is a consultant; the company type row is added once.
    <Fact>
    Public Sub CompanyTypes()
        Dim efd As EddFormatDefinition = Program.Load()
        efd.Tables("DataProvider_v5").Rows.Add("ACME", "Acme")
        efd.Tables("DataProvider_v5").Rows.Add("BETA", "Beta")
        Dim target As DataSet = Create(efd)
        Assert.Equal(2, target.Tables("rt_company").Select("company_type = 'CONSULTANT'").Length)
        Assert.Equal("CONSULTANT", target.Tables("rt_company_type").Rows.Cast(Of DataRow).Single()("company_type"))
    End Sub

    ' The settings switch COC, equipment and QC location writing on, and shape the COC id (the
    ' sampler taken from the FieldSample section).
    <Fact>
    Public Sub Settings()
        Dim files() As String = {"Location_v5.txt", "Sample_v5.txt", "FieldSample_v5.txt", "COC_v5.txt"}
        Dim target As DataSet = Create(LoadData(files))
        Assert.Empty(target.Tables("dt_coc").Rows)
        Assert.Empty(target.Tables("dt_equipment").Rows)
        Assert.True(Rows(target, "dt_sample", "sys_sample_code = 'S-4'").Single().IsNull("sys_loc_code"))

        My.MySettings.Default("cocCreateEnum") = "COC_Analysis"
        My.MySettings.Default("generateEquipment") = True
        My.MySettings.Default("qcUpdateSysLocCode") = True
        target = Create(LoadData(files))
        Assert.Single(target.Tables("dt_coc").Rows)
        Assert.Single(target.Tables("dt_coc_analysis").Rows)
        Assert.Equal("PUMP-1", target.Tables("dt_equipment").Rows(0)("equipment_code"))
        Assert.Equal("MW-1", Rows(target, "dt_sample", "sys_sample_code = 'S-4'").Single()("sys_loc_code"))

        My.MySettings.Default("schemaCOCId") = "{SAMPLER}-{LOC}"
        My.MySettings.Default("samplerResource") = "FieldSample_v5"
        Dim efd As EddFormatDefinition = LoadData(files)
        Assert.Equal("JD-mw-1", CType(efd.CustomHandler, WELVORAHandler).CreateCOCId("mw-1", "", "jd"))
    End Sub

End Class
