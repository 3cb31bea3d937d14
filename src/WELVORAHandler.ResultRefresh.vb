' When a result cell is edited, this passes a related cell in the same row to the edp object's
' AfterCellUpdate.
Imports EarthSoft.EDP

Partial Public Class WELVORAHandler
    Inherits EddCustomHandler

#Region "Result"

    Private Sub Result_Refresh(sender As Object, e As Object, edp As Object)
        ' The column key is lower-cased first, so matching ignores case. For example, an edited
        ' "Result_Value" cell sends that row's "result_unit" cell.
        Select Case e.Cell.Column.Key.ToLower
            Case "cas_rn" : edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("chemical_name"))
            Case "chemical_name" : edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("cas_rn"))
            Case "detect_flag" : edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("method_detection_limit"))
            Case "result_unit" : edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_value"))
            Case "result_value" : edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_unit"))
            ' All three limit columns map to the one shared detection_limit_unit cell.
            Case "quantitation_limit", "reporting_detection_limit", "method_detection_limit" : edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detection_limit_unit"))
            ' Other columns trigger no call.
            Case Else : Exit Sub
        End Select
    End Sub

#End Region

End Class
