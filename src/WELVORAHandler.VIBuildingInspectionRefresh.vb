Imports EarthSoft.Common
Imports EarthSoft.EDP
Imports Infragistics.Win.UltraWinGrid

Partial Public Class WELVORAHandler
    Inherits EddCustomHandler

    Private Sub VI_Building_Inspection_Refresh(sender As Object, e As Object, edp As Object)
        'Beginning of VI_Building_Inspection_Refresh code section  (DO NOT EDIT CODE ABOVE)  (User Modifications can occur below)

        Select Case e.Cell.Column.Key.ToLower
            Case "building_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("building_code"))

            Case "inspection_date"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("building_code"))

            Case "foundation_depth"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("foundation_depth_unit"))

            Case "foundation_depth_unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("foundation_depth"))

            Case "foundation_wall_thickness", "foundation_floor_thickness"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("foundation_thickness_unit"))

        End Select

        'End of VI_Building_Inspection_Refresh code section  (DO NOT EDIT CODE BELOW)  (User Modifications can occur above)

    End Sub


End Class
