' Keeps grid cells consistent after a user edit by routing the cell-update event to refresh
' routines chosen by the name of the edited row's table. Some tables trigger several refreshes in
' a fixed order, and Subfacility_Refresh re-raises the update on linked cells of the same row. Two
' helpers find the data-provider columns of a table and clear one error type from them. Any
' exception during dispatch is discarded.
Imports EarthSoft.EDP

Partial Public Class WELVORAHandler
	Inherits EarthSoft.EDP.EddCustomHandler

#Region "table definitions"

#End Region


	''' <summary>
	''' Matches column names case-insensitively but returns them in their original casing; a table
	''' with neither column yields an empty list.
	''' </summary>
	Private Function GetDataProviderColumns(ByVal table As DataTable) As List(Of String)
		Dim columns As New List(Of String)
		For Each column As DataColumn In table.Columns
			Select Case column.ColumnName.ToLower
				Case "data_provider", "sampling_company_code"
					columns.Add(column.ColumnName)
			End Select
		Next
		Return columns
	End Function

	''' <summary>
	''' Clears the given error type from each listed column of every row; an empty table or column
	''' list does nothing.
	''' </summary>
	Private Sub removeDPErrors(ByVal table As DataTable, ByVal dpColumns As List(Of String), ByVal errorType As EarthSoft.EDP.EddErrors)

		For Each row As DataRow In table.Rows
			For Each column As String In dpColumns
				RemoveError(row, row.Table.Columns.Item(column), errorType)
			Next
		Next

	End Sub

	''' <summary>
	''' sender, e and edp are Object, so members such as e.cell.row.listObject are resolved by late
	''' binding at run time.
	''' </summary>
	Public Overrides Sub Grid_AfterCellUpdate(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)

		' A failure in any branch, including the DataRowView cast, is swallowed here, and the
		' refreshes after it in the same branch are skipped.
		Try

			Dim table As String = CType(e.cell.row.listObject, DataRowView).DataView.Table.TableName
			' Branches with empty bodies mark tables that need no follow-up work after an edit.
			If table = DataProvider.TableName Then

			ElseIf table = Subfacility.TableName Then
				Subfacility_Refresh(sender, e, edp)

			ElseIf table = Location.TableName Then
				' An edit in the Location table also refreshes the BasicWell, Well and Sample
				' handlers, in that order.
				Location_Refresh(sender, e, edp)
				BasicWell_Refresh(sender, e, edp)
				Well_Refresh(sender, e, edp)
				Sample_Refresh(sender, e, edp)

			ElseIf table = LocationParameter.TableName Then

			ElseIf table = Task.TableName Then
				Task_Refresh(sender, e, edp)

			ElseIf table = DrillActivity.TableName Then
				DrillActivity_Refresh(sender, e, edp)

			ElseIf table = DownholePoint.TableName Then

			ElseIf table = Lithology.TableName Then
				Lithology_Refresh(sender, e, edp)

			ElseIf table = Well.TableName Then
				BasicWell_Refresh(sender, e, edp)
				Well_Refresh(sender, e, edp)
				Location_Refresh(sender, e, edp)

			ElseIf table = WellConstruction.TableName Then
				WellConstruction_Refresh(sender, e, edp)
				Well_Refresh(sender, e, edp)
				Location_Refresh(sender, e, edp)

			ElseIf table = GeologySamples.TableName Then
				GeologySamples_Refresh(sender, e, edp)

			ElseIf table = FieldSample.TableName Then
				FieldSample_Refresh(sender, e, edp)

			ElseIf table = COC.TableName Then

			ElseIf table = SampleParameter.TableName Then

			ElseIf table = WaterLevel.TableName Then
				WaterLevel_Refresh(sender, e, edp)

			ElseIf table = ExtractionInjectionWells.TableName Then
				ExtractionInjectionWells_Refresh(sender, e, edp)

			ElseIf table = SoilGas.TableName Then

			ElseIf table = FieldResults.TableName Then
				FieldResults_Refresh(sender, e, edp)

			ElseIf table = Sample.TableName Then
				' Sample and TestResultQC refresh each other, with the order reversed depending on
				' which table was edited.
				Sample_Refresh(sender, e, edp)
				TestResultQC_Refresh(sender, e, edp)

			ElseIf table = TestResultQC.TableName Then
				TestResultQC_Refresh(sender, e, edp)
				Sample_Refresh(sender, e, edp)

			ElseIf table = Batch.TableName Then

			ElseIf table = BasicLoc.TableName Then
				BasicLoc_Refresh(sender, e, edp)

			ElseIf table = BasicWell.TableName Then
				BasicWell_Refresh(sender, e, edp)
				Well_Refresh(sender, e, edp)
				Location_Refresh(sender, e, edp)

			ElseIf table = BasicWaterLevel.TableName Then
				BasicWaterLevel_Refresh(sender, e, edp)

			ElseIf table = BasicChemistry.TableName Then
				BasicChemistry_Refresh(sender, e, edp)

			ElseIf table = BasicGeology.TableName Then
				BasicGeology_Refresh(sender, e, edp)

			ElseIf table = VI_Bldg_Address.TableName Then

			ElseIf table = VI_BuildingParams.TableName Then
				VI_Building_Parameters_Refresh(sender, e, edp)

			ElseIf table = VI_Building_Inspection.TableName Then
				VI_Building_Inspection_Refresh(sender, e, edp)

			ElseIf table = VI_Locations.TableName Then
				VI_Locations_Refresh(sender, e, edp)

			ElseIf table = VI_Outdoor_Locations.TableName Then
				VI_Outdoor_Locations_Refresh(sender, e, edp)
				VI_Locations_Refresh(sender, e, edp)

			ElseIf table = VI_Samples.TableName Then
				VI_Samples_Refresh(sender, e, edp)

			ElseIf table = VI_TestResultsQC.TableName Then
				VI_TestResultsQC_Refresh(sender, e, edp)

			ElseIf table = VI_Batches.TableName Then

			End If

		Catch ex As Exception

		End Try

	End Sub

	''' <summary>
	''' Re-raises the update on a related cell in the same row so it is handled again: a county edit
	''' rechecks state, and the two subfacility code columns recheck each other.
	''' </summary>
	Private Sub Subfacility_Refresh(sender, e, edp)

		' Lower-casing the key makes the match case-insensitive; edits to any other column do
		' nothing.
		Select Case e.Cell.Column.Key.ToLower

			Case "county"
				edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("state"))

			Case "parent_subfacility_code"
				edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("subfacility_code"))

			Case "subfacility_code"
				edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("parent_subfacility_code"))

		End Select

	End Sub

End Class
