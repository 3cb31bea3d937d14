' Re-runs edp's after-update handling on related cells in the same grid row whenever one cell is
' edited, so dependent fields are checked again against the new value. Which cells are refreshed
' depends on the edited column's key, and each refresh goes through edp.AfterCellUpdate with the
' original sender.
Imports Infragistics.Win
Imports Infragistics.Win.UltraWinGrid
Imports log4net
Imports EarthSoft.EDP
Imports EarthSoft.Common
Imports System.Windows.Forms
Imports System.Data.SqlClient
Imports System.Net.Http
Imports System.Net.Http.Headers

Partial Public Class WELVORAHandler
    Inherits EddCustomHandler

    ''' <summary>
    ''' sender, e and edp are typed Object, so e.Cell and edp.AfterCellUpdate are resolved
    ''' late-bound at run time, and a mismatched object fails only when the call is reached.
    ''' </summary>
    Private Sub BasicLoc_Refresh(sender As Object, e As Object, edp As Object)
        ' The key is lower-cased before matching, so an edit to "Longitude" matches the first case
        ' and refreshes easting, then northing. Columns not listed trigger no refresh.
        Select Case e.Cell.Column.Key.ToLower
            Case "longitude", "latitude", "alt_coord_type_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("easting"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("northing"))
            ' A coordinate system change touches every coordinate-related cell in the row, the
            ' projected pair first, then the geographic pair and alternate fields.
            Case "coord_sys_desc"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("northing"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("easting"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("longitude"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("latitude"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("alt_coord_type_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("alt_identifier"))
            ' Only the top-of-screen cell is refreshed here, so it is checked again against the
            ' new bottom depth.
            Case "depth_to_bottom_of_screen"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("depth_to_top_of_screen"))
            ' An easting edit refreshes northing, and a northing edit refreshes easting. Both also
            ' refresh the remark, latitude/longitude and alternate identifier fields.
            Case "easting"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("northing"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("remark_1"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("longitude"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("latitude"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("alt_coord_type_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("alt_identifier"))
            Case "northing"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("easting"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("remark_1"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("longitude"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("latitude"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("alt_coord_type_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("alt_identifier"))
            ' A county edit causes the row's state code to be re-evaluated.
            Case "loc_county_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("loc_state_code"))
        End Select
    End Sub

End Class
