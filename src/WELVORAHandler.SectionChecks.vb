' Column-level validation for a custom EDD handler. Each Check routine is shaped as a
' DataColumnChangeEventHandler: it lower-cases the changed column's name and sends the event to
' the numbered ERR rule routines, or to VerifyQualifiers, that depend on that column. A column
' that feeds several rules calls them one after another, and the same rule is often listed under
' each column it reads, so editing any of those columns re-runs it. PopulateState fills a row's
' state code from the package's rt_county table, and the shared skipStatePopulate flag keeps it
' from running again while it writes.
Option Strict Off
Option Explicit On

Imports System.Xml.Serialization
Imports EarthSoft.Common.ExceptionTools
Imports EarthSoft.Common.NetTools
Imports EarthSoft.Common.NumericTools
Imports EarthSoft.Common.LogTools
Imports EarthSoft.EDP

Partial Public Class WELVORAHandler
    Inherits EddCustomHandler

    Private FirstTestKey As EddCustomHandler.TestAlternateKey

    ''' <summary>
    ''' Copies the state code of the row's county from rt_county into the row. Location,
    ''' VI_Locations and BasicLoc rows use loc_county_code and loc_state_code; rows of any other
    ''' table use county and state.
    ''' </summary>
    Private Sub PopulateState(ByVal e As DataColumnChangeEventArgs)

        ' The flag is True only while this routine is writing the state column, so a call made
        ' during that write ends here.
        If skipStatePopulate Then Exit Sub
        Dim r As DataRow = e.Row
        Dim countyField, stateCodeField As String
        If e.Row.Table.TableName = Location.TableName Then
            countyField = "loc_county_code"
            stateCodeField = "loc_state_code"
        ElseIf e.Row.Table.TableName = VI_Locations.TableName Then
            countyField = "loc_county_code"
            stateCodeField = "loc_state_code"
        ElseIf e.Row.Table.TableName = BasicLoc.TableName Then
            countyField = "loc_county_code"
            stateCodeField = "loc_state_code"
        Else
            countyField = "county"
            stateCodeField = "state"
        End If
        ' It leaves the state untouched when the county is null or empty, or when the package has
        ' no rt_county table.
        If r.IsNull(countyField) OrElse r(countyField).ToString.Length <= 0 OrElse (Not _formatDefinition.package.Tables.Contains("rt_county")) Then Exit Sub

        Dim rtcounty As DataTable
        rtcounty = _formatDefinition.package.Tables("rt_county")
        ' Single quotes are doubled for the DataTable.Select filter, so a county code of O'B
        ' becomes the literal 'O''B' and cannot end the string early.
        Dim row() As DataRow = rtcounty.Select(String.Format("county_code='{0}'", r(countyField).ToString.Replace("'", "''")))
        ' With no match the state keeps its old value. With several matches the first returned row
        ' supplies state_code.
        If row.Length > 0 Then
            ' Assigning a DataRow column raises column-change events on the same row. The flag
            ' makes any nested PopulateState return before it looks up the county again.
            skipStatePopulate = True
            r(stateCodeField) = row(0)("state_code")
            skipStatePopulate = False
        End If
    End Sub


    ''' <summary>
    ''' Only a change to sys_loc_code is checked here. Because the name is lower-cased, the match
    ''' ignores case.
    ''' </summary>
    Private Sub CheckLocationParameter(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "sys_loc_code"
                ERR55(e)
        End Select
    End Sub

    Private Sub CheckMonitorReport(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
    End Sub

    Private Sub GroupMember_ColumnChanged(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Dim col As String = e.Column.ColumnName.ToLower
        Select Case col

        End Select
    End Sub

    Private Sub Task_ColumnChanged(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "task_code"
                ERR55(e)
        End Select
    End Sub
    ''' <summary>
    ''' ERR40 receives the names of both columns in a value/unit pair. A change to either diameter
    ''' or diameter_unit therefore re-checks the pair.
    ''' </summary>
    Private Sub CheckDrillActivity(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "diameter", "diameter_unit"
                ERR40(e, "diameter", "diameter_unit")
            Case "sys_loc_code"
                ERR55(e)
            Case "start_depth", "end_depth"
                ERR100(e)
        End Select
    End Sub

    Private Sub CheckDownholePoint(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "sys_loc_code"
                ERR55(e)
        End Select
    End Sub

    ''' <summary>
    ''' material_name is grouped with the depth columns, so changing it re-runs ERR07 and ERR100
    ''' just as a depth change does.
    ''' </summary>
    Private Sub CheckLithology(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "sys_loc_code"
                ERR55(e)
            Case "start_depth", "end_depth", "material_name"
                ERR07(e)
                ERR100(e)
        End Select
    End Sub

    ''' <summary>
    ''' well_status is paired with both abandonment_date (ERR42) and
    ''' datum_collection_method_code/top_casing_elev (ERR43). Editing either side of each pair
    ''' re-runs the rule. The three depth columns all feed ERR35.
    ''' </summary>
    Private Sub CheckWell(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "abandonment_date"
                ERR42(e)
            Case "datum_collection_method_code"
                ERR43(e)
            Case "depth_of_well", "depth_measure_method", "depth_unit"
                ERR35(e)
            Case "stickup_height", "stickup_unit"
                ERR40(e, "stickup_height", "stickup_unit")
            Case "sump_length", "sump_unit"
                ERR40(e, "sump_length", "sump_unit")
            Case "sys_loc_code"
                ERR55(e)
                ERR151(e)
            Case "top_casing_elev"
                ERR43(e)
            Case "well_status"
                ERR42(e)
                ERR43(e)
        End Select
    End Sub

    ''' <summary>
    ''' ERR41 runs both for depth and segment changes and for sys_loc_code. Changing the location
    ''' therefore re-checks the construction segments as well as the key.
    ''' </summary>
    Private Sub CheckWellConstruction(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "diameter_unit", "outer_diameter", "inner_diameter"
                ERR15(e)
            Case "slot_size", "slot_size_unit"
                ERR16(e, "slot_size", "slot_size_unit")
            Case "end_depth", "start_depth", "segment_type"
                ERR41(e)
                ERR100(e)
            Case "sys_loc_code"
                ERR55(e)
                ERR41(e)
            Case "thickness", "thickness_unit"
                ERR16(e, "thickness", "thickness_unit")
        End Select
    End Sub

    ''' <summary>
    ''' geo_sample_code and sample_date both trigger ERR37, and each measured value is checked
    ''' together with its unit column through ERR16.
    ''' </summary>
    Private Sub CheckGeologySamples(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "geo_sample_code"
                ERR37(e)
                ERR55(e)
            Case "organic_carbon", "organic_carbon_unit"
                ERR16(e, "organic_carbon", "organic_carbon_unit")
            Case "k", "k_unit"
                ERR16(e, "k", "k_unit")
            Case "rel_density", "density_unit"
                ERR16(e, "rel_density", "density_unit")
            Case "sample_date"
                ERR37(e)
            Case "sys_loc_code"
                ERR55(e)
        End Select
    End Sub

    ''' <summary>
    ''' Depth changes run four checks in order: ERR31, ERR34, ERR87 and ERR100. Qualifier changes go
    ''' to VerifyQualifiers rather than to a numbered rule.
    ''' </summary>
    Private Sub CheckFieldSamples(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "depth_unit"
                ERR31(e)
                ERR87(e)
            Case "result_date"
                ERR37(e)
            Case "sample_matrix_code"
                ERR34(e)
            Case "start_depth", "end_depth"
                ERR31(e)
                ERR34(e)
                ERR87(e)
                ERR100(e)
            Case "sys_loc_code"
                ERR55(e)
                ERR19(e)
            Case "sys_sample_code"
                ERR37(e)
                ERR55(e)
            Case "qualifier"
                VerifyQualifiers(e)
            Case "parent_sample_code"
                ERR46(e)
            Case "sample_type_code"
                ERR46(e)
                ERR52(e)
            Case "sample_method"
                ERR52(e)
            Case "task_code"

        End Select
    End Sub
    ''' <summary>
    ''' In this section the key checked by ERR55 is chain_of_custody, not a location or sample code.
    ''' </summary>
    Private Sub CheckCOC(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "chain_of_custody"
                ERR55(e)
        End Select
    End Sub

    Private Sub CheckSampleParameter(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "sys_sample_code"
                ERR55(e)
        End Select
    End Sub

    ''' <summary>
    ''' Seven reading columns feed ERR33. The water level depth, elevation and dry indicator also
    ''' run ERR90, ERR89, ERR91, ERR92 and ERR93. measurement_method shares ERR89, ERR92 and ERR93
    ''' and adds ERR94, which a remark change also triggers.
    ''' </summary>
    Private Sub CheckWaterLevel(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "corrected_depth", "corrected_elev", "measured_depth_of_well", "depth_unit", "lnapl_depth", "dnapl_depth", _
                "historical_reference_elev"
                ERR33(e)

            Case "sys_loc_code"
                ERR55(e)
                ERR155(e)
            Case "water_level_depth", "water_level_elev", "dry_indicator_yn"
                ERR33(e)
                ERR90(e)
                ERR89(e)
                ERR91(e)
                ERR92(e)
                ERR93(e)
            Case "measurement_method"
                ERR89(e)
                ERR92(e)
                ERR93(e)
                ERR94(e)
            Case "remark"
                ERR94(e)

        End Select
    End Sub

    ''' <summary>
    ''' Changing either the start or the end measurement date runs ERR96.
    ''' </summary>
    Private Sub CheckExtractionInjectionWells(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "end_measure_date", "start_measure_date"
                ERR96(e)
            Case "sys_loc_code"
                ERR55(e)
        End Select
    End Sub

    Private Sub CheckSoilGas(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower

            Case "sys_loc_code"
                ERR55(e)
        End Select
    End Sub
    ''' <summary>
    ''' Follows CheckFieldSamples column for column, except that sys_loc_code runs only ERR55 here
    ''' and there are no parent, sample type or method cases.
    ''' </summary>
    Private Sub CheckFieldResults(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "depth_unit"
                ERR31(e)
                ERR87(e)
            Case "result_date"
                ERR37(e)
            Case "sample_matrix_code"
                ERR34(e)

            Case "start_depth", "end_depth"
                ERR31(e)
                ERR34(e)
                ERR87(e)
                ERR100(e)
            Case "sys_loc_code"
                ERR55(e)
            Case "sys_sample_code"
                ERR37(e)
                ERR55(e)
            Case "qualifier"
                VerifyQualifiers(e)
            Case "task_code"

        End Select
    End Sub

    ''' <summary>
    ''' The widest fan-out in the file. A change to sample_type_code runs twelve rules in a fixed
    ''' order, and sys_loc_code runs six.
    ''' </summary>
    Private Sub CheckSample(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "parent_sample_code"
                ERR21(e)

                ERR56(e)

            Case "sys_loc_code"
                ERR19(e)
                ERR53(e)
                ERR55(e)
                ERR57(e)
                ERR75(e)
                ' ERR49 is the only call in the file that receives a table, Location, besides the
                ' event.
                ERR49(e, Location)

            Case "sample_date"
                ERR37(e)
            Case "sample_matrix_code"
                ERR11(e)

                ERR47(e)
                ERR48(e)
                ERR157(e)
            Case "sample_source"
                ERR50(e)
                ERR51(e)
            Case "sample_method"
                ERR52(e)
            Case "sample_type_code"
                ERR11(e)
                ERR19(e)
                ERR21(e)
                ERR47(e)
                ERR48(e)
                ERR50(e)
                ERR51(e)
                ERR52(e)
                ERR53(e)
                ERR75(e)
                ERR156(e)
                ERR157(e)
            ' A depth unit change is checked through the same rules as the depth values, so ERR11,
            ' ERR31 and ERR100 see the value and unit columns together.
            Case "start_depth", "end_depth", "depth_unit"
                ERR11(e)
                ERR31(e)
                ERR100(e)
            Case "sys_sample_code"
                ERR57(e)
                ERR56(e)
                ERR55(e)
                ERR37(e)
                ERR156(e)
            Case "task_code"

        End Select
    End Sub

End Class
