' Row-level validation rules for the WELVORAHandler custom handler. Each rule reads fields of one
' DataRow and calls AddError when its condition holds or RemoveError when it doesn't, for one
' EddErrors code on one column. Because of that pairing, running a rule again after an edit clears
' a flag that no longer applies. ERR01 is the exception: it rewrites values by zero-padding them
' instead of flagging. Several rules share handler state: isLoading and _skipUpdate, the cached
' sampleRow, the _Err parser, the coordinate and elevation bound lists, and reference tables read
' from _formatDefinition.Package.
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports EarthSoft.EDP
Imports EarthSoft.EDP.EddFormatDefinition
Imports EarthSoft.Common
Imports log4net

Partial Public Class WELVORAHandler
    Inherits EddCustomHandler

    'Tables


#Region "RelationValidation"
    ''' <summary>
    ''' Returns True when memberCode turns up as a group somewhere above this row in the
    ''' member_code/group_code chain. It climbs by looking for rows whose member_code equals this
    ''' row's group_code. For example, row A (member X, group Y) and row B (member Y, group X) give
    ''' CheckParentGroups(A, "X", 0) = True, because B is found as A's parent and B's group_code is
    ''' X.
    ''' </summary>
    Private Function CheckParentGroups(ByVal row As DataRow, ByVal memberCode As String, ByVal count As Integer) As Boolean
        ' Stops the climb once count passes 5, so a chain deeper than that, or a loop that never
        ' reaches memberCode, ends with False rather than recursing without end. A row without a
        ' group_code or member_code also ends the walk.
        If Not (count <= 5 AndAlso Not row.IsNull("group_code")) OrElse row.IsNull("member_code") Then Return False
        ' Single quotes are doubled so the value stays a valid literal in the Select filter
        ' expression.
        Dim psRows As DataRow() = row.Table.Select(String.Format("member_code='{0}'", row("group_code").ToString().Replace("'", "''")))

        For Each psRow As DataRow In psRows
            ' The Select filter follows the table's CaseSensitive setting, but this comparison is
            ' always case-insensitive because both sides are upper-cased. A True from any parent
            ' path ends the search at once.
            If psRow("group_code").ToString().ToUpper() = memberCode.ToUpper() OrElse CheckParentGroups(psRow, memberCode, count + 1) Then Return True

        Next

        Return False
    End Function

#End Region

#Region "ColumnValidations"

    ''' <summary>
    ''' Left-pads non-empty values with zeros while data is loading. Datum codes are padded to three
    ''' characters: "7" becomes "007". Other EddColumn columns are padded to their DefinedLength:
    ''' with a length of 5, "42" becomes "00042".
    ''' </summary>
    Private Sub ERR01(ByVal e As System.Data.DataColumnChangeEventArgs)
        With e.Row
            ' Runs only during loading and only when the value is non-empty. _skipUpdate is true
            ' only while this method is writing its own padded value, so the nested change that
            ' the write raises is ignored.
            If isLoading AndAlso Not _skipUpdate AndAlso Not .IsNull(e.Column.ColumnName) AndAlso Not .Item(e.Column.ColumnName).ToString().Length = 0 Then

                'Check For CommentRow
                'Comment row check
                If IsCommentRow(e.Row) Then
                    Exit Sub
                End If

                Dim value As String = .Item(e.Column.ColumnName).ToString()
                Dim parsedVal As Double

                Select Case e.Column.ColumnName.ToLower()
                    Case "horz_datum_code", "elev_datum_code"
                        ' Datum codes are padded only when they parse as a non-negative number
                        ' shorter than three characters, so text codes and negative numbers are
                        ' left as they are.
                        If value.Length < 3 AndAlso Double.TryParse(value, parsedVal) AndAlso parsedVal >= 0 Then
                            ' The write below raises the column-change events again; the flag
                            ' makes that nested pass skip the padding.
                            _skipUpdate = True
                            .Item(e.Column.ColumnName) = CreateZeros(3 - value.Length) & value
                            _skipUpdate = False
                        End If
                    Case Else
                        Dim defLength As Integer
                        ' Columns that aren't EddColumn have no defined length, so their values
                        ' are left unchanged. Padding here applies to any text, not only to
                        ' numbers.
                        If TypeOf (e.Column) Is EddColumn Then
                            defLength = CType(e.Column, EddColumn).DefinedLength

                            If value.Length < defLength Then
                                _skipUpdate = True
                                .Item(e.Column.ColumnName) = CreateZeros(defLength - value.Length) & value
                                _skipUpdate = False
                            End If
                        End If

                End Select

            End If
        End With
    End Sub

    ''' <summary>
    ''' Builds a string of length zeros, for example 3 gives "000". A zero or negative length
    ''' returns an empty string, so callers can pass a length difference without checking it first.
    ''' </summary>
    Private Function CreateZeros(ByVal length As Integer) As String
        If length < 1 Then Return String.Empty

        Dim res As String = "0"
        For i As Integer = 1 To length - 1
            res &= "0"
        Next

        Return res
    End Function

    Private Sub ERR02(ByVal e As System.Data.DataColumnChangeEventArgs)
        With e.Row
            ' A unit is required once any limit is given. Detection_limit_unit is flagged when it
            ' is null and at least one of method_detection_limit, reporting_detection_limit or
            ' quantitation_limit has a value.
            If .IsNull("detection_limit_unit") AndAlso (Not (.IsNull("method_detection_limit") AndAlso .IsNull("reporting_detection_limit")) OrElse Not .IsNull("quantitation_limit")) Then
                AddError(e.Row, e.Row.Table.Columns("detection_limit_unit"), EddErrors.InvalidData)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("detection_limit_unit"), EddErrors.InvalidData)
            End If
        End With
    End Sub

    Private Sub ERR02A(ByVal e As System.Data.DataColumnChangeEventArgs)
        With e.Row
            ' The class is built once and reused across calls. It matches any run of comma, pipe,
            ' caret, single quote or double quote characters in the changed column's text.
            Static forbiddenCharsRegex As New Regex("[,|\^\'\""]+")
            If Not .IsNull(e.Column) AndAlso forbiddenCharsRegex.IsMatch(.Item(e.Column).ToString) Then
                AddError(e.Row, e.Column, EddErrors.InvalidData)
            Else
                RemoveError(e.Row, e.Column, EddErrors.InvalidData)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Checks that the county and state pair named by the two column arguments exists in the
    ''' rt_county reference table, using county_code and state_code.
    ''' </summary>
    Private Sub ERR03(ByVal e As System.Data.DataColumnChangeEventArgs, ByVal countyName As String, ByVal stateName As String)
        With e.Row
            ' The county column's current error text is parsed into _Err. When _Err.Check reports
            ' an InvalidReference there, the lookup below is skipped and NoReferentialIntegrity is
            ' cleared instead.
            _Err.Parse(e.Row.GetColumnError(e.Row.Table.Columns(countyName)))
            If Not .IsNull(stateName) AndAlso Not .IsNull(countyName) AndAlso Not _Err.Check(EddErrors.InvalidReference) Then

                Dim rtTable As DataTable = _formatDefinition.Package.Tables("rt_county")
                Dim dv As New DataView(rtTable)

                Dim oldfilter As String = dv.RowFilter

                ' Both values are quote-escaped so a name containing an apostrophe still forms a
                ' valid RowFilter expression.
                dv.RowFilter = String.Format("county_code = '{0}' and state_code = '{1}'", e.Row(countyName).ToString().Replace("'", "''"), e.Row(stateName).ToString().Replace("'", "''"))
                ' ToTable copies only the rows that pass the filter, so a count of zero means no
                ' county row matches both codes.
                If dv.ToTable().Rows.Count <= 0 Then
                    AddError(e.Row, e.Row.Table.Columns(countyName), EddErrors.NoReferentialIntegrity)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns(countyName), EddErrors.NoReferentialIntegrity)
                End If

                dv.RowFilter = oldfilter
            Else
                RemoveError(e.Row, e.Row.Table.Columns(countyName), EddErrors.NoReferentialIntegrity)
            End If
        End With
    End Sub

    Private Sub ERR04(ByVal e As System.Data.DataColumnChangeEventArgs)
        With e.Row
            Dim x As Double
            ' A negative reporting_detection_limit is accepted when any of
            ' minimum_detectable_conc, counting_error, uncertainty or critical_value is present.
            ' For example, -0.5 with all four null is flagged, but -0.5 with an uncertainty value
            ' is cleared. A value that isn't numeric is never flagged.
            If Not .IsNull("reporting_detection_limit") AndAlso .IsNull("minimum_detectable_conc") AndAlso _
            .IsNull("counting_error") AndAlso .IsNull("uncertainty") AndAlso _
            .IsNull("critical_value") AndAlso Double.TryParse(.Item("reporting_detection_limit").ToString(), x) AndAlso _
            x < 0 Then
                AddError(e.Row, e.Row.Table.Columns("reporting_detection_limit"), EddErrors.NegativeValue)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("reporting_detection_limit"), EddErrors.NegativeValue)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Flags both coordinate columns as InvalidCoordinate when a point lies in none of the boxes in
    ''' CoordBounds.
    ''' </summary>
    Friend Sub ERR06(ByVal e As System.Data.DataColumnChangeEventArgs)
        With e.Row

            Dim xCoord As Double
            Dim yCoord As Double
            Dim xCol As String
            Dim yCol As String

            ' The three named tables hold their coordinates in easting/northing; any other table
            ' uses x_coord/y_coord.
            If e.Row.Table.TableName = Location.TableName Then
                xCol = "easting"
                yCol = "northing"
            ElseIf e.Row.Table.TableName = BasicLoc.TableName Then
                xCol = "easting"
                yCol = "northing"
            ElseIf e.Row.Table.TableName = VI_Locations.TableName Then
                xCol = "easting"
                yCol = "northing"
            Else
                xCol = "x_coord"
                yCol = "y_coord"
            End If


            ' The range test runs only for the one coord_sys_desc value given here, compared
            ' without regard to case, and only when both coordinates parse as numbers. Any other
            ' system, or a missing or non-numeric coordinate, clears the flags.
            If Not .IsNull(yCol) AndAlso Not .IsNull(xCol) AndAlso .Item("coord_sys_desc").ToString.ToUpper() = "SP NAD 83 DE 0700" AndAlso _
            Double.TryParse(.Item(yCol).ToString(), yCoord) AndAlso Double.TryParse(.Item(xCol).ToString(), xCoord) Then

                Dim isOutsideRange As Boolean = False

                ' A point at (0, 0) skips the box test and stays unflagged, as it does when
                ' CoordBounds is empty. For example, with a single box of northing 100–200 and
                ' easting 500–600, y = 150 and x = 700 fails, so both columns are flagged.
                If yCoord <> 0 OrElse xCoord <> 0 Then
                    For Each cBound As BoundingBox In Me.CoordBounds
                        ' The y value is tested against the northing bounds and x against the
                        ' easting bounds; one containing box is enough to clear the flag.
                        If Not (yCoord < cBound.northing_min OrElse yCoord > cBound.northing_max OrElse xCoord < cBound.easting_min OrElse xCoord > cBound.easting_max) Then
                            isOutsideRange = False
                            Exit For
                        Else
                            isOutsideRange = True
                        End If
                    Next
                End If

                If isOutsideRange Then
                    AddError(e.Row, e.Row.Table.Columns(yCol), EddErrors.InvalidCoordinate)
                    AddError(e.Row, e.Row.Table.Columns(xCol), EddErrors.InvalidCoordinate)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns(yCol), EddErrors.InvalidCoordinate)
                    RemoveError(e.Row, e.Row.Table.Columns(xCol), EddErrors.InvalidCoordinate)
                End If
            Else
                RemoveError(e.Row, e.Row.Table.Columns(yCol), EddErrors.InvalidCoordinate)
                RemoveError(e.Row, e.Row.Table.Columns(xCol), EddErrors.InvalidCoordinate)
            End If

        End With
    End Sub

    ''' <summary>
    ''' Flags surf_elev when it is numeric and lies outside every range in SurfElevBounds. A value
    ''' that falls inside any single range clears the flag, and an empty list never flags.
    ''' </summary>
    Friend Sub ERR06A(ByVal e As System.Data.DataColumnChangeEventArgs)
        With e.Row
            Dim surfElev As Double

            If Not .IsNull("surf_elev") AndAlso Double.TryParse(.Item("surf_elev").ToString(), surfElev) Then
                Dim isOutsideRange As Boolean = False
                ' A value of exactly 9999 bypasses the range test, so it is never flagged.
                If surfElev <> 9999 Then
                    For Each sBound As surfElevLimits In Me.SurfElevBounds
                        If Not (surfElev < sBound.surf_Elev_min OrElse surfElev > sBound.surf_Elev_max) Then
                            isOutsideRange = False
                            Exit For
                        Else
                            isOutsideRange = True
                        End If
                    Next
                End If

                If isOutsideRange Then
                    AddError(e.Row, e.Row.Table.Columns("surf_elev"), EddErrors.InvalidSampleElevation)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("surf_elev"), EddErrors.InvalidSampleElevation)
                End If
            Else
                RemoveError(e.Row, e.Row.Table.Columns("surf_elev"), EddErrors.InvalidSampleElevation)
            End If
        End With
    End Sub

    Private Sub ERR07(ByVal e As System.Data.DataColumnChangeEventArgs)
        ' End_depth counts as missing when it is null or its text is empty. The flag is set only
        ' when material_name has a value.
        If (e.Row.IsNull("end_depth") OrElse String.IsNullOrEmpty(e.Row.Item("end_depth").ToString())) And Not e.Row.IsNull("material_name") Then
            AddError(e.Row, e.Row.Table.Columns("end_depth"), EddErrors.NoReferentialIntegrity)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("end_depth"), EddErrors.NoReferentialIntegrity)
        End If
    End Sub

    ''' <summary>
    ''' Flags date_field when it falls earlier than the sample_date of the parent row reached
    ''' through relation. For example, a date one day before sample_date is flagged, and the same
    ''' day is cleared.
    ''' </summary>
    Private Sub ERR08(ByVal e As System.Data.DataColumnChangeEventArgs, ByVal date_field As String, ByVal relation As EddRelation)
        ' With no rows in the relation's parent table there is no parent to compare against, so
        ' any DateConflict already on the row stays as it is.
        If relation.ParentTable.Rows.Count <= 0 Then Exit Sub

        With e.Row
            Try
                ' sampleRow caches the last parent row found. It is looked up again only when the
                ' cached row's sys_sample_code differs from this row's, which avoids a parent
                ' lookup for each of many rows that share a sample. A DBNull sys_sample_code never
                ' equals the cached string, so it always triggers a new lookup.
                If sampleRow Is Nothing OrElse Not sampleRow.Item("sys_sample_code").ToString().Equals(.Item("sys_sample_code")) Then
                    sampleRow = relation.GetParentRow(e.Row)
                    ' When no parent is found, the method returns and any DateConflict already on
                    ' date_field stays unchanged.
                    If sampleRow Is Nothing Then
                        Exit Sub
                    End If
                End If

                ' Both dates must be present. If CDate can't convert either value, the exception
                ' is caught and the flag is left as it was.
                If (.Item(date_field) IsNot System.DBNull.Value) AndAlso (sampleRow("sample_date") IsNot System.DBNull.Value) AndAlso CDate(.Item(date_field)) < CDate(sampleRow("sample_date")) Then
                    AddError(e.Row, .Table.Columns(date_field), EddErrors.DateConflict)
                Else
                    RemoveError(e.Row, .Table.Columns(date_field), EddErrors.DateConflict)
                End If
            Catch ex As Exception

            End Try

        End With
    End Sub

    ''' <summary>
    ''' Same date check as ERR08, but made within one row: analysis_date must not come before
    ''' sample_date. A conversion failure likewise leaves the flag as it was.
    ''' </summary>
    Friend Sub ERR08ForBasicChem(ByVal e As System.Data.DataColumnChangeEventArgs)
        With e.Row
            Try
                ' check result date
                If (.Item("sample_date") IsNot System.DBNull.Value) AndAlso (.Item("analysis_date") IsNot System.DBNull.Value) AndAlso CDate(.Item("analysis_date")) < CDate(.Item("sample_date")) Then
                    AddError(e.Row, .Table.Columns("analysis_date"), EddErrors.DateConflict)
                Else
                    RemoveError(e.Row, .Table.Columns("analysis_date"), EddErrors.DateConflict)
                End If

            Catch ex As Exception

            End Try

        End With
    End Sub

    Private Sub ERR09(ByVal e As System.Data.DataColumnChangeEventArgs)

        With e.Row

            Dim eastingValue As Double, northingValue As Double

            ' Remark_1 becomes required when easting or northing parses to exactly zero. For
            ' example, easting "0" with northing "4500" and no remark gives IncorrectReporting.
            ' Unparseable or null coordinates don't count as zero.
            If .IsNull("remark_1") AndAlso _
                ((Not .IsNull("easting") AndAlso Double.TryParse(.Item("easting").ToString(), eastingValue) AndAlso eastingValue = 0) OrElse _
                (Not .IsNull("northing") AndAlso Double.TryParse(.Item("northing").ToString(), northingValue) AndAlso northingValue = 0)) Then

                AddError(e.Row, e.Row.Table.Columns("remark_1"), EddErrors.IncorrectReporting)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("remark_1"), EddErrors.IncorrectReporting)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Same pattern as ERR09 for elevation: a surf_elev that parses to exactly zero requires
    ''' remark_1, and the flag code is IncorrectLocationElevZero.
    ''' </summary>
    Private Sub ERR09a(ByVal e As System.Data.DataColumnChangeEventArgs)
        With e.Row
            Dim surfelev As Double
            If .IsNull("remark_1") AndAlso (Not .IsNull("surf_elev") AndAlso Double.TryParse(.Item("surf_elev").ToString(), surfelev) AndAlso surfelev = 0) Then
                AddError(e.Row, e.Row.Table.Columns("remark_1"), EddErrors.IncorrectLocationElevZero)

            Else
                RemoveError(e.Row, e.Row.Table.Columns("remark_1"), EddErrors.IncorrectLocationElevZero)
            End If
        End With
    End Sub

    Private Sub ERR10(ByVal e As System.Data.DataColumnChangeEventArgs)
        With e.Row
            Dim surf_elev As Double
            If Not .IsNull("surf_elev") AndAlso Double.TryParse(.Item("surf_elev").ToString(), surf_elev) Then

                ' Any numeric surf_elev other than 9999 requires all four elevation detail
                ' columns, and each missing one is flagged on its own. For 9999, or a null or
                ' non-numeric elevation, all four flags are cleared.
                If surf_elev <> 9999 Then
                    If .IsNull("elev_collect_method_code") Then
                        AddError(e.Row, e.Row.Table.Columns("elev_collect_method_code"), EddErrors.DependentFieldsMissing)
                    Else
                        RemoveError(e.Row, e.Row.Table.Columns("elev_collect_method_code"), EddErrors.DependentFieldsMissing)
                    End If

                    If .IsNull("elev_accuracy_value") Then
                        AddError(e.Row, e.Row.Table.Columns("elev_accuracy_value"), EddErrors.DependentFieldsMissing)
                    Else
                        RemoveError(e.Row, e.Row.Table.Columns("elev_accuracy_value"), EddErrors.DependentFieldsMissing)
                    End If

                    If .IsNull("elev_accuracy_unit") Then
                        AddError(e.Row, e.Row.Table.Columns("elev_accuracy_unit"), EddErrors.DependentFieldsMissing)
                    Else
                        RemoveError(e.Row, e.Row.Table.Columns("elev_accuracy_unit"), EddErrors.DependentFieldsMissing)
                    End If

                    If .IsNull("elev_datum_code") Then
                        AddError(e.Row, e.Row.Table.Columns("elev_datum_code"), EddErrors.DependentFieldsMissing)
                    Else
                        RemoveError(e.Row, e.Row.Table.Columns("elev_datum_code"), EddErrors.DependentFieldsMissing)
                    End If

                Else
                    RemoveError(e.Row, e.Row.Table.Columns("elev_collect_method_code"), EddErrors.DependentFieldsMissing)
                    RemoveError(e.Row, e.Row.Table.Columns("elev_accuracy_value"), EddErrors.DependentFieldsMissing)
                    RemoveError(e.Row, e.Row.Table.Columns("elev_accuracy_unit"), EddErrors.DependentFieldsMissing)
                    RemoveError(e.Row, e.Row.Table.Columns("elev_datum_code"), EddErrors.DependentFieldsMissing)
                End If
            Else
                RemoveError(e.Row, e.Row.Table.Columns("elev_collect_method_code"), EddErrors.DependentFieldsMissing)
                RemoveError(e.Row, e.Row.Table.Columns("elev_accuracy_value"), EddErrors.DependentFieldsMissing)
                RemoveError(e.Row, e.Row.Table.Columns("elev_accuracy_unit"), EddErrors.DependentFieldsMissing)
                RemoveError(e.Row, e.Row.Table.Columns("elev_datum_code"), EddErrors.DependentFieldsMissing)
            End If
        End With
    End Sub

    Private Sub ERR11(ByVal e As System.Data.DataColumnChangeEventArgs)
        With e.Row

            ' Depth data is required for matrices SO, WG, WO and WS with sample type N or FD.
            Dim matrixCode As String = .Item("sample_matrix_code").ToString.ToUpper
            Dim sampleTypeCode As String = .Item("sample_type_code").ToString.ToUpper

            ' Codes are upper-cased before comparison, so "so" and "fd" match too. A null code
            ' becomes an empty string, matches nothing, and clears all three depth flags.
            If (matrixCode = "SO" OrElse matrixCode = "WG" OrElse matrixCode = "WO" OrElse matrixCode = "WS") AndAlso (sampleTypeCode = "N" OrElse sampleTypeCode = "FD") Then
                If .IsNull("start_depth") Then
                    AddError(e.Row, e.Row.Table.Columns("start_depth"), EddErrors.MissingDepthData)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("start_depth"), EddErrors.MissingDepthData)
                End If

                If .IsNull("end_depth") Then
                    AddError(e.Row, e.Row.Table.Columns("end_depth"), EddErrors.MissingDepthData)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("end_depth"), EddErrors.MissingDepthData)
                End If

                If .IsNull("depth_unit") Then
                    AddError(e.Row, e.Row.Table.Columns("depth_unit"), EddErrors.MissingDepthData)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("depth_unit"), EddErrors.MissingDepthData)
                End If
            Else
                RemoveError(e.Row, e.Row.Table.Columns("start_depth"), EddErrors.MissingDepthData)
                RemoveError(e.Row, e.Row.Table.Columns("end_depth"), EddErrors.MissingDepthData)
                RemoveError(e.Row, e.Row.Table.Columns("depth_unit"), EddErrors.MissingDepthData)
            End If
        End With
    End Sub

    Private Sub ERR12(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            ' Any case of "Y" in validated_yn makes validation_level required; a null validated_yn
            ' reads as empty text and never requires it.
            If .IsNull("validation_level") AndAlso .Item("validated_yn").ToString.ToUpper = "Y" Then
                AddError(e.Row, e.Row.Table.Columns("validation_level"), EddErrors.RequiredDataMissing)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("validation_level"), EddErrors.RequiredDataMissing)
            End If
        End With
    End Sub

    Private Sub ERR13(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            ' A result_unit is required only once a result_value is present.
            If .IsNull("result_unit") AndAlso Not .IsNull("result_value") Then
                AddError(e.Row, e.Row.Table.Columns("result_unit"), EddErrors.MissingUnits)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("result_unit"), EddErrors.MissingUnits)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Flags reportable_result when another line in the same table has the same sys_sample_code,
    ''' fraction, cas_rn and lab_anl_method_name and is also reportable. Only rows with
    ''' result_type_code "trg" and reportable_result "yes", in any case, are checked.
    ''' </summary>
    Private Sub ERR14(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If Not .IsNull("sys_sample_code") AndAlso Not .IsNull("fraction") AndAlso Not .IsNull("cas_rn") _
                AndAlso .Item("result_type_code").ToString.ToLower = "trg" AndAlso .Item("reportable_result").ToString.ToLower = "yes" Then

                'Comment row check
                If IsCommentRow(e.Row) Then
                    ' For a comment row the method returns before adding or removing anything, so
                    ' an existing RecordAlreadyExists flag stays.
                    Exit Sub
                End If

                ' The line<>'{3}' term excludes this row from its own search. How 'Yes' and the
                ' other literals compare in case depends on the table's CaseSensitive setting.
                Dim rows As DataRow() = .Table.Select( _
                    String.Format("sys_sample_code='{0}' and fraction='{1}' and cas_rn='{2}' and line<>'{3}' and reportable_result='Yes' and lab_anl_method_name='{4}'", _
                    .Item("sys_sample_code").ToString.Replace("'", "''"), .Item("fraction").ToString.Replace("'", "''"), .Item("cas_rn").ToString.Replace("'", "''"), .Item("line").ToString, .Item("lab_anl_method_name").ToString.Replace("'", "''")))
                ' Only this row is flagged here; the matching row gets its own flag when the check
                ' runs for it.
                If rows.Length > 0 Then
                    AddError(e.Row, e.Row.Table.Columns("reportable_result"), EddErrors.RecordAlreadyExists)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("reportable_result"), EddErrors.RecordAlreadyExists)
                End If
            Else
                RemoveError(e.Row, e.Row.Table.Columns("reportable_result"), EddErrors.RecordAlreadyExists)
            End If
        End With
    End Sub

    Private Sub ERR15(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            ' Diameter_unit is required when either inner_diameter or outer_diameter has a value.
            If .IsNull("diameter_unit") AndAlso (Not .IsNull("inner_diameter") OrElse Not .IsNull("outer_diameter")) Then
                AddError(e.Row, e.Row.Table.Columns("diameter_unit"), EddErrors.MissingDiameterUnit)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("diameter_unit"), EddErrors.MissingDiameterUnit)
            End If
        End With
    End Sub

    ''' <summary>
    ''' General rule: unitCol is flagged as RequiredDataMissing when valColumn has a value and
    ''' unitCol is null, so callers can reuse it for any value/unit pair.
    ''' </summary>
    Private Sub ERR16(ByVal e As DataColumnChangeEventArgs, ByVal valColumn As String, ByVal unitCol As String)
        With e.Row
            If .IsNull(unitCol) AndAlso Not .IsNull(valColumn) Then
                AddError(e.Row, e.Row.Table.Columns(unitCol), EddErrors.RequiredDataMissing)
            Else
                RemoveError(e.Row, e.Row.Table.Columns(unitCol), EddErrors.RequiredDataMissing)
            End If
        End With
    End Sub

    Private Sub ERR17(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            Dim easting As Double, northing As Double
            Dim elongitude As Double, elatitude As Double
            ' The check runs when at least one of easting, northing, longitude or latitude is
            ' present. When all four are null, nothing is added or removed, so any earlier
            ' RemarkRequired stays.
            If Not (.IsNull("easting") AndAlso .IsNull("northing") AndAlso .IsNull("longitude")) OrElse Not .IsNull("latitude") Then
                ' A remark is required only when a projected coordinate and a geographic
                ' coordinate are both zero. For example, easting 0 with latitude 0 and no remark
                ' is flagged, while easting 0 with non-zero longitude and latitude is cleared.
                If .IsNull("remark_1") AndAlso ((Not .IsNull("easting") AndAlso Double.TryParse(.Item("easting").ToString(), easting) AndAlso easting = 0) OrElse (Not .IsNull("northing") AndAlso Double.TryParse(.Item("northing").ToString(), northing) AndAlso northing = 0)) AndAlso _
                ((Not .IsNull("longitude") AndAlso Double.TryParse(.Item("longitude").ToString(), elongitude) AndAlso elongitude = 0) OrElse (Not .IsNull("latitude") AndAlso Double.TryParse(.Item("latitude").ToString(), elatitude) AndAlso elatitude = 0)) Then
                    AddError(e.Row, e.Row.Table.Columns("remark_1"), EddErrors.RemarkRequired)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("remark_1"), EddErrors.RemarkRequired)
                End If
            End If

        End With
    End Sub

    Friend Sub ERR18(ByVal e As System.Data.DataColumnChangeEventArgs)
        With e.Row
            ' Each branch clears the other branch's code, so at most one of the two flags is set.
            ' A "TIC" result without a retention time flags tic_retention_time; a retention time
            ' on any other result type flags result_type_code.
            If .IsNull("tic_retention_time") AndAlso .Item("result_type_code").ToString.ToUpper = "TIC" Then
                RemoveError(e.Row, e.Row.Table.Columns("result_type_code"), EddErrors.InconsistentData)
                AddError(e.Row, e.Row.Table.Columns("tic_retention_time"), EddErrors.ConditionalData)
            ElseIf Not .IsNull("tic_retention_time") AndAlso Not .IsNull("result_type_code") AndAlso .Item("result_type_code").ToString.ToUpper <> "TIC" Then
                RemoveError(e.Row, e.Row.Table.Columns("tic_retention_time"), EddErrors.ConditionalData)
                AddError(e.Row, e.Row.Table.Columns("result_type_code"), EddErrors.InconsistentData)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("tic_retention_time"), EddErrors.ConditionalData)
                RemoveError(e.Row, e.Row.Table.Columns("result_type_code"), EddErrors.InconsistentData)
            End If
        End With

    End Sub

    Friend Sub ERR19(ByVal e As System.Data.DataColumnChangeEventArgs)
        With e.Row

            Dim sampleTypeCode = .Item("sample_type_code").ToString().ToUpperInvariant()

            ' Sys_loc_code is required only for sample types N and SCR, in any case. Other types,
            ' or a missing type, clear KeyConflict.
            If .IsNull("sys_loc_code") AndAlso Not .IsNull("sample_type_code") AndAlso sampleTypeCode.Length > 0 AndAlso _
                (.Item("sample_type_code").ToString.ToUpper = "N" Or .Item("sample_type_code").ToString.ToUpper = "SCR") Then
                AddError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.KeyConflict)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.KeyConflict)
            End If
        End With

    End Sub

    ''' <summary>
    ''' Row-change handler: each sample row must have at least one child row through
    ''' samplesToTestResults, and the flag is set on the whole row, not on a column. Detached rows
    ''' are ignored.
    ''' </summary>
    Public Sub ERR20(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        If e.Row.RowState = DataRowState.Detached Then Exit Sub
        ' When TestResultQC has no rows at all, missing children are not reported.
        If TestResultQC.Rows.Count = 0 Then
            RemoveError(e.Row, EddErrors.MissingChildRecords)
        Else
            ' Rows with a null first column and comment rows are exempt from the child check.
            If e.Row.IsNull(0) OrElse IsCommentRow(e.Row) Then
                RemoveError(e.Row, EddErrors.MissingChildRecords)
            Else
                'Check if has Qc Child 
                Dim rows As DataRow() = samplesToTestResults.GetChildRows(e.Row)
                If rows.Length > 0 Then
                    RemoveError(e.Row, EddErrors.MissingChildRecords)
                Else
                    AddError(e.Row, EddErrors.MissingChildRecords)
                End If
            End If
        End If
    End Sub

    Friend Sub ERR21(ByVal e As System.Data.DataColumnChangeEventArgs)
        With e.Row

            If Not .IsNull("sample_type_code") Then
                'If sample type needs parent_sample but there is no parent_sample, then create an error
                Dim rtSampleType As DataRow = _formatDefinition.Package.Tables("rt_sample_type").Rows.Find(.Item("sample_type_code").ToString())
                ' Needs_parent_sample is read from the rt_sample_type row found by primary key. A
                ' "Y" with no parent_sample_code sets MissingParentSample, and a sample type
                ' missing from that table clears it.
                If rtSampleType IsNot Nothing AndAlso (.IsNull("parent_sample_code") AndAlso rtSampleType("needs_parent_sample").ToString().ToUpperInvariant = "Y") Then
                    AddError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.MissingParentSample)
                ElseIf rtSampleType IsNot Nothing AndAlso (Not .IsNull("parent_sample_code") AndAlso rtSampleType("needs_parent_sample").ToString().ToUpperInvariant = "N") Then
                    AddError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.MissingParentSample)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.MissingParentSample)
                End If
            Else
                RemoveError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.MissingParentSample)
            End If

        End With
    End Sub

    ''' <summary>
    ''' Requires parent_sample_code when sample_type_code is in the sampleTypeCode_for_ERR21 list,
    ''' and reports ParentSampleRequired instead of MissingParentSample.
    ''' </summary>
    Friend Sub ERR21removed(ByVal e As System.Data.DataColumnChangeEventArgs)
        With e.Row

            If .Item("parent_sample_code") Is System.DBNull.Value AndAlso .Item("sample_type_code") IsNot System.DBNull.Value _
                AndAlso sampleTypeCode_for_ERR21.Contains(.Item("sample_type_code").ToUpper()) Then
                AddError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.ParentSampleRequired)
            Else
                'normal case
                RemoveError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.ParentSampleRequired)
            End If

        End With
    End Sub


    Friend Sub ERR22(ByVal e As System.Data.DataColumnChangeEventArgs)
        With e.Row

            ' A detect_flag of "Y" on a TRG or TIC result needs a result_value. For example,
            ' detect_flag "y", result_type_code "tic" and a null result_value give
            ' MissingResultValue on detect_flag.
            If Not .IsNull("detect_flag") AndAlso Utilities.String.ToUpper(.Item("detect_flag")) = "Y" AndAlso .IsNull("result_value") AndAlso Not .IsNull("result_type_code") AndAlso _
                (Utilities.String.ToUpper(.Item("result_type_code")) = "TRG" Or Utilities.String.ToUpper(.Item("result_type_code")) = "TIC") Then

                AddError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.MissingResultValue)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.MissingResultValue)
            End If
        End With
    End Sub

    Friend Sub ERR23(ByVal e As System.Data.DataColumnChangeEventArgs)
        With e.Row

            'When Result_Type_Code is TRG, TIC or SC and Detect_Flag is N, a Reporting_Detection_Limit is required.
            Dim result_type_code As String = String.Empty

            ' A null result_type_code leaves the empty string, which matches none of TRG, TIC or
            ' SC, so the flag is cleared.
            If Not .IsNull("result_type_code") Then
                result_type_code = Utilities.String.ToUpper(.Item("result_type_code").ToString())
            End If

            If Not .IsNull("detect_flag") AndAlso Utilities.String.ToUpper(.Item("detect_flag")) = "N" AndAlso _
                (result_type_code = "TRG" OrElse result_type_code = "TIC" OrElse result_type_code = "SC") AndAlso .IsNull("reporting_detection_limit") Then
                AddError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.ReportingLimitRequired)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.ReportingLimitRequired)
            End If
        End With
    End Sub

#End Region


End Class
