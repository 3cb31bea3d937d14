' Column-change validation rules for a data-entry handler: each method takes the
' DataColumnChangeEventArgs of an edited row, tests one condition over that row's columns, and
' marks or clears a specific EddErrors code on specific columns through the base class's AddError
' and RemoveError. Because the branches end in either an add or a remove, a rule can be rerun
' after any edit and the flags follow the row's current values rather than an earlier state. Some
' rules look beyond the row: ERR24, ERR240 and ERR41 filter the handler's in-memory tables, ERR46,
' ERR47 and ERR50 look up reference tables in the format package, and ERR37 and ERR49 query the
' database connection and remember hits in dbSamples and DbLocations so repeated codes skip the
' query. Filter and SQL text is built by concatenation with single quotes doubled.
Imports System.Text.RegularExpressions
Imports EarthSoft.Common.Data
Imports EarthSoft.EDP

Partial Public Class WELVORAHandler
    Inherits EddCustomHandler

    Private CachedRegex As Regex

    ''' <summary>
    ''' Flags parent_sample_code with Err65 when it is non-empty and no BasicChemistry row has that
    ''' sys_sample_code; an empty value or a match clears the flag.
    ''' </summary>
    Friend Sub ERR24(ByVal e As DataColumnChangeEventArgs)
        If e.Row("parent_sample_code").ToString() <> "" Then
            ' Only the in-memory BasicChemistry table is searched. Doubling quotes keeps a code
            ' such as O'B from ending the filter literal early: it becomes sys_sample_code='O''B'.
            If BasicChemistry.Select("sys_sample_code='" & e.Row("parent_sample_code").ToString().Replace("'", "''") & "'").Length = 0 Then
                MyBase.AddError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.Err65)
            Else
                MyBase.RemoveError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.Err65)
            End If
        Else
            MyBase.RemoveError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.Err65)
        End If
    End Sub

    ''' <summary>
    ''' Same check as ERR24, applied to parent_loc_code against sys_loc_code in the Location table,
    ''' and reusing Err65.
    ''' </summary>
    Friend Sub ERR240(ByVal e As DataColumnChangeEventArgs)
        If e.Row("parent_loc_code").ToString() <> "" Then
            If Location.Select("sys_loc_code='" & e.Row("parent_loc_code").ToString().Replace("'", "''") & "'").Length = 0 Then
                MyBase.AddError(e.Row, e.Row.Table.Columns("parent_loc_code"), EddErrors.Err65)
            Else
                MyBase.RemoveError(e.Row, e.Row.Table.Columns("parent_loc_code"), EddErrors.Err65)
            End If
        Else
            MyBase.RemoveError(e.Row, e.Row.Table.Columns("parent_loc_code"), EddErrors.Err65)
        End If
    End Sub

    ''' <summary>
    ''' Unless analysis_location is "FI" in any case, the five lab columns are each required and
    ''' flagged with Err11 on their own. When it is "FI", all five are cleared, so switching a row
    ''' to FI removes flags set earlier.
    ''' </summary>
    Friend Sub ERR25(ByVal e As DataColumnChangeEventArgs)
        ' A null analysis_location counts as not FI, so the lab columns are required. The DBNull
        ' test runs first, and OrElse skips the ToString call when it succeeds.
        If e.Row("analysis_location") Is DBNull.Value OrElse Not e.Row("analysis_location").ToString().ToUpper().Equals("FI") Then
            If e.Row.IsNull("lab_name_code") Then
                MyBase.AddError(e.Row, e.Row.Table.Columns("lab_name_code"), EddErrors.Err11)
            Else
                MyBase.RemoveError(e.Row, e.Row.Table.Columns("lab_name_code"), EddErrors.Err11)
            End If
            If e.Row.IsNull("qc_level") Then
                MyBase.AddError(e.Row, e.Row.Table.Columns("qc_level"), EddErrors.Err11)
            Else
                MyBase.RemoveError(e.Row, e.Row.Table.Columns("qc_level"), EddErrors.Err11)
            End If
            If e.Row.IsNull("lab_sample_id") Then
                MyBase.AddError(e.Row, e.Row.Table.Columns("lab_sample_id"), EddErrors.Err11)
            Else
                MyBase.RemoveError(e.Row, e.Row.Table.Columns("lab_sample_id"), EddErrors.Err11)
            End If
            If e.Row.IsNull("lab_matrix_code") Then
                MyBase.AddError(e.Row, e.Row.Table.Columns("lab_matrix_code"), EddErrors.Err11)
            Else
                MyBase.RemoveError(e.Row, e.Row.Table.Columns("lab_matrix_code"), EddErrors.Err11)
            End If
            If e.Row.IsNull("dilution_factor") Then
                MyBase.AddError(e.Row, e.Row.Table.Columns("dilution_factor"), EddErrors.Err11)
            Else
                MyBase.RemoveError(e.Row, e.Row.Table.Columns("dilution_factor"), EddErrors.Err11)
            End If
        Else
            MyBase.RemoveError(e.Row, e.Row.Table.Columns("lab_name_code"), EddErrors.Err11)
            MyBase.RemoveError(e.Row, e.Row.Table.Columns("qc_level"), EddErrors.Err11)
            MyBase.RemoveError(e.Row, e.Row.Table.Columns("lab_sample_id"), EddErrors.Err11)
            MyBase.RemoveError(e.Row, e.Row.Table.Columns("lab_matrix_code"), EddErrors.Err11)
            MyBase.RemoveError(e.Row, e.Row.Table.Columns("dilution_factor"), EddErrors.Err11)
        End If
    End Sub

    ''' <summary>
    ''' A result_value with detect_flag "N" gets Err19. An empty or null detect_flag becomes ""
    ''' through ToString, is not "N", and clears the flag.
    ''' </summary>
    Friend Sub ERR26(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        If Not row.IsNull("result_value") AndAlso row("detect_flag").ToString().ToUpper() = "N" Then
            MyBase.AddError(e.Row, row.Table.Columns("result_value"), EddErrors.Err19)
        Else
            MyBase.RemoveError(e.Row, row.Table.Columns("result_value"), EddErrors.Err19)
        End If
    End Sub

    ''' <summary>
    ''' If any of the five datum columns holds a value, datum_start_date is required (Err66). For
    ''' example, datum_value set with no start date flags datum_start_date, and emptying all five
    ''' clears it.
    ''' </summary>
    Friend Sub ERR27(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        If (row("datum_value") IsNot DBNull.Value OrElse row("datum_unit") IsNot DBNull.Value OrElse row("step_or_linear") IsNot DBNull.Value OrElse row("datum_collection_method_code") IsNot DBNull.Value OrElse row("datum_desc") IsNot DBNull.Value) AndAlso row("datum_start_date") Is DBNull.Value Then
            MyBase.AddError(e.Row, row.Table.Columns("datum_start_date"), EddErrors.Err66)
        Else
            MyBase.RemoveError(e.Row, row.Table.Columns("datum_start_date"), EddErrors.Err66)
        End If
    End Sub

    ''' <summary>
    ''' Only one direction is checked: a bottom-of-screen depth needs a top-of-screen depth, but a
    ''' top without a bottom passes.
    ''' </summary>
    Friend Sub ERR28(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        If row("depth_to_bottom_of_screen") IsNot DBNull.Value AndAlso row("depth_to_top_of_screen") Is DBNull.Value Then
            MyBase.AddError(e.Row, row.Table.Columns("depth_to_top_of_screen"), EddErrors.Err66)
        Else
            MyBase.RemoveError(e.Row, row.Table.Columns("depth_to_top_of_screen"), EddErrors.Err66)
        End If
    End Sub

    ''' <summary>
    ''' interpreted_qualifiers is demanded (Err102) only when the row is unvalidated (validated_yn
    ''' "N") and carries lab_qualifiers. A null validated_yn becomes "" and never triggers.
    ''' </summary>
    Friend Sub ERR30(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        If row.IsNull("interpreted_qualifiers") AndAlso row("validated_yn").ToString().ToUpperInvariant() = "N" AndAlso Not row.IsNull("lab_qualifiers") Then
            MyBase.AddError(e.Row, row.Table.Columns("interpreted_qualifiers"), EddErrors.Err102)
        Else
            MyBase.RemoveError(e.Row, row.Table.Columns("interpreted_qualifiers"), EddErrors.Err102)
        End If
    End Sub

    ''' <summary>
    ''' Either depth bound needs a depth_unit. ERR33 and ERR35 also flag depth_unit, each with its
    ''' own code.
    ''' </summary>
    Friend Sub ERR31(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        If (row("start_depth") IsNot DBNull.Value OrElse row("end_depth") IsNot DBNull.Value) AndAlso row("depth_unit") Is DBNull.Value Then
            MyBase.AddError(e.Row, row.Table.Columns("depth_unit"), EddErrors.Err66)
        Else
            MyBase.RemoveError(e.Row, row.Table.Columns("depth_unit"), EddErrors.Err66)
        End If
    End Sub

    ''' <summary>
    ''' Both columns are compared as text, and DBNull.ToString gives an empty string, so null and
    ''' empty are treated alike here.
    ''' </summary>
    Friend Sub ERR32(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        If row("counting_error").ToString() <> String.Empty AndAlso row("uncertainty").ToString() = String.Empty Then
            MyBase.AddError(e.Row, row.Table.Columns("uncertainty"), EddErrors.Err66)
        Else
            MyBase.RemoveError(e.Row, row.Table.Columns("uncertainty"), EddErrors.Err66)
        End If
    End Sub

    ''' <summary>
    ''' Flags validator_qualifiers with Err44 when it is present on an unvalidated row whose
    ''' detect_flag is Y or N. Any other detect_flag, including empty, clears the flag.
    ''' </summary>
    Friend Sub ERR301(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        Dim detectFlag As String = row("detect_flag").ToString().ToUpperInvariant()
        If Not row.IsNull("validator_qualifiers") AndAlso row("validated_yn").ToString().ToUpperInvariant() = "N" AndAlso (detectFlag = "Y" OrElse detectFlag = "N") Then
            MyBase.AddError(e.Row, row.Table.Columns("validator_qualifiers"), EddErrors.Err44)
        Else
            MyBase.RemoveError(e.Row, row.Table.Columns("validator_qualifiers"), EddErrors.Err44)
        End If
    End Sub

    ''' <summary>
    ''' depth_unit gets Err22 when it is null and either at least one of the six depth or elevation
    ''' columns has a value or water_level_elev has one. For example, a row with only
    ''' water_level_elev set and no unit is flagged.
    ''' </summary>
    Private Sub ERR33(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        If row.IsNull("depth_unit") AndAlso (Not (row.IsNull("corrected_elev") AndAlso row.IsNull("measured_depth_of_well") AndAlso row.IsNull("corrected_depth") AndAlso row.IsNull("dnapl_depth") AndAlso row.IsNull("lnapl_depth") AndAlso row.IsNull("water_level_depth")) OrElse Not row.IsNull("water_level_elev")) Then
            MyBase.AddError(e.Row, e.Row.Table.Columns("depth_unit"), EddErrors.Err22)
        Else
            MyBase.RemoveError(e.Row, e.Row.Table.Columns("depth_unit"), EddErrors.Err22)
        End If
    End Sub

    ''' <summary>
    ''' Sample matrices "SO" and "WG" need both start_depth and end_depth (Err23), each flagged
    ''' separately. Any other matrix clears both flags.
    ''' </summary>
    Private Sub ERR34(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        Dim matrixCode As String = row("sample_matrix_code").ToString().ToUpper()
        If matrixCode = "SO" OrElse matrixCode = "WG" Then
            If row.IsNull("start_depth") Then
                MyBase.AddError(e.Row, e.Row.Table.Columns("start_depth"), EddErrors.Err23)
            Else
                MyBase.RemoveError(e.Row, e.Row.Table.Columns("start_depth"), EddErrors.Err23)
            End If
            If row.IsNull("end_depth") Then
                MyBase.AddError(e.Row, e.Row.Table.Columns("end_depth"), EddErrors.Err23)
            Else
                MyBase.RemoveError(e.Row, e.Row.Table.Columns("end_depth"), EddErrors.Err23)
            End If
        Else
            MyBase.RemoveError(e.Row, e.Row.Table.Columns("start_depth"), EddErrors.Err23)
            MyBase.RemoveError(e.Row, e.Row.Table.Columns("end_depth"), EddErrors.Err23)
        End If
    End Sub

    ''' <summary>
    ''' When depth_of_well is set, depth_unit and depth_measure_method are each required under
    ''' Err24. Without depth_of_well, both flags are cleared.
    ''' </summary>
    Private Sub ERR35(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        If Not row.IsNull("depth_of_well") Then
            If row.IsNull("depth_unit") Then
                MyBase.AddError(e.Row, e.Row.Table.Columns("depth_unit"), EddErrors.Err24)
            Else
                MyBase.RemoveError(e.Row, e.Row.Table.Columns("depth_unit"), EddErrors.Err24)
            End If
            If row.IsNull("depth_measure_method") Then
                MyBase.AddError(e.Row, e.Row.Table.Columns("depth_measure_method"), EddErrors.Err24)
            Else
                MyBase.RemoveError(e.Row, e.Row.Table.Columns("depth_measure_method"), EddErrors.Err24)
            End If
        Else
            MyBase.RemoveError(e.Row, e.Row.Table.Columns("depth_unit"), EddErrors.Err24)
            MyBase.RemoveError(e.Row, e.Row.Table.Columns("depth_measure_method"), EddErrors.Err24)
        End If
    End Sub

    ''' <summary>
    ''' Three passes over the row, in order. First, the value "other" (any case) requires
    ''' screen_result, and any other value requires result_unit and cas_rn. Second, a non-numeric
    ''' value other than "other" is flagged with the error value 74. Third, Err66 is removed from
    ''' whichever of the three columns actually holds text.
    ''' </summary>
    Friend Sub ERR36(ByVal e As DataColumnChangeEventArgs)
        Dim parsedValue As Double
        Dim row As DataRow = e.Row
        Dim resultValue As String = row("result_value").ToString()
        ' An empty result_value falls to the else branch, so result_unit and cas_rn are still
        ' demanded when there is no result.
        If Not String.IsNullOrEmpty(resultValue) AndAlso resultValue.ToLower().Equals("other") Then
            MyBase.RemoveError(e.Row, row.Table.Columns("cas_rn"), EddErrors.Err66)
            MyBase.RemoveError(e.Row, row.Table.Columns("result_unit"), EddErrors.Err66)
            MyBase.AddError(e.Row, row.Table.Columns("screen_result"), EddErrors.Err66)
            MyBase.RemoveError(e.Row, row.Table.Columns("result_value"), CType(74, EddErrors))
        Else
            MyBase.AddError(e.Row, row.Table.Columns("result_unit"), EddErrors.Err66)
            MyBase.RemoveError(e.Row, row.Table.Columns("screen_result"), EddErrors.Err66)
            MyBase.AddError(e.Row, row.Table.Columns("cas_rn"), EddErrors.Err66)
        End If
        ' Double.TryParse uses the current culture, so whether a decimal separator is accepted
        ' depends on the thread's culture settings.
        If Not String.IsNullOrEmpty(resultValue) AndAlso Not Double.TryParse(resultValue, parsedValue) AndAlso Not resultValue.ToLower().Equals("other") Then
            MyBase.AddError(e.Row, row.Table.Columns("result_value"), CType(74, EddErrors))
        Else
            MyBase.RemoveError(e.Row, row.Table.Columns("result_value"), CType(74, EddErrors))
        End If
        If row("result_unit").ToString() <> String.Empty Then MyBase.RemoveError(e.Row, row.Table.Columns("result_unit"), EddErrors.Err66)
        If row("screen_result").ToString() <> String.Empty Then MyBase.RemoveError(e.Row, row.Table.Columns("screen_result"), EddErrors.Err66)
        If row("cas_rn").ToString() <> String.Empty Then MyBase.RemoveError(e.Row, row.Table.Columns("cas_rn"), EddErrors.Err66)
    End Sub

    ''' <summary>
    ''' Flags the date column with Err26 when a sample with the same code already exists in the
    ''' database with exactly the same date and time. Any exception from parsing, caching or the
    ''' query is caught and ignored, which leaves the flags as they were.
    ''' </summary>
    Friend Sub ERR37(ByVal e As DataColumnChangeEventArgs)
        Dim sampleDate As DateTime
        Dim row As DataRow = e.Row
        Try
            Dim codeColumn As String = "sys_sample_code"
            ' Geology samples key on geo_sample_code and field results date on result_date. Every
            ' other table uses sys_sample_code and sample_date.
            If e.Row.Table.TableName = GeologySamples.TableName Then codeColumn = "geo_sample_code"
            Dim dateColumn As String = "sample_date"
            If e.Row.Table.TableName = FieldResults.TableName Then dateColumn = "result_date"
            ' Without a connection, a code or a parseable date, nothing can be compared, so both
            ' Err25 and Err26 are cleared.
            If _formatDefinition.package.Connection IsNot Nothing AndAlso Not row.IsNull(codeColumn) AndAlso Not row.IsNull(dateColumn) AndAlso DateTime.TryParse(row(dateColumn).ToString(), sampleDate) Then
                Dim sampleCode As String = row(codeColumn).ToString()
                ' Rows.Find searches by primary key, so dbSamples must have sample code as its
                ' key. A cached hit answers without touching the database.
                Dim cachedRow As DataRow = dbSamples.Rows.Find(sampleCode)
                If cachedRow IsNot Nothing Then
                    ' The cached date is compared exactly, including time of day. Err25 is removed
                    ' whenever Err26 is set, so the two are not both present from this rule.
                    If cachedRow("sample_date") IsNot DBNull.Value AndAlso sampleDate.CompareTo(CDate(cachedRow("sample_date").ToString())) = 0 Then
                        MyBase.AddError(e.Row, e.Row.Table.Columns(dateColumn), EddErrors.Err26)
                        MyBase.RemoveError(e.Row, e.Row.Table.Columns(dateColumn), EddErrors.Err25)
                    Else
                        MyBase.RemoveError(e.Row, e.Row.Table.Columns(dateColumn), EddErrors.Err26)
                    End If
                    Return
                End If
                ' The query is limited to the connection's facility and wrapped in SafeSqlString,
                ' the type Fill takes.
                Dim sql As String = String.Format("select sys_sample_code, sample_date from dt_sample where facility_id={0} and sys_sample_code='{1}'", _formatDefinition.package.Connection.FacilityId, sampleCode.Replace("'", "''"))
                Dim ds As New DataSet()
                _formatDefinition.package.Connection.Fill(ds, "dt_sample", New SafeSqlString(sql))
                If ds.Tables("dt_sample").Rows.Count > 0 Then
                    Dim dbDate As Object = ds.Tables("dt_sample").Rows(0)("sample_date")
                    ' Only codes found in the database are cached, with their date, which may be
                    ' DBNull. Codes that are not found are queried again on every edit.
                    dbSamples.Rows.Add(New Object() {sampleCode, dbDate})
                    If dbDate IsNot DBNull.Value AndAlso sampleDate.CompareTo(CDate(dbDate)) = 0 Then
                        MyBase.AddError(e.Row, e.Row.Table.Columns(dateColumn), EddErrors.Err26)
                        MyBase.RemoveError(e.Row, e.Row.Table.Columns(dateColumn), EddErrors.Err25)
                    Else
                        MyBase.RemoveError(e.Row, e.Row.Table.Columns(dateColumn), EddErrors.Err26)
                    End If
                Else
                    MyBase.RemoveError(e.Row, e.Row.Table.Columns(dateColumn), EddErrors.Err25)
                    MyBase.RemoveError(e.Row, e.Row.Table.Columns(dateColumn), EddErrors.Err26)
                End If
            Else
                MyBase.RemoveError(e.Row, e.Row.Table.Columns(dateColumn), EddErrors.Err25)
                MyBase.RemoveError(e.Row, e.Row.Table.Columns(dateColumn), EddErrors.Err26)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The changed column decides the pair: edits to easting or northing check that pair, and any
    ''' other column, including latitude or longitude, checks longitude and latitude. When both
    ''' values parse to exactly zero, both columns get Err28. For example, northing "0.0" with
    ''' easting "0" flags both, and a non-numeric value clears them.
    ''' </summary>
    Private Sub ERR38(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        Dim xColumn, yColumn As String
        Dim xValue, yValue As Double
        Dim columnName As String = e.Column.ColumnName.ToLowerInvariant()
        If columnName <> "easting" AndAlso columnName <> "northing" Then
            xColumn = "longitude"
            yColumn = "latitude"
        Else
            xColumn = "easting"
            yColumn = "northing"
        End If
        If Not row.IsNull(xColumn) AndAlso Not row.IsNull(yColumn) AndAlso Double.TryParse(row(xColumn).ToString(), xValue) AndAlso Double.TryParse(row(yColumn).ToString(), yValue) AndAlso xValue = 0.0 AndAlso yValue = 0.0 Then
            MyBase.AddError(e.Row, e.Row.Table.Columns(xColumn), EddErrors.Err28)
            MyBase.AddError(e.Row, e.Row.Table.Columns(yColumn), EddErrors.Err28)
        Else
            MyBase.RemoveError(e.Row, e.Row.Table.Columns(xColumn), EddErrors.Err28)
            MyBase.RemoveError(e.Row, e.Row.Table.Columns(yColumn), EddErrors.Err28)
        End If
    End Sub

    ''' <summary>
    ''' A wall or floor thickness requires a foundation_thickness_unit (Err66).
    ''' </summary>
    Private Sub ERR39(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        If row.IsNull("foundation_thickness_unit") AndAlso (Not row.IsNull("foundation_wall_thickness") OrElse Not row.IsNull("foundation_floor_thickness")) Then
            MyBase.AddError(e.Row, e.Row.Table.Columns("foundation_thickness_unit"), EddErrors.Err66)
        Else
            MyBase.RemoveError(e.Row, e.Row.Table.Columns("foundation_thickness_unit"), EddErrors.Err66)
        End If
    End Sub

    ''' <summary>
    ''' Parameterized pair check run in both directions with Err101 on the missing side. For
    ''' example, length 5 with no unit flags unitCol, no length with a unit flags lengthCol, and
    ''' both set or both null clears both.
    ''' </summary>
    Private Sub ERR40(ByVal e As DataColumnChangeEventArgs, ByVal lengthCol As String, ByVal unitCol As String)
        Dim row As DataRow = e.Row
        If Not row.IsNull(lengthCol) AndAlso row.IsNull(unitCol) Then
            MyBase.AddError(e.Row, e.Row.Table.Columns(unitCol), EddErrors.Err101)
        Else
            MyBase.RemoveError(e.Row, e.Row.Table.Columns(unitCol), EddErrors.Err101)
        End If
        If row.IsNull(lengthCol) AndAlso Not row.IsNull(unitCol) Then
            MyBase.AddError(e.Row, e.Row.Table.Columns(lengthCol), EddErrors.Err101)
        Else
            MyBase.RemoveError(e.Row, e.Row.Table.Columns(lengthCol), EddErrors.Err101)
        End If
    End Sub

    ''' <summary>
    ''' Looks for another WellConstruction row at the same location with the same start and end
    ''' depths but a different segment_type. The line&lt;&gt; term excludes the edited row itself,
    ''' and line is inserted unquoted.
    ''' </summary>
    Private Sub ERR41(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        If Not row.IsNull("sys_loc_code") AndAlso Not row.IsNull("start_depth") AndAlso Not row.IsNull("end_depth") AndAlso Not row.IsNull("segment_type") AndAlso Not row.IsNull("line") Then
            ' Depths are inserted as quoted text of their current values, so they match only as
            ' the filter converts that text against the column type.
            Dim matches As DataRow() = WellConstruction.Select(String.Format("sys_loc_code='{0}' and start_depth='{1}' and end_depth='{2}' and segment_type<>'{3}' and line<>{4}", New Object() {row("sys_loc_code").ToString().Replace("'", "''"), row("start_depth").ToString().Replace("'", "''"), row("end_depth").ToString().Replace("'", "''"), row("segment_type").ToString().Replace("'", "''"), row("line")}))
            If matches.Length > 0 Then
                MyBase.AddError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.Err29)
            Else
                MyBase.RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.Err29)
            End If
        Else
            MyBase.RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.Err29)
        End If
    End Sub

    ''' <summary>
    ''' A well_status of "abandoned/sealed" (any case) requires abandonment_date (Err30).
    ''' </summary>
    Private Sub ERR42(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        If row.IsNull("abandonment_date") AndAlso row("well_status").ToString().ToLowerInvariant() = "abandoned/sealed" Then
            MyBase.AddError(e.Row, e.Row.Table.Columns("abandonment_date"), EddErrors.Err30)
        Else
            MyBase.RemoveError(e.Row, e.Row.Table.Columns("abandonment_date"), EddErrors.Err30)
        End If
    End Sub

    ''' <summary>
    ''' Active wells need top_casing_elev and datum_collection_method_code, each flagged with Err31.
    ''' Any other status clears both.
    ''' </summary>
    Private Sub ERR43(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        If row("well_status").ToString().ToLowerInvariant() = "active" Then
            If row.IsNull("top_casing_elev") Then
                MyBase.AddError(e.Row, e.Row.Table.Columns("top_casing_elev"), EddErrors.Err31)
            Else
                MyBase.RemoveError(e.Row, e.Row.Table.Columns("top_casing_elev"), EddErrors.Err31)
            End If
            If row.IsNull("datum_collection_method_code") Then
                MyBase.AddError(e.Row, e.Row.Table.Columns("datum_collection_method_code"), EddErrors.Err31)
            Else
                MyBase.RemoveError(e.Row, e.Row.Table.Columns("datum_collection_method_code"), EddErrors.Err31)
            End If
        Else
            MyBase.RemoveError(e.Row, e.Row.Table.Columns("top_casing_elev"), EddErrors.Err31)
            MyBase.RemoveError(e.Row, e.Row.Table.Columns("datum_collection_method_code"), EddErrors.Err31)
        End If
    End Sub

    ''' <summary>
    ''' Unless the well is marked dry (dry_indicator_yn "Y"), at least one of water_level_depth and
    ''' water_level_elev is required. Both columns are flagged, so filling either clears both.
    ''' </summary>
    Private Sub ERR45(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        If row.IsNull("water_level_depth") AndAlso row.IsNull("water_level_elev") AndAlso Not e.Row("dry_indicator_yn").ToString().ToUpper().Equals("Y") Then
            MyBase.AddError(e.Row, e.Row.Table.Columns("water_level_depth"), EddErrors.Err33)
            MyBase.AddError(e.Row, e.Row.Table.Columns("water_level_elev"), EddErrors.Err33)
        Else
            MyBase.RemoveError(e.Row, e.Row.Table.Columns("water_level_depth"), EddErrors.Err33)
            MyBase.RemoveError(e.Row, e.Row.Table.Columns("water_level_elev"), EddErrors.Err33)
        End If
    End Sub

    ''' <summary>
    ''' The sample type from rt_sample_type decides parent_sample_code with Err34: "Y" in
    ''' needs_parent_sample requires a parent, and "N" forbids one. An unknown type or any other
    ''' value clears the flag.
    ''' </summary>
    Friend Sub ERR46(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        If Not row.IsNull("sample_type_code") Then
            Dim sampleType As DataRow = _formatDefinition.package.Tables("rt_sample_type").Rows.Find(row("sample_type_code").ToString())
            If sampleType IsNot Nothing AndAlso row.IsNull("parent_sample_code") AndAlso sampleType("needs_parent_sample").ToString().ToUpperInvariant() = "Y" Then
                MyBase.AddError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.Err34)
            ElseIf sampleType IsNot Nothing AndAlso Not row.IsNull("parent_sample_code") AndAlso sampleType("needs_parent_sample").ToString().ToUpperInvariant() = "N" Then
                MyBase.AddError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.Err34)
            Else
                MyBase.RemoveError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.Err34)
            End If
        Else
            MyBase.RemoveError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.Err34)
        End If
    End Sub

    ''' <summary>
    ''' For sample_type_code "N", the matrix must have a matrix_class that is not "LAB", and a null
    ''' class also fails. A matrix code missing from rt_matrix clears the flag.
    ''' </summary>
    Friend Sub ERR47(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        If Not row.IsNull("sample_matrix_code") AndAlso row("sample_type_code").ToString().ToUpperInvariant() = "N" Then
            Dim matrix As DataRow = _formatDefinition.package.Tables("rt_matrix").Rows.Find(row("sample_matrix_code").ToString())
            If matrix IsNot Nothing AndAlso (matrix.IsNull("matrix_class") OrElse matrix("matrix_class").ToString().ToUpperInvariant() = "LAB") Then
                MyBase.AddError(e.Row, e.Row.Table.Columns("sample_matrix_code"), EddErrors.Err35)
            Else
                MyBase.RemoveError(e.Row, e.Row.Table.Columns("sample_matrix_code"), EddErrors.Err35)
            End If
        Else
            MyBase.RemoveError(e.Row, e.Row.Table.Columns("sample_matrix_code"), EddErrors.Err35)
        End If
    End Sub

    ''' <summary>
    ''' Blank-type samples (TB, EB, FB) are rejected on WG or SO matrices. For example, matrix "so"
    ''' with type "fb" is upper-cased and flagged with Err36.
    ''' </summary>
    Friend Sub ERR48(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        If Not row.IsNull("sample_matrix_code") AndAlso Not row.IsNull("sample_type_code") Then
            Dim matrixCode As String = row("sample_matrix_code").ToString().ToUpperInvariant()
            Dim typeCode As String = row("sample_type_code").ToString().ToUpperInvariant()
            If (matrixCode = "WG" OrElse matrixCode = "SO") AndAlso (typeCode = "TB" OrElse typeCode = "EB" OrElse typeCode = "FB") Then
                MyBase.AddError(e.Row, e.Row.Table.Columns("sample_type_code"), EddErrors.Err36)
            Else
                MyBase.RemoveError(e.Row, e.Row.Table.Columns("sample_type_code"), EddErrors.Err36)
            End If
        Else
            MyBase.RemoveError(e.Row, e.Row.Table.Columns("sample_type_code"), EddErrors.Err36)
        End If
    End Sub

    ''' <summary>
    ''' Confirms sys_loc_code exists, trying cheaper sources first: the DbLocations cache, then
    ''' non-comment rows of parentTable, then the package's dt_location rows for this facility, then
    ''' a database query. Empty codes and comment rows are cleared without checking.
    ''' </summary>
    Friend Sub ERR49(ByVal e As DataColumnChangeEventArgs, ByVal parentTable As DataTable)
        Dim row As DataRow = e.Row
        If Not row.IsNull("sys_loc_code") AndAlso row("sys_loc_code").ToString().Length > 0 AndAlso Not IsCommentRow(e.Row) Then
            Dim locCode As String = row("sys_loc_code").ToString()
            Dim found As Boolean = False
            If DbLocations.Contains(locCode) Then found = True
            Dim matches As DataRow()
            If Not found AndAlso parentTable.Rows.Count > 0 Then
                matches = parentTable.Select(String.Format("sys_loc_code='{0}'", locCode.Replace("'", "''")))
                For Each parentRow As DataRow In matches
                    If Not IsCommentRow(parentRow) Then
                        found = True
                        Exit For
                    End If
                Next
            End If
            If Not found AndAlso _formatDefinition.package.Connection Is Nothing Then
                If parentTable.Rows.Count > 0 Then
                    MyBase.AddError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.Err105)
                Else
                    MyBase.RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.Err105)
                End If
                Return
            End If
            ' Matches in the package's dt_location table count only when they are for the
            ' connection's facility.
            If Not found AndAlso _formatDefinition.package.Tables("dt_location").Rows.Count > 0 Then
                matches = _formatDefinition.package.Tables("dt_location").Select(String.Format("facility_id={0} and sys_loc_code='{1}'", _formatDefinition.package.Connection.FacilityId, locCode.Replace("'", "''")))
                If matches.Length > 0 Then found = True
            End If
            If Not found Then
                Dim ds As New DataSet()
                _formatDefinition.package.Connection.Fill(ds, "dt_location", New SafeSqlString(String.Format("select sys_loc_code from dt_location where facility_id={0} and sys_loc_code='{1}'", _formatDefinition.package.Connection.FacilityId, locCode.Replace("'", "''"))))
                If ds.Tables("dt_location").Rows.Count > 0 Then
                    found = True
                    DbLocations.Add(locCode)
                End If
            End If
            If Not found Then
                MyBase.AddError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.Err105)
            Else
                MyBase.RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.Err105)
            End If
        Else
            MyBase.RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.Err105)
        End If
    End Sub

    ''' <summary>
    ''' Samples with sample_source "FIELD" must have a type whose sample_type_class, upper-cased, is
    ''' in err50SampleTypeClass. Entries there therefore match only if upper-case, and an unknown
    ''' type clears Err37.
    ''' </summary>
    Friend Sub ERR50(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        If row("sample_source").ToString().ToUpperInvariant() = "FIELD" AndAlso Not row.IsNull("sample_type_code") Then
            Dim sampleType As DataRow = _formatDefinition.package.Tables("rt_sample_type").Rows.Find(row("sample_type_code").ToString())
            If sampleType IsNot Nothing AndAlso Not err50SampleTypeClass.Contains(sampleType("sample_type_class").ToString().ToUpperInvariant()) Then
                MyBase.AddError(e.Row, e.Row.Table.Columns("sample_type_code"), EddErrors.Err37)
            Else
                MyBase.RemoveError(e.Row, e.Row.Table.Columns("sample_type_code"), EddErrors.Err37)
            End If
        Else
            MyBase.RemoveError(e.Row, e.Row.Table.Columns("sample_type_code"), EddErrors.Err37)
        End If
    End Sub

End Class
