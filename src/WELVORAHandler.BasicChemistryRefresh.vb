' Keeps dependent cells in the basic chemistry edit grid current: after a cell in a row changes,
' the edited column's key picks which other cells of that same row are passed back to the edp
' object's AfterCellUpdate, so their own after-update handling runs again. The key is lowercased
' before matching, and a column not listed triggers nothing.
Imports System.Drawing
Imports EarthSoft.EDP


Partial Public Class WELVORAHandler
    Inherits EddCustomHandler

#Region "Basic Chemistry Form editgrid - Coliform/Entero/FC"

    ''' <summary>
    ''' All three parameters are typed Object, so member access is resolved at run time; e must
    ''' carry a Cell with Column.Key and Row.Cells, and edp must offer AfterCellUpdate, or the call
    ''' fails at run time.
    ''' </summary>
    Private Sub BasicChemistry_Refresh(sender As Object, e As Object, edp As Object)
        Select Case e.Cell.Column.Key.ToLower
            Case "cas_rn"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("chemical_name"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reportable_result"))
            Case "detect_flag"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_value"))
            Case "lab_qualifiers"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("interpreted_qualifiers"))
            Case "method_detection_limit", "quantitation_limit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detection_limit_unit"))
            ' A new result value refreshes the unit first, then the detect flag.
            Case "result_value"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_unit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"))
            Case "result_type_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"))
            Case "fraction"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reportable_result"))
            Case "lab_anl_method_name"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reportable_result"))
            Case "reporting_detection_limit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detection_limit_unit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"))
            ' Editing any one depth field, or the matrix, re-runs all three depth cells, the
            ' edited one included, so start, end and unit are refreshed together.
            Case "sample_matrix_code", "start_depth", "end_depth", "depth_unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("start_depth"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("end_depth"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("depth_unit"))
            Case "sample_type_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_loc_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("parent_sample_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("start_depth"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("end_depth"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("depth_unit"))
            Case "sys_sample_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reportable_result"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sample_date"))
            ' Here only the edited cell itself is updated again.
            Case "task_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("task_code"))
            Case "validated_yn"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("validation_level"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("interpreted_qualifiers"))
        End Select
    End Sub


#End Region

End Class
