' Level 2 validation that runs as the cells of an EDD are edited, routing each changed column to
' the numbered ERR rule routines and fill-in helpers that apply to it. Each Check sub is shaped as
' a DataTable ColumnChanged handler for one table: it lowercases the changed column's name and
' runs that column's rules in the order listed, so one edit can trigger several rules and one rule
' can be reached from several columns. Batch_RowChanged works per row instead, setting or clearing
' Err65 on a batch row by whether TestResultQC has a matching result. The handlers read shared
' handler state: the samplesToTestResults relation, the _DoConversion flag,
' _formatDefinition.CommentIndicator and the TestResultQC table.
Imports EarthSoft.EDP
Imports System.Data
Imports System.Math
Imports System.Windows.Forms
Imports Infragistics.Win.UltraWinGrid
Imports Infragistics.Win
Imports System.Data.SqlClient
Imports System.Security.Cryptography.X509Certificates
Imports System.Windows.Forms.VisualStyles.VisualStyleElement

Partial Public Class WELVORAHandler
    Inherits EddCustomHandler

#Region " Level 2 Validations "

#Region " Lvl 2 Sample Result Table Validations "

    ''' <summary>
    ''' Checks one edited result cell; a column with no Case here gets no Level 2 check when it
    ''' changes.
    ''' </summary>
    Private Sub CheckTestResultQC(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        ' Every Case label is lowercase, so lowercasing the name makes the match ignore case:
        ' "Analysis_Date" still reaches the analysis_date rules.
        Select Case e.Column.ColumnName.ToLower
            Case "analysis_date"
                ' The same date rule is used for leachate_date, and both pass samplesToTestResults as the
                ' sample-to-result relation.
                ERR08(e, e.Column.ColumnName, samplesToTestResults)
                ' ERR64 also runs for prep_date and sys_sample_code with the same relation, so
                ' changing any of these three columns re-runs that rule.
                ERR64(e, samplesToTestResults)
            Case "analysis_location"
                ERR25(e)
            Case "lab_name_code"
                ERR25(e)
            Case "qc_level"
                ERR25(e)
            Case "lab_sample_id"
                ERR25(e)
            Case "lab_matrix_code"
                ERR25(e)
            Case "dilution_factor"
                ERR25(e)
            Case "cas_rn"
                ERR14(e)
            Case "chemical_name"
                PopulateCasRn(e)
            Case "counting_error"
                ERR04(e)
                ERR32(e)
                ERR65(e)
            Case "critical_value"
                ERR04(e)
                ERR65(e)
            Case "minimum_detectable_conc"
                ERR04(e)
                ERR65(e)
            Case "detect_flag"
                ERR26(e)
                ERR63(e)
                ERR66(e)
                ERR22(e)
                ERR23(e)
                ERR62(e)
                ERR65(e)
                ERR66(e)
                ERR67(e)
                ERR68(e)
                ERR301(e)
            Case "detection_limit_unit"
                ERR02(e)
                ERR61(e)
                ERR83(e)
            ' ERR40 is given a value column and its unit column; both columns of the pair route to
            ' the same call, so editing either one re-checks the pair.
            Case "final_volume", "final_volume_unit"
                ERR40(e, "final_volume", "final_volume_unit")
            Case "fraction"
                ERR14(e)
                ERR58(e)
            Case "interpreted_qualifiers"
                ERR66(e)
                ERR65(e)
                ERR30(e)
                ERR67(e)
                ERR68(e)
                ERR70(e)
                VerifyQualifiers(e)
            Case "lab_anl_method_name"
                ERR14(e)
            Case "lab_qualifiers"
                ERR30(e)
                ERR67(e)
                ERR68(e)
                ERR70(e)
            Case "leachate_date"
                ERR08(e, e.Column.ColumnName, samplesToTestResults)
                ERR58(e)
            Case "leachate_method"
                ERR58(e)
            Case "method_detection_limit", "quantitation_limit"
                ERR02(e)
                ERR61(e)
            Case "prep_date"
                ERR64(e, samplesToTestResults)
                ERR530(e)
            Case "prep_method"
                ERR530(e)
            Case "result_unit"
                ' result_unit and result_value both call ERR40 with the same pair, so the value
                ' and unit are checked together whichever one changes.
                ERR40(e, "result_value", "result_unit")
                ERR83(e)
            Case "result_value"
                ERR40(e, "result_value", "result_unit")
                ERR26(e)
                ERR62(e)
                ERR63(e)
                ERR22(e)
            Case "reportable_result"
                ERR14(e)
            Case "reporting_detection_limit"
                ERR02(e)
                ERR04(e)
                ERR61(e)
                ERR23(e)
            Case "result_type_code"
                ERR18(e)
                ERR710(e)
                ERR22(e)
                ERR23(e)
                ERR14(e)
            Case "subsample_amount", "subsample_amount_unit"
                ERR40(e, "subsample_amount", "subsample_amount_unit")
            Case "sys_sample_code"
                ERR14(e)
                ERR55(e)
                ERR64(e, samplesToTestResults)
            Case "tic_retention_time"
                ERR18(e)
                ERR710(e)
            Case "uncertainty"
                ERR04(e)
                ERR32(e)
                ERR65(e)
            Case "validated_yn"
                ERR60(e)
                ERR69(e)
                ERR12(e)
                ERR30(e)
                ERR301(e)
                ERR67(e)
                ERR68(e)
            Case "validation_level"
                ERR12(e)
                ERR60(e)
            Case "validator_qualifiers"
                ERR69(e)
                ERR67(e)
                ERR68(e)
                ERR70(e)
                ERR301(e)
        End Select
    End Sub
#End Region

#Region " Lvl 2 Sample Result Table Validations "

    ''' <summary>
    ''' Only sys_sample_code is checked per cell here; the check that a batch row has a matching
    ''' result is done per row in Batch_RowChanged.
    ''' </summary>
    Private Sub CheckBatch(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "sys_sample_code"
                ERR55(e)
        End Select
    End Sub

    ''' <summary>
    ''' A detached row is skipped entirely, so no Err65 is added or removed for it.
    ''' </summary>
    Private Sub Batch_RowChanged(ByVal sender As Object, ByVal e As Data.DataRowChangeEventArgs)
        Dim batchRow = e.Row
        If Not e.Row.RowState = DataRowState.Detached Then
            ' All six key columns must be filled before a match is looked for; if any is null,
            ' Err65 is cleared instead, so a half-filled row never carries it.
            If Not batchRow.IsNull("sys_sample_code") AndAlso Not batchRow.IsNull("lab_anl_method_name") AndAlso Not batchRow.IsNull("analysis_date") AndAlso Not batchRow.IsNull("fraction") AndAlso Not batchRow.IsNull("test_type") AndAlso Not batchRow.IsNull("column_number") Then

                Dim criteria As String
                ' TEST_CRITERIA is filled with sys_sample_code, lab_anl_method_name,
                ' analysis_date, fraction, test_type and column_number in that order, each with
                ' single quotes doubled so that a value such as O'Neil becomes O''Neil inside a
                ' quoted Select literal.
                criteria = String.Format(TEST_CRITERIA, batchRow("sys_sample_code").ToString.Replace("'", "''"), batchRow("lab_anl_method_name").ToString.Replace("'", "''"), _
                batchRow("analysis_date").ToString.Replace("'", "''"), batchRow("fraction").ToString.Replace("'", "''"), batchRow("test_type").ToString.Replace("'", "''"), _
                batchRow("column_number").ToString.Replace("'", "''"))


                ' A sys_sample_code starting with any comment indicator ends the sub before Err65
                ' is added or removed, so the row keeps whatever Err65 state it already had.
                For Each comment_indicator As String In _formatDefinition.CommentIndicator
                    If batchRow("sys_sample_code").ToString.StartsWith(comment_indicator) Then
                        Exit Sub
                    End If
                Next


                ' Select returns the TestResultQC rows that match the criteria; zero rows adds
                ' Err65, and one or more removes it.
                If Not TestResultQC.Select(criteria).Length > 0 Then
                    AddError(e.Row, EddErrors.Err65)
                Else
                    RemoveError(e.Row, EddErrors.Err65)
                End If
            Else
                RemoveError(e.Row, EddErrors.Err65)
            End If
        End If
    End Sub

#End Region

#Region " Lvl 2 Sample Location Table validations "

    ''' <summary>
    ''' Checks one edited location cell, including coordinate conversion when _DoConversion is set.
    ''' </summary>
    Private Sub CheckBasicLoc(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            ' ERR06 and ERR17 run before any conversion; ERR17 is also reached from remark_1.
            Case "easting", "northing", "latitude", "longitude"
                ERR06(e)
                ERR17(e)
                If _DoConversion Then ConvertCoord(e)
            Case "coord_sys_desc"
                ERR06(e)
                ' Like a coordinate edit, a change of coordinate system converts only when
                ' _DoConversion is set.
                If _DoConversion Then ConvertCoord(e)
            Case "depth_to_bottom_of_screen", "depth_to_top_of_screen"
                ERR28(e)
            Case "horz_datum_code"
                ERR01(e)
            Case "elev_datum_code"
                ERR01(e)
            Case "remark_1"
                ERR17(e)
            Case "loc_county_code"
                ' The same PopulateState helper is called for the county column of the VI building
                ' address table.
                PopulateState(e)
            Case "sys_loc_code"
                ERR55(e)
        End Select
    End Sub

#End Region

#Region " Lvl 2 Monitoring_Well table validations "

    ''' <summary>
    ''' Checks one edited monitoring-well cell.
    ''' </summary>
    Private Sub CheckBasicWell(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "abandonment_date"
                ERR42(e)
            Case "datum_collection_method_code"
                ERR43(e)
            ' Depth, measuring method and unit all call ERR35, so a change to any of the three
            ' re-checks it.
            Case "depth_of_well", "depth_measure_method", "depth_unit"
                ERR35(e)
            Case "stickup_height", "stickup_unit"
                ERR40(e, "stickup_height", "stickup_unit")
            Case "sump_length", "sump_unit"
                ERR40(e, "sump_length", "sump_unit")
            ' In this table the screen depths go to ERR101, while in the location table the same
            ' columns go to ERR28.
            Case "depth_to_top_of_screen", "depth_to_bottom_of_screen"
                ERR101(e)
            Case "sys_loc_code"
                ERR55(e)
                ERR151(e)
            Case "top_casing_elev"
                ERR43(e)
            ' well_status runs ERR42, which abandonment_date also reaches, and ERR43, which
            ' datum_collection_method_code and top_casing_elev also reach.
            Case "well_status"
                ERR42(e)
                ERR43(e)
        End Select
    End Sub

#End Region

#Region " Lvl 2 Water_Level table validations "

    ''' <summary>
    ''' Only sys_loc_code is checked when a water-level cell changes.
    ''' </summary>
    Private Sub CheckBasicWaterLevel(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "sys_loc_code"
                ERR55(e)
        End Select
    End Sub

#End Region

#Region " Lvl 2 Basic_Chemistry Validations "

    ''' <summary>
    ''' Checks one edited basic chemistry cell; the two dates use ERR08ForBasicChem, which takes
    ''' only the event arguments and no sample-to-result relation.
    ''' </summary>
    Private Sub CheckBasicChemistry(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "analysis_date"
                ERR08ForBasicChem(e)
            Case "cas_rn"
                ' PopulateChemicalName runs before ERR14 for a cas_rn edit, the reverse direction
                ' of the result table, where a chemical_name edit calls PopulateCasRn.
                PopulateChemicalName(e)
                ERR14(e)
            ' ERR11 is shared by the depth columns, sample_matrix_code and sample_type_code.
            Case "depth_unit", "start_depth", "end_depth"
                ERR11(e)
            Case "detect_flag"
                ERR22(e)
                ERR23(e)
                ERR26(e)
                ERR301(e)
            Case "interpreted_qualifiers"
                ERR30(e)
                VerifyQualifiers(e)
            Case "lab_anl_method_name"
                ERR14(e)
            Case "lab_qualifiers"
                ERR30(e)
            Case "method_detection_limit", "quantitation_limit", "detection_limit_unit"
                ERR02(e)
            Case "parent_sample_code"
                ERR21(e)
                ERR24(e)
            Case "result_unit"
                ERR13(e)
            Case "result_value"
                ERR13(e)
                ERR22(e)
                ERR26(e)
            Case "result_type_code"
                ERR22(e)
                ERR23(e)
            Case "reportable_result", "fraction"
                ERR14(e)
            Case "reporting_detection_limit"
                ERR02(e)
                ERR23(e)
            Case "sample_date"
                ERR08ForBasicChem(e)
                ERR37(e)
            Case "sys_loc_code"
                ' ERR19 is also reached from sample_type_code, so a change to either column
                ' re-runs it.
                ERR19(e)
                ERR55(e)
            Case "sample_matrix_code"
                ERR11(e)
            Case "sample_type_code"
                ERR11(e)
                ERR19(e)
                ERR21(e)
            ' ERR37 runs for both sample_date and sys_sample_code, and ERR14 for this column as
            ' well as the method, fraction and reportable result columns.
            Case "sys_sample_code"
                ERR14(e)
                ERR37(e)
                ERR55(e)
            Case "task_code"
                ERR97(e)
            Case "validated_yn"
                ERR12(e)
                ERR30(e)
                ERR301(e)
            Case "validation_level"
                ERR12(e)
            Case "validator_qualifiers"
                ERR301(e)
        End Select
    End Sub

#End Region

#Region " Lvl 2 Geology Validations "

    ''' <summary>
    ''' Checks one edited geology cell; both depth columns route to ERR100, so either change
    ''' re-checks it.
    ''' </summary>
    Private Sub CheckBasicGeology(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "sys_loc_code"
                ERR55(e)
            Case "start_depth", "end_depth"
                ERR100(e)
        End Select
    End Sub

#End Region

#Region " Lvl 2 VI Bldg Address Validations "

    ''' <summary>
    ''' Checks one edited VI building address cell.
    ''' </summary>
    Private Sub CheckVI_Bldg_Address(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "building_code"
                ERR55(e)
            Case "subfacility_code"
            Case "county"
                ' ERR03 always receives the county column first and the state column second,
                ' whichever one changed; a county edit then also runs PopulateState.
                ERR03(e, e.Column.ColumnName, "state")
                PopulateState(e)
            Case "state"
                ERR03(e, "county", e.Column.ColumnName)

        End Select
    End Sub

#End Region

#End Region

End Class
