' A WinForms grid cell button lets the user pick a file and fills that row's file name, type, date
' and content marker. The other methods are called row by row with an EDD row (and often the
' target row it maps to). Boolean methods decide whether a target row is created; the rest compute
' a column value. GetTestID gets its sample id from GetSampleId, and both keep the last key and id
' in Static locals, so consecutive rows with the same key skip the lookup. GetSampleId and
' GetTestID briefly replace a shared DefaultView RowFilter and then put it back. GetCompanyType
' keeps a cache of company types in companyCodes across calls.
Imports System.IO
Imports System.Text
Imports System.Windows.Forms
Imports Infragistics.Win.UltraWinGrid
Imports Infragistics.Win.UltraWinStatusBar

Imports EarthSoft.EDP
Imports EarthSoft.Common.Data

Partial Public Class WELVORAHandler
    Inherits EddCustomHandler

    ''' <summary>
    ''' Parameters are typed Object, so e.Cell and the other member calls are late-bound, which
    ''' needs Option Strict Off. If the dialog is cancelled, the row is left untouched.
    ''' </summary>
    Public Overrides Sub Grid_ClickCellButton(sender As Object, e As Object, edp As Object)
        Dim ofd As New OpenFileDialog()

        With ofd
            .Title = "Select File"
            .Filter = "All Files (*.*)|*.*|PDF Files (*.pdf)|*.pdf|Image Files (*.jpg; *jpeg; *.bmp; *.png; *.gif)|*.jpg; *.jpeg; *.bmp; *.png; *.gif"
            If .ShowDialog() = DialogResult.Cancel Then
                Exit Sub
            End If
        End With


        ' Only the bare file name goes into the clicked cell; PopulateFileFields gets the full
        ' path so it can read the file's extension and creation time.
        e.Cell.Value = Path.GetFileName(ofd.FileName)

        PopulateFileFields(e, ofd.FileName)
    End Sub

    ''' <summary>
    ''' Writes file_type, file_date and content on the same grid row as the clicked cell. A path
    ''' that no longer exists clears all three to DBNull instead of leaving stale values.
    ''' </summary>
    Private Sub PopulateFileFields(e As Object, filename As String)
        Dim cells = e.Cell.Row.Cells

        If File.Exists(filename) Then
            ' When file_type has no lookup, the raw extension is stored. Path.GetExtension keeps
            ' the dot, so "report.pdf" gives ".pdf", and a name with no extension gives an empty
            ' string.
            Dim fileTypeColumn = CType(Me.Files.Columns("file_type"), EddColumn)
            If fileTypeColumn.Lookup Is Nothing Then
                cells.Item("file_type").Value = Path.GetExtension(filename)
            Else
                ' DataView.FindRows searches on the view's Sort key, so the lookup view must be
                ' sorted on the extension value for a match. The first match supplies the lookup's
                ' own file_type value, and no match falls back to the raw extension.
                Dim filetypes As DataRowView() = CType(fileTypeColumn.Lookup, DataView).FindRows(Path.GetExtension(filename))
                If filetypes.Length > 0 Then
                    cells.Item("file_type").Value = filetypes(0)("file_type")
                Else
                    cells.Item("file_type").Value = Path.GetExtension(filename)
                End If
            End If

            ' The creation time comes from the local file system in local time, not from any date
            ' inside the file.
            cells.Item("file_date").Value = File.GetCreationTime(filename)

            ' UnicodeEncoding with its defaults is UTF-16 little-endian, so each character becomes
            ' two bytes. Anything that reads content must decode it the same way before splitting
            ' off the "edp.file::" prefix.
            Dim uniEncoding As New UnicodeEncoding()
            ' content holds a Base64 marker naming the file, not the file's bytes. For example,
            ' "edp.file::C:\a.txt" is 18 characters, which is 36 bytes and then 48 Base64
            ' characters.
            cells.Item("content").Value = Convert.ToBase64String(uniEncoding.GetBytes("edp.file::" & filename))
        Else
            'If file doesn't exist, set fields to null
            cells.Item("file_type").Value = DBNull.Value
            cells.Item("file_date").Value = DBNull.Value
            cells.Item("content").Value = DBNull.Value
        End If
    End Sub

    ''' <summary>
    ''' The signature matches DataRowChangeEventHandler, so this can handle a DataTable RowDeleted
    ''' event; the event arguments are not used.
    ''' </summary>
    Private Sub GridRefreshRowDeleted(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)
        Dim row As DataRow
        ' Runs ERR151 again for the loc_type of every remaining location row after a delete, so
        ' its result reflects the current rows; Select leaves out rows marked deleted.
        For Each row In Location.Select()
            ' A synthetic column-change event is built with the row's current loc_type as the
            ' proposed value. ERR151 then sees each row as if that value had just been entered.
            ERR151(New DataColumnChangeEventArgs(row, row.Table.Columns("loc_type"), row.Item("loc_type")))
        Next
    End Sub
    ''' <summary>
    ''' Does the same pass as GridRefreshRowDeleted. The signature matches
    ''' DataTableClearEventHandler, so it can handle a table-cleared event.
    ''' </summary>
    Private Sub GridRefreshTableCleared(ByVal sender As Object, ByVal e As System.Data.DataTableClearEventArgs)
        Dim row As DataRow
        For Each row In Location.Select()
            ERR151(New DataColumnChangeEventArgs(row, row.Table.Columns("loc_type"), row.Item("loc_type")))
        Next
    End Sub

    ''' <summary>
    ''' Returns Object. For a member_type of "facility_id" (any case), member_code is kept only if
    ''' dt_facility in the package holds that facility_code; otherwise DBNull. Every other member
    ''' type passes member_code through unchanged.
    ''' </summary>
    Public Function GetMemberCode(eddRow As DataRow)
        If eddRow("member_type").ToString().ToLower() = "facility_id" Then
            ' Single quotes are doubled for the Select expression, so O'Neil becomes 'O''Neil' and
            ' does not end the string literal early.
            Dim facility As DataRow() = _formatDefinition.package.Tables("dt_facility").Select(String.Format("facility_code = '{0}'", eddRow("member_code").ToString().Replace("'", "''")))
            If facility.Length > 0 Then
                Return facility(0)("facility_code")
            Else
                Return DBNull.Value
            End If
        Else
            Return eddRow("member_code")
        End If
    End Function
    ''' <summary>
    ''' Static locals in an instance method belong to each handler instance, so this cache is shared
    ''' by all rows that the same handler processes.
    ''' </summary>
    Public Function GetSampleId(ByVal eddrow As DataRow, ByVal targetRow As DataRow) As Integer
        'if the sys_sample_code is the same using the previous one, 
        'otherwise select based on the sys_sample_code in the target tables

        Static cachedSampleCode As String = String.Empty
        Static cachedSampleId As Integer
        Dim sampleCode As String

        ' Rows from the GeologySamples table are keyed by geo_sample_code; all other tables use
        ' sys_sample_code.
        If eddrow.Table.TableName = GeologySamples.TableName Then
            sampleCode = eddrow("geo_sample_code").ToString()
        Else
            sampleCode = eddrow("sys_sample_code").ToString()
        End If

        ' The lookup runs only when the code differs from the previous call's code. Rows grouped
        ' by sample therefore reuse one id, including a newly allocated one, so a new sample
        ' spread over several consecutive rows gets a single id.
        If Not cachedSampleCode.Equals(sampleCode) Then
            cachedSampleCode = sampleCode
            Dim dv As DataView = targetRow.Table.DataSet.Tables("dt_sample").DefaultView
            ' The view is the table's shared DefaultView, so its existing filter is saved here and
            ' restored after the lookup.
            Dim tempFilter As String = dv.RowFilter
            dv.RowFilter = "sys_sample_code = '" + cachedSampleCode.Replace("'", "''") + "'"
            If dv.Count > 0 Then
                cachedSampleId = CType(dv.Item(0)("sample_id"), Integer)
            Else
                ' When the row is not found and the target is dt_sample itself, a new id is
                ' allocated from the connection. For any other target, -1 means the sample is
                ' unknown.
                If targetRow.Table.TableName.ToLowerInvariant() = "dt_sample" Then
                    cachedSampleId = _formatDefinition.package.Connection.NewId(EarthSoft.Common.Data.Connection.Ids.SampleId)
                Else
                    cachedSampleId = -1
                End If
            End If
            dv.RowFilter = tempFilter
        End If
        Return cachedSampleId
    End Function

    ''' <summary>
    ''' The test key combines the sample id, method, analysis date, fraction, test type and column
    ''' number. dt_test is searched only when this key differs from the previous call's key, and -1
    ''' means no match.
    ''' </summary>
    Public Function GetTestID(ByVal eddRow As DataRow, targetRow As DataRow) As Integer
        Static cachedTestKey As TestAlternateKey
        Static cachedTestId As Integer

        Try
            Dim curTestAlternateKey As TestAlternateKey

            curTestAlternateKey.sample_id = GetSampleId(eddRow, targetRow)

            Select Case eddRow.Table.TableName
                Case FieldResults.TableName
                    ' Field results carry no lab test details, so fixed values stand in for them,
                    ' and result_date serves as the analysis date.
                    curTestAlternateKey.analytic_method = "FIELD MEASURE"
                    curTestAlternateKey.analysis_date = CDate(eddRow("result_date"))
                    curTestAlternateKey.fraction = "N"
                    curTestAlternateKey.test_type = "INITIAL"
                    curTestAlternateKey.column_number = "NA"
                Case Else
                    curTestAlternateKey.analytic_method = eddRow("lab_anl_method_name").ToString()
                    ' When analysis_date is null, the key keeps its default date, and the date
                    ' clause is left out of the filter at the check below.
                    If Not eddRow.IsNull("analysis_date") Then curTestAlternateKey.analysis_date = eddRow("analysis_date").ToString()
                    curTestAlternateKey.fraction = eddRow("fraction").ToString
                    curTestAlternateKey.test_type = eddRow("test_type").ToString
                    curTestAlternateKey.column_number = eddRow("column_number").ToString
            End Select

            If Not cachedTestKey.Equals(curTestAlternateKey) Then
                cachedTestKey = curTestAlternateKey

                Dim testFilter As New Text.StringBuilder(255)

                With curTestAlternateKey
                    ' The filter starts as, for example, sample_id = '42' AND analytic_method =
                    ' 'M1'; each optional clause is then appended with its own leading AND.
                    testFilter.Append("sample_id = '" & .sample_id & "' AND analytic_method = '" & .analytic_method.Replace("'", "''") & "' ")

                    If Not .analysis_date.Equals(Nothing) Then
                        ' The # delimiters and fixed yyyy-MM-dd HH:mm:ss pattern form a DataView
                        ' date literal that does not depend on the current culture.
                        testFilter.Append(" AND analysis_date = #" & .analysis_date.ToString("yyyy-MM-dd HH:mm:ss") & "# ")
                    End If

                    ' Blank fraction, test_type or column_number values add no clause, so they
                    ' match tests with any value in that column, and the first matching row wins.
                    If .fraction.Length > 0 Then
                        testFilter.Append(" AND fraction = '" & .fraction.Replace("'", "''") & "' ")
                    End If

                    If .test_type.Length > 0 Then
                        testFilter.Append(" AND test_type = '" & .test_type.Replace("'", "''") & "' ")
                    End If

                    If .column_number.Length > 0 Then
                        testFilter.Append(" AND column_number = '" & .column_number.Replace("'", "''") & "' ")
                    End If
                End With

                Dim dv As DataView = targetRow.Table.DataSet.Tables("dt_test").DefaultView
                Dim tempFilter As String = dv.RowFilter
                dv.RowFilter = testFilter.ToString()

                If dv.Count > 0 Then
                    ' The first row in the filtered view supplies test_id, so when several rows
                    ' match, the view's order decides which one is used.
                    cachedTestId = CType(dv.Item(0)("test_id"), Integer)

                Else
                    cachedTestId = -1
                End If

                dv.RowFilter = tempFilter
            End If
        Catch ex As Exception
            ' Any exception, such as CDate on a null result_date for a field result, yields -1 for
            ' this call.
            cachedTestId = -1
        End Try
        Return cachedTestId
    End Function
    'Dividing line between "XSD based methods" and "Normal methods"
    Public Function Populate_dt_static_props(eddRow As DataRow) As Boolean
        ' Returns False only when all 23 columns below and geologic_unit_code are DBNull; a value
        ' in any one of them, even an empty string, makes a row. Every column must exist in the
        ' row, or Item throws.
        If eddRow.Item("geo_sample_code") Is DBNull.Value AndAlso eddRow.Item("e") Is DBNull.Value AndAlso eddRow.Item("e_max") Is DBNull.Value AndAlso eddRow.Item("e_min") Is DBNull.Value AndAlso eddRow.Item("n") Is DBNull.Value AndAlso eddRow.Item("specific_gravity") Is DBNull.Value AndAlso eddRow.Item("w") Is DBNull.Value AndAlso eddRow.Item("opt_w") Is DBNull.Value AndAlso eddRow.Item("s") Is DBNull.Value AndAlso eddRow.Item("k") Is DBNull.Value AndAlso eddRow.Item("k_unit") Is DBNull.Value AndAlso eddRow.Item("unit_wt") Is DBNull.Value AndAlso eddRow.Item("sat_unit_wt") Is DBNull.Value AndAlso eddRow.Item("dry_unit_wt") Is DBNull.Value AndAlso eddRow.Item("dry_unit_wt_max") Is DBNull.Value AndAlso eddRow.Item("dry_unit_wt_min") Is DBNull.Value AndAlso eddRow.Item("density_unit") Is DBNull.Value AndAlso eddRow.Item("rel_density") Is DBNull.Value AndAlso eddRow.Item("rel_compaction") Is DBNull.Value AndAlso eddRow.Item("consistency") Is DBNull.Value AndAlso eddRow.Item("organic_carbon") Is DBNull.Value AndAlso eddRow.Item("organic_carbon_unit") Is DBNull.Value AndAlso eddRow.Item("material_type") Is DBNull.Value Then
            If eddRow.Item("geologic_unit_code") Is DBNull.Value Then
                Return False
            Else
                Return True
            End If
        Else
            Return True
        End If
    End Function
    Public Function Populate_dt_atterberg(eddRow As DataRow) As Boolean
        ' Follows the same rule for Atterberg data: False only when the six listed columns and
        ' activity are all DBNull.
        If eddRow.Item("geo_sample_code") Is DBNull.Value AndAlso eddRow.Item("liquid_limit") Is DBNull.Value AndAlso eddRow.Item("plastic_limit") Is DBNull.Value AndAlso eddRow.Item("shrinkage_limit") Is DBNull.Value AndAlso eddRow.Item("flow_index") Is DBNull.Value AndAlso eddRow.Item("plasticity_index") Is DBNull.Value Then
            If eddRow.Item("activity") Is DBNull.Value Then
                Return False
            Else
                Return True
            End If
        Else
            Return True
        End If
    End Function
    Public Function Populate_dt_coordinate(eddRow As DataRow) As Boolean
        ' Returns False only when alt_identifier, longitude, latitude and alt_coord_type_code are
        ' all null.
        If eddRow.IsNull("alt_identifier") AndAlso eddRow.IsNull("longitude") AndAlso eddRow.IsNull("latitude") Then
            If eddRow.IsNull("alt_coord_type_code") Then
                Return False
            Else
                Return True
            End If
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Returns True only when task_code is set and no task with that code exists for the
    ''' connection's current facility. The loaded package table is checked first, and the database
    ''' is queried only when the package has no match.
    ''' </summary>
    Public Function Populate_dt_task(eddRow As DataRow) As Boolean
        If Not eddRow.IsNull("task_code") Then
            ' FacilityId goes into the expression unquoted as a number, while task_code is quoted
            ' and has its single quotes doubled.
            Dim tasklist As DataRow() = _formatDefinition.package.Tables("dt_task").Select(String.Format("facility_id={0} and task_code='{1}'", _formatDefinition.package.Connection.FacilityId, eddRow("task_code").ToString().Replace("'", "''")))
            If tasklist.Length > 0 Then
                Return False
            End If
            Dim ds As New DataSet
            _formatDefinition.package.Connection.Fill(ds, "dt_task", New SafeSqlString(String.Format("select task_code from dt_task where facility_id={0} and task_code='{1}'", _formatDefinition.package.Connection.FacilityId, eddRow("task_code").ToString().Replace("'", "''"))))
            If ds.Tables("dt_task").Rows.Count > 0 Then
                Return False
            End If
            Return True
        End If
        Return False
    End Function
    Public Function Populate_rt_company(eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("subcontractor_name_code")
    End Function
    Public Function Populate_construct_contractor(eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("construct_contractor")
    End Function
    Public Function Populate_lab_name_code(eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("lab_name_code")
    End Function
    Public Function Populate_dt_well_segment(eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("depth_to_top_of_screen")
    End Function
    Public Function Populate_dt_basic_well(eddRow As DataRow) As Boolean
        ' Returns False only when well_ID, top_casing_elev, depth_to_bottom_of_well and
        ' depth_to_top_of_screen are all null.
        If eddRow.IsNull("well_ID") AndAlso eddRow.IsNull("top_casing_elev") AndAlso eddRow.IsNull("depth_to_bottom_of_well") Then
            If eddRow.IsNull("depth_to_top_of_screen") Then
                Return False
            Else
                Return True
            End If
        Else
            Return True
        End If
    End Function

    Public Function HasChainOfCustody(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("chain_of_custody")
    End Function
    ''' <summary>
    ''' Runs the same test as HasChainOfCustody on the same column.
    ''' </summary>
    Public Function HasCOC(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("chain_of_custody")
    End Function
    Public Function PopulateArrivalStartTime(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("arrival_start_time")
    End Function
    ''' <summary>
    ''' A create_water_level of "y" or "n" decides the result in any letter case. If it is null or
    ''' empty, the result is True when dry_indicator_yn or water_level_depth has text. Any other
    ''' value, such as "x", leaves writeFlag at its default of False.
    ''' </summary>
    Public Function PopulateWLpurgeWaterLevel(ByVal eddRow As DataRow) As Boolean
        Dim writeFlag As Boolean
        If (eddRow.Item("create_water_level").ToString.ToLower.Equals("n")) Then
            writeFlag = False
        ElseIf (eddRow.Item("create_water_level").ToString.ToLower.Equals("y")) Then
            writeFlag = True
        ElseIf (String.IsNullOrEmpty(eddRow.Item("create_water_level").ToString)) Then
            writeFlag = Not String.IsNullOrEmpty(eddRow.Item("dry_indicator_yn").ToString()) _
                        OrElse Not String.IsNullOrEmpty(eddRow.Item("water_level_depth").ToString())
        End If
        Return writeFlag
    End Function

    Public Function PopulateWLpurgePurge(ByVal eddRow As DataRow) As Boolean
        ' Either a measurement time or a start reading date is enough to create the purge row.
        Return Not eddRow.IsNull("measurement_time") OrElse Not eddRow.IsNull("start_reading_date")
    End Function

    Public Function PopulateArrivalEndTime(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("arrival_end_time")
    End Function
    Public Function PopulateIceInCooler(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("ice_in_cooler")
    End Function
    Public Function PopulateFilteredScreened(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("filtered_screened")
    End Function
    Public Function PopulateFieldQualityComment(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("field_quality_comment")
    End Function
    Public Function PopulateGeography(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("geo_data")
    End Function
    Public Function PopulateSamplingEquipment(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("sampling_equipment_multi")
    End Function

    Public Function HasSampleDeliveryGroup(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("sample_delivery_group")
    End Function
    Public Function HasLabSdg(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("lab_sdg")
    End Function
    Public Function PopulateStaticProp(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("geologic_unit_code") OrElse Not eddRow.IsNull("material_name")
    End Function
    Public Function HasTaskCode(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("task_code")
    End Function
    Public Function HasParentTaskCode(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("parent_task_code")
    End Function
    ''' <summary>
    ''' Takes the column name as given, so the name must match a column of the row exactly or IsNull
    ''' throws.
    ''' </summary>
    Public Function ColumnCheck(ByVal eddRow As DataRow, ByVal columnName As String) As Boolean
        Return Not eddRow.IsNull(columnName)
    End Function
    Public Function HasSubfacilityTaskCode(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("subfacility_task_code")
    End Function
    Public Function HasSubfacilityCode(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("subfacility_code")
    End Function
    Public Function HasLnapl(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("Lnapl_cas_rn")
    End Function
    Public Function HasDnapl(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("Dnapl_cas_rn")
    End Function
    Public Function HasValue(ByVal eddRow As DataRow, ByVal column As String) As Boolean
        ' The column name is trimmed first, so " task_code " checks task_code.
        Return Not eddRow.IsNull(column.Trim)
    End Function

    Public Function HasPermitNumber(ByVal eddRow As DataRow) As Boolean
        Return Not eddRow.IsNull("permit_number")
    End Function
    ''' <summary>
    ''' Returns Object, and hands back the original stored value rather than the parsed Double.
    ''' "12.5" passes through unchanged, while "ND" or "&lt;5" gives DBNull. Parsing uses the
    ''' current culture.
    ''' </summary>
    Public Function GetNumericResult(ByVal eddRow As DataRow)
        Dim numericResult As Double
        With eddRow
            If Not .IsNull("result_value") AndAlso Double.TryParse(.Item("result_value").ToString(), numericResult) Then
                Return .Item("result_value")
            End If
        End With
        Return DBNull.Value
    End Function

    Public Function GetLocationUnits(eddRow As DataRow)
        ' Returns the fixed unit "ft" whenever total_depth has a value; no unit column is read.
        If Not eddRow.IsNull("total_depth") Then
            Return "ft"
        End If
        Return DBNull.Value
    End Function
    Public Function CheckCreateEquipment(ByVal eddRow As DataRow) As Boolean
        ' generateEquipment is a handler-wide setting, so no row creates equipment while it is
        ' off, even when equipment_code is set.
        Return Not eddRow.IsNull("equipment_code") AndAlso generateEquipment
    End Function


    ''' <summary>
    ''' The result is a String in every branch, and is empty when dateTimeField is null.
    ''' </summary>
    Public Function GetFieldSampleDate(ByVal eddRow As DataRow, dateTimeField As String) As String
        Dim sampleDate As String = String.Empty
        If Not IsDBNull(eddRow(dateTimeField)) AndAlso Not IsDBNull(eddRow("field_result_time")) Then
            ' The date part of dateTimeField plus the text of field_result_time, for example
            ' "yyyy-MM-dd 14:30", is parsed. The DateTime is then converted implicitly to a string
            ' in the current culture.
            sampleDate = DateTime.Parse(String.Format("{0} {1}", CDate(eddRow(dateTimeField)).ToString("yyyy-MM-dd"), eddRow("field_result_time")))
        ElseIf Not IsDBNull(eddRow(dateTimeField)) Then
            sampleDate = eddRow(dateTimeField)
            Dim parsedDate As DateTime
            ' When only the date is present and its text parses, it is reformatted with "g" (short
            ' date plus short time); otherwise the raw text is returned.
            If DateTime.TryParse(sampleDate, parsedDate) Then
                sampleDate = parsedDate.ToString("g")
            End If
        End If
        Return sampleDate
    End Function

    Public Function GetSampleSysLocCode(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String
        Dim sourceRow As DataRow = eddRow

        ' The parent row is used only when qcUpdateSysLocCode is on and parent_sample_code has
        ' text, so a QC sample can take its location from its parent.
        If qcUpdateSysLocCode AndAlso Not eddRow.IsNull("parent_sample_code") AndAlso Not String.IsNullOrEmpty(eddRow("parent_sample_code").ToString()) _
           Then
            ' The parent is looked for first among target rows and then among EDD rows, both by
            ' sys_sample_code. Only one level is followed, and a missing parent leaves the row's
            ' own sys_loc_code in use.
            Dim parentRow As DataRow = targetRow.Table.Select(String.Format("sys_sample_code = '{0}'", eddRow("parent_sample_code").ToString().Replace("'", "''"))).FirstOrDefault()

            If parentRow IsNot Nothing Then
                sourceRow = parentRow
            Else
                parentRow = eddRow.Table.Select(String.Format("sys_sample_code = '{0}'", eddRow("parent_sample_code").ToString().Replace("'", "''"))).FirstOrDefault()

                If parentRow IsNot Nothing Then
                    sourceRow = parentRow
                End If
            End If

        End If
        Return sourceRow.Item("sys_loc_code").ToString

    End Function

    Public Function GetWeather(ByVal eddRow As DataRow) As String
        Dim weather As New Text.StringBuilder

        With eddRow
            ' The two weather_condition columns have empty labels, so their values appear bare.
            ' Every other value is glued to its label with no space, so an air_temp of 72 becomes
            ' "Air Temp:72".
            Dim fieldNames As New Dictionary(Of String, String) From
            {
                {"weather_condition_1", ""},
                {"weather_condition_2", ""},
                {"air_temp", "Air Temp:"},
                {"wind_direction", "Wind Direction:"},
                {"wind_speed", "Wind Speed:"},
                {"precipitation", "Precipitation:"},
                {"cloud_cover", "Cloud Cover:"},
                {"humidity", "Humidity:"},
                {"pressure", "Pressure:"}
            }


            For Each fieldName As String In fieldNames.Keys
                ' Null and empty values are skipped, and ", " goes only between values that are
                ' written, so the result never starts or ends with a separator. All nine columns
                ' must exist in the row.
                If Not String.IsNullOrEmpty(.Item(fieldName).ToString()) Then
                    If weather.Length > 0 Then
                        weather.Append(", ")
                    End If
                    weather.Append(fieldNames(fieldName) & .Item(fieldName).ToString())

                End If
            Next
        End With
        Return weather.ToString
    End Function
    Public Function Get_filtered_date(eddRow As DataRow)
        Dim filteredDate As String = String.Empty
        ' An explicit filtered_date wins. Otherwise, a filtered_yn of "Y" in any case falls back
        ' to sample_date, and in any other case the result is an empty string.
        If eddRow("filtered_date") IsNot DBNull.Value Then
            filteredDate = eddRow("filtered_date").ToString()
        ElseIf (eddRow("filtered_yn").ToString.ToUpper = "Y") AndAlso
            eddRow("sample_date") IsNot DBNull.Value Then
            filteredDate = CStr(eddRow("sample_date"))
        End If
        Return filteredDate

    End Function

    ''' <summary>
    ''' Each data_provider_code is looked up in rt_company only the first time it is seen. The
    ''' answer is stored in companyCodes, so later rows with the same code do not query the database
    ''' again.
    ''' </summary>
    Public Function GetCompanyType(eddRow As DataRow) As String
        Dim companyCode As String = eddRow("data_provider_code").ToString()

        If companyCodes.ContainsKey(companyCode) Then
            Return companyCodes(companyCode)
        Else
            Dim companyType As Object
            'check database first to get company_type, otherwise set it as consultant
            companyType = _formatDefinition.package.Connection.ExecuteScalar(String.Format("select company_type from rt_company where company_code='{0}'", companyCode.Replace("'", "''")))
            ' Any result that is not a string, such as a missing company, is recorded as
            ' CONSULTANT and cached as well, so that code is not queried again.
            If companyType IsNot Nothing AndAlso TypeOf companyType Is String Then
                companyCodes.Add(companyCode, companyType.ToString)
                Return companyType.ToString
            Else
                companyCodes.Add(companyCode, "CONSULTANT")
                Return "CONSULTANT"
            End If

        End If


    End Function

    Public Function CompanyType_SUBCONTRACTOR(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String
        Dim table As System.Data.DataTable = targetRow.Table.DataSet.Tables("rt_company_type")

        ' Before returning the constant, makes sure the target DataSet's rt_company_type has a
        ' SUBCONTRACTOR row. Values are added by position, so the table's first four columns must
        ' accept them in this order. A missing table is skipped.
        If table IsNot Nothing AndAlso table.Select(" company_type = 'SUBCONTRACTOR' ").Length = 0 Then
            table.Rows.Add("SUBCONTRACTOR", "SUBCONTRACTOR", "A", targetRow("ebatch"))
        End If
        Return "SUBCONTRACTOR"
    End Function

    Public Function CompanyType_CONSULTANT(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String
        Dim table As System.Data.DataTable = targetRow.Table.DataSet.Tables("rt_company_type")

        ' Follows the same pattern as CompanyType_SUBCONTRACTOR, adding a CONSULTANT row at most
        ' once per DataSet.
        If table IsNot Nothing AndAlso table.Select(" company_type = 'CONSULTANT' ").Length = 0 Then
            table.Rows.Add("CONSULTANT", "CONSULTANT", "A", targetRow("ebatch"))
        End If
        Return "CONSULTANT"
    End Function

    Public Function CompanyType_PERMITTEE(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String
        Dim table As System.Data.DataTable = targetRow.Table.DataSet.Tables("rt_company_type")

        ' Follows the same pattern, adding a PERMITTEE row at most once per DataSet.
        If table IsNot Nothing AndAlso table.Select(" company_type = 'PERMITTEE' ").Length = 0 Then
            table.Rows.Add("PERMITTEE", "PERMITTEE", "A", targetRow("ebatch"))
        End If
        Return "PERMITTEE"
    End Function

    Public Function CompanyType_LAB(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String
        Dim table As System.Data.DataTable = targetRow.Table.DataSet.Tables("rt_company_type")

        ' Follows the same pattern, adding a LAB row at most once per DataSet.
        If table IsNot Nothing AndAlso table.Select(" company_type = 'LAB' ").Length = 0 Then
            table.Rows.Add("LAB", "LAB", "A", targetRow("ebatch"))
        End If
        Return "LAB"
    End Function
    Public Function GetSurfElev(eddRow As DataRow)
        ' A surf_elev whose text is exactly "9999" is returned as DBNull. A value whose text
        ' differs, such as "9999.0", passes through unchanged.
        If eddRow("surf_elev").ToString = "9999" Then
            Return DBNull.Value
        Else
            Return eddRow("surf_elev")
        End If

    End Function
    Public Function GetSurfElevUnit(eddRow As DataRow)
        ' Uses the same "9999" test as GetSurfElev, so the unit is dropped whenever the elevation
        ' is dropped.
        If eddRow("surf_elev").ToString = "9999" Then
            Return DBNull.Value
        Else
            Return eddRow("elev_unit")
        End If
    End Function
    ''' <summary>
    ''' This overload takes column-change arguments and clears elev_unit on the row itself instead
    ''' of returning a value. The comparison is late-bound between an Object and a String.
    ''' </summary>
    Private Sub GetSurfElevUnit(e As DataColumnChangeEventArgs)
        With e.Row
            If .Item("surf_elev") = "9999" Then
                .Item("elev_unit") = DBNull.Value
            End If
        End With
    End Sub
    Public Function GetFileDate(eddRow As DataRow)
        If eddRow.IsNull("file_date") Then
            Return DBNull.Value
        End If
        Dim fileDate As DateTime = CDate(eddRow("file_date"))
        ' Drops seconds and fractions of a second, so 10:15:42.5 becomes 10:15:00. The new
        ' DateTime has an Unspecified kind.
        Return New DateTime(fileDate.Year, fileDate.Month, fileDate.Day, fileDate.Hour, fileDate.Minute, 0)
    End Function

    ''' <summary>
    ''' The EDD file name is cut at its first dot and kept to at most 30 characters, then "*" and
    ''' facility_id are added. For example, "Site_Q3.final.txt" with facility 12 gives "Site_Q3*12".
    ''' </summary>
    Public Function GetGroupCode(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String
        Dim gcode As String = ""
        If _formatDefinition.EddFilename <> "" Then
            gcode = Path.GetFileName(_formatDefinition.EddFilename)
            Dim pos As Integer = 30
            gcode = gcode.Split("."c)(0)
            gcode = gcode.Substring(0, Math.Min(pos, gcode.Length))
        Else
            ' Without a file name, the group code is built from the target row's ebatch value.
            gcode = "Ebatch " & targetRow("ebatch").ToString()
        End If

        If Not targetRow.IsNull("facility_id") Then
            gcode &= "*" & targetRow("facility_id")
        End If
        Return gcode
    End Function

    ''' <summary>
    ''' Uses the same naming as GetGroupCode, but without the 30-character limit or the facility
    ''' suffix.
    ''' </summary>
    Public Function GetEddIdentifier(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String
        Dim gcode As String = ""

        If _formatDefinition.EddFilename <> "" Then
            gcode = Path.GetFileName(_formatDefinition.EddFilename)
            gcode = gcode.Split("."c)(0)
        Else
            gcode = "Ebatch " & targetRow("ebatch").ToString()
        End If

        Return gcode
    End Function

    ''' <summary>
    ''' Returns True only when a connection exists and no "file_id" group type is in either the
    ''' package's st_group_type or the database. A swallowed exception leaves the result at False.
    ''' </summary>
    <Obsolete>
    Public Function Populate_st_group_type(ByVal eddRow As System.Data.DataRow, ByVal targetRow As System.Data.DataRow) As Boolean
        Dim result As Boolean = False

        If _formatDefinition.package.Connection IsNot Nothing Then
            Try

                Dim group_type As System.Data.DataTable = targetRow.Table.DataSet.Tables("st_group_type")
                Dim existingRow As System.Data.DataRow() = group_type.Select(String.Format("group_type = '{0}'", "file_id"))

                If 0 = existingRow.Length Then
                    Dim sql As String = "select group_type from st_group_type where group_type='file_id'"
                    Dim ds As New System.Data.DataSet
                    _formatDefinition.package.Connection.Fill(ds, "group_type", sql)
                    If ds.Tables("group_type").Rows.Count = 0 Then
                        result = True
                    End If
                Else
                    result = False
                End If

            Catch ex As Exception

            End Try
        End If
        Return result
    End Function

End Class
