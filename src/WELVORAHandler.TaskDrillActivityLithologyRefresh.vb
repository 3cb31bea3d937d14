' Re-runs the EDP object's after-update handling on a related cell in the same grid row when a
' task, drill-activity or lithology cell changes; column keys are matched in lower case, and
' unlisted columns do nothing.
Imports EarthSoft.EDP
Imports EarthSoft.Common
Imports Infragistics.Win
Imports Infragistics.Win.UltraWinGrid


Partial Public Class WELVORAHandler : Inherits EarthSoft.EDP.EddCustomHandler

    Private Sub Task_Refresh(sender, ByVal e, ByVal edp)
        Select Case e.Cell.Column.Key.ToLower
            Case "task_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("task_code"))
        End Select
    End Sub

    Private Sub DrillActivity_Refresh(sender, ByVal e, ByVal edp)
        Select Case e.Cell.Column.Key.ToLower
            Case "diameter"
                ' Diameter and its unit each refresh the other, so editing either one re-triggers
                ' handling of its partner.
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("diameter_unit"))
            Case "diameter_unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("diameter"))
            ' Both depth edits refresh end_depth, so a start_depth change is handled through the
            ' end_depth cell.
            Case "start_depth", "end_depth"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("end_depth"))
        End Select
    End Sub

    Private Sub Lithology_Refresh(sender, ByVal e, ByVal edp)
        Select Case e.Cell.Column.Key.ToLower
            Case "material_name"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("end_depth"))
        End Select
    End Sub

End Class
