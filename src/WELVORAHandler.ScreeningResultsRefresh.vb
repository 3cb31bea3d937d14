' When a cell in a row changes, the refresh routine asks edp to rerun its after-update handling on
' related cells in that same row.
Imports EarthSoft.EDP
Imports log4net
Imports Infragistics.Win.UltraWinGrid
Imports EarthSoft.Common
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Infragistics.Win

Partial Public Class WELVORAHandler
    Inherits EddCustomHandler


#Region "REFRESH UPDATE FUNCTIONS"

    Private Sub WELVORA_SCREENING_RESULTS_Refresh(sender As Object, e As Object, edp As Object)


        ' The column key is lowercased, so matching ignores case; a column not listed here
        ' triggers nothing.
        Select Case e.Cell.Column.Key.ToLower
            Case "cas_rn"

                ' A new cas_rn refreshes the value, unit, screen and chemical name cells.
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_value"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_unit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("screen_result"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("chemical_name"))
            Case "result_value", "result_unit", "screen_result"


                ' The edited cell is itself among those rerun, alongside cas_rn.
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_value"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_unit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("cas_rn"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("screen_result"))
            Case "start_depth", "end_depth"

                ' Either depth edit rechecks depth_unit.
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("depth_unit"))

            Case "sys_sample_code"

                ' A sample code change rechecks sample_date.
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sample_date"))

        End Select


    End Sub

#End Region


End Class
