' Column-change validation rules for the handler, one routine per rule, each reading the row in
' the event args and flagging or clearing one error code on one or more of its columns. Every rule
' calls AddError and RemoveError with the same column and code, so calling it again after an edit
' sets that flag from the row's current values. Most rules compare fields within the row. Others
' look up the submission's Subfacility, Task, Location, Well and BasicWell tables, the package's
' reference tables, or the database through the package connection. Codes confirmed in the
' database are kept in dbSubfacilities and dbSysLocCodes so a repeat check skips the query.
Imports EarthSoft.EDP
Imports System.Text.RegularExpressions

Partial Public Class WELVORAHandler
    Inherits EddCustomHandler


#Region "ERR"
    ''' <summary>
    ''' Requires sample_duration for the matrix codes held in err80MatrixCodes and clears the flag
    ''' for every other matrix or once a duration is entered.
    ''' </summary>
    Private Sub ERR80(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            ' The matrix code is upper-cased before the lookup, so a match depends on
            ' err80MatrixCodes holding the code in that form, unless its comparer ignores case.
            If .IsNull("sample_duration") AndAlso err80MatrixCodes.Contains(.Item("sample_matrix_code").ToString.ToUpperInvariant) Then
                AddError(e.Row, e.Row.Table.Columns("sample_duration"), EddErrors.Err110)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("sample_duration"), EddErrors.Err110)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Requires reference_point for well-like locations.
    ''' </summary>
    Private Sub ERR81(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            ' This is a substring test after upper-casing, so a loc_type such as "Wellhead" or "MW
            ' PZMTR" also makes the reference point required.
            If .IsNull("reference_point") AndAlso (.Item("loc_type").ToString.ToUpperInvariant.Contains("WELL") OrElse .Item("loc_type").ToString.ToUpperInvariant.Contains("PZMTR")) Then
                AddError(e.Row, .Table.Columns("reference_point"), EddErrors.Err103)
            Else
                RemoveError(e.Row, .Table.Columns("reference_point"), EddErrors.Err103)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Requires seal_adequate_yn once a tracer test is marked as conducted.
    ''' </summary>
    Private Sub ERR82(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            ' A null tracer_test_conducted_yn turns into empty text here, which never equals "Y",
            ' so no error is raised for it.
            If .IsNull("seal_adequate_yn") AndAlso .Item("tracer_test_conducted_yn").ToString.ToUpperInvariant = "Y" Then
                AddError(e.Row, e.Row.Table.Columns("seal_adequate_yn"), EddErrors.Err112)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("seal_adequate_yn"), EddErrors.Err112)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Flags both unit columns when the result and detection-limit units differ and no conversion
    ''' between them is known.
    ''' </summary>
    Private Sub ERR83(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            ' Units equal apart from case pass at once. Otherwise rt_unit_conversion_factor is
            ' searched in both directions, so one row from mg/L to ug/L also accepts ug/L against
            ' mg/L. Single quotes are doubled because the units go inside quoted filter literals.
            If Not .IsNull("result_unit") AndAlso Not .IsNull("detection_limit_unit") AndAlso _
                .Item("result_unit").ToString.ToUpperInvariant <> .Item("detection_limit_unit").ToString.ToUpperInvariant AndAlso _
                _formatDefinition.package.Tables("rt_unit_conversion_factor").Select(String.Format("reported_unit = '{0}' and target_unit = '{1}'", .Item("result_unit").ToString.Replace("'", "''"), .Item("detection_limit_unit").ToString.Replace("'", "''"))).Length = 0 AndAlso _
                _formatDefinition.package.Tables("rt_unit_conversion_factor").Select(String.Format("reported_unit = '{0}' and target_unit = '{1}'", .Item("detection_limit_unit").ToString.Replace("'", "''"), .Item("result_unit").ToString.Replace("'", "''"))).Length = 0 Then
                ' Both columns carry the same code, so the user sees the mismatch on whichever
                ' unit they edit, and the else branch clears both together.
                AddError(e.Row, e.Row.Table.Columns("result_unit"), EddErrors.Err113)
                AddError(e.Row, e.Row.Table.Columns("detection_limit_unit"), EddErrors.Err113)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("result_unit"), EddErrors.Err113)
                RemoveError(e.Row, e.Row.Table.Columns("detection_limit_unit"), EddErrors.Err113)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Requires vac_gauge_unit when either gauge reading is present.
    ''' </summary>
    Private Sub ERR84(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            ' Either reading alone is enough: an initial value with no final value still makes the
            ' unit required.
            If .IsNull("vac_gauge_unit") AndAlso (Not .IsNull("vac_gauge_initial") OrElse Not .IsNull("vac_gauge_final")) Then
                AddError(e.Row, e.Row.Table.Columns("vac_gauge_unit"), EddErrors.Err114)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("vac_gauge_unit"), EddErrors.Err114)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Latitude and longitude must not both be zero.
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Friend Sub ERR85(ByVal e As DataColumnChangeEventArgs)
        ' The error needs both values present and both parsing, in the current culture, to exactly
        ' zero. "0.0" and "0" raise it, while "0" with an unparseable longitude does not.
        Dim longitude As Double
        Dim latitude As Double
        With e.Row
            ' If the first TryParse fails, the And chain stops, so the longitude is not parsed and
            ' the row is treated as valid.
            If Not .IsNull("latitude") AndAlso Not .IsNull("longitude") AndAlso _
                    Double.TryParse(.Item("latitude").ToString, latitude) AndAlso latitude = 0 AndAlso _
                    Double.TryParse(.Item("longitude").ToString, longitude) AndAlso longitude = 0 Then
                AddError(e.Row, e.Row.Table.Columns("latitude"), EddErrors.Err61)
                AddError(e.Row, e.Row.Table.Columns("longitude"), EddErrors.Err61)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("latitude"), EddErrors.Err61)
                RemoveError(e.Row, e.Row.Table.Columns("longitude"), EddErrors.Err61)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Rejects any data_provider that appears in err86DataProviders, matched on its upper-cased
    ''' value.
    ''' </summary>
    Private Sub ERR86(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If Not .IsNull("data_provider") AndAlso _
                err86DataProviders.Contains(.Item("data_provider").ToString.ToUpperInvariant) Then
                AddError(e.Row, e.Row.Table.Columns("data_provider"), EddErrors.Err62)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("data_provider"), EddErrors.Err62)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Flags both depth columns when a depth unit is given but neither depth is.
    ''' </summary>
    Friend Sub ERR87(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            ' One depth alone satisfies the rule. Start 0 with end empty clears both flags,
            ' because only nulls count as missing.
            If .IsNull("start_depth") AndAlso .IsNull("end_depth") AndAlso Not .IsNull("depth_unit") Then
                AddError(e.Row, .Table.Columns("start_depth"), EddErrors.Err66)
                AddError(e.Row, .Table.Columns("end_depth"), EddErrors.Err66)
            Else
                RemoveError(e.Row, .Table.Columns("start_depth"), EddErrors.Err66)
                RemoveError(e.Row, .Table.Columns("end_depth"), EddErrors.Err66)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Makes observation_date required for the one coordinate system named below.
    ''' </summary>
    Friend Sub ERR88(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            ' The comparison is case-insensitive on the full text. ERR150 flags the same
            ' coordinate system on coord_sys_desc, so such a row can carry both errors.
            If .IsNull("observation_date") AndAlso _
                .Item("coord_sys_desc").ToString.ToUpperInvariant = "SP NAD 27 DE 0700" Then
                AddError(e.Row, .Table.Columns("observation_date"), EddErrors.Err104)
            Else
                RemoveError(e.Row, .Table.Columns("observation_date"), EddErrors.Err104)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Makes dry_indicator_yn required unless measurement_method is "NM". An empty method counts as
    ''' not "NM", so the indicator is required then too.
    ''' </summary>
    Private Sub ERR89(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If .IsNull("dry_indicator_yn") AndAlso .Item("measurement_method").ToString.ToUpperInvariant <> "NM" Then
                AddError(e.Row, e.Row.Table.Columns("dry_indicator_yn"), EddErrors.Err120)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("dry_indicator_yn"), EddErrors.Err120)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Makes water_level_depth required when the location is marked not dry ("N"). Any other value,
    ''' null included, leaves it optional.
    ''' </summary>
    Private Sub ERR90(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If .IsNull("water_level_depth") AndAlso .Item("dry_indicator_yn").ToString.ToUpperInvariant = "N" Then
                AddError(e.Row, e.Row.Table.Columns("water_level_depth"), EddErrors.Err119)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("water_level_depth"), EddErrors.Err119)
            End If
        End With
    End Sub

    ''' <summary>
    ''' The counterpart of ERR90 on the same column with its own code: a depth must not be given
    ''' when the location is marked dry ("Y").
    ''' </summary>
    Private Sub ERR91(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If Not .IsNull("water_level_depth") AndAlso .Item("dry_indicator_yn").ToString.ToUpperInvariant() = "Y" Then
                AddError(e.Row, e.Row.Table.Columns("water_level_depth"), EddErrors.Err122)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("water_level_depth"), EddErrors.Err122)
            End If
        End With
    End Sub

    ''' <summary>
    ''' With ERR89, a measurement_method of "NM" makes dry_indicator_yn forbidden, while any other
    ''' method makes it required.
    ''' </summary>
    Private Sub ERR92(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            ' The method comparison ignores case, so "nm" also counts as not measured.
            If Not .IsNull("dry_indicator_yn") AndAlso .Item("measurement_method").ToString.ToUpperInvariant = "NM" Then
                AddError(e.Row, e.Row.Table.Columns("dry_indicator_yn"), EddErrors.Err123)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("dry_indicator_yn"), EddErrors.Err123)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Under "NM" a water_level_depth must be empty. ERR91 raises a different code on the same
    ''' column for the dry case.
    ''' </summary>
    Private Sub ERR93(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If Not .IsNull("water_level_depth") AndAlso _
                .Item("measurement_method").ToString.ToUpperInvariant = "NM" Then
                AddError(e.Row, e.Row.Table.Columns("water_level_depth"), EddErrors.Err124)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("water_level_depth"), EddErrors.Err124)
            End If
        End With
    End Sub

    ''' <summary>
    ''' A remark is required whenever measurement_method is "NM", which is the only case where ERR92
    ''' and ERR93 forbid the measurement fields.
    ''' </summary>
    Private Sub ERR94(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If .IsNull("remark") AndAlso .Item("measurement_method").ToString.ToUpperInvariant = "NM" Then
                AddError(e.Row, e.Row.Table.Columns("remark"), EddErrors.Err125)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("remark"), EddErrors.Err125)
            End If
        End With
    End Sub

#End Region


    ''' <summary>
    ''' The parent_subfacility_code must not be the same as the subfacility_code in the same record
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ERR95(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            ' The order is: a self-reference fails at once; then the submission's Subfacility
            ' table; then the dbSubfacilities cache; then one database query. Without a connection
            ' only the self-reference is an error.
            If Not .IsNull("parent_subfacility_code") Then
                ' The self-reference test ignores case, so "SF-1" as parent of "sf-1" is an error.
                Dim parentSubfacCode = .Item("parent_subfacility_code").ToString
                If parentSubfacCode.ToUpperInvariant = .Item("subfacility_code").ToString.ToUpperInvariant Then
                    AddError(e.Row, e.Row.Table.Columns("parent_subfacility_code"), EddErrors.Err127)
                    Return
                End If
                ' Find needs a primary key on the Subfacility table and matches the code as
                ' written. A parent defined anywhere in this submission clears the error without
                ' using the database.
                Dim parentRow = Subfacility.Rows.Find(parentSubfacCode)
                If parentRow IsNot Nothing Then
                    RemoveError(e.Row, e.Row.Table.Columns("parent_subfacility_code"), EddErrors.Err127)
                    Return
                End If
                ' A code already in dbSubfacilities clears the error with no query.
                If Not dbSubfacilities.Contains(parentSubfacCode) AndAlso Not _formatDefinition.package.Connection Is Nothing Then
                    ' Single quotes are doubled to fit the SQL literal. Only whether the scalar
                    ' comes back as Nothing decides the outcome.
                    Dim dbCode = _formatDefinition.package.Connection.ExecuteScalar(String.Format("select subfacility_code from dt_subfacility where facility_id={0} and subfacility_code='{1}'", _formatDefinition.package.Connection.FacilityId, parentSubfacCode.Replace("'", "''")))
                    If dbCode Is Nothing Then
                        AddError(e.Row, e.Row.Table.Columns("parent_subfacility_code"), EddErrors.Err127)
                    Else
                        ' Only confirmed codes are cached. A code that is not found is queried
                        ' again on each later check.
                        dbSubfacilities.Add(parentSubfacCode)
                        RemoveError(e.Row, e.Row.Table.Columns("parent_subfacility_code"), EddErrors.Err127)
                    End If
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("parent_subfacility_code"), EddErrors.Err127)
                End If
            Else
                RemoveError(e.Row, e.Row.Table.Columns("parent_subfacility_code"), EddErrors.Err127)
            End If
        End With
    End Sub

    ''' <summary>
    ''' End sample measurement date must be a date to be greater than or equal to start sample measurement date
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ERR96(ByVal e As DataColumnChangeEventArgs)
        ' Both dates must be present and parse, or the error is cleared. Equal dates give
        ' CompareTo 0 and pass. An end one day before the start gives a negative result and flags
        ' end_measure_date.
        With e.Row
            Dim endMeasurementDate As Date
            Dim startMeasurementDate As Date
            If Not .IsNull("end_measure_date") AndAlso
                Not .IsNull("start_measure_date") AndAlso
                Date.TryParse(.Item("end_measure_date").ToString, endMeasurementDate) AndAlso
                Date.TryParse(.Item("start_measure_date").ToString, startMeasurementDate) AndAlso
                endMeasurementDate.CompareTo(startMeasurementDate) < 0 Then
                AddError(e.Row, e.Row.Table.Columns("end_measure_date"), EddErrors.Err129)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("end_measure_date"), EddErrors.Err129)
            End If
        End With
    End Sub

    Friend Sub ERR97(ByVal e As DataColumnChangeEventArgs)
        ' While isLoading is set, task references are not checked at all and any existing error
        ' 126 on task_code is left in place.
        If isLoading Then Return
        With e.Row
            ' The reference is checked only against the submission's Task table, with quotes
            ' doubled for the filter literal. An empty task_code clears the error.
            If Not .IsNull("task_code") AndAlso _
                Task.Select(String.Format("task_code='{0}'", .Item("task_code").ToString.Replace("'", "''"))).Length = 0 Then
                AddError(e.Row, e.Row.Table.Columns("task_code"), EddErrors.Err126)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("task_code"), EddErrors.Err126)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Start Depth must be less than or equal to End depth
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Friend Sub ERR100(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            ' Assigning Nothing to a Double gives 0, so a depth that fails to parse keeps the
            ' value 0 in the comparison below.
            Dim vEndDepth As Double = Nothing
            Dim vStartDepth As Double = Nothing
            Dim numStyle = Globalization.NumberStyles.Any
            Dim prov As IFormatProvider = Nothing
            ' NumberStyles.Any with a Nothing provider parses in the current culture and accepts
            ' signs, thousands separators, currency symbols and parentheses, so "1,000" reads as
            ' 1000 where the comma is the group separator.
            If Not (.Item("end_depth") Is DBNull.Value) Then Double.TryParse(CStr(.Item("end_depth")), numStyle, prov, vEndDepth)
            If Not (.Item("start_depth") Is DBNull.Value) Then Double.TryParse(CStr(.Item("start_depth")), numStyle, prov, vStartDepth)
            ' The test runs only when both cells are non-null. Start 10 with end 5 flags
            ' end_depth, and equal depths pass. If end is "abc" and start is 5, end stays 0 and
            ' the error is raised.
            If Not (.Item("start_depth") Is DBNull.Value) AndAlso _
                Not (.Item("end_depth") Is DBNull.Value) AndAlso _
                vEndDepth < vStartDepth Then

                AddError(e.Row, .Table.Columns("end_depth"), EddErrors.Err128)
            Else
                RemoveError(e.Row, .Table.Columns("end_depth"), EddErrors.Err128)
            End If
        End With
    End Sub

    ''' <summary>
    ''' If depth_to_top_of_screen and depth_to_bottom_of_screen are filled, Depth to Bottom of Screen must be greater than or equal Depth to Top of Screen
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Friend Sub ERR101(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            ' Same parsing scheme as ERR100: unparsed values stay 0 and the current culture
            ' applies.
            Dim depthTop As Double = Nothing
            Dim depthBottom As Double = Nothing
            Dim numStyle = Globalization.NumberStyles.Any
            Dim prov As IFormatProvider = Nothing
            ' Top 20 with bottom 15 flags depth_to_bottom_of_screen, while equal depths pass.
            If Not (.Item("depth_to_bottom_of_screen") Is DBNull.Value) Then Double.TryParse(CStr(.Item("depth_to_bottom_of_screen")), numStyle, prov, depthBottom)
            If Not (.Item("depth_to_top_of_screen") Is DBNull.Value) Then Double.TryParse(CStr(.Item("depth_to_top_of_screen")), numStyle, prov, depthTop)
            If Not (.Item("depth_to_top_of_screen") Is DBNull.Value) AndAlso _
                Not (.Item("depth_to_bottom_of_screen") Is DBNull.Value) AndAlso _
                depthBottom < depthTop Then

                AddError(e.Row, .Table.Columns("depth_to_bottom_of_screen"), EddErrors.Err130)
            Else
                RemoveError(e.Row, .Table.Columns("depth_to_bottom_of_screen"), EddErrors.Err130)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Flags coord_sys_desc whenever it equals this system, ignoring case, whatever else the row
    ''' holds.
    ''' </summary>
    Private Sub ERR150(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If .Item("coord_sys_desc").ToString.ToUpperInvariant() = "SP NAD 27 DE 0700" Then
                AddError(e.Row, e.Row.Table.Columns("coord_sys_desc"), EddErrors.Err186)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("coord_sys_desc"), EddErrors.Err186)
            End If
        End With
    End Sub

    ''' <summary>
    ''' If any records have a location Type of PZMTR or WELL they must have a sys_loc_code which matches a sys_loc_code in the dt_basic_well or dt_well table.
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ERR151(ByVal e As DataColumnChangeEventArgs)
        ' Any exception from the lookups below is caught and dropped, so the loc_type flag keeps
        ' whatever state it had before the call.
        With e.Row
            Try
                ' A null code becomes empty text here. Each branch below tests for null before
                ' using it.
                Dim locCode As String = .Item("sys_loc_code").ToString
                ' Location rows are validated directly. Rows of any other table only trigger a
                ' recheck of the matching Location row.
                If .Table.TableName = "Location_v5" Then
                    ' The type test is a substring match after upper-casing. Rows.Contains needs
                    ' primary keys on Well and BasicWell, and a key in either one satisfies the
                    ' rule.
                    If Not .IsNull("loc_type") AndAlso
                        Not .IsNull("sys_loc_code") AndAlso
                        (.Item("loc_type").ToString.ToUpperInvariant().Contains("PZMTR") OrElse .Item("loc_type").ToString.ToUpperInvariant().Contains("WELL")) AndAlso
                        Not Well.Rows.Contains(locCode) AndAlso
                        Not BasicWell.Rows.Contains(locCode) Then
                        AddError(e.Row, e.Row.Table.Columns("loc_type"), EddErrors.Err187)
                    Else
                        RemoveError(e.Row, e.Row.Table.Columns("loc_type"), EddErrors.Err187)
                    End If
                Else
                    ' update active record which referes to updating record
                    ' Well record contains key value of the row updaing
                    If Not .IsNull("sys_loc_code") Then
                        ' Synthetic change args for the Location row's loc_type let the same
                        ' routine run on that row. Adding a Well row for MW-1 then clears error
                        ' 187 on Location row MW-1. The rerun takes the first branch when the
                        ' Location table is named Location_v5.
                        Dim dr = Location.Rows.Find(locCode)
                        If dr IsNot Nothing Then
                            Dim locationChange = New DataColumnChangeEventArgs(dr, Location.Columns("loc_type"), dr.Item("loc_type"))
                            ERR151(locationChange)
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try
        End With
    End Sub
    ''' <summary>
    ''' The same check as ERR151, with the sender and DataRowChangeEventArgs signature of a
    ''' row-changed handler. For rows outside Location_v5 it hands off to ERR151 and never calls
    ''' itself.
    ''' </summary>
    Public Sub ERR151a(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        With e.Row
            Try
                Dim locCode As String = .Item("sys_loc_code").ToString
                If .Table.TableName = "Location_v5" Then
                    If Not .IsNull("loc_type") AndAlso
                        Not .IsNull("sys_loc_code") AndAlso
                        (.Item("loc_type").ToString.ToUpperInvariant().Contains("PZMTR") OrElse .Item("loc_type").ToString.ToUpperInvariant().Contains("WELL")) AndAlso
                        Not Well.Rows.Contains(locCode) AndAlso
                        Not BasicWell.Rows.Contains(locCode) Then
                        AddError(e.Row, e.Row.Table.Columns("loc_type"), EddErrors.Err187)
                    Else
                        RemoveError(e.Row, e.Row.Table.Columns("loc_type"), EddErrors.Err187)
                    End If
                Else
                    ' update active record which referes to updating record
                    ' Well record contains key value of the row updaing
                    If Not .IsNull("sys_loc_code") Then
                        Dim dr = Location.Rows.Find(locCode)
                        If dr IsNot Nothing Then
                            Dim locationChange = New DataColumnChangeEventArgs(dr, Location.Columns("loc_type"), dr.Item("loc_type"))
                            ERR151(locationChange)
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try
        End With
    End Sub

    ''' <summary>
    ''' Flags a Location Type that equals one of the following: BASEMENT, CRAWLSPACE, FIRSTFLOOR, IA, INDOOR, OUTDOOR, SUBSLAB, UPPER FLOOR, or VAPOR.
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Friend Sub ERR152(ByVal e As DataColumnChangeEventArgs)
        ' The list is built on each call and matched exactly as written, with no upper-casing.
        ' "BASEMENT" is flagged and "basement" is not. "UPPER FLOOR" must include its space.
        Dim locTypes As New List(Of String)(New String() _
            {"BASEMENT", "CRAWLSPACE", "FIRSTFLOOR", "IA", "INDOOR", "OUTDOOR", "SUBSLAB", "UPPER FLOOR", "VAPOR"})
        With e.Row
            If Not .IsNull("loc_type") AndAlso locTypes.Contains(.Item("loc_type").ToString) Then
                AddError(e.Row, e.Row.Table.Columns("loc_type"), EddErrors.Err188)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("loc_type"), EddErrors.Err188)
            End If
        End With
    End Sub

    ''' <summary>
    ''' If Location Type = "Generic Location" then required.
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Friend Sub ERR153(ByVal e As DataColumnChangeEventArgs)
        ' The error is raised whenever loc_type is "GENLOC", ignoring case, and cleared for any
        ' other type or a null.
        With e.Row
            If Not .IsNull("loc_type") AndAlso
                .Item("loc_type").ToString.ToUpperInvariant = "GENLOC" Then
                AddError(e.Row, .Table.Columns("loc_type"), EddErrors.Err189)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("loc_type"), EddErrors.Err189)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Surface elevation is required.
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Friend Sub ERR154(ByVal e As DataColumnChangeEventArgs)
        ' surf_elev is checked with no conditions: every row of a table with this column needs a
        ' value.
        With e.Row
            If .IsNull("surf_elev") Then
                AddError(e.Row, e.Row.Table.Columns("surf_elev"), EddErrors.Err190)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("surf_elev"), EddErrors.Err190)
            End If
        End With
    End Sub

    ''' <summary>
    ''' If sys_loc_code has a value and does not yet exist in the location data or the dt_location table, an error(155) is produced.
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Friend Sub ERR155(ByVal e As DataColumnChangeEventArgs)

        With e.Row
            Try
                ' The lookup order is the Location table of the submission, then the package's
                ' dt_location table for the current facility, then the dbSysLocCodes cache, then
                ' one database query. The final If below sets the flag, so the RemoveError calls
                ' before it do not change the outcome.
                If Not .IsNull("sys_loc_code") Then
                    ' The code stays an Object. It is used as the key in Find and Contains, and
                    ' its text is placed in the filter and query strings.
                    Dim locCode = .Item("sys_loc_code")
                    ' Find and Contains both need a primary key on the Location table. Contains
                    ' alone decides isInCache.
                    Dim locRow = Location.Rows.Find(locCode)
                    Dim isInCache = Location.Rows.Contains(locCode)
                    Dim isInDb As Boolean = False
                    If locRow IsNot Nothing Then
                        RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.Err191)
                    End If
                    ' With no connection, isInDb stays False, so the code must exist in the
                    ' Location table to pass.
                    If _formatDefinition.package.Connection IsNot Nothing Then
                        ' A match in the package's dt_location for the current facility_id counts
                        ' as found in the database with no query.
                        If _formatDefinition.package.Tables("dt_location").Select(String.Format("facility_id={0} and sys_loc_code='{1}'",
                                _formatDefinition.package.Connection.FacilityId, locCode.Replace("'", "''"))).Length = 0 Then
                            ' Only codes the query confirms are added to dbSysLocCodes. A miss
                            ' leaves isInDb False and is queried again next time.
                            If Not dbSysLocCodes.Contains(locCode) Then
                                Dim dbCode = _formatDefinition.package.Connection.ExecuteScalar(String.Format("select sys_loc_code from dt_location where facility_id={0} and sys_loc_code='{1}'", _formatDefinition.package.Connection.FacilityId, locCode.Replace("'", "''")))
                                If dbCode IsNot Nothing Then
                                    dbSysLocCodes.Add(locCode)
                                    isInDb = True
                                    RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.Err191)
                                End If
                            Else
                                isInDb = True
                                RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.Err191)
                            End If
                        Else
                            isInDb = True
                            RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.Err191)
                        End If
                    End If
                    ' Example: "MW-1" is absent from Location but the query returns it, so isInDb
                    ' is True and the error is cleared. If both lookups miss, error 191 is set.
                    If Not isInCache And Not isInDb Then
                        AddError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.Err191)
                    Else
                        RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.Err191)
                    End If
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.Err191)
                End If
            Catch ex As Exception
            End Try
        End With
    End Sub

    ''' <summary>
    ''' Sample type code must be FD if sys_sample_code contains DUP
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Friend Sub ERR156(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            ' The sample code test ignores case, so "SS-01-dup" counts. The type is compared as
            ' stored, so it must read exactly "FD". Both columns must be filled, or the error is
            ' cleared.
            If (Not .IsNull("sys_sample_code")) AndAlso (Not .IsNull("sample_type_code")) AndAlso (.Item("sys_sample_code").ToString.ToUpperInvariant.Contains("DUP")) AndAlso (Not .Item("sample_type_code") = "FD") Then
                AddError(e.Row, e.Row.Table.Columns("sample_type_code"), EddErrors.Err192)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("sample_type_code"), EddErrors.Err192)
            End If
        End With
    End Sub

    ''' <summary>
    ''' If sample_type_code = “N” (normal), then sample_matrix_code <> “W”
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Friend Sub ERR157(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            ' Both values are compared as stored without upper-casing, so only "W" paired with "N"
            ' flags sample_matrix_code.
            If (Not .IsNull("sample_matrix_code")) AndAlso .Item("sample_matrix_code") = "W" AndAlso (Not .IsNull("sample_type_code")) AndAlso .Item("sample_type_code") = "N" Then
                AddError(e.Row, e.Row.Table.Columns("sample_matrix_code"), EddErrors.Err193)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("sample_matrix_code"), EddErrors.Err193)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Subfacility_code must exist in dt_location or dt_subfacility
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Friend Sub ERR158(ByVal e As DataColumnChangeEventArgs)
        ' This uses the same layered lookup as ERR155, for subfacility_code. Codes found in the
        ' database go to the dbSubfacilities cache, not ERR155's dbSysLocCodes.
        With e.Row
            Try
                If Not .IsNull("subfacility_code") Then
                    Dim locCode = .Item("subfacility_code")
                    ' The first lookup uses the subfacility code as a key of the Location table,
                    ' not of Subfacility. A match there sets isInCache and clears the error
                    ' whatever the database says.
                    Dim locRow = Location.Rows.Find(locCode)
                    Dim isInCache = Location.Rows.Contains(locCode)
                    Dim isInDb As Boolean = False
                    If locRow IsNot Nothing Then
                        RemoveError(e.Row, e.Row.Table.Columns("subfacility_code"), EddErrors.Err32)
                    End If
                    If _formatDefinition.package.Connection IsNot Nothing Then
                        ' A match in the package's dt_subfacility for the current facility_id
                        ' counts as found with no query. Quotes are doubled for the filter
                        ' literal.
                        If _formatDefinition.package.Tables("dt_subfacility").Select(String.Format("facility_id={0} and subfacility_code='{1}'", _formatDefinition.package.Connection.FacilityId, locCode.Replace("'", "''"))).Length = 0 Then
                            If Not dbSubfacilities.Contains(locCode) Then
                                ' Only whether a value comes back is used, not the selected
                                ' column's value.
                                Dim dbCode = _formatDefinition.package.Connection.ExecuteScalar(String.Format("select sys_loc_code from dt_subfacility where facility_id={0} and subfacility_code='{1}'", _formatDefinition.package.Connection.FacilityId, locCode.Replace("'", "''")))
                                ' A miss adds the error here at once. The final decision below
                                ' adds it again unless the code was found in the Location table,
                                ' and in that case clears it.
                                If dbCode Is Nothing Then
                                    AddError(e.Row, e.Row.Table.Columns("subfacility_code"), EddErrors.Err32)
                                Else
                                    dbSubfacilities.Add(locCode)
                                    isInDb = True
                                    RemoveError(e.Row, e.Row.Table.Columns("subfacility_code"), EddErrors.Err32)
                                End If
                            Else
                                isInDb = True
                                RemoveError(e.Row, e.Row.Table.Columns("subfacility_code"), EddErrors.Err32)
                            End If
                        Else
                            isInDb = True
                            RemoveError(e.Row, e.Row.Table.Columns("subfacility_code"), EddErrors.Err32)
                        End If
                    End If
                    ' Example: code "SF-2" is absent from Location and dt_subfacility but the
                    ' query returns a row, so it is cached, isInDb is True and error 32 is
                    ' cleared.
                    If Not isInCache And Not isInDb Then
                        AddError(e.Row, e.Row.Table.Columns("subfacility_code"), EddErrors.Err32)
                    Else
                        RemoveError(e.Row, e.Row.Table.Columns("subfacility_code"), EddErrors.Err32)
                    End If
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("subfacility_code"), EddErrors.Err32)
                End If
            Catch ex As Exception
            End Try
        End With
    End Sub


End Class
