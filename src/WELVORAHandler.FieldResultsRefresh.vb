' Re-runs the after-update step on related cells in the same row when a field-results grid cell
' changes, so values that depend on each other are checked together.
Imports EarthSoft.EDP
Imports EarthSoft.Common
Imports EarthSoft.Common.Validation
Imports EarthSoft.Common.ExtensionMethods
Imports System.Xml.Serialization
Imports Infragistics.Win.UltraWinGrid
Imports System.Drawing
Imports System.Windows.Forms

Partial Public Class WELVORAHandler
  Inherits EarthSoft.EDP.EddCustomHandler

#Region "Methods"

  ''' <summary>
  ''' Because e and edp are typed as Object, the Cell member and AfterCellUpdate are resolved at run
  ''' time.
  ''' </summary>
  Private Sub FieldResults_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
    ' The key is lowercased so matching ignores case, and keys not listed here trigger no extra
    ' updates.
    Select Case e.Cell.Column.Key.ToLower
      Case "depth_unit"
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("start_depth"))
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("end_depth"))
      Case "sample_matrix_code"
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("start_depth"))
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("end_depth"))
      ' Editing either depth rechecks the depth unit and both depth cells, including the one just
      ' edited.
      Case "start_depth", "end_depth"
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("depth_unit"))
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("start_depth"))
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("end_depth"))
      Case "sys_sample_code"
        edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_date"))
      Case "task_code"
    End Select
  End Sub

#End Region
End Class
