Imports System.IO
Imports EarthSoft.EDP
Imports Xunit

Public Class GridTests

    ' An edit re-checks the cells that depend on it, in TestResultQC_v5 and Sample_v5.
    <Fact>
    Public Sub EditRefreshesDependentCells()
        Dim efd As EddFormatDefinition = LoadData("Location_v5.txt", "Sample_v5.txt", "TestResultQC_v5.txt")
        Dim result As DataRow = efd.Tables("TestResultQC_v5").Rows(0)
        result("result_value") = DBNull.Value
        result("result_unit") = DBNull.Value
        Program.Edit(efd, "TestResultQC_v5", 1, "result_value", "7")
        Assert.Contains(EddErrors.Err101, Codes(result, "result_unit"))

        ' The sample's location comes into the package without an event; only the refresh of
        ' sys_loc_code that a sys_sample_code edit makes clears Err105.
        Dim sample As DataRow = efd.Tables("Sample_v5").Rows(1)
        efd.Tables("Location_v5").Rows.Add("XX-9")
        sample("sys_sample_code") = "S-2"
        Assert.Contains(EddErrors.Err105, Codes(sample, "sys_loc_code"))
        Program.Edit(efd, "Sample_v5", 2, "sys_sample_code", "S-2")
        Assert.DoesNotContain(EddErrors.Err105, Codes(sample, "sys_loc_code"))
    End Sub

    ' A BasicLocations_v5 coordinate edit re-checks the other coordinate and the rest of its cells.
    <Fact>
    Public Sub BasicLocationsRefreshReachesEveryCell()
        Dim efd As EddFormatDefinition = Program.Load()
        efd.Tables("BasicLocations_v5").Rows.Add("B-1")
        Dim grids As New EddGrids(efd)
        efd.CustomHandler.Grid_AfterCellUpdate(Nothing, Program.CellEvent(efd, "BasicLocations_v5", 1, "easting"), grids)
        Assert.Equal({"northing", "remark_1", "longitude", "latitude", "alt_coord_type_code", "alt_identifier"}, grids.Updated)
    End Sub

    ' A file picked in the dialog fills file_type (from the lookup, or the extension
    ' without a match), file_date and the content marker; a cancelled dialog changes nothing; a
    ' file gone before the fields are filled clears them.
    <Fact>
    Public Sub AttachFile()
        Dim folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath, Path.GetRandomFileName)).FullName
        Dim pdf As String = Path.Combine(folder, "plan.pdf")
        File.WriteAllText(pdf, "%PDF")
        Dim efd As EddFormatDefinition = LoadData("Files_v5.txt")
        Dim row As DataRow = efd.Tables("Files_v5").Rows(0)

        Answer("type --delay 20 " & pdf, "key Return")
        efd.CustomHandler.Grid_ClickCellButton(Nothing, Program.CellEvent(efd, "Files_v5", 1, "file_name"), New EddGrids(efd))
        Assert.Equal("plan.pdf", row("file_name"))
        Assert.Equal("PDF", row("file_type"))
        Assert.Equal(File.GetCreationTime(pdf).ToString, row("file_date").ToString)
        Assert.Equal("edp.file::" & pdf, Text.Encoding.Unicode.GetString(Convert.FromBase64String(row("content").ToString)))

        Dim log As String = Path.Combine(folder, "notes.log")
        File.WriteAllText(log, "")
        CType(efd.Tables("Files_v5").Columns("file_type"), EddColumn).Lookup = Nothing
        Answer("type --delay 20 " & log, "key Return")
        efd.CustomHandler.Grid_ClickCellButton(Nothing, Program.CellEvent(efd, "Files_v5", 1, "file_name"), New EddGrids(efd))
        Assert.Equal(".log", row("file_type"))

        Answer("key Escape")
        efd.CustomHandler.Grid_ClickCellButton(Nothing, Program.CellEvent(efd, "Files_v5", 1, "file_name"), New EddGrids(efd))
        Assert.Equal("notes.log", row("file_name"))

        AddHandler efd.Tables("Files_v5").ColumnChanged, Sub(sender, e) File.Delete(log)
        Answer("type --delay 20 " & log, "key Return")
        efd.CustomHandler.Grid_ClickCellButton(Nothing, Program.CellEvent(efd, "Files_v5", 1, "file_name"), New EddGrids(efd))
        Assert.True(row.IsNull("file_type") AndAlso row.IsNull("file_date") AndAlso row.IsNull("content"))
    End Sub

End Class
