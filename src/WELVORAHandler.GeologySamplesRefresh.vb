' When one of four columns in a geology sample row is edited, calls edp.AfterCellUpdate on that
' row's paired date or unit cell.
Imports Infragistics.Win.UltraWinGrid
Imports EarthSoft.EDP

Partial Public Class WELVORAHandler
    Inherits EarthSoft.EDP.EddCustomHandler

    Private Sub GeologySamples_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        ' e and edp are late-bound Objects. The key is lowercased, so matching ignores case, and
        ' any other column makes no call.
        Select Case e.Cell.Column.Key.ToLower
            Case "geo_sample_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("sample_date"))
            Case "k"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("k_unit"))
            Case "organic_carbon"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("organic_carbon_unit"))
            Case "rel_density"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("density_unit"))
        End Select
    End Sub

End Class
