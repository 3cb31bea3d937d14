' When a cell in a VI_Locations row changes, this passes related cells of the same row back to
' edp.AfterCellUpdate so they are rechecked against the new value. The parameters are typed
' Object, so e.Cell and the edp members are bound late and resolved at run time. A changed
' sys_loc_code also triggers a Location grid refresh when the code is found.
Imports EarthSoft.EDP
Imports EarthSoft.Common
Imports Infragistics

Partial Public Class WELVORAHandler
    Inherits EddCustomHandler

#Region "VI_Locations"


    Private Sub VI_Locations_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)


        ' Lowering the key makes the match case-insensitive, and columns not listed cause no
        ' follow-up calls.
        Select Case e.Cell.Column.Key.ToLower
            Case "coord_sys_desc"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("northing"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("easting"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("observation_date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("longitude"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("latitude"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("alt_coord_type_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("alt_identifier"))
            ' Easting and northing each recheck the other one, not themselves, plus remark_1 and
            ' the geographic fields.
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

            Case "building_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("building_code"))

            ' Editing any one of these four fields rechecks all four, including the edited cell
            ' itself.
            Case "longitude", "latitude", "alt_identifier", "alt_coord_type_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("longitude"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("latitude"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("alt_identifier"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("alt_coord_type_code"))


            ' The location code is rechecked before the edited loc_type cell.
            Case "loc_type"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_loc_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("loc_type"))

            Case "sys_loc_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("building_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("loc_type"))
                ' Find searches Location's primary key using the cell's displayed text and returns
                ' Nothing when no row matches, so the refresh runs only for a known code.
                Dim row As DataRow = Location.Rows.Find(e.Cell.Text)
                If row IsNot Nothing Then
                    edp.RefreshGrid(edp.mgrds_EDD.Item(Location.TableName), False)
                End If
            ' A county change rechecks only the state cell.
            Case "loc_county_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("loc_state_code"))

        End Select


    End Sub


#End Region


End Class
