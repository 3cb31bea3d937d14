' Supplies the per-row callbacks this custom EDD handler uses while mapping source rows into
' target tables. There are value converters that return a field value, some of which also write a
' second column of targetRow, and Boolean predicates that decide whether a target row is made.
' Other lookups ask the database whether a subfacility, sample or task already exists. State kept
' on the handler between calls (the dip/elevation case, the last test key and id, dbSamples,
' dbTasks) lets repeated rows skip repeated queries. Open picks a loader from the file extension,
' and CreateCOCId builds chain-of-custody ids by filling tokens in a template.
Imports EarthSoft.Common.Database
Imports EarthSoft.EDP
Imports EarthSoft.EDP.EdpConnection
Imports EarthSoft.Common.Gui
Imports EarthSoft.Common.Data
Imports EarthSoft.EDP.EddDataType
Imports EarthSoft.EDP.EDD
Imports EarthSoft.Common
Imports EarthSoft.Common.Database.Oracle
Imports Infragistics.Win.UltraWinGrid
Imports EarthSoft.EDP.EDD.Format
Imports System.Text
Imports EarthSoft.Common.Security.Package
Imports Infragistics.Win
Imports System.Windows.Forms
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.IO
Imports EarthSoft.Common.Collections
Imports System.Linq
Imports System.Collections.Generic


Public Partial Class WELVORAHandler
    Inherits EarthSoft.EDP.EddCustomHandler

    ''' <summary>
    ''' Water level rows from the basic table carry no dip_or_elevation column and are always
    ''' treated as "dip". After the first lookup, the case is remembered in dipOrElevationCase and
    ''' foundCase, so the database is queried at most once. If anything in this fails, the value is
    ''' returned with its case unchanged.
    ''' </summary>
    Public Function GetDipOrElevation(ByVal eddrow As DataRow) As Object
        Dim dipOrElevation As String
        With eddrow
            If eddrow.Table.TableName = BasicWaterLevel.TableName Then
                dipOrElevation = "dip"
            Else
                If .IsNull("dip_or_elevation") Then
                    Return DBNull.Value
                End If
                dipOrElevation = .Item("dip_or_elevation").ToString
            End If
        End With
        ' If dipOrElevationCase is Nothing, ToUpper throws and the Catch returns the value exactly
        ' as read.
        Try
            Select Case dipOrElevationCase.ToUpper
                Case "UPPER"
                    Return dipOrElevation.ToUpper
                Case "LOWER"
                    Return dipOrElevation.ToLower
                Case Else
                    ' foundCase is set even when the lookup finds no case, so later calls return
                    ' values unchanged without a second query.
                    If foundCase Then
                        Return dipOrElevation
                    End If
                    ' For example, a constraint listing 'DIP', 'ELEVATION' stores "UPPER", so a
                    ' later row holding "Dip" comes back as "DIP" straight from the first branch.
                    Dim caseSensitivity As String = GetCaseSensitivity()
                    foundCase = True
                    Select Case caseSensitivity.ToUpper
                        Case "UPPER"
                            dipOrElevationCase = "UPPER"
                            Return dipOrElevation.ToUpper
                        Case "LOWER"
                            dipOrElevationCase = "LOWER"
                            Return dipOrElevation.ToLower
                        Case Else
                            Return dipOrElevation
                    End Select
            End Select
        Catch ex As Exception
            Return dipOrElevation
        End Try
    End Function

    ''' <summary>
    ''' Returns "UPPER", "LOWER" or an empty string, and the empty string means the value is left as
    ''' it is. A SqlConnection is always treated as upper case. Any other connection reads the check
    ''' constraint on DT_WATER_LEVEL.DIP_OR_ELEVATION in the Oracle dictionary, using the
    ''' connection's Database name as the owner.
    ''' </summary>
    Private Function GetCaseSensitivity() As String
        Dim caseSensitivity As String = String.Empty
        If TypeOf _formatDefinition.Package.Connection Is EarthSoft.Common.Data.SqlConnection Then
            caseSensitivity = "UPPER"
        Else
            Dim owner As String = _formatDefinition.Package.Connection.Database
            Dim query As String = String.Format("select c.search_condition from all_constraints c inner join all_cons_columns cc on c.constraint_name = cc.constraint_name and c.owner = cc.owner where c.owner='{0}' and cc.table_name='DT_WATER_LEVEL' and cc.column_name='DIP_OR_ELEVATION'", owner.Replace("'", "''"))
            ' ExecuteScalar yields only the first row's search_condition. A missing row, or a
            ' non-string result such as DBNull, leaves the result empty.
            Dim searchCondition As Object = _formatDefinition.Package.Connection.ExecuteScalar(query)
            Dim allowedValues As String = "'dip', 'elevation'"
            If TypeOf searchCondition Is String Then
                ' The match is on exact text including the comma and single space, so "in ('DIP',
                ' 'ELEVATION')" gives UPPER, while "in ('DIP','ELEVATION')" matches neither case
                ' and returns empty.
                If searchCondition.ToString.Contains(allowedValues.ToUpper) Then
                    caseSensitivity = "UPPER"
                ElseIf searchCondition.ToString.Contains(allowedValues.ToLower) Then
                    caseSensitivity = "LOWER"
                End If
            End If
        End If
        Return caseSensitivity
    End Function

    ''' <summary>
    ''' A screen_result of "ND", in any letter case, means not detected and gives "N". Every other
    ''' value, including empty, gives "Y".
    ''' </summary>
    Public Function GetDetectFlag(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String
        With eddRow
            If .Item("screen_result").ToString.ToUpperInvariant = "ND" Then
                Return "N"
            Else
                Return "Y"
            End If
        End With
    End Function

    ''' <summary>
    ''' For non-detects, the reporting limit is taken from remark with brackets removed, so "[0.5]"
    ''' becomes "0.5". TrimStart and TrimEnd remove every leading '[' and trailing ']'. Detected
    ''' rows get an empty string.
    ''' </summary>
    Public Function GetRDL(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String
        With eddRow
            If .Item("screen_result").ToString.ToUpperInvariant = "ND" Then
                Return .Item("remark").ToString.TrimStart("["c).TrimEnd("]"c)
            Else
                Return String.Empty
            End If
        End With
    End Function

    ''' <summary>
    ''' Units come only for non-detects. They are taken from the first rt_mth_anl_group_member row
    ''' whose method_analyte_group_code contains XRF_Screening and whose cas_rn matches. With no
    ''' matching member the result is empty.
    ''' </summary>
    Public Function GetDetectionLimitUnit(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String
        With eddRow
            If .Item("screen_result").ToString.ToUpperInvariant = "ND" Then
                ' Single quotes in cas_rn are doubled so the DataTable.Select filter literal stays
                ' intact.
                Dim groupMembers As DataRow() = _formatDefinition.Package.Tables("rt_mth_anl_group_member").Select(String.Format("method_analyte_group_code like '%XRF_Screening%' and cas_rn='{0}'", .Item("cas_rn").ToString.Replace("'", "''")))
                If groupMembers.Length > 0 Then
                    Return groupMembers(0).Item("default_units").ToString
                End If
            End If
        End With
        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns the text unchanged, but as a side effect fills result_numeric when the text parses
    ''' as a Double under the current culture. For example, "12.5" sets result_numeric to 12.5,
    ''' while "&lt;1" leaves result_numeric untouched.
    ''' </summary>
    Public Function GetResultValue(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String
        Dim resultValue As String = eddRow.Item("result_value").ToString
        If resultValue <> String.Empty Then
            Dim numericValue As Double
            If Double.TryParse(resultValue, numericValue) Then
                targetRow.Item("result_numeric") = numericValue
            End If
        End If
        Return resultValue
    End Function

    Public Function PopulateChainOfCustody(ByVal eddRow As DataRow) As Boolean
        ' A chain-of-custody target row is wanted only when the source row has a chain_of_custody
        ' value.
        Return Not eddRow.IsNull("chain_of_custody")
    End Function

    ''' <summary>
    ''' Finds the test_id in the target dataset's dt_test that matches this row's alternate key, and
    ''' returns -1 when none matches. Field result rows use a fixed "FIELD MEASURE" method,
    ''' "INITIAL" test type and the result date as the analysis date.
    ''' </summary>
    Public Function GetResultTestID(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As Integer
        ' These statics keep the last key and its id between calls on this handler. Consecutive
        ' rows for the same test reuse the id without re-filtering, and a miss (-1) is cached the
        ' same way.
        Static cachedTestKey As TestAlternateKey
        Static cachedTestId As Integer
        Dim testView As DataView
        Dim key As TestAlternateKey
        If eddRow.Table.TableName = FieldResults.TableName Then
            key.sample_id = GetSampleId(eddRow, targetRow)
            key.analytic_method = "FIELD MEASURE"
            ' Date.MinValue from the small-date helpers means no date, and the filter below then
            ' leaves out the analysis_date clause.
            key.analysis_date = GetSmallResultDate(eddRow)
            key.fraction = eddRow.Item("fraction").ToString
            key.test_type = "INITIAL"
            key.column_number = eddRow.Item("column_number").ToString
        Else
            key.sample_id = GetSampleId(eddRow, targetRow)
            key.analytic_method = eddRow.Item("analytic_method").ToString
            key.analysis_date = GetSmallAnalysisDate(eddRow)
            key.fraction = eddRow.Item("fraction").ToString
            key.test_type = eddRow.Item("test_type").ToString
            key.column_number = eddRow.Item("column_number").ToString
        End If
        If Not cachedTestKey.Equals(key) Then
            cachedTestKey = key
            Dim filter As New StringBuilder(255)
            filter.Append("sample_id = '" & key.sample_id & "' AND analytic_method = '" & key.analytic_method.Replace("'", "''") & "' ")
            ' Each optional part of the key adds a clause only when it has a value. An empty
            ' fraction, test_type or column_number therefore matches any stored value for that
            ' column.
            If Not key.analysis_date.Equals(Date.MinValue) Then
                filter.Append(" AND analysis_date = #" & key.analysis_date.ToString("yyyy-MM-dd HH:mm:ss") & "# ")
            End If
            If key.fraction.Length > 0 Then
                filter.Append(" AND fraction = '" & key.fraction.Replace("'", "''") & "' ")
            End If
            If key.test_type.Length > 0 Then
                filter.Append(" AND test_type = '" & key.test_type.Replace("'", "''") & "' ")
            End If
            If key.column_number.Length > 0 Then
                filter.Append(" AND column_number = '" & key.column_number.Replace("'", "''") & "' ")
            End If
            ' The filter is set on dt_test's DefaultView and left there after the call, so other
            ' code reading that view sees it filtered.
            testView = targetRow.Table.DataSet.Tables("dt_test").DefaultView
            testView.RowFilter = filter.ToString
            If testView.Count > 0 Then
                ' When several tests match, the first row of the filtered view supplies the id.
                cachedTestId = CInt(testView(0)("test_id"))
            Else
                cachedTestId = -1
            End If
        End If
        Return cachedTestId
    End Function

    Public Function NeedFieldSample(ByVal eddRow As DataRow) As Boolean
        ' A field sample row is wanted only when both chain_of_custody and sampler are present.
        Return Not eddRow.IsNull("chain_of_custody") AndAlso Not eddRow.IsNull("sampler")
    End Function

    ''' <summary>
    ''' The DMR description wins when it is present and non-empty. Otherwise chemical_name is
    ''' returned, which may itself be DBNull.
    ''' </summary>
    Public Function GetParamDesc(ByVal eddRow As DataRow) As Object
        With eddRow
            If .IsNull("parameter_description_dmr") OrElse .Item("parameter_description_dmr").ToString.Length = 0 Then
                Return .Item("chemical_name")
            Else
                Return .Item("parameter_description_dmr")
            End If
        End With
    End Function

    ''' <summary>
    ''' Without an external_url, the row's own content passes through. With one, file_type on the
    ''' target is set to ".uri" and the content becomes the URL text encoded as Base64 from its
    ''' Encoding.Default bytes.
    ''' </summary>
    Public Function GetFileContent(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As Object
        If eddRow.IsNull("external_url") OrElse String.IsNullOrEmpty(eddRow.Item("external_url").ToString) Then
            Return eddRow.Item("content")
        Else
            targetRow.Item("file_type") = ".uri"
            Return System.Convert.ToBase64String(Encoding.Default.GetBytes(eddRow.Item("external_url").ToString))
        End If
    End Function

#Region " Small Dates "

    ''' <summary>
    ''' Each helper in this region reads one date column and drops seconds and fractions, so
    ''' 14:32:47.5 becomes 14:32:00. A null column gives Date.MinValue as a "no date" marker. A
    ''' value CDate cannot convert throws.
    ''' </summary>
    Public Function GetSmallSampleDate(ByVal eddRow As DataRow) As Date
        If eddRow.IsNull("sample_date") Then
            Return Date.MinValue
        Else
            Dim fullDate As Date = CDate(eddRow.Item("sample_date"))
            Dim smallDate As New Date(fullDate.Year, fullDate.Month, fullDate.Day, fullDate.Hour, fullDate.Minute, 0)
            Return smallDate
        End If
    End Function

    ''' <summary>
    ''' Used by GetResultTestID as the analysis date for field results, so test keys compare at
    ''' minute precision.
    ''' </summary>
    Public Function GetSmallResultDate(ByVal eddRow As DataRow) As Date
        If eddRow.IsNull("result_date") Then
            Return Date.MinValue
        Else
            Dim fullDate As Date = CDate(eddRow.Item("result_date"))
            Dim smallDate As New Date(fullDate.Year, fullDate.Month, fullDate.Day, fullDate.Hour, fullDate.Minute, 0)
            Return smallDate
        End If
    End Function

    Public Function GetSmallIssueDate(ByVal eddRow As DataRow) As Date
        If eddRow.IsNull("issue_date") Then
            Return Date.MinValue
        Else
            Dim fullDate As Date = CDate(eddRow.Item("issue_date"))
            Dim smallDate As New Date(fullDate.Year, fullDate.Month, fullDate.Day, fullDate.Hour, fullDate.Minute, 0)
            Return smallDate
        End If
    End Function

    Public Function GetSmallEffectiveDate(ByVal eddRow As DataRow) As Date
        If eddRow.IsNull("effective_date") Then
            Return Date.MinValue
        Else
            Dim fullDate As Date = CDate(eddRow.Item("effective_date"))
            Dim smallDate As New Date(fullDate.Year, fullDate.Month, fullDate.Day, fullDate.Hour, fullDate.Minute, 0)
            Return smallDate
        End If
    End Function

    Public Function GetSmallExpirationDate(ByVal eddRow As DataRow) As Date
        If eddRow.IsNull("expiration_date") Then
            Return Date.MinValue
        Else
            Dim fullDate As Date = CDate(eddRow.Item("expiration_date"))
            Dim smallDate As New Date(fullDate.Year, fullDate.Month, fullDate.Day, fullDate.Hour, fullDate.Minute, 0)
            Return smallDate
        End If
    End Function

    ''' <summary>
    ''' Used by GetResultTestID for lab results, where Date.MinValue drops the date clause from the
    ''' dt_test filter.
    ''' </summary>
    Public Function GetSmallAnalysisDate(ByVal eddRow As DataRow) As Date
        If eddRow.IsNull("analysis_date") Then
            Return Date.MinValue
        Else
            Dim fullDate As Date = CDate(eddRow.Item("analysis_date"))
            Dim smallDate As New Date(fullDate.Year, fullDate.Month, fullDate.Day, fullDate.Hour, fullDate.Minute, 0)
            Return smallDate
        End If
    End Function

    Public Function GetSmallLabReportReceiptDate(ByVal eddRow As DataRow) As Date
        If eddRow.IsNull("lab_report_receipt_date") Then
            Return Date.MinValue
        Else
            Dim fullDate As Date = CDate(eddRow.Item("lab_report_receipt_date"))
            Dim smallDate As New Date(fullDate.Year, fullDate.Month, fullDate.Day, fullDate.Hour, fullDate.Minute, 0)
            Return smallDate
        End If
    End Function

    Public Function GetSmallSentToLabDate(ByVal eddRow As DataRow) As Date
        If eddRow.IsNull("sent_to_lab_date") Then
            Return Date.MinValue
        Else
            Dim fullDate As Date = CDate(eddRow.Item("sent_to_lab_date"))
            Dim smallDate As New Date(fullDate.Year, fullDate.Month, fullDate.Day, fullDate.Hour, fullDate.Minute, 0)
            Return smallDate
        End If
    End Function

    Public Function GetSmallSampleReceiptDate(ByVal eddRow As DataRow) As Date
        If eddRow.IsNull("sample_receipt_date") Then
            Return Date.MinValue
        Else
            Dim fullDate As Date = CDate(eddRow.Item("sample_receipt_date"))
            Dim smallDate As New Date(fullDate.Year, fullDate.Month, fullDate.Day, fullDate.Hour, fullDate.Minute, 0)
            Return smallDate
        End If
    End Function

    Public Function GetSmallStartDate(ByVal eddRow As DataRow) As Date
        If eddRow.IsNull("start_date") Then
            Return Date.MinValue
        Else
            Dim fullDate As Date = CDate(eddRow.Item("start_date"))
            Dim smallDate As New Date(fullDate.Year, fullDate.Month, fullDate.Day, fullDate.Hour, fullDate.Minute, 0)
            Return smallDate
        End If
    End Function

    Public Function GetSmallEndDate(ByVal eddRow As DataRow) As Date
        If eddRow.IsNull("end_date") Then
            Return Date.MinValue
        Else
            Dim fullDate As Date = CDate(eddRow.Item("end_date"))
            Dim smallDate As New Date(fullDate.Year, fullDate.Month, fullDate.Day, fullDate.Hour, fullDate.Minute, 0)
            Return smallDate
        End If
    End Function

    Public Function GetSmallDrawingCheckDate(ByVal eddRow As DataRow) As Date
        If eddRow.IsNull("drawing_check_date") Then
            Return Date.MinValue
        Else
            Dim fullDate As Date = CDate(eddRow.Item("drawing_check_date"))
            Dim smallDate As New Date(fullDate.Year, fullDate.Month, fullDate.Day, fullDate.Hour, fullDate.Minute, 0)
            Return smallDate
        End If
    End Function

    Public Function GetSmallDrawingEditDate(ByVal eddRow As DataRow) As Date
        If eddRow.IsNull("drawing_edit_date") Then
            Return Date.MinValue
        Else
            Dim fullDate As Date = CDate(eddRow.Item("drawing_edit_date"))
            Dim smallDate As New Date(fullDate.Year, fullDate.Month, fullDate.Day, fullDate.Hour, fullDate.Minute, 0)
            Return smallDate
        End If
    End Function

    Public Function GetSmallLogDate(ByVal eddRow As DataRow) As Date
        If eddRow.IsNull("log_date") Then
            Return Date.MinValue
        Else
            Dim fullDate As Date = CDate(eddRow.Item("log_date"))
            Dim smallDate As New Date(fullDate.Year, fullDate.Month, fullDate.Day, fullDate.Hour, fullDate.Minute, 0)
            Return smallDate
        End If
    End Function

#End Region

#Region " Sample Delivery Groups "

    Public Function Populate_dt_sdg(ByVal eddRow As DataRow) As Boolean
        ' A sample delivery group row is created only when the source row names one.
        Return Not eddRow.IsNull("sample_delivery_group")
    End Function

#End Region

#Region " Open Files "

    ''' <summary>
    ''' dialog is late-bound, so these property names are resolved at run time on whatever dialog
    ''' object is passed. The RTF entry is appended after any filters already present, and the
    ''' dialog is kept in OpenDialog.
    ''' </summary>
    Public Overrides Sub SetupOpenFileDialog(ByVal dialog As Object, ByVal FormatName As String)
        dialog.Title = String.Format("Select {0} Data File", FormatName)
        dialog.MultiSelect = False
        dialog.Filter = dialog.Filter & "|Rich Text File (*.rtf)|*.rtf"
        dialog.FilterIndex = 0
        OpenDialog = dialog
    End Sub

    ''' <summary>
    ''' The loader is chosen by lower-cased extension. CSV files use a comma delimiter with double
    ''' quotes. Any extension not listed, such as .txt, goes to the default text loader for
    ''' tablename.
    ''' </summary>
    Public Overrides Function Open(ByVal filename As String, ByRef Efd As EddFormatDefinition, Optional ByVal tablename As String = "") As Boolean
        Dim result As Boolean = False
        ' isLoading stays True for the whole load. The Finally resets it even when a loader
        ' throws, in which case the exception still propagates and no result is returned.
        isLoading = True
        Try
            Dim extension As String = Path.GetExtension(filename).ToLower
            Select Case extension
                Case ".xls", ".xlsx"
                    result = EarthSoft.EDP.IO.ExcelFile.LoadWorkbook(filename, Efd)
                Case ".xml"
                    result = EarthSoft.EDP.IO.XmlFile.LoadFile(filename, Efd)
                Case ".csv"
                    result = EarthSoft.EDP.IO.TextFile.LoadFile(filename, Efd.GetTable(tablename), ","c, Chr(34))
                Case ".edd", ".zip"
                    result = EarthSoft.EDP.IO.ZipFile.LoadFile(filename, Efd)
                Case ".mdb"
                    result = EarthSoft.EDP.IO.MdbFile.LoadDatabase(filename, Efd)
                Case Else
                    result = EarthSoft.EDP.IO.TextFile.LoadFile(filename, Efd.GetTable(tablename))
            End Select
        Finally
            isLoading = False
        End Try
        Return result
    End Function

#End Region

#Region " Sample Collection Procedures "

    Public Function Populate_dt_collect_proc(ByVal eddRow As DataRow) As Boolean
        ' A collection procedure row is created only when coll_proc_code is set.
        Return Not eddRow.IsNull("coll_proc_code")
    End Function

#End Region

#Region " Sub-Units "

    ''' <summary>
    ''' Queries dt_subfacility for the connection's current facility on every call, with no cache.
    ''' The row is new when no stored subfacility has this code.
    ''' </summary>
    Public Function IsSubfacilityNew(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As Boolean
        Dim ds As New DataSet
        _formatDefinition.Package.Connection.Fill(ds, "dt_subfacility", _
            New SafeSqlString(String.Format("select * from dt_subfacility where facility_id={0} and subfacility_code='{1}'", _formatDefinition.Package.Connection.FacilityId, eddRow.Item("subfacility_code").ToString.Replace("'", "''"))))
        If ds.Tables("dt_subfacility").Rows.Count > 0 Then
            Return False
        Else
            Return True
        End If
    End Function

#End Region

#Region " Samples "

    Public Overloads Function IsSampleNew(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As Boolean
        Dim ds As New DataSet
        'Save ourselves a database call
        Dim sampleCode As String = eddRow.Item("sys_sample_code").ToString
        ' Rows.Find needs dbSamples to have a primary key on the sample code. A hit means the
        ' sample is already known to exist.
        Dim dr As DataRow = dbSamples.Rows.Find(sampleCode)
        If dr IsNot Nothing Then Return False

        Dim sampleQuery As String = String.Format("select sys_sample_code, sample_date from dt_sample " & _
            "where facility_id={0} and sys_sample_code='{1}'", _
            _formatDefinition.Package.Connection.FacilityId, _
            sampleCode.Replace("'", "''"))

        _formatDefinition.Package.Connection.Fill(ds, "dt_sample", New SafeSqlString(sampleQuery))
        If ds.Tables("dt_sample").Rows.Count > 0 Then
            ' Only codes found in the database are cached, together with their sample_date and in
            ' that column order. New samples are therefore queried again each time they are seen.
            dbSamples.Rows.Add(New Object() {sampleCode, ds.Tables("dt_sample").Rows(0)("sample_date")})
            Return False
        Else
            Return True
        End If
    End Function

#End Region

#Region " Sample Tasks "

    Public Function IsTaskNew(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As Boolean
        ' A row with no task_code reports "not new", so no task row is created for it.
        If eddRow.IsNull("task_code") Then
            Return False
        End If

        Dim task = eddRow.Item("task_code").ToString
        'Save ourselves a database call
        If dbTasks.Contains(task) Then
            Return False
        End If

        Dim ds As New DataSet()
        _formatDefinition.Package.Connection.Fill(ds, "dt_task", _
            New SafeSqlString(String.Format("select * from dt_task where facility_id={0} and task_code='{1}'", _formatDefinition.Package.Connection.FacilityId, task.Replace("'", "''"))))

        If ds.Tables("dt_task").Rows.Count > 0 Then
            ' As with samples, only tasks found in the database are remembered. Unknown codes are
            ' queried on every call.
            dbTasks.Add(task)
            Return False
        End If
        Return True
    End Function

#End Region

#Region " COC "

    ''' <summary>
    ''' Holds minimum and maximum northing and easting values exactly as given to the constructor.
    ''' </summary>
    Private Class BoundingBox
        Public northing_min As Double
        Public northing_max As Double
        Public easting_min As Double
        Public easting_max As Double
        Public Sub New(ByVal NorthingMin As Double, ByVal NorthingMax As Double, ByVal EastingMin As Double, ByVal EastingMax As Double)
            Me.northing_min = NorthingMin
            Me.northing_max = NorthingMax
            Me.easting_min = EastingMin
            Me.easting_max = EastingMax
        End Sub
    End Class
    ''' <summary>
    ''' Holds a minimum and maximum surface elevation as given to the constructor.
    ''' </summary>
    Private Class surfElevLimits
        Public surf_Elev_min As Double
        Public surf_Elev_max As Double
        Public Sub New(ByVal surfElevMin As Double, ByVal surfElevMax As Double)
            Me.surf_Elev_min = surfElevMin
            Me.surf_Elev_max = surfElevMax
        End Sub
    End Class
    ''' <summary>
    ''' cocCreateEnum is compared without regard to case. "coc_analysis" and "coc_only" both create
    ''' a chain-of-custody row, and empty or Nothing creates none.
    ''' </summary>
    Public Function COCCreate(ByVal eddRow As DataRow) As Boolean
        If Not String.IsNullOrEmpty(cocCreateEnum) Then
            Return (cocCreateEnum.ToLower.Equals("coc_analysis") OrElse cocCreateEnum.ToLower.Equals("coc_only"))
        End If
        Return False
    End Function
    ''' <summary>
    ''' Analysis rows are made only in "coc_analysis" mode, not in "coc_only".
    ''' </summary>
    Public Function COCAnalysisCreate(ByVal eddRow As DataRow) As Boolean
        If Not String.IsNullOrEmpty(cocCreateEnum) Then
            Return (cocCreateEnum.ToLower.Equals("coc_analysis"))
        End If
        Return False
    End Function
    Public Function COCAnalysisCreateMagMember(ByVal eddRow As DataRow) As Boolean
        If Not String.IsNullOrEmpty(cocCreateEnum) Then
            ' And, not AndAlso, is used, so all three null checks run. A member row needs cas_rn,
            ' total_or_dissolved and analytic_method all present, and the mode must be
            ' coc_analysis.
            If Not eddRow.IsNull("cas_rn") And Not eddRow.IsNull("total_or_dissolved") _
                  And Not eddRow.IsNull("analytic_method") Then
                Return (cocCreateEnum.ToLower.Equals("coc_analysis"))
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Starts from the schemaCOCId template and, for each configured indicator found in the
    ''' upper-cased template, replaces its {INDICATOR} token. Indicators are matched against
    ''' upper-case text, so only upper-case indicator strings can match.
    ''' </summary>
    Public Function CreateCOCId(ByVal sysLocCode As String, ByVal lab As String, ByVal sampler As String) As String
        Dim cocid As String = schemaCOCId
        For Each indicator In COCIdSettingsIndicators
            ' The test is made against the original template, not the partly filled id. Each
            ' replacement upper-cases the whole id first, so a value filled by one indicator is
            ' upper-cased by the next. For example, "coc-{loc}-{lab}" with "mw-1" and "lab1"
            ' becomes "COC-MW-1-lab1".
            If schemaCOCId.ToUpper.Contains(indicator) Then
                cocid = CreateCOCIDByIndicator(cocid, indicator, sysLocCode, lab, sampler)
            End If
        Next
        Return cocid
    End Function
    ''' <summary>
    ''' Fills one token and returns the id. Each branch that replaces calls ToUpper on the entire
    ''' id, so text outside the tokens ends up upper case.
    ''' </summary>
    Private Function CreateCOCIDByIndicator(ByVal COCId As String, ByVal Indicator As String, ByVal sysLocCode As String, ByVal lab As String, ByVal sampler As String) As String
        Select Case Indicator.ToUpper
            Case "DATETIME"
                Dim DateFormat As String = "yyyyMMdd-HHmm"
                ' When cocDate holds a format, the token becomes the current time in that format.
                ' Otherwise the Replace below removes the token, leaving nothing in its place.
                If cocDate.Equals(String.Empty) = False Then
                    DateFormat = cocDate
                    COCId = COCId.ToUpper.Replace("{DATETIME}", Date.Now.ToString(DateFormat))
                End If
                COCId = COCId.ToUpper.Replace("{DATETIME}", "")
            Case "SAMPLER"
                ' Only the General_Info and FieldSample sources fill the token. If no sampler
                ' is found, "{SAMPLER}" stays in the id.
                If samplerResource.Equals("General_Info") Then
                    If _formatDefinition.Tables.Contains("General_Info") Then
                        Dim GenInfoTbl As EddTable = TryCast(_formatDefinition.Tables("General_Info"), EddTable)
                        ' The first non-comment General_Info row with a sampler_1 value supplies
                        ' the sampler.
                        For Each f As DataRow In GenInfoTbl.Rows
                            If _formatDefinition.IsCommentRow(f) = False Then
                                If f.IsNull("sampler_1") = False Then
                                    COCId = COCId.ToUpper.Replace("{SAMPLER}", f.Item("sampler_1").ToString)
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                End If
                If samplerResource.Equals(FieldSample.TableName) Then
                    If _formatDefinition.Tables.Contains(FieldSample.TableName) Then
                        ' The loop does not read its rows. The sampler argument fills the token on
                        ' the first pass when it is non-empty, so nothing is filled when
                        ' FieldSample has no rows.
                        For Each f As DataRow In FieldSample.Rows
                            If String.IsNullOrEmpty(sampler) = False Then
                                COCId = COCId.ToUpper.Replace("{SAMPLER}", sampler)
                                Exit For
                            End If
                        Next
                    End If
                End If
            Case "LOC"
                ' The location always replaces the token. A Nothing or empty sysLocCode removes
                ' it.
                COCId = COCId.ToUpper.Replace("{LOC}", sysLocCode)
            Case "LAB"
                ' An empty lab leaves "{LAB}" in the id, and in that case the id is not
                ' upper-cased by this step.
                If String.IsNullOrEmpty(lab) = False Then
                    COCId = COCId.ToUpper.Replace("{LAB}", lab)
                End If
            Case Else
                'Do nothing
        End Select
        Return COCId
    End Function

#End Region


End Class
