' When a cell in a sample grid row changes, the related cells in the same row are passed back to
' the EDP's AfterCellUpdate so their own update handling runs again. The routing is a fixed table
' keyed on the changed column, and all lookups stay within the edited row.
Imports EarthSoft.EDP
Imports EarthSoft.Common

Partial Public Class WELVORAHandler
    Inherits EddCustomHandler

#Region "Virtual Fields"

    ''' <summary>
    ''' The parameters are typed Object, so every member call here is late-bound. The code needs e
    ''' to expose Cell.Column.Key and Cell.Row.Cells, and edp to expose AfterCellUpdate(sender,
    ''' cell).
    ''' </summary>
    Private Sub VI_Samples_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        ' The key is lower-cased so that any casing matches the lower-case labels below. A column
        ' not listed here triggers nothing.
        Select Case e.Cell.Column.Key.ToLower
            ' Each value and its unit cell refresh each other, so an edit on either side re-runs
            ' the partner's update.
            Case "purge_pid"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("purge_pid_unit"))
            Case "purge_pid_unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("purge_pid"))
            Case "sample_duration"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sample_duration_unit"))
            Case "sample_duration_unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sample_duration"))
            Case "sample_matrix_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sample_duration"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sample_type_code"))
            Case "sample_source"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sample_type_code"))
            ' A sample type change fans out to five cells, the widest set in this table.
            Case "sample_type_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("parent_sample_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sample_matrix_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_loc_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_sample_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sample_method"))
            Case "sample_method"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sample_type_code"))
            Case "sys_sample_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("parent_sample_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_loc_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sample_type_code"))
            Case "sys_loc_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_sample_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sample_type_code"))
            Case "tracer_test_conducted_yn"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("seal_adequate_yn"))
            ' Both gauge readings share one unit cell, so an edit to either refreshes it.
            Case "vac_gauge_initial", "vac_gauge_final"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("vac_gauge_unit"))
        End Select
    End Sub

#End Region

End Class
