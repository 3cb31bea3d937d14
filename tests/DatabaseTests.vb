Imports EarthSoft.EDP
Imports EarthSoft.Common.Data
Imports Xunit

''' <summary>
''' The paths the jobs take through the database replacement that build.sh starts
''' (WELVORA_TEST_DB). Each test puts its own rows in and takes them out again.
''' </summary>
Public Class DatabaseTests
    Implements IDisposable

    Private ReadOnly _db As New Connection(Environment.GetEnvironmentVariable("WELVORA_TEST_DB"), 1, Connection.SecurityModes.Restricted)

    Public Sub New()
        _db.ExecuteScalar("insert into dt_facility values (1, 'DB-0001', 'From the database', 'DBPROG');" &
            "insert into dt_sample values (1, 1, 'S-1', '2026-01-05');" &
            "insert into dt_location values (1, 'XX-9');" &
            "insert into dt_task values (1, 'T-7', 'Known');" &
            "insert into rt_company values ('LABCO', 'LAB')")
        Environment.SetEnvironmentVariable("WELVORA_DB", Environment.GetEnvironmentVariable("WELVORA_TEST_DB"))
        Environment.SetEnvironmentVariable("WELVORA_SECURITY_MODE", "Restricted")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("WELVORA_DB", Nothing)
        Environment.SetEnvironmentVariable("WELVORA_SECURITY_MODE", Nothing)
        _db.ExecuteScalar("delete from dt_facility; delete from dt_sample; delete from dt_location; delete from dt_task; delete from rt_company")
    End Sub

    ' With a database: Restricted mode reloads dt_facility; wqx rows leave the lookups.
    <Fact>
    Public Sub AddDataHandlersWithDatabase()
        Dim efd As EddFormatDefinition = Program.Load()
        Assert.Equal("DB-0001", efd.package.Tables("dt_facility").Rows.Cast(Of DataRow).Single()("facility_code"))

        Dim sample As DataRow = efd.Tables("Sample_v5").Rows.Add("S-9")
        sample("sample_type_code") = "WQS"
        sample("sample_matrix_code") = "WQM"
        Assert.Equal({EddErrors.Err69}, Codes(sample, "sample_type_code"))
        Assert.Equal({EddErrors.Err69}, Codes(sample, "sample_matrix_code"))
        Assert.NotNull(efd.package.Tables("rt_sample_type").Rows.Find("N"))
    End Sub

    ' With a database: a sample and date already stored is a warning (Err26); a location known only
    ' to the database is accepted for a sample, a water level and a VI outdoor location, an unknown
    ' one is not.
    <Fact>
    Public Sub SampleAndLocationInDatabase()
        Dim efd As EddFormatDefinition = LoadData("Location_v5.txt", "Sample_v5.txt", "TestResultQC_v5.txt")
        Dim samples As DataRowCollection = efd.Tables("Sample_v5").Rows
        Assert.Contains(CType(26, EddErrors), Codes(samples(0), "sample_date"))
        Assert.Equal(EddError.ErrorStatus.WARNING, efd.CustomHandler.Err.Status(CType(26, EddErrors)))
        Assert.DoesNotContain(EddErrors.Err105, Codes(samples(1), "sys_loc_code"))
        samples(1)("sys_loc_code") = "ZZ-1"
        Assert.Contains(EddErrors.Err105, Codes(samples(1), "sys_loc_code"))

        For Each section As String In {"WaterLevel_v5", "VI_Outdoor_Locations_v5"}
            Dim known As DataRow = efd.Tables(section).Rows.Add("XX-9")
            Dim unknown As DataRow = efd.Tables(section).Rows.Add("ZZ-1")
            known("sys_loc_code") = "XX-9"
            unknown("sys_loc_code") = "ZZ-1"
            Assert.Empty(Codes(known, "sys_loc_code"))
            Assert.Equal(New EddErrors() {If(section = "WaterLevel_v5", CType(191, EddErrors), EddErrors.Err59)}, Codes(unknown, "sys_loc_code"))
        Next
    End Sub

    ' With a database: a stored task is not new, another is; the company type comes from
    ' rt_company, else CONSULTANT.
    <Fact>
    Public Sub CreateLookups()
        Dim efd As EddFormatDefinition = Program.Load()
        Dim handler As WELVORAHandler = CType(efd.CustomHandler, WELVORAHandler)
        Dim task As DataRow = efd.Tables("Task_v5").Rows.Add("T-7")
        Assert.False(handler.IsTaskNew(task, Nothing))
        Assert.False(handler.Populate_dt_task(task))
        task("task_code") = "T-8"
        Assert.True(handler.IsTaskNew(task, Nothing))
        Assert.True(handler.Populate_dt_task(task))

        Dim provider As New DataTable
        provider.Columns.Add("data_provider_code")
        Assert.Equal("LAB", handler.GetCompanyType(provider.Rows.Add("LABCO")))
        Assert.Equal("CONSULTANT", handler.GetCompanyType(provider.Rows.Add("OTHER")))
    End Sub

End Class
