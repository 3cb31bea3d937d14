' Re-runs cell checks after a grid edit. Each handler matches the edited column's key, lowercased
' so case is ignored, and calls the late-bound edp object's AfterCellUpdate on the other cells of
' the same row. FieldSample_Refresh serves one sample grid and Sample_Refresh another, and both
' pass the original sender along. Keys not listed fall through the Select Case and trigger
' nothing.
Imports EarthSoft.EDP
Imports EarthSoft.Common.Logger
Imports EarthSoft.Common.ExtensionMethods

Partial Public Class WELVORAHandler
    Inherits EddCustomHandler

    ''' <summary>
    ''' edp is typed Object, so every AfterCellUpdate and RefreshGrid call binds at run time, and a
    ''' wrong member name fails only when that branch runs.
    ''' </summary>
    Private Sub FieldSample_Refresh(ByVal sender As System.Object, ByVal e As System.Object, ByVal edp As Object)
        Select Case e.Cell.Column.Key.ToLower

            Case "sample_type_code"
                ' A sample type edit re-checks the location, parent sample and method cells, in
                ' that order.
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_loc_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("parent_sample_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sample_method"))

            Case "sample_method"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sample_type_code"))

            Case "parent_sample_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("parent_sample_code"))

            ' Either column re-checks only sys_sample_code; for example, editing sample_date makes
            ' one AfterCellUpdate call on that row's sys_sample_code cell.
            Case "sample_date", "sys_loc_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_sample_code"))

            Case "depth_unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("start_depth"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("end_depth"))

            Case "sample_matrix_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("start_depth"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("end_depth"))

            ' Editing either depth re-checks the unit and both depths, the edited cell included,
            ' so a start/end pair is validated together.
            Case "start_depth", "end_depth"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("depth_unit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("start_depth"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("end_depth"))

        End Select
    End Sub

    ''' <summary>
    ''' Re-checks the Sample_v5 cells whose rules in CheckSample read the edited cell. A sys_loc_code
    ''' edit also redraws the Location grid when the code is a location of this EDD.
    ''' </summary>
    Private Sub Sample_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        Select Case e.Cell.Column.Key.ToLower
            Case "parent_sample_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sample_type_code"))
            Case "sample_type_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("parent_sample_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sample_matrix_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_loc_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_sample_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sample_method"))
            Case "sample_matrix_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sample_type_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("start_depth"))
            Case "sample_source", "sample_method"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sample_type_code"))
            Case "sample_date"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_sample_code"))
            Case "sys_sample_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("parent_sample_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_loc_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sample_type_code"))
            Case "sys_loc_code"
                ' Rows.Find searches Location's primary key with the cell's displayed text. It
                ' returns Nothing when no row matches and throws if Location has no primary key.
                Dim row As DataRow = Location.Rows.Find(e.Cell.Text)
                If (row IsNot Nothing) Then
                    ' The Location grid is redrawn only for a code found in Location, and before
                    ' the row's own cells are re-checked.
                    edp.RefreshGrid(edp.mgrds_EDD.Item(Location.TableName), False)
                End If
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_sample_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sample_type_code"))
            ' Any of the three depth columns re-checks all three, the edited one included.
            Case "start_depth", "end_depth", "depth_unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("depth_unit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("start_depth"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("end_depth"))
        End Select
    End Sub

End Class
