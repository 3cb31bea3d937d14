' Stand-in for the EDD processor's grid host (the edp object the handler gets with a grid event):
' AfterCellUpdate enters a cell's value again so its checks run as after an edit; RefreshGrid
' redraws a section's grid; both are logged (Updated, Refreshed); mgrds_EDD holds the grids by section name.
Imports System.Data
Imports System.Collections.Generic

Namespace EarthSoft.EDP

    Public Class EddGrids
        Public ReadOnly Property mgrds_EDD As New Dictionary(Of String, DataTable)
        Public ReadOnly Property Refreshed As New List(Of String)
        Public ReadOnly Property Updated As New List(Of String)

        Public Sub New(ByVal efd As EddFormatDefinition)
            For Each table As DataTable In efd.Tables
                mgrds_EDD.Add(table.TableName, table)
            Next
        End Sub

        Public Sub AfterCellUpdate(ByVal sender As Object, ByVal cell As Object)
            Dim row As DataRow = cell.Row.ListObject.Row
            Updated.Add(cell.Column.Key)
            row(cell.Column.Key) = row(cell.Column.Key)
        End Sub

        Public Sub RefreshGrid(ByVal grid As DataTable, ByVal resetLayout As Boolean)
            Refreshed.Add(grid.TableName)
        End Sub
    End Class

End Namespace
