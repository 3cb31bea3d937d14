' Keeps checks on a lab results grid row consistent after one cell is edited, by re-running the
' handler's after-update step on the cells in that same row that depend on the edited column. The
' single method is a dispatch table keyed on the edited column. Because sender, e and edp are
' typed Object, every member access on them is late-bound and resolved only at run time.
Imports EarthSoft.Common
Imports EarthSoft.EDP
Imports Infragistics.Win.UltraWinGrid
Imports Infragistics.Shared
Imports System.Runtime.InteropServices.Marshal
Imports System.Net.Http
Imports System.Net.Http.Headers

Partial Public Class WELVORAHandler
    Inherits EddCustomHandler

#Region "VI_TestResultsQC"

    ''' <summary>
    ''' The grid passes the edited cell in e, and edp supplies AfterCellUpdate. Each matching case
    ''' forwards the same sender with a sibling cell from e.Cell.Row, so only that row is touched. A
    ''' column with no matching case causes no refresh.
    ''' </summary>
    Private Sub VI_TestResultsQC_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        ' The key is lower-cased before matching, so the lowercase case labels match any casing.
        ' For example, an edit to "Result_Unit" becomes "result_unit" and refreshes result_value.
        Select Case e.Cell.Column.Key.ToLower
            Case "cas_rn"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reportable_result"))
            Case "counting_error"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("interpreted_qualifiers"))
            Case "critical_value"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("interpreted_qualifiers"))
            ' A change to the detect flag affects the result value and all three qualifier
            ' columns, so all four are refreshed in the order written.
            Case "detect_flag"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_value"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("interpreted_qualifiers"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_qualifiers"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("validator_qualifiers"))
            ' Each amount and its unit refresh each other in both directions. The same pairing is
            ' used for result_value with result_unit and for subsample_amount with
            ' subsample_amount_unit.
            Case "final_volume"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("final_volume_unit"))
            Case "final_volume_unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("final_volume"))
            Case "fraction"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reportable_result"))
            ' Each of the three qualifier columns refreshes the other two. Whichever qualifier is
            ' edited, the remaining pair is rechecked.
            Case "interpreted_qualifiers"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("validator_qualifiers"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_qualifiers"))
            Case "lab_anl_method_name"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reportable_result"))
            Case "lab_qualifiers"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("interpreted_qualifiers"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("validator_qualifiers"))
            Case "method_detection_limit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detection_limit_unit"))
            Case "minimum_detectable_conc"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("interpreted_qualifiers"))
            Case "prep_method"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("prep_date"))
            Case "prep_date"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("prep_method"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("prep_date"))
            ' The method detection, quantitation and reporting detection limits all refresh
            ' detection_limit_unit. The reporting limit also refreshes detect_flag.
            Case "quantitation_limit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detection_limit_unit"))
            Case "reporting_detection_limit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detection_limit_unit"))
            Case "result_type_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("tic_retention_time"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"))
            Case "result_value"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_unit"))
            Case "result_unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_value"))
            Case "subsample_amount"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("subsample_amount_unit"))
            Case "subsample_amount_unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("subsample_amount"))
            Case "sys_sample_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reportable_result"))
            Case "tic_retention_time"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_type_code"))
            ' Changing the validated flag refreshes validation_level and then every qualifier
            ' column.
            Case "validated_yn"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("validation_level"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("interpreted_qualifiers"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("validator_qualifiers"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_qualifiers"))
            Case "validator_qualifiers"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("interpreted_qualifiers"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_qualifiers"))
        End Select
    End Sub

#End Region

End Class
