' Connects the handler to an EDD format definition. It binds each "_v5" table of the format to a
' handler property, subscribes column-change, row-change, delete, clear and bulk-load events to
' the check routines, and caches the parent relations that later checks use. It also refreshes or
' trims some reference tables in the package. A single edited cell goes to a per-table dispatcher
' such as CheckLocation, which picks numbered check routines by the lowercased column name. A bulk
' load sets isLoading in BeforeDataLoad; AfterDataLoad then replays the cross-table checks on the
' loaded data and clears the flag.
Imports EarthSoft.EDP
Imports EarthSoft.Common.Services
Imports EarthSoft.Common.Data

Partial Public Class WELVORAHandler
    Inherits EarthSoft.EDP.EddCustomHandler

#Region "Private variables"

    'Memo note! The _DoConversion boolean variable must be turned 'off' for live production stuff
    'Still need a way to test code here instead of creating multiple versions of a Handler to do the conversion

#End Region

    ''' <summary>
    ''' Keeps the format definition in _formatDefinition, assigns the table properties, then
    ''' subscribes handlers and resolves relations in that order. Everything runs inside one Try, so
    ''' any exception is logged and every step after it is skipped, leaving later handlers
    ''' unsubscribed and the reference tables untouched.
    ''' </summary>
    Public Overrides Sub AddDataHandlers(ByRef Efd As EarthSoft.EDP.EddFormatDefinition)
        'This procedure will include lines of code that assign the variables with their values
        Try
            _formatDefinition = Efd

            ' The handlers and relation lookups below read these properties, so the assignments
            ' must come before any AddHandler or ParentRelations call.
            Me.DataProvider = Efd.Tables("DataProvider_v5")
            Me.Subfacility = Efd.Tables("Subfacility_v5")
            Me.Location = Efd.Tables("Location_v5")
            Me.LocationParameter = Efd.Tables("LocationParameter_v5")
            Me.Files = Efd.Tables("Files_v5")
            Me.Task = Efd.Tables("Task_v5")
            Me.DrillActivity = Efd.Tables("DrillActivity_v5")
            Me.DownholePoint = Efd.Tables("DownholePoint_v5")
            Me.Lithology = Efd.Tables("Lithology_v5")
            Me.Well = Efd.Tables("Well_v5")
            Me.WellConstruction = Efd.Tables("WellConstruction_v5")
            Me.GeologySamples = Efd.Tables("GeologySamples_v5")
            Me.FieldSample = Efd.Tables("FieldSample_v5")
            Me.COC = Efd.Tables("COC_v5")
            Me.SampleParameter = Efd.Tables("SampleParameter_v5")
            Me.WaterLevel = Efd.Tables("WaterLevel_v5")
            Me.ExtractionInjectionWells = Efd.Tables("ExtractionInjectionWells_v5")
            Me.SoilGas = Efd.Tables("SoilGas_v5")
            Me.FieldResults = Efd.Tables("FieldResults_v5")
            Me.Sample = Efd.Tables("Sample_v5")
            Me.TestResultQC = Efd.Tables("TestResultQC_v5")
            Me.Batch = Efd.Tables("Batch_v5")
            Me.BasicLoc = Efd.Tables("BasicLocations_v5")
            Me.BasicWell = Efd.Tables("BasicWell_v5")
            Me.BasicWaterLevel = Efd.Tables("BasicWater_Level_v5")
            Me.BasicChemistry = Efd.Tables("BasicChemistry_v5")
            Me.BasicGeology = Efd.Tables("BasicGeology_v5")
            Me.VI_Bldg_Address = Efd.Tables("VI_Bldg_Address_v5")
            Me.VI_Building_Inspection = Efd.Tables("VI_Building_Inspection_v5")
            Me.VI_BuildingParams = Efd.Tables("VI_Building_Parameters_v5")
            Me.VI_Locations = Efd.Tables("VI_Locations_v5")
            Me.VI_Outdoor_Locations = Efd.Tables("VI_Outdoor_Locations_v5")
            Me.VI_Samples = Efd.Tables("VI_Samples_v5")
            Me.VI_TestResultsQC = Efd.Tables("VI_TestResultsQC_v5")
            Me.VI_Batches = Efd.Tables("VI_Batches_v5")


            ' Hook up event handlers for the various tables.
            AddHandler Subfacility.ColumnChanged, AddressOf Subfacility_ColumnChanged
            ' Each ColumnChanged subscription runs its dispatcher once per edited cell, and the
            ' dispatcher chooses its checks from the column name.
            AddHandler Location.ColumnChanged, AddressOf CheckLocation
            AddHandler LocationParameter.ColumnChanged, AddressOf CheckLocationParameter
            AddHandler Task.ColumnChanged, AddressOf Task_ColumnChanged
            AddHandler DrillActivity.ColumnChanged, AddressOf CheckDrillActivity
            AddHandler DownholePoint.ColumnChanged, AddressOf CheckDownholePoint
            AddHandler Lithology.ColumnChanged, AddressOf CheckLithology
            AddHandler Well.ColumnChanged, AddressOf CheckWell

            ' Both a row commit and a row deletion on Well go to the same refresh handler, while
            ' clearing the whole table goes to a separate one.
            AddHandler Well.RowDeleted, AddressOf GridRefreshRowDeleted
            AddHandler Well.RowChanged, AddressOf GridRefreshRowDeleted
            AddHandler Well.TableCleared, AddressOf GridRefreshTableCleared

            ' WellConstruction is wired the same way as Well: a column dispatcher plus refresh on
            ' row change, delete and clear.
            AddHandler WellConstruction.ColumnChanged, AddressOf CheckWellConstruction

            AddHandler WellConstruction.RowDeleted, AddressOf GridRefreshRowDeleted
            AddHandler WellConstruction.RowChanged, AddressOf GridRefreshRowDeleted
            AddHandler WellConstruction.TableCleared, AddressOf GridRefreshTableCleared

            AddHandler GeologySamples.ColumnChanged, AddressOf CheckGeologySamples
            AddHandler FieldSample.ColumnChanged, AddressOf CheckFieldSamples
            AddHandler COC.ColumnChanged, AddressOf CheckCOC
            AddHandler SampleParameter.ColumnChanged, AddressOf CheckSampleParameter
            AddHandler WaterLevel.ColumnChanged, AddressOf CheckWaterLevel
            AddHandler ExtractionInjectionWells.ColumnChanged, AddressOf CheckExtractionInjectionWells
            AddHandler SoilGas.ColumnChanged, AddressOf CheckSoilGas
            AddHandler FieldResults.ColumnChanged, AddressOf CheckFieldResults
            AddHandler Sample.ColumnChanged, AddressOf CheckSample
            AddHandler TestResultQC.ColumnChanged, AddressOf CheckTestResultQC
            AddHandler Batch.ColumnChanged, AddressOf CheckBatch
            AddHandler BasicLoc.ColumnChanged, AddressOf CheckBasicLoc
            AddHandler BasicWell.ColumnChanged, AddressOf CheckBasicWell
            AddHandler BasicWaterLevel.ColumnChanged, AddressOf CheckBasicWaterLevel
            AddHandler BasicChemistry.ColumnChanged, AddressOf CheckBasicChemistry
            AddHandler BasicGeology.ColumnChanged, AddressOf CheckBasicGeology
            AddHandler VI_Bldg_Address.ColumnChanged, AddressOf CheckVI_Bldg_Address
            AddHandler VI_Building_Inspection.ColumnChanged, AddressOf CheckVI_Building_Inspection
            AddHandler VI_BuildingParams.ColumnChanged, AddressOf CheckVI_Building_Parameters
            AddHandler VI_Locations.ColumnChanged, AddressOf CheckVI_Locations

            ' VI_Locations refreshes on row change and deletion, but no TableCleared handler is
            ' attached to it here.
            AddHandler VI_Locations.RowDeleted, AddressOf GridRefreshRowDeleted
            AddHandler VI_Locations.RowChanged, AddressOf GridRefreshRowDeleted

            AddHandler VI_Outdoor_Locations.ColumnChanged, AddressOf CheckVI_Outdoor_Locations
            AddHandler VI_Samples.ColumnChanged, AddressOf CheckVI_Samples
            AddHandler VI_TestResultsQC.ColumnChanged, AddressOf CheckVI_TestResultsQC
            AddHandler VI_Batches.ColumnChanged, AddressOf CheckVI_Batches

            ' The batch tables also get a row-level handler that runs once a whole row is
            ' committed, in addition to their per-cell checks.
            AddHandler VI_Batches.RowChanged, AddressOf VI_Batch_RowChanged
            AddHandler Batch.RowChanged, AddressOf Batch_RowChanged

            ' Task runs the same cross-check on both a row commit and a row deletion, so removing
            ' a task row is rechecked just as an edit is.
            AddHandler Task.RowChanged, AddressOf Task_CrossCheck
            AddHandler Task.RowDeleted, AddressOf Task_CrossCheck

            ' Only these five tables report bulk loads, and all of them share the same pair of
            ' handlers; AfterDataLoad tells them apart by table name.
            AddHandler Location.BeforeDataLoad, AddressOf BeforeDataLoad
            AddHandler Location.AfterDataLoad, AddressOf AfterDataLoad

            AddHandler Well.BeforeDataLoad, AddressOf BeforeDataLoad
            AddHandler Well.AfterDataLoad, AddressOf AfterDataLoad

            AddHandler BasicWell.BeforeDataLoad, AddressOf BeforeDataLoad
            AddHandler BasicWell.AfterDataLoad, AddressOf AfterDataLoad

            AddHandler VI_Locations.BeforeDataLoad, AddressOf BeforeDataLoad
            AddHandler VI_Locations.AfterDataLoad, AddressOf AfterDataLoad

            AddHandler VI_Outdoor_Locations.BeforeDataLoad, AddressOf BeforeDataLoad
            AddHandler VI_Outdoor_Locations.AfterDataLoad, AddressOf AfterDataLoad

            AddHandler Well.RowDeleted, AddressOf GridRefreshRowDeleted
            ' BasicWell gets the same delete and clear refresh handlers as Well.
            AddHandler BasicWell.RowDeleted, AddressOf GridRefreshRowDeleted

            AddHandler Well.TableCleared, AddressOf GridRefreshTableCleared
            AddHandler BasicWell.TableCleared, AddressOf GridRefreshTableCleared

            ' These checks run on whole-row commits or deletions rather than per cell, so they see
            ' every column of the row at once.
            AddHandler Me.DataProvider.RowChanged, AddressOf DRP_CrossCheck
            AddHandler Me.DataProvider.RowDeleted, AddressOf DRP_CrossCheck
            AddHandler Me.Sample.RowChanged, AddressOf ERR20
            AddHandler Me.Well.RowChanged, AddressOf ERR151a
            AddHandler Me.BasicWell.RowChanged, AddressOf ERR151a

            ' Initialize our relation variables.
            samplesToTestResults = DirectCast(TestResultQC, EddTable).ParentRelations("FK_TestResultQC_Sample")
            viSamplesToTestResults = DirectCast(VI_TestResultsQC, EddTable).ParentRelations("FK_VI_TestResultQC_VI_Samples")
            Well_Location = Well.ParentRelations("FK_Location_Well")
            BasicWell_Location = BasicWell.ParentRelations("FK_Location_BasicWell")

            ' In restricted security mode the package's dt_facility table is emptied and then
            ' refilled from the database. Clearing it first means the table ends up holding only
            ' the freshly queried rows rather than adding them to whatever rows it already held.
            If Efd.package.Connection IsNot Nothing Then
                If Efd.package.Connection.SecurityMode = EarthSoft.Common.Data.Connection.SecurityModes.Restricted Then
                    If Efd.package.Tables.Contains("dt_facility") Then
                        Efd.package.Tables("dt_facility").Clear()

                        Efd.package.Connection.Fill(Efd.package, "dt_facility", New SafeSqlString("select * from dt_facility"))
                    End If

                End If
            End If

            ' This step runs only when the package has a connection; in the sample type and matrix
            ' reference tables, rows whose remark reads "wqx" in any letter case are removed from
            ' memory.
            If Efd.package.Connection IsNot Nothing Then
                If Efd.package.Tables.Contains("rt_sample_type") Then
                    RemoveWqxReferences(Efd.package.Tables("rt_sample_type"), "remark", "wqx")
                End If

                If Efd.package.Tables.Contains("rt_matrix") Then
                    RemoveWqxReferences(Efd.package.Tables("rt_matrix"), "remark", "wqx")
                End If
            End If


        Catch ex As Exception
            Log.Error("Error setting data handlers.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Walks from the last row down to the first so that removing row i never shifts a row that is
    ''' still to be visited; a forward walk would skip the row that follows each removal. Only the
    ''' cell is lowercased, so wqxValue must be given in lowercase. For remarks "WQX", "Wqx" and
    ''' "other", the first two rows go and the third stays.
    ''' </summary>
    Private Sub RemoveWqxReferences(table As DataTable, columnName As String, wqxValue As String)
        For i As Integer = table.Rows.Count - 1 To 0 Step -1

            If table.Rows(i)(columnName).ToString.ToLower = wqxValue Then
                table.Rows.Remove(table.Rows(i))
            End If
        Next
    End Sub

    ''' <summary>
    ''' A single isLoading flag is shared by every table that reports loads; it stays True until
    ''' AfterDataLoad finishes its re-checks.
    ''' </summary>
    Private Sub BeforeDataLoad(ByVal eddTable As EarthSoft.EDP.EddTable)
        Me.isLoading = True
    End Sub

    ''' <summary>
    ''' A bulk load fills a table without the per-cell checks in other tables seeing the new rows.
    ''' So each loaded table triggers a re-check of the tables whose rules depend on it. Location
    ''' rows are taken through Select, which leaves out rows marked deleted.
    ''' </summary>
    Private Sub AfterDataLoad(ByVal eddTable As EarthSoft.EDP.EddTable)
        ' For each location row, a column-change event is built for loc_type carrying that row's
        ' current value, so ERR151 and ERR152 run exactly as if loc_type had just been typed in.
        If eddTable.TableName = Me.Location.TableName Then
            For Each row As DataRow In Me.Location.Select()
                ERR151(New DataColumnChangeEventArgs(row, row.Table.Columns("loc_type"), row("loc_type")))
                ERR152(New DataColumnChangeEventArgs(row, row.Table.Columns("loc_type"), row("loc_type")))
            Next
        End If

        ' A Well load replays only ERR151 over every location row, with the event built on
        ' Location's own loc_type column.
        If eddTable.TableName = Me.Well.TableName Then
            For Each row As DataRow In Me.Location.Select()
                ERR151(New DataColumnChangeEventArgs(row, Me.Location.Columns("loc_type"), row("loc_type")))
            Next
        End If

        ' A BasicWell load replays ERR151 over the locations and then ERR78 over the VI location
        ' rows. The VI loop walks Rows directly rather than Select.
        If eddTable.TableName = Me.BasicWell.TableName Then
            For Each row As DataRow In Me.Location.Select()
                ERR151(New DataColumnChangeEventArgs(row, Me.Location.Columns("loc_type"), row("loc_type")))
            Next

            For Each row As DataRow In Me.VI_Locations.Rows
                ERR78(New DataColumnChangeEventArgs(row, Me.VI_Outdoor_Locations.Columns("loc_type"), row("loc_type")))
            Next
        End If

        ' Loading VI locations replays only ERR152 over the Location rows, the same check that a
        ' Location load runs together with ERR151.
        If eddTable.TableName = Me.VI_Locations.TableName Then
            For Each row As DataRow In Me.Location.Select()
                ERR152(New DataColumnChangeEventArgs(row, row.Table.Columns("loc_type"), row("loc_type")))
            Next
        End If

        If eddTable.TableName = Me.VI_Outdoor_Locations.TableName Then
            For Each row As DataRow In Me.VI_Locations.Rows
                ERR78(New DataColumnChangeEventArgs(row, Me.VI_Outdoor_Locations.Columns("loc_type"), row("loc_type")))
            Next
        End If

        ' These two branches test the loaded table's Namespace, not its TableName, against the
        ' sample table names.
        If eddTable.Namespace = Me.Sample.TableName Then
            For Each row As DataRow In Me.Task.Rows
                ERR97(New DataColumnChangeEventArgs(row, Me.Task.Columns("task_code"), row("task_code")))
            Next
        End If

        If eddTable.Namespace = Me.VI_Samples.TableName Then
            For Each row As DataRow In Me.VI_Samples.Rows
                ' ERR49 takes VI_Locations as a second argument alongside the built event for each
                ' VI sample's sys_loc_code.
                ERR49(New DataColumnChangeEventArgs(row, Me.Task.Columns("sys_loc_code"), row("sys_loc_code")), Me.VI_Locations)
            Next
        End If

        ' The flag is reset only after every replayed check has run, so isLoading covers the whole
        ' load, including these checks.
        Me.isLoading = False
    End Sub


    Private Sub Facility_RowChanged(ByVal sender As System.Object, ByVal e As System.Data.DataRowChangeEventArgs)

    End Sub

    Private Sub ActionLevels_RowChanged(ByVal sender As System.Object, ByVal e As System.Data.DataRowChangeEventArgs)

    End Sub

    Private Sub ActionLevelParameters_RowChanged(ByVal sender As System.Object, ByVal e As System.Data.DataRowChangeEventArgs)

    End Sub

    Private Sub ActionLevelLookups_RowChanged(ByVal sender As System.Object, ByVal e As System.Data.DataRowChangeEventArgs)

    End Sub


    Private Sub CheckFacility(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "facility_code"
                ERR55(e)
            Case Else

        End Select
    End Sub


    ''' <summary>
    ''' Matching on the lowercased column name makes the dispatch case-insensitive. An edit to
    ''' subfacility_code runs ERR95 before ERR55, and an edit to county fills in the state through
    ''' PopulateState.
    ''' </summary>
    Private Sub Subfacility_ColumnChanged(ByVal sender As System.Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "parent_subfacility_code"
                ERR95(e)
            Case "county"
                PopulateState(e)
            Case "subfacility_code"
                ERR95(e)
                ERR55(e)
            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' Picks the checks for an edited Location cell by its lowercased column name, and several
    ''' columns share the same checks. For example, easting and northing both run ERR06, ERR09,
    ''' ERR17 and ERR38. Columns that are not listed, and loc_major_basin, pass through with no
    ''' check.
    ''' </summary>
    Private Sub CheckLocation(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "easting"
                ERR06(e)
                ERR09(e)
                ERR17(e)
                ERR38(e)
                ' ConvertCoord runs only when _DoConversion is True, and only after this column's
                ' checks have run on the value as entered.
                If _DoConversion = True Then
                    ConvertCoord(e)
                End If
            Case "northing"
                ERR06(e)
                ERR09(e)
                ERR17(e)
                ERR38(e)
                If _DoConversion = True Then
                    ConvertCoord(e)
                End If
            ' Latitude, longitude and the alternate identifier and coordinate type columns all run
            ' the same five checks, in the same order.
            Case "longitude"
                ERR17(e)
                ERR85(e)
                ERR38(e)
                ERR159(e)
                ERR77(e)
                If _DoConversion = True Then
                    ConvertCoord(e)
                End If
            Case "latitude"
                ERR17(e)
                ERR85(e)
                ERR38(e)
                ERR159(e)
                ERR77(e)
                If _DoConversion = True Then
                    ConvertCoord(e)
                End If
            Case "alt_identifier"
                ERR17(e)
                ERR85(e)
                ERR38(e)
                ERR159(e)
                ERR77(e)
                If _DoConversion = True Then
                    ConvertCoord(e)
                End If
            Case "alt_coord_type_code"
                ERR17(e)
                ERR85(e)
                ERR38(e)
                ERR159(e)
                ERR77(e)
                If _DoConversion = True Then
                    ConvertCoord(e)
                End If
            Case "coord_sys_desc"
                ERR06(e)
                ERR88(e)
                ERR150(e)
                If _DoConversion = True Then
                    ConvertCoord(e)
                End If
            Case "data_provider"
                ERR54(e)
                ERR86(e)
            ' A change to any of the four datum description columns runs ERR27 on the row.
            Case "datum_start_date", "step_or_linear", "datum_collection_method_code", "datum_desc"
                ERR27(e)
            Case "datum_value", "datum_unit"
                ' ERR16 receives the value column and the unit column as a pair of names, so one
                ' routine checks both the datum pair and the elevation accuracy pair.
                ERR16(e, "datum_value", "datum_unit")
            Case "elev_accuracy_value", "elev_accuracy_unit"
                ERR10(e)
                ERR16(e, "elev_accuracy_value", "elev_accuracy_unit")
            Case "elev_collect_method_code"
                ERR10(e)
            Case "elev_datum_code"
                ERR01(e)
            Case "horz_datum_code"
                ERR01(e)
            Case "loc_major_basin"

            Case "loc_county_code"
                ' ERR03 is given the edited county column and loc_state_code and runs before
                ' PopulateState changes the state.
                ERR03(e, e.Column.ColumnName, "loc_state_code")
                PopulateState(e)
            ' A loc_type edit runs four checks; ERR151 and ERR152 are the same ones AfterDataLoad
            ' replays across all locations after a bulk load.
            Case "loc_type"
                ERR81(e)
                ERR151(e)
                ERR152(e)
                ERR153(e)
            Case "observation_date"
                ERR88(e)
            Case "reference_point"
                ERR81(e)
            Case "remark_1"
                ERR09(e)
                ERR09a(e)
                ERR17(e)
            Case "surf_elev"
                ERR10(e)
                ERR06A(e)
                ERR154(e)
                ERR09a(e)
            ' An edit to sys_loc_code also runs ERR151, so a renamed location is checked against
            ' the same rule that is replayed after Location, Well and BasicWell loads.
            Case "sys_loc_code"
                ERR55(e)
                ERR151(e)
                ERR81(e)
            Case "elev_unit"
                ERR154(e)
            Case "parent_loc_code"
                ERR240(e)
            Case Else
        End Select
    End Sub

End Class
