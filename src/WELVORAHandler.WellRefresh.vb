' Keeps related fields in well and well-construction grid rows in step: when a cell changes, each
' handler calls the EDP object's AfterCellUpdate on other cells in the same row whose handling
' depends on the changed value, such as a measurement and its unit. The sender, event args and EDP
' object are all typed as Object, so members like Cell, AfterCellUpdate and RefreshGrid are bound
' at run time.
Imports Infragistics.Win.UltraWinGrid
Imports EarthSoft.Common
Imports EarthSoft.EDP
Imports Infragistics.Win.UltraWinStatusBar
Imports Infragistics.Win

Partial Public Class WELVORAHandler
    Inherits EddCustomHandler

    ' ----------------------
	'  DECLARE VARIABLES
    ' ----------------------

	'-------------------
	'   THE HANDLERS
	'-------------------
    Private Sub Well_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        ' Column keys are lowercased, so matching ignores column-name case, and any column not
        ' listed here triggers nothing.
        Select Case e.Cell.Column.Key.ToLower
            Case "depth_of_well"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("depth_unit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("depth_measure_method"))
            Case "well_status"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("abandonment_date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("datum_collection_method_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("top_casing_elev"))
            Case "stickup_height"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("stickup_unit"))
            ' Height and unit point at each other, so editing either one re-runs the other, and
            ' the sump fields pair the same way.
            Case "stickup_unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("stickup_height"))
            Case "sump_length"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sump_unit"))
            Case "sump_unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sump_length"))
            Case "sys_loc_code"
                ' The Location grid is refreshed only when the entered code matches a Location row
                ' by primary key, and an unknown code leaves it unchanged.
                Dim row As DataRow = Location.Rows.Find(e.Cell.Text)
                If (row IsNot Nothing) Then
                    edp.RefreshGrid(edp.mgrds_EDD.Item(Location.TableName), False)
                End If
        End Select
    End Sub

    Private Sub WellConstruction_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        Select Case e.Cell.Column.Key.ToLower
            Case "inner_diameter", "outer_diameter"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("diameter_unit"))
            Case "slot_size"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("slot_size_unit"))
            ' An edit to end_depth also re-runs end_depth itself, after sys_loc_code.
            Case "start_depth", "end_depth", "segment_type"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_loc_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("end_depth"))
            Case "thickness"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("thickness_unit"))
        End Select
    End Sub
End Class
