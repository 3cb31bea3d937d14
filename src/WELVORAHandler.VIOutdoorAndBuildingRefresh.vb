' Grid cell-edit handlers that check which column was edited, comparing its key in lowercase so
' case is ignored, then replay the host's AfterCellUpdate on the same row's building_code cell.
' The location handler also refreshes the VI_Locations grid when the new code matches a row there.
' e and edp are typed Object, so their members are resolved at run time.
Imports EarthSoft.EDP

Partial Public Class WELVORAHandler
    Inherits EddCustomHandler

    '   ********************** BEGIN Procedure Level 30 Event Handlers ********************
#Region "Level 30 Event Handlers"

    '   ********************* Start VI wells Module ***********************************

    '  Handler for location code this probably should be a subroutine doing this onmode change
    '===========================================
    Private Sub VI_Outdoor_Locations_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        If e.Cell.Column.Key.ToLower = "sys_loc_code" Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("building_code"))
            ' Find matches the edited text against VI_Locations' primary key and returns Nothing
            ' on no match, which skips the refresh.
            Dim locationRow As DataRow = VI_Locations.Rows.Find(e.Cell.Text)
            If Not locationRow Is Nothing Then
                edp.RefreshGrid(edp.mgrds_EDD.Item(VI_Locations.TableName), False)
            End If
        End If
    End Sub
    '=============================================
    Private Sub VI_Building_Parameters_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        ' Or evaluates all four comparisons, and any one match triggers the replay.
        If e.Cell.Column.Key.ToLower = "building_code" Or e.Cell.Column.Key.ToLower = "measurement_date" Or e.Cell.Column.Key.ToLower = "param_code" Or e.Cell.Column.Key.ToLower = "task_code" Then

            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("building_code"))
        End If
    End Sub
    '=============================================

#End Region
    '   ********************** END Procedure Level 30 Event Handlers **********************

End Class
