' When a cell in a water-level or extraction/injection-well row changes, these handlers ask the
' edp object to rerun its after-update processing on related cells in the same row, so that
' dependent columns are rechecked together. The column key is lowercased before matching, and each
' branch names its own dependent cells. A column that matches no branch triggers nothing.
Imports EarthSoft.EDP
Imports Log = log4net.ILog
Imports EarthSoft.EDP.EddCustomHandler.EventArguments

Imports System.Net.Http




Partial Public Class WELVORAHandler : Inherits EarthSoft.EDP.EddCustomHandler

    Private Sub WaterLevel_Refresh(sender As Object, e As Object, edp As Object)
        ' Lowercasing makes the match case-insensitive, so a key such as "Water_Level_Depth" still
        ' takes the water_level_depth branch.
        Dim colkey = e.Cell.Column.Key.ToLower

        If (colkey = "corrected_depth" OrElse colkey = "corrected_elev" _
            OrElse colkey = "measured_depth_of_well" OrElse colkey = "lnapl_depth" OrElse colkey = "dnapl_depth") Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("depth_unit"))

        ElseIf (colkey = "water_level_depth") Then
            ' A depth edit rechecks four cells in order: depth_unit, water_level_elev,
            ' measurement_method, then dry_indicator_yn.
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("depth_unit"))

            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("water_level_elev"))

            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("measurement_method"))

            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("dry_indicator_yn"))

        ElseIf (colkey = "water_level_elev") Then

            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("depth_unit"))

            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("water_level_depth"))

        ElseIf (colkey = "dry_indicator_yn") Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("water_level_elev"))

            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("water_level_depth"))

            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("measurement_method"))

        ElseIf (colkey = "measurement_method") Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("dry_indicator_yn"))

            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("water_level_depth"))

            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("remark"))

        ElseIf (colkey = "remark") Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("measurement_method"))
        End If

    End Sub

    Private Sub ExtractionInjectionWells_Refresh(sender As Object, e As Object, edp As Object)

        Dim colkey = e.Cell.Column.Key.ToLower

        If (colkey = "start_measure_date" OrElse colkey = "end_measure_date") Then
            ' Either date column rechecks only end_measure_date, so editing end_measure_date
            ' reprocesses that same cell.
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("end_measure_date"))

        End If

    End Sub

End Class
