' When a cell in a location grid row changes, this hands related cells of the same row to the edp
' object's AfterCellUpdate, one after another. The edited column's key picks the group of related
' cells. sender is passed through unchanged to every call. Because sender, e and edp are typed
' Object, every member access is late-bound and is resolved only at run time.
Option Explicit On

Imports EarthSoft.EDP
Imports Infragistics.Win
Imports Infragistics.Win.UltraWinGrid
Imports Infragistics.Win.UltraWinStatusBar

Partial Public Class WELVORAHandler
    Inherits EddCustomHandler

    ''' <summary>
    ''' e must expose Cell.Column.Key and Cell.Row.Cells, and edp must expose
    ''' AfterCellUpdate(sender, cell). Nothing checks this at compile time, so a missing member
    ''' fails only when the call runs.
    ''' </summary>
    Private Sub Location_Refresh(sender As Object, e As Object, edp As Object)
        ' The key is lowercased, so "Datum_Value" and "datum_value" land in the same case. A key
        ' that matches no case triggers no calls, since there is no Case Else.
        Select Case e.Cell.Column.Key.ToLower()
            Case "datum_value" 'Picks up a datum change
                ' A datum value edit refreshes the start date first and then the unit.
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("datum_start_date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("datum_unit"))
            ' These datum fields all share a single refresh of datum_start_date.
            Case "datum_unit", "step_or_linear", "datum_collection_method_code", "datum_desc"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("datum_start_date"))
            Case "depth_to_bottom_of_screen"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("depth_to_top_of_screen"))

            ' A coordinate system change touches every coordinate cell, including
            ' observation_date, but not remark_1.
            Case "coord_sys_desc"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("northing"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("easting"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("observation_date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("longitude"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("latitude"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("alt_coord_type_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("alt_identifier"))
            ' The easting and northing cases mirror each other: each refreshes the opposite axis,
            ' remark_1, and the same four coordinate cells.
            Case "easting"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("northing"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("remark_1"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("longitude"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("latitude"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("alt_coord_type_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("alt_identifier"))
            Case "northing"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("easting"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("remark_1"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("longitude"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("latitude"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("alt_coord_type_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("alt_identifier"))

            ' Editing any one of these four elevation fields refreshes all four, including the
            ' edited cell itself.
            Case "elev_accuracy_value", "elev_accuracy_unit", "elev_datum_code", "elev_collect_method_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("elev_accuracy_value"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("elev_accuracy_unit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("elev_datum_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("elev_collect_method_code"))

            Case "loc_type"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("sys_loc_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("reference_point"))

            ' Latitude and longitude are both refreshed regardless of which one was edited,
            ' followed by the projected and alternate coordinate cells.
            Case "longitude", "latitude"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("longitude"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("latitude"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("easting"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("northing"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("alt_identifier"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("alt_coord_type_code"))
            ' Editing either alternate-coordinate field refreshes itself, its partner, and the
            ' latitude and longitude.
            Case "alt_identifier", "alt_coord_type_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("longitude"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("latitude"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("alt_identifier"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("alt_coord_type_code"))
            ' surf_elev refreshes the whole elevation group plus remark_1, and remark_1 in turn
            ' refreshes surf_elev below.
            Case "surf_elev"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("elev_accuracy_value"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("elev_accuracy_unit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("elev_datum_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("elev_collect_method_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("remark_1"))
            Case "loc_county_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("loc_state_code"))
            Case "remark_1"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("surf_elev"))
            ' Editing either code refreshes loc_type and parent_loc_code, including
            ' parent_loc_code when it is the edited cell.
            Case "parent_loc_code", "sys_loc_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("loc_type"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("parent_loc_code"))

        End Select
    End Sub

End Class
