Imports System.IO
Imports System.IO.Compression
Imports EarthSoft.EDP
Imports Xunit

Public Class CheckTests

    ' The format loads, the handler binds every section and its checks are hooked; with
    ' no database the wqx reference values stay.
    <Fact>
    Public Sub LoadFormat()
        Dim efd As EddFormatDefinition = Program.Load()
        Assert.Equal(35, efd.Tables.Count)
        Assert.IsType(Of EddRelation)(efd.Tables("Well_v5").ParentRelations("FK_Location_Well"))
        Dim row As DataRow = efd.Tables("Location_v5").Rows.Add("L-1")
        row("data_provider") = "UNKNOWN"
        Assert.Contains(EddErrors.Err54, Codes(row, "data_provider"))
        Dim sample As DataRow = efd.Tables("Sample_v5").Rows.Add("S-9")
        sample("sample_type_code") = "WQS"
        Assert.Empty(Codes(sample, "sample_type_code"))
    End Sub

    ' Text, csv, zip, xml and workbook files open through the handler; Access databases
    ' cannot be read here.
    <Fact>
    Public Sub OpenFiles()
        Dim folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath, Path.GetRandomFileName)).FullName
        File.WriteAllText(Path.Combine(folder, "Task_v5.csv"), "task_code,task_desc" & vbLf & "T-2,""Annual, full""" & vbLf)
        Using zip As ZipArchive = ZipFile.Open(Path.Combine(folder, "edd.zip"), ZipArchiveMode.Create)
            zip.CreateEntryFromFile(Data("WaterLevel_v5.txt"), "WaterLevel_v5.txt")
        End Using
        Dim xml As New DataSet("edd")
        xml.Tables.Add("DataProvider_v5").Columns.Add("data_provider")
        xml.Tables(0).Rows.Add("ACME")
        xml.WriteXml(Path.Combine(folder, "edd.xml"))

        Dim efd As EddFormatDefinition = Program.Load(Data("Location_v5.txt"), Path.Combine(folder, "Task_v5.csv"), Path.Combine(folder, "edd.zip"), Path.Combine(folder, "edd.xml"), Data("edd.xlsx"))
        Assert.Equal(3, efd.Tables("Location_v5").Rows.Count)
        Assert.Equal("Annual, full", efd.Tables("Task_v5").Rows(0)("task_desc"))
        Assert.Equal("NM", efd.Tables("WaterLevel_v5").Rows(0)("measurement_method"))
        Assert.Equal("ACME", efd.Tables("DataProvider_v5").Rows(0)("data_provider"))
        Assert.Equal("North yard", efd.Tables("Subfacility_v5").Rows(0)("subfacility_name"))
        Assert.False(efd.CustomHandler.Open("edd.mdb", efd))
    End Sub

    ' The load enters the cells of the rows it adds, so load-time rules run (datum codes
    ' padded); a row whose key is given twice and a missing file are reported and the rest loads.
    <Fact>
    Public Sub LoadAsTheProcessorDoes()
        Dim file As String = Path.Combine(Directory.CreateDirectory(Path.Combine(Path.GetTempPath, Path.GetRandomFileName)).FullName, "Location_v5.txt")
        System.IO.File.WriteAllText(file, "sys_loc_code" & vbTab & "horz_datum_code" & vbTab & "elev_datum_code" & vbLf & "MW-1" & vbTab & "7" & vbTab & "12" & vbLf & "MW-1" & vbTab & vbTab & vbLf & "MW-2" & vbTab & vbTab & vbLf)
        Dim efd As EddFormatDefinition = Program.Load(file, Data("missing.Well_v5.txt"), Data("Task_v5.txt"))
        Dim rows As DataRowCollection = efd.Tables("Location_v5").Rows
        Assert.Equal({"007", "012"}, {rows(0)("horz_datum_code"), rows(0)("elev_datum_code")})
        Assert.Equal("MW-2", rows(1)("sys_loc_code"))
        Assert.Single(efd.Tables("Task_v5").Rows)
        Assert.NotEmpty(efd.ErrorList)
    End Sub

    ' A refused data provider is flagged and cleared when mended; the county fills the
    ' state; comment rows are not checked; data provider and task rows tie the sections' codes to
    ' them, and deleting the last one unties them.
    <Fact>
    Public Sub SiteAndLocationChecks()
        Dim efd As EddFormatDefinition = LoadData("Location_v5.txt")
        Dim rows As DataRowCollection = efd.Tables("Location_v5").Rows
        Assert.Empty(Codes(rows(0), "sys_loc_code"))
        Assert.Empty(Codes(rows(1), "data_provider"))
        Assert.Equal(New EddErrors() {EddErrors.Err54, EddErrors.Err62}, Codes(rows(2), "data_provider"))
        Assert.Equal("DE", rows(1)("loc_state_code"))
        rows(2)("data_provider") = "ACME"
        Assert.Empty(Codes(rows(2), "data_provider"))

        Assert.Empty(Codes(rows(2), "task_code"))

        efd = LoadData("Location_v5.txt", "DataProvider_v5.txt", "Task_v5.txt")
        rows = efd.Tables("Location_v5").Rows
        Assert.Contains(EddErrors.Err65, Codes(rows(2), "data_provider"))
        Assert.Equal({EddErrors.Err65}, Codes(rows(2), "task_code"))
        Assert.Empty(Codes(rows(1), "task_code"))
        rows(2)("data_provider") = "BETA"
        Assert.DoesNotContain(EddErrors.Err65, Codes(rows(2), "data_provider"))
        efd.Tables("Task_v5").Rows(0).Delete()
        Assert.False(efd.Relations.Contains("FK_task_code_Location_v5_task_code"))
    End Sub

    ' Easting/northing in SP NAD 83 DE 0700 give latitude/longitude and back (checked
    ' against a transverse Mercator computed apart); an unknown system converts nothing.
    <Fact>
    Public Sub ConvertCoordinates()
        Dim efd As EddFormatDefinition = LoadData("Location_v5.txt")
        Dim location As DataTable = efd.Tables("Location_v5")
        Assert.Equal(38.9008646, CDbl(location.Rows(1)("latitude")), 6)
        Assert.Equal(-75.4166667, CDbl(location.Rows(1)("longitude")), 6)

        Dim row As DataRow = location.Rows.Add("L-2")
        row("coord_sys_desc") = "SP NAD 83 DE 0700"
        row("alt_coord_type_code") = "GPS"
        row("longitude") = "-75.5"
        row("latitude") = "39.0"
        Assert.Equal(192781.17, CDbl(row("easting")), 1)
        Assert.Equal(111008.71, CDbl(row("northing")), 1)

        row = location.Rows.Add("L-3")
        row("coord_sys_desc") = "UTM 18N"
        row("easting") = "190000"
        row("northing") = "90000"
        Assert.True(row.IsNull("latitude"))
    End Sub

    ' A PZMTR location needs a well row; adding the well clears the error, also after
    ' an accepted location was deleted. A diameter without its unit is flagged.
    <Fact>
    Public Sub WellAndGeologyChecks()
        Dim efd As EddFormatDefinition = LoadData("Location_v5.txt", "Well_v5.txt")
        Dim location As DataRow = efd.Tables("Location_v5").Rows(2)
        location("loc_type") = "PZMTR"
        Assert.Contains(CType(187, EddErrors), Codes(location, "loc_type"))
        efd.Tables("Location_v5").AcceptChanges()
        efd.Tables("Location_v5").Rows(1).Delete()
        efd.Tables("Well_v5").Rows.Add("SB-2")
        Assert.DoesNotContain(CType(187, EddErrors), Codes(location, "loc_type"))

        Dim segment As DataRow = efd.Tables("WellConstruction_v5").Rows.Add("SB-2")
        segment("inner_diameter") = "2"
        Assert.NotEmpty(Codes(segment, "diameter_unit"))
    End Sub

    ' A sample with no result, a sample whose location is nowhere, a result value
    ' without its unit, and a parent sample a field duplicate needs.
    <Fact>
    Public Sub SampleAndResultChecks()
        Dim efd As EddFormatDefinition = LoadData("Location_v5.txt", "Sample_v5.txt", "TestResultQC_v5.txt")
        Dim samples As DataRowCollection = efd.Tables("Sample_v5").Rows
        Assert.Empty(Codes(samples(0)))
        Assert.Equal(New EddErrors() {EddErrors.MissingChildRecords}, Codes(samples(2)))
        Assert.Contains(EddErrors.Err105, Codes(samples(1), "sys_loc_code"))
        Assert.DoesNotContain(EddErrors.Err105, Codes(samples(0), "sys_loc_code"))
        Assert.Contains(EddErrors.MissingParentSample, Codes(samples(2), "parent_sample_code"))
        Dim results As DataRowCollection = efd.Tables("TestResultQC_v5").Rows
        Assert.Contains(EddErrors.Err101, Codes(results(1), "result_unit"))
        Assert.Empty(Codes(results(0), "result_unit"))
        results(0)("sys_sample_code") = "S-9"
        Assert.Contains(EddErrors.Err65, Codes(results(0), "sys_sample_code"))
    End Sub

    ' A water level that was not measured must have no depth and a remark.
    <Fact>
    Public Sub WaterLevelChecks()
        Dim row As DataRow = LoadData("WaterLevel_v5.txt").Tables("WaterLevel_v5").Rows(0)
        Assert.Contains(EddErrors.Err124, Codes(row, "water_level_depth"))
        Assert.Contains(EddErrors.Err125, Codes(row, "remark"))
        row("remark") = "Well was dry"
        Assert.Empty(Codes(row, "remark"))
    End Sub

    ' A vapour intrusion sample with a tracer test needs the seal, an air sample its
    ' duration; a result analysed before its VI sample was taken conflicts (no Sample_v5 rows);
    ' a chemical name fills the missing CAS number.
    <Fact>
    Public Sub VaporIntrusionChecks()
        Dim efd As EddFormatDefinition = LoadData("VI_Samples_v5.txt")
        Dim row As DataRow = efd.Tables("VI_Samples_v5").Rows(0)
        Assert.Contains(EddErrors.Err112, Codes(row, "seal_adequate_yn"))
        Assert.Contains(EddErrors.Err110, Codes(row, "sample_duration"))
        row("tracer_test_conducted_yn") = "N"
        Assert.Empty(Codes(row, "seal_adequate_yn"))
        Dim result As DataRow = efd.Tables("VI_TestResultsQC_v5").Rows.Add("VS-1")
        result("analysis_date") = "2026-01-15"
        Assert.Contains(EddErrors.DateConflict, Codes(result, "analysis_date"))
        result("chemical_name") = "Benzene"
        Assert.Equal("71-43-2", result("cas_rn"))
    End Sub

    ' The slips mended in the rules: each gives the result its text describes.
    <Fact>
    Public Sub MendedRules()
        Dim efd As EddFormatDefinition = LoadData("Task_v5.txt", "Sample_v5.txt", "TestResultQC_v5.txt")
        Dim chemistry As DataRow = efd.Tables("BasicChemistry_v5").Rows.Add("C-1")
        chemistry("task_code") = "T-9"
        Assert.Contains(EddErrors.Err126, Codes(chemistry, "task_code"))
        chemistry("task_code") = "T-1"
        Assert.Empty(Codes(chemistry, "task_code"))

        Dim result As DataRow = efd.Tables("TestResultQC_v5").Rows(1)
        Assert.Contains(EddErrors.Err45, Codes(result, "result_type_code"))
        result("result_type_code") = "TIC"
        Assert.DoesNotContain(EddErrors.Err45, Codes(result, "result_type_code"))

        Dim sample As DataRow = efd.Tables("Sample_v5").Rows(2)
        sample("sample_type_code") = DBNull.Value
        Assert.DoesNotContain(EddErrors.MissingParentSample, Codes(sample, "parent_sample_code"))
    End Sub

End Class
