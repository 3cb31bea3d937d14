Imports EarthSoft.EDP.Checks
Imports EarthSoft.EDP

Partial Public Class WELVORAHandler
    Inherits EarthSoft.EDP.EddCustomHandler

#Region "Class level fields"

#Region "Table pointers (class level)"
#End Region
#Region "Checker objects"
#End Region
#Region "Error code constants"
#End Region
#Region "Other class-level settings"
    '
    ' Indicates whether lookup fields are populated in interactive
    ' mode
    ' 
    '
    ' Used in multi-field checks and the index increment checks
    ' for recording the error state of a table row
    '
    '
    ' Indicates whether coordinate conversion will be attempted
    ' automatically when a coordinate check fails.
    '
#End Region
#End Region

#Region "Datachecks Start here"


#Region "EFD 105: VI_Building_Inspection"
    Private Sub CheckVI_Building_Inspection(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        ' Column names are lowercased, so every Case label must be written in lowercase to match.
        Select Case e.Column.ColumnName.ToLower()
            Case "foundation_depth", "foundation_depth_unit" ' ERR16
                ERR16(e, "foundation_depth", "foundation_depth_unit")
            Case "foundation_wall_thickness", "foundation_floor_thickness", "foundation_thickness_unit" 'ERR39
                ERR39(e)
            Case "building_code" 'ERR72, ERR55
                ERR72(e)
                ERR55(e)
        End Select
    End Sub
#End Region

#Region "EFD 123: VI_Locations"
    Private Sub CheckVI_Locations(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower()
            Case "easting", "northing" 'ERR06, ERR09, ERR17, ERR38
                ERR06(e)
                ERR09(e)
                ERR17(e)
                ERR38(e)
                ' Conversion on easting or northing changes depends on _DoConversion.
                If _DoConversion Then ConvertCoord(e)
            Case "longitude", "latitude", _
                 "alt_identifier", "alt_coord_type_code" ' ERR17, ERR85, ERR38, ERR159, ERR77
                ERR17(e)
                ERR85(e)
                ERR38(e)
                ERR159(e)
                ERR77(e)
                If _DoConversion Then ConvertCoord(e)
            Case "coord_sys_desc" 'ERR06, ERR88, ERR150
                ERR06(e)
                ERR88(e)
                ERR150(e)
                ' Like the other coordinate cases, a coord_sys_desc change calls ConvertCoord
                ' only when _DoConversion is set.
                If _DoConversion Then ConvertCoord(e)
            Case "data_provider" 'ERR86
                ERR86(e)
            Case "loc_type" 'ERR78
                ERR78(e)
            Case "sys_loc_code" 'ERR55, ERR78
                ERR55(e)
                ERR78(e)
            Case "building_code" ' ERR72
                ERR72(e)
            Case "loc_county_code" 'REQ_520
                PopulateState(e)
        End Select
    End Sub
#End Region

#Region "EFD 124: VI_Outdoor_Locations"
    Private Sub CheckVI_Outdoor_Locations(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower()
            Case "building_code" ' ERR72, ERR55
                ERR72(e)
                ERR55(e)
            Case "building_loc_type_code" 'ERR79
                ERR79(e)
            Case "sys_loc_code" ' ERR55, ERR71
                ERR55(e)
                ERR71(e)
        End Select
    End Sub
#End Region

#Region "EFD 125: VI_Building_Parameters"
    Private Sub CheckVI_Building_Parameters(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower()
            Case "building_code" ' ERR72, ERR55
                ERR72(e)
                ERR55(e)
        End Select
    End Sub
#End Region


#Region "EFD 126: VI_Samples"
    Private Sub CheckVI_Samples(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower()
            Case "parent_sample_code" 'ERR56, ERR46
                ERR56(e)
                ERR46(e)
            Case "purge_pid", "purge_pid_unit" 'ERR40
                ERR40(e, "purge_pid", "purge_pid_unit")
            Case "sample_duration" ' ERR40, ERR80
                ERR40(e, "sample_duration", "sample_duration_unit")
                ERR80(e)
            Case "sample_duration_unit" 'ERR40
                ERR40(e, "sample_duration", "sample_duration_unit")
            Case "sample_matrix_code" ' ERR47, ERR80, ERR157
                ERR47(e)
                ERR80(e)
                ERR157(e)
            Case "sample_source" ' ERR50, ERR51
                ERR50(e)
                ERR51(e)
            Case "sample_type_code" ' ERR19, ERR21, ERR47, ERR48, ERR50, ERR51, ERR53, ERR75, ERR156, ERR157, ERR52
                ERR19(e)
                ERR21(e)
                ERR47(e)
                ERR48(e)
                ERR50(e)
                ERR51(e)
                ERR53(e)
                ERR75(e)
                ERR156(e)
                ERR157(e)
                ERR52(e)
            Case "sample_method" 'ERR52
                ERR52(e)
            Case "sys_loc_code" 'ERR19, ERR55, ERR57, ERR75, ERR160, ERR49
                ERR19(e)
                ERR55(e)
                ERR57(e)
                ERR75(e)
                ERR160(e)
                ' Checks sys_loc_code against the VI_Locations table held by this class.
                ERR49(e, VI_Locations)
            Case "sys_sample_code" 'ERR37, ERR55, ERR56, ERR57, ERR156
                ERR37(e)
                ERR55(e)
                ERR56(e)
                ERR57(e)
                ERR156(e)
            Case "tracer_test_conducted_yn"  'ERR82
                ERR82(e)
            Case "vac_gauge_initial", "vac_gauge_final", "vac_gauge_unit" 'ERR84
                ERR84(e)
            Case "start_depth", "end_depth", "depth_unit" 'ERR11, ERR31
                ERR11(e)
                ERR31(e)
        End Select
    End Sub
#End Region

#Region "EFD 139: VI_TestResultsQC"
    Private Sub CheckVI_TestResultsQC(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower()
            Case "analysis_date" 'ERR08, ERR64
                ' ERR08 and ERR64 use the samples-to-test-results relation to reach the parent
                ' sample row.
                ERR08(e, e.Column.ColumnName, viSamplesToTestResults)
                ERR64(e, viSamplesToTestResults)
            Case "analysis_location", "lab_name_code", "qc_level", "lab_sample_id", _
                "lab_matrix_code", "dilution_factor" 'ERR25
                ERR25(e)
            Case "cas_rn" 'ERR14
                ERR14(e)
            Case "chemical_name"
                PopulateCasRn(e)
            Case "counting_error"
                ERR04(e)
                ERR32(e)
                ERR65(e)
            Case "critical_value", _
                "minimum_detectable_conc"
                ERR04(e)
                ERR65(e)
            Case "detect_flag" 'ERR62, ERR23, ERR26, ERR63, ERR65, ERR66, ERR67, ERR68, ERR74, ERR301
                ERR62(e)
                ERR23(e)
                ERR26(e)
                ERR63(e)
                ERR65(e)
                ERR66(e)
                ERR67(e)
                ERR68(e)
                ERR74(e)
                ERR301(e)
            Case "detection_limit_unit"
                ERR02(e)
                ERR61(e)
            Case "final_volume", "final_volume_unit" 'ERR40
                ERR40(e, "final_volume", "final_volume_unit")
            Case "fraction" ' ERR14
                ERR14(e)
            Case "interpreted_qualifiers" 'ERR65, ERR66, ERR67, ERR74
                ERR65(e)
                ERR66(e)
                ERR67(e)
                ERR74(e)
                VerifyQualifiers(e)
            Case "lab_anl_method_name" 'ERR14
                ERR14(e)
            Case "lab_qualifiers" 'ERR67, ERR68, ERR74
                ERR67(e)
                ERR68(e)
                ERR74(e)
            Case "method_detection_limit" 'ERR02, ERR61
                ERR02(e)
                ERR61(e)
            Case "prep_date" ' ERR64, ERR73, ERR530
                ERR64(e, viSamplesToTestResults)
                ERR73(e)
                ERR530(e)
            Case "prep_method" ' ERR73, ERR530
                ERR73(e)
                ERR530(e)
            Case "quantitation_limit" 'ERR02, ERR61
                ERR02(e)
                ERR61(e)
            Case "reporting_detection_limit" 'ERR02, ERR23, ERR61
                ERR02(e)
                ERR23(e)
                ERR61(e)
            Case "reportable_result" 'ERR14
                ERR14(e)
            Case "result_type_code" ' ERR18, ERR23, ERR710
                ERR18(e)
                ERR23(e)
                ERR710(e)
            Case "result_value" 'ERR40, ERR26, ERR62, ERR63
                ERR40(e, "result_value", "result_unit")
                ERR26(e)
                ERR62(e)
                ERR63(e)
            Case "result_unit"
                ERR40(e, "result_value", "result_unit")
            Case "subsample_amount", "subsample_amount_unit"
                ERR40(e, "subsample_amount", "subsample_amount_unit")
            Case "sys_sample_code" 'ERR14, ERR55, ERR64
                ERR14(e)
                ERR55(e)
                ERR64(e, viSamplesToTestResults)
            Case "tic_retention_time" 'ERR18, ERR710
                ERR18(e)
                ERR710(e)
            Case "uncertainty"  ''ERR65
                ERR65(e)
            Case "validator_qualifiers" 'ERR67, ERR68, ERR74, ERR301
                ERR67(e)
                ERR68(e)
                ERR74(e)
                ERR301(e)
            Case "validated_yn" ' ERR12, ERR60, ERR67, ERR68, ERR74, ERR301
                ERR12(e)
                ERR60(e)
                ERR67(e)
                ERR68(e)
                ERR74(e)
                ERR301(e)
            Case "validation_level" ''ERR12, ERR60
                ERR12(e)
                ERR60(e)
        End Select
    End Sub
#End Region

#Region "EFD 140: VI_Batches"
    Private Sub CheckVI_Batches(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower()
            Case "sys_sample_code"
                '
                ' check ERR55 (referential integrity to VI_Samples)
                '
                ERR55(e)
        End Select
    End Sub

    ''' <summary>
    ''' Adds error 65 to a batch row that has all six key fields but no matching VI_TestResultsQC
    ''' row. If any key field is null the error is cleared.
    ''' </summary>
    Private Sub VI_Batch_RowChanged(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)
        Dim row As DataRow = e.Row
        ' Detached rows are not yet in a table, so they are not checked.
        If e.Row.RowState = DataRowState.Detached Then Exit Sub
        If Not row.IsNull("sys_sample_code") AndAlso Not row.IsNull("lab_anl_method_name") AndAlso _
            Not row.IsNull("analysis_date") AndAlso Not row.IsNull("fraction") AndAlso _
                Not row.IsNull("test_type") AndAlso Not row.IsNull("column_number") Then
            Dim criteria As String
            '
            ' create the criteria
            '
            criteria = String.Format(TEST_CRITERIA, row("sys_sample_code").ToString.Replace("'", "''"), _
                                     row("lab_anl_method_name").ToString.Replace("'", "''"), _
                                     row("analysis_date").ToString.Replace("'", "''"), _
                                     row("fraction").ToString.Replace("'", "''"), _
                                     row("test_type").ToString.Replace("'", "''"), _
                                     row("column_number").ToString.Replace("'", "''"))
            '
            ' don't check rows "commented out" in this way
            '
            For Each prefix As String In _formatDefinition.CommentIndicator
                ' A row whose sys_sample_code starts with a comment prefix exits here, before
                ' either AddError or RemoveError runs.
                If row("sys_sample_code").ToString.StartsWith(prefix) Then
                    Exit Sub
                End If
            Next
            ' Any single match on all six keys is enough to clear the error.
            If VI_TestResultsQC.Select(criteria).Length > 0 Then
                RemoveError(e.Row, EddErrors.Err65)
            Else
                AddError(e.Row, EddErrors.Err65)
            End If
        Else
            '
            ' no error if any of the key fields are missing
            '
            RemoveError(e.Row, EddErrors.Err65)
        End If
    End Sub
#End Region

#End Region

#Region "Routine Datacheck validation procedures"

    ''' <summary>
    ''' Runs the shared qualifier check, then always removes error 69 from the changed column, so
    ''' this path never leaves error 69 set.
    ''' </summary>
    Private Sub VerifyQualifiers(ByVal e As DataColumnChangeEventArgs)
        resultChecker.VerifyQualifiers(e)
        '
        ' 061820: leave the check in, but always remove
        ' the error...
        '
        RemoveError(e.Row, e.Column, EddErrors.Err69)
    End Sub


#End Region

#Region "Special Checks(Setting defaults)"


    ''' <summary>
    ''' Fills cas_rn from rt_analyte only when PerformLookup is on, chemical_name is set and cas_rn
    ''' is null. An existing cas_rn is never overwritten, and no match leaves the row as it was.
    ''' </summary>
    Private Sub PopulateCasRn(ByVal e As System.Data.DataColumnChangeEventArgs)
        '
        ' this one is triggered when
        ' 1) in interactive mode
        ' 2) when the chemical name is populated, but casrn is missing.  
        '
        Dim row As DataRow = e.Row
        If PerformLookup Then
            '
            ' Standard chemical name lookup
            '
            If row.IsNull("chemical_name") = False AndAlso row.IsNull("cas_rn") Then
                '
                ' Store a reference to the Analytes table in the DataSet
                '
                Dim AnalyteTable As DataTable = _formatDefinition.package.Tables("rt_analyte")

                '
                ' Perform a lookup for the cas_rn by chemical name
                '
                Dim qr() As DataRow
                ' Single quotes are doubled so a name with an apostrophe still forms a valid
                ' Select filter.
                qr = AnalyteTable.Select(String.Format("chemical_name='{0}'", row("chemical_name").ToString.Replace("'", "''")))
                ' When several rt_analyte rows share the chemical name, the first returned row
                ' supplies cas_rn.
                If qr.Length > 0 Then
                    ' 
                    ' populate cas_rn
                    '
                    PerformLookup = False
                    row("cas_rn") = qr(0).Item("cas_rn")
                    PerformLookup = True
                End If
            End If
        End If
    End Sub



#End Region

#Region "General error checking, validation, and association routines"

#Region "EFD 105: VI_Building_Inspection error checks"
#End Region

#Region "EFD 123: VI_Locations error checks"

#End Region

#Region "EFD 124: VI_Outdoor_Locations error checks"
#End Region

#Region "EFD 125: VI_Building_Parameters error checks"
#End Region

#Region "EFD 126: VI_Samples error checks"

#End Region

#Region "EFD 139: VI_TestResultsQC error checks"

#End Region

#End Region

#Region "Multi-field ERR checks"

    ' <summary>
    ' ERR01: Checks whether a non-comment row precedes the current row.
    ' - if one does, an error is added
    ' - if none does, the error is removed.
    ' </summary>
    ' <param name="e"></param>
    ' <remarks></remarks>
    Private Sub ERR01D(ByVal e As DataRowChangeEventArgs)

        ' Error 1 is set when any non-comment row comes before this row. It is cleared for the
        ' first row, when Errors is negative, or when only comment rows come before it.
        Dim tbl As EddTable = e.Row.Table
        Dim idx As Integer = e.Row.Table.Rows.IndexOf(e.Row)
        If idx > 0 And e.Row("Errors") >= 0 Then
            ' The loop walks upward and stops at the first non-comment row, so it only passes over
            ' the run of comment rows directly above.
            For i As Integer = idx - 1 To 0 Step -1
                '
                ' see if we've found the first non-comment row preceeding...
                '
                If tbl.IsCommentRow(tbl.Rows(i)) = False Then
                    '
                    ' ... if so, add an error and exit
                    '
                    RowError.Parse(e.Row.RowError)
                    ' The row's error string is parsed into the shared RowError, changed and
                    ' written back, so other codes already on the row stay.
                    RowError.Add(EddErrors.Err1)
                    e.Row.RowError = RowError.ToString
                    Exit Sub
                End If
            Next
        End If
        '
        ' otherwise clear the error
        '
        RowError.Parse(e.Row.RowError)
        ' Reached when idx is 0, when Errors is below 0, or when every earlier row is a comment
        ' row.
        RowError.Remove(EddErrors.Err1)
        e.Row.RowError = RowError.ToString

    End Sub

    ' <summary>
    ' ERR02: Checks to see if the sample_type_code requires a parent sample.
    ' - if it does, an error is thrown
    ' - if it does not, the error is removed.
    ' </summary>
    ' <param name="e"></param>
    ' <remarks></remarks>
    Friend Sub ERR02D(ByVal e As DataColumnChangeEventArgs)

        Dim row As DataRow = e.Row
        ' The parent check applies only when a sample type is set and parent_sample_code is null.
        ' In every other case error 66 is removed from parent_sample_code.
        If row("sample_type_code") IsNot DBNull.Value AndAlso row("parent_sample_code") Is DBNull.Value Then

            ' Store a reference to the rt_sample_type table in the DataSet
            Dim sampletype As DataTable = _formatDefinition.package.Tables("rt_sample_type")

            ' Perform a lookup for the sample type code 
            Dim result() As DataRow
            result = sampletype.Select(String.Format("sample_type_code = '{0}'", e.Row("sample_type_code").ToString.Replace("'", "''")))
            If result.Length > 0 Then
                ' needs_parent_sample is compared without regard to case, so "y" also requires a
                ' parent.
                If result(0)("needs_parent_sample").ToString.ToUpper = "Y" Then
                    ' The error is placed on parent_sample_code even when the change came from
                    ' sample_type_code.
                    AddError(e.Row, row.Table.Columns("parent_sample_code"), EddErrors.Err66)
                Else
                    RemoveError(e.Row, row.Table.Columns("parent_sample_code"), EddErrors.Err66)
                End If
            Else
                ' A sample type missing from rt_sample_type does not flag the row.
                RemoveError(e.Row, row.Table.Columns("parent_sample_code"), EddErrors.Err66)
            End If
        Else
            RemoveError(e.Row, row.Table.Columns("parent_sample_code"), EddErrors.Err66)
        End If
    End Sub

    ' <summary>
    ' ERR03: Checks to see if the method_detection_limit is null
    ' and detect_flag is "N".
    ' - if it does, an error is thrown
    ' - if it does not, the error is removed.
    ' </summary>
    ' <param name="e"></param>
    ' <remarks></remarks>
    Friend Sub ERR03D(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        ' A null detect_flag gives an empty string, so it never matches "N" and never raises error
        ' 246.
        If row.IsNull("method_detection_limit") AndAlso row("detect_flag").ToString.ToUpper = "N" Then
            AddError(e.Row, e.Row.Table.Columns("method_detection_limit"), CType(246, EddErrors))
        Else
            RemoveError(e.Row, e.Row.Table.Columns("method_detection_limit"), CType(246, EddErrors))
        End If
    End Sub

    ' <summary>
    ' ERR04: Checks to see if detection_limit_unit is populated when
    ' a limit is populated.
    ' - if it does, an error is thrown
    ' - if it does not, the error is removed.
    ' </summary>
    ' <param name="e"></param>
    ' <remarks></remarks>
    Friend Sub ERR04D(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        ' A unit is required once any of the three limits is set. For example,
        ' method_detection_limit 0.5 with a null detection_limit_unit adds error 66. If all three
        ' limits are null, the error is cleared.
        If row.IsNull("detection_limit_unit") AndAlso _
            (Not (row.IsNull("quantitation_limit") AndAlso row.IsNull("reporting_detection_limit")) OrElse _
                Not row.IsNull("method_detection_limit")) Then
            AddError(e.Row, e.Row.Table.Columns("detection_limit_unit"), EddErrors.Err66)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("detection_limit_unit"), EddErrors.Err66)
        End If
    End Sub

    ' <summary>
    ' ERR05: Checks to see if either result_value or result_unit 
    ' is populated, but not both
    ' - if one is populated the error is thrown on the column that is null (for example, no value is entered for the result_value but a unit is entered)
    ' - if both or neither is null, the error is removed.
    ' </summary>
    ' <param name="e"></param>
    ' <remarks></remarks>
    Friend Sub ERR05D(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        ' The error goes on whichever of the pair is null, and the other column's error is
        ' cleared. For example, result_value 12 with a null unit flags result_unit and clears
        ' result_value. If both are set or both are null, both errors are cleared.
        If (Not row.IsNull("result_value") AndAlso row.IsNull("result_unit")) Then
            AddError(e.Row, e.Row.Table.Columns("result_unit"), EddErrors.Err66)
            RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.Err66)
        ElseIf (row.IsNull("result_value") AndAlso Not row.IsNull("result_unit")) Then
            AddError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.Err66)
            RemoveError(e.Row, e.Row.Table.Columns("result_unit"), EddErrors.Err66)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("result_unit"), EddErrors.Err66)
            RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.Err66)
        End If
    End Sub


    ' <summary>
    ' ERR06: Null checks.
    ' </summary>
    ' <param name="e"></param>
    ' <remarks></remarks>
    Private Sub ERR06D(ByVal e As DataColumnChangeEventArgs)
        ' 
        ' No longer a requirement for this error
        '
    End Sub

#End Region

#Region "Missing ERR code handlers for multi-field checks"
    Private Sub ERR01G(ByVal e As DataColumnChangeEventArgs)
    End Sub

    Private Sub ERR02G(ByVal e As DataColumnChangeEventArgs)
    End Sub

    Private Sub ERR02G2(ByVal e As DataColumnChangeEventArgs)
    End Sub

    Private Sub ERR03G(ByVal e As DataColumnChangeEventArgs)
    End Sub

    Private Sub ERR04G(ByVal e As DataColumnChangeEventArgs)
    End Sub

    Private Sub ERR05G(ByVal e As DataColumnChangeEventArgs)
    End Sub

#End Region

End Class
