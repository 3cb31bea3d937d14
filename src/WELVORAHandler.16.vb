Imports EarthSoft.EDP
Imports EarthSoft.Common.Logger
Imports EarthSoft.Common.ExtensionMethods

Partial Public Class WELVORAHandler
    Inherits EddCustomHandler

    ''' <summary>
    ''' e and edp are late-bound, so a missing Cell or AfterCellUpdate member fails only at run
    ''' time.
    ''' </summary>
    Private Sub FieldSample_Refresh(ByVal sender As System.Object, ByVal e As System.Object, ByVal edp As Object)
        ' Keys are lowercased before matching, so every Case label must stay lower case; unlisted
        ' columns trigger no re-check.
        Select Case e.Cell.Column.Key.ToLower

            Case "sample_type_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_loc_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("parent_sample_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sample_method"))

            Case "sample_method"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sample_type_code"))

            Case "parent_sample_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("parent_sample_code"))

            Case "sample_date", "sys_loc_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_sample_code"))

            Case "depth_unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("start_depth"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("end_depth"))

            Case "sample_matrix_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("start_depth"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("end_depth"))

            ' Either depth edit re-checks the unit and both depths, so the pair is always
            ' validated together.
            Case "start_depth", "end_depth"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("depth_unit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("start_depth"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("end_depth"))

        End Select
    End Sub

End Class
