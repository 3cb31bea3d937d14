' Keeps the checks on one row of lab test results in step with each other. When a column is
' edited, TestResultQC_Refresh passes each column that depends on it to edp.AfterCellUpdate, along
' with the original sender, so those neighbouring cells in the same row are evaluated again. Other
' rows are never touched. The sender, event and edp arguments are typed as Object, so every member
' used on them is bound at run time.
Imports EarthSoft.EDP

Partial Public Class WELVORAHandler
    Inherits EddCustomHandler


    ''' <summary>
    ''' e must expose Cell.Column.Key and Cell.Row.Cells, and edp must expose an AfterCellUpdate
    ''' that takes the sender and a cell; a missing member shows up only as a run-time error, not at
    ''' compile time.
    ''' </summary>
    Private Sub TestResultQC_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)

        ' The key is lowercased before matching, so "Analysis_Date" and "analysis_date" take the
        ' same branch; a column with no Case falls through and nothing is refreshed.
        Select Case e.Cell.Column.Key.ToLower
            Case "analysis_date"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("prep_date"))
            ' Changing where the analysis ran fans out to five lab-side columns, refreshed one
            ' after another in the order listed.
            Case "analysis_location"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_name_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("qc_level"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_sample_id"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_matrix_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("dilution_factor"))
            Case "cas_rn"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("chemical_name"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reportable_result"))
            ' counting_error, critical_value, minimum_detectable_conc and uncertainty all refresh
            ' reporting_detection_limit before interpreted_qualifiers, so the limit is re-checked
            ' ahead of the qualifiers.
            Case "counting_error"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("uncertainty"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reporting_detection_limit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("interpreted_qualifiers"))
            Case "critical_value"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reporting_detection_limit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("interpreted_qualifiers"))
            ' A change to the detect flag re-checks the result value and then all three qualifier
            ' columns.
            Case "detect_flag"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_value"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("interpreted_qualifiers"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_qualifiers"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("validator_qualifiers"))
            Case "detection_limit_unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_unit"))
            ' final_volume and final_volume_unit name each other, so editing either the amount or
            ' its unit re-checks the partner; the prep, subsample and
            ' tic_retention_time/result_type_code pairs follow the same pattern.
            Case "final_volume"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("final_volume_unit"))
            Case "final_volume_unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("final_volume"))
            Case "fraction"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reportable_result"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("leachate_date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("leachate_method"))
            Case "interpreted_qualifiers"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("validator_qualifiers"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_qualifiers"))
            Case "lab_anl_method_name"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reportable_result"))
            Case "lab_qualifiers"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("interpreted_qualifiers"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("validator_qualifiers"))
            ' Two column keys share this branch; editing either limit refreshes
            ' detection_limit_unit.
            Case "method_detection_limit", "quantitation_limit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detection_limit_unit"))
            Case "minimum_detectable_conc"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reporting_detection_limit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("interpreted_qualifiers"))
            Case "prep_method"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("prep_date"))
            Case "prep_date"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("prep_method"))
            Case "result_type_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("tic_retention_time"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"))
            ' result_unit and result_value refresh each other, and result_value also re-checks
            ' detect_flag.
            Case "result_unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detection_limit_unit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_value"))
            Case "result_value"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_unit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"))
            ' Unlike the other branches, this one passes the edited cell itself back to
            ' AfterCellUpdate rather than a neighbouring cell.
            Case "reportable_result"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reportable_result"))
            Case "reporting_detection_limit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detection_limit_unit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"))
            Case "sys_sample_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reportable_result"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("prep_date"))
            Case "subsample_amount"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("subsample_amount_unit"))
            Case "subsample_amount_unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("subsample_amount"))
            Case "tic_retention_time"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_type_code"))
            Case "uncertainty"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reporting_detection_limit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("interpreted_qualifiers"))
            ' Changing the validated flag refreshes validation_level first and then all three
            ' qualifier columns.
            Case "validated_yn"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("validation_level"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("interpreted_qualifiers"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("validator_qualifiers"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_qualifiers"))
            ' Editing validator_qualifiers refreshes only lab_qualifiers, whereas editing
            ' interpreted_qualifiers or lab_qualifiers refreshes two qualifier columns each.
            Case "validator_qualifiers"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_qualifiers"))
        End Select

    End Sub

End Class
