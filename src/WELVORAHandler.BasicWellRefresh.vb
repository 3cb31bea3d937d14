' Refresh handlers for grid edits. Each one lowercases the edited column's key, then asks the
' passed edp object to re-run AfterCellUpdate on cells in the same row, or to redraw the Location
' grid. The parameters are typed Object, so calls such as e.Cell and edp.AfterCellUpdate are
' resolved at run time.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Net.Http
Imports EarthSoft.EDP
Imports EarthSoft.EDP.Comet
Imports EarthSoft.Common
Imports EarthSoft.Common.DwrUtil
Imports EarthSoft.Common.Extensions
Imports Infragistics.Win.UltraWinGrid
Imports Infragistics.Win

Partial Public Class WELVORAHandler
    Inherits EarthSoft.EDP.EddCustomHandler

#Region " BasicWell Refresh "
    Private Sub BasicWell_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        ' Columns not listed here trigger nothing.
        Select Case e.Cell.Column.Key.ToLower
            Case "depth_of_well"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("depth_unit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("depth_measure_method"))
            Case "well_status"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("abandonment_date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("datum_collection_method_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("top_casing_elev"))
            ' Height and unit refresh each other in both directions, so editing either one
            ' rechecks its partner. Sump length and unit are paired the same way.
            Case "stickup_height"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("stickup_unit"))
            Case "stickup_unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("stickup_height"))
            Case "sump_length"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sump_unit"))
            Case "sump_unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sump_length"))

            Case "sys_loc_code"
                ' Rows.Find searches on Location's primary key. A code that matches no Location
                ' row returns Nothing, and the grid is not redrawn.
                Dim location_row As DataRow = Location.Rows.Find(e.Cell.Text)
                If location_row IsNot Nothing Then
                    edp.RefreshGrid(edp.mgrds_EDD.Item(Location.TableName), False)
                End If

        End Select
    End Sub
#End Region

#Region " BasicWaterLevel Refresh "
    Private Sub BasicWaterLevel_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        Select Case e.Cell.Column.Key.ToLower
            Case "sys_loc_code"
                ' Re-runs AfterCellUpdate on the edited sys_loc_code cell itself, not on any other
                ' cell.
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_loc_code"))
            Case Else

        End Select
    End Sub

    ''' <summary>
    ''' Same pattern as the water-level handler, with the empty Case Else ignoring all other
    ''' columns.
    ''' </summary>
    Private Sub BasicGeology_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        Select Case e.Cell.Column.Key.ToLower
            Case "sys_loc_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_loc_code"))
            Case Else

        End Select
    End Sub

#End Region


End Class
