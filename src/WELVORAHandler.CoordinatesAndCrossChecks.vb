' Runs row-level checks and derived-value updates for this handler. It flags the value -999999 in
' coordinate pairs and flags "N" samples that have no sys_loc_code. It converts between state
' plane and latitude/longitude through DotSpatial, loaded by reflection, and fills chemical_name
' from the rt_analyte reference table. It also cross-checks the data provider and task tables:
' when the first real row appears, it adds foreign-key relations to every child table holding the
' matching column and suspends that column's lookup. When the last real row goes, it removes those
' relations and restores the lookups it saved. The shared state is the DP_HasDataRow and
' Task_HasDataRow flags, the DP_Lookup and TC_Lookup dictionaries, and _DoConversion.
Option Explicit On

Imports EarthSoft.EDP
Imports EarthSoft.Common
Imports System.Text.RegularExpressions
Imports System.Reflection
Partial Public Class WELVORAHandler
    Inherits EddCustomHandler

#Region "Error Handling"
    ''' <summary>
    ''' Checks each pair as a whole: if either longitude or latitude reads as the string "-999999",
    ''' both columns get Err159, and otherwise both are cleared. For example, longitude "-999999"
    ''' with latitude "39.7" flags both columns.
    ''' </summary>
    Friend Sub ERR159(ByVal e As DataColumnChangeEventArgs)
        Dim r As DataRow = e.Row
        If r("longitude").ToString = "-999999" OrElse r("latitude").ToString = "-999999" Then
            AddError(e.Row, e.Row.Table.Columns("longitude"), EddErrors.Err159)
            AddError(e.Row, e.Row.Table.Columns("latitude"), EddErrors.Err159)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("longitude"), EddErrors.Err159)
            RemoveError(e.Row, e.Row.Table.Columns("latitude"), EddErrors.Err159)
        End If

        '[#8025] 20091007 Added check for Easting or Northing with a value of '-999999'
        If r("easting").ToString = "-999999" OrElse r("northing").ToString = "-999999" Then
            AddError(e.Row, e.Row.Table.Columns("easting"), EddErrors.Err159)
            AddError(e.Row, e.Row.Table.Columns("northing"), EddErrors.Err159)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("easting"), EddErrors.Err159)
            RemoveError(e.Row, e.Row.Table.Columns("northing"), EddErrors.Err159)
        End If
    End Sub

    ''' <summary>
    ''' The ToUpper comparison makes "n" count as well. Only a DBNull sys_loc_code counts as
    ''' missing, so an empty string does not raise the error.
    ''' </summary>
    Friend Sub ERR160(ByVal e As DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row
        'Check sample_type_code
        Dim sampleType As String = row("sample_type_code").ToString()
        If sampleType.ToUpper() = "N" AndAlso row.IsNull("sys_loc_code") Then
            AddError(e.Row, e.Row.Table.Columns("sample_type_code"), EddErrors.Missing_loc_num_NA)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("sample_type_code"), EddErrors.Missing_loc_num_NA)
        End If
    End Sub

#End Region

    '[#7153] 20110222 Added Data Provider and Task Code cross-checking

    Private Function GetZone(ByVal coordType As String) As Object
        ' Maps exact coord_sys_desc strings to projection objects. Any unlisted text returns
        ' Nothing, and both branches of ConvertCoord then return without changing the row.
        Dim zone As Object = Nothing
        Select Case coordType
            Case "SP NAD 83 DE 0700"
                zone = _StatePlane83.NAD1983StatePlaneDelawareFIPS0700
            Case "SP NAD 83 MD 1900"
                zone = _StatePlane83.NAD1983StatePlaneMarylandFIPS1900
            Case "SP NAD 83 NJ 2900"
                zone = _StatePlane83.NAD1983StatePlaneNewJerseyFIPS2900
            Case "SP NAD 83 PA 3701"
                zone = _StatePlane83.NAD1983StatePlanePennsylvaniaNorthFIPS3701
            Case "SP NAD 83 PA 3702"
                zone = _StatePlane83.NAD1983StatePlanePennsylvaniaSouthFIPS3702
            Case "SP NAD 83 VA 4501"
                zone = _StatePlane83.NAD1983StatePlaneVirginiaNorthFIPS4501
            Case "SP NAD 83 VA 4502"
                zone = _StatePlane83.NAD1983StatePlaneVirginiaSouthFIPS4502
            Case "SP NAD 27 DE 0700"
                zone = _StatePlane27.NAD1927StatePlaneDelawareFIPS0700
        End Select
        Return zone
    End Function

    ''' <summary>
    ''' Works out which way to convert from which values are present. The three named location
    ''' tables use easting/northing, and every other table uses x_coord/y_coord.
    ''' </summary>
    Public Sub ConvertCoord(ByVal e As DataColumnChangeEventArgs)
        Dim easting, northing, latitude, longitude As Double
        Dim xCol, yCol, lonCol, latCol As String

        If e.Row.Table.TableName = Location.TableName Then
            xCol = "easting"
            yCol = "northing"
            lonCol = "longitude"
            latCol = "latitude"
        ElseIf e.Row.Table.TableName = BasicLoc.TableName Then
            xCol = "easting"
            yCol = "northing"
            lonCol = "longitude"
            latCol = "latitude"
        ElseIf e.Row.Table.TableName = VI_Locations.TableName Then
            xCol = "easting"
            yCol = "northing"
            lonCol = "longitude"
            latCol = "latitude"
        Else
            xCol = "x_coord"
            yCol = "y_coord"
            lonCol = "longitude"
            latCol = "latitude"
        End If

        ' Projected to geographic runs only when x, y and coord_sys_desc are present, at least one
        ' of latitude/longitude is missing, and both x and y parse as Double. A complete
        ' latitude/longitude pair is therefore never overwritten here.
        Dim dr As DataRow = e.Row
        'state plane to lat/long
        If Not dr.IsNull(xCol) AndAlso Not dr.IsNull(yCol) AndAlso Not dr.IsNull("coord_sys_desc") _
            AndAlso (dr.IsNull(latCol) OrElse dr.IsNull(lonCol)) _
            AndAlso Double.TryParse(dr(xCol).ToString(), easting) _
            AndAlso Double.TryParse(dr(yCol).ToString(), northing) Then

            Dim zone As Object = GetZone(dr("coord_sys_desc").ToString())
            If zone Is Nothing Then Return

            ' ReprojectPoints is looked up by its full parameter signature and called statically.
            ' It works on one point starting at index 0 with a zero height, and the results are
            ' read back from the same xy array, x first.
            Dim xy() As Double = {easting, northing}
            Dim z() As Double = {0}
            _Assembly.GetType("DotSpatial.Projections.Reproject").GetMethod("ReprojectPoints", _
                New Type() {GetType(Double()), GetType(Double()), _LatLong.GetType(), _LatLong.GetType(), GetType(Integer), GetType(Integer)}) _
                .Invoke(Nothing, New Object() {xy, z, zone, _LatLong, 0, 1})

            ' Assigning columns raises the table's column-change events again, so _DoConversion is
            ' lowered around these writes and set back to True afterwards.
            _DoConversion = False
            dr(lonCol) = xy(0)
            dr(latCol) = xy(1)
            ' Filling alt_coord_type_code here also meets a precondition of the second branch, so
            ' a later edit to latitude/longitude on this row can recompute x/y.
            dr("alt_coord_type_code") = "LAT LONG"
            dr("alt_identifier") = "PRIMARY"
            _DoConversion = True

            'lat/long to state plane
        ElseIf Not dr.IsNull(latCol) AndAlso Not dr.IsNull(lonCol) _
            AndAlso Not dr.IsNull("alt_coord_type_code") AndAlso Not dr.IsNull("coord_sys_desc") _
            AndAlso Double.TryParse(dr(lonCol).ToString(), longitude) _
            AndAlso Double.TryParse(dr(latCol).ToString(), latitude) Then

            ' Geographic to projected runs only when the first branch did not. It also needs
            ' latitude, longitude, alt_coord_type_code and coord_sys_desc, with both coordinates
            ' parsing. For example, a row with easting, northing, latitude and longitude all
            ' filled fails the first test, because neither latitude nor longitude is missing, and
            ' lands here, so its x/y are recomputed from latitude/longitude.
            Dim zone As Object = GetZone(dr("coord_sys_desc").ToString())
            If zone Is Nothing Then Return

            ' Longitude goes first because the point array is ordered x, then y.
            Dim xy() As Double = {longitude, latitude}
            Dim z() As Double = {0}
            _Assembly.GetType("DotSpatial.Projections.Reproject").GetMethod("ReprojectPoints", _
                New Type() {GetType(Double()), GetType(Double()), _LatLong.GetType(), _LatLong.GetType(), GetType(Integer), GetType(Integer)}) _
                .Invoke(Nothing, New Object() {xy, z, _LatLong, zone, 0, 1})

            ' Only x/y are written back; the alt_coord columns stay as they were.
            _DoConversion = False
            dr(xCol) = xy(0)
            dr(yCol) = xy(1)
            _DoConversion = True
        End If
    End Sub

    ''' <summary>
    ''' Takes chemical_name from the first rt_analyte row whose cas_rn matches. Single quotes are
    ''' doubled for the Select filter, so "12'3" becomes cas_rn='12''3'. No match, an empty cas_rn
    ''' or a missing rt_analyte table all leave chemical_name unchanged.
    ''' </summary>
    Private Sub PopulateChemicalName(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim dr As System.Data.DataRow = e.Row

        'Populates chemical name based on entered CASRN----
        If Not dr.IsNull("cas_rn") AndAlso dr("cas_rn").ToString().Length > 0 _
            AndAlso _formatDefinition.package.Tables.Contains("rt_analyte") Then
            Dim analyteTable As DataTable = _formatDefinition.package.Tables("rt_analyte")

            Dim drCollection() As DataRow = analyteTable.Select(String.Format("cas_rn='{0}'", dr("cas_rn").ToString.Replace("'", "''")))
            If drCollection.Length > 0 Then
                dr("chemical_name") = drCollection(0)("chemical_name")
            End If

        End If

    End Sub

    ''' <summary>
    ''' Returns True as soon as any configured indicator prefixes the text of the first column, and
    ''' False only after every indicator fails.
    ''' </summary>
    Private Function IsCommentRow(ByVal row As DataRow) As Boolean
        '[#7536]-----------------------------
        '[#7719] 20110330 add file format-specific comment indicators
        ' Exit comment checks if the row is not a comment row, comments will always be located in the first column
        For Each indicator As String In _formatDefinition.CommentIndicator
            If row(0).ToString.StartsWith(indicator) Then Return True
        Next
        Return False
    End Function

    '  [#7153] 20110222 Added cross-checking for Data Provider
    Public Sub DRP_CrossCheck(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        ' Acts only when the provider table's real-row status changes. DP_HasDataRow makes the add
        ' work run once, on the first non-empty, non-comment row; a second real row finds the flag
        ' set and returns. On a delete or detach the table is rescanned, and if any real row
        ' remains, Remove is cancelled and nothing changes.
        Try
            Dim Add As Boolean = False
            Dim Remove As Boolean = False

            'always a remove?
            If e.Row.RowState = DataRowState.Deleted OrElse _
             e.Row.RowState = DataRowState.Detached Then
                Remove = True 'all removes at least

                'need to check if parent has data data rows
                'to add errors back to even though one was deleted
                DP_HasDataRow = False ' reset the flag to calculate again
                For Each drCheck As DataRow In e.Row.Table.Rows
                    If Not IsEmptyRow(drCheck) AndAlso Not IsCommentRow(drCheck) Then
                        Remove = False
                        DP_HasDataRow = True
                        Exit For
                    End If
                Next
            ElseIf Not DP_HasDataRow AndAlso Not IsEmptyRow(e.Row) AndAlso Not IsCommentRow(e.Row) Then
                '[#7536] check row to ensure it is not empty or comments
                DP_HasDataRow = True
                Add = True 'all adds and updates become add
            End If

            If Not Add AndAlso Not Remove Then Return

            ' Every table in the DataSet except the provider table itself is visited, and only
            ' tables that get columns from GetDataProviderColumns are changed.
            For Each t As EddTable In e.Row.Table.DataSet.Tables
                Dim dpColumns As List(Of String) = GetDataProviderColumns(t)
                If t.TableName.Equals(DataProvider.TableName) Then Continue For
                If dpColumns.Count > 0 Then

                    Dim errType As EddErrors
                    For Each dpCol As String In dpColumns
                        '-----------------------------------------------------------------------------
                        ' relation name format - FK_data_provider_<tablename>_<columnname>
                        '-----------------------------------------------------------------------------
                        Dim relName As String = String.Format("FK_data_provider_{0}_{1}", t.TableName, dpCol)

                        ' The branch depends on the changed row's state and on whether the
                        ' provider table still has rows. Each relation is created once per name
                        ' and registered on both the child and the parent side.
                        If e.Row.RowState <> DataRowState.Detached AndAlso _
                           e.Row.RowState <> DataRowState.Deleted AndAlso _
                           DataProvider.Rows.Count > 0 Then
                            '[#7807]-----------------------
                            '[#7536] check if data rows exist before adding relationship
                            If Not DataProvider.DataSet.Relations.Contains(relName) Then
                                Dim parentcols() As DataColumn = {DataProvider.Columns("data_provider")}
                                Dim childcols() As DataColumn = {t.Columns(dpCol)}
                                Dim newRelation As New EddRelation(New DataRelation(relName, parentcols, childcols), parentcols, childcols)
                                t.ParentRelations.Add(newRelation)
                                CType(DataProvider, EddTable).ChildRelations.Add(newRelation)
                            End If

                            '[#7355] check if key already exists
                            If Not DP_Lookup.ContainsKey( _
                               t.TableName) Then
                                ' The column's current lookup is saved only the first time. Once
                                ' it has been set to Nothing below, saving again would replace the
                                ' stored lookup with Nothing and lose it for the later restore.
                                Dim newDict As New Dictionary(Of String, EddLookup)
                                newDict.Add(dpCol, CType(t.Columns(dpCol), EddColumn).Lookup)
                                DP_Lookup.Add(t.TableName, newDict)
                            ElseIf DP_Lookup.ContainsKey(t.TableName) AndAlso _
                                   Not DP_Lookup(t.TableName).ContainsKey(dpCol) Then
                                DP_Lookup(t.TableName).Add(dpCol, CType(t.Columns(dpCol), EddColumn).Lookup)
                            End If

                            'remove lookup
                            CType(t.Columns(dpCol), EddColumn).Lookup = Nothing
                            ' Err69 is the error code passed on for the add case.
                            errType = EddErrors.Err69
                        Else
                            ' Undoes the add: the relation is removed by name from both sides, the
                            ' column's ParentRelations is cleared, and the saved lookup is put
                            ' back. The saved entry stays in DP_Lookup, so a later add keeps the
                            ' original lookup.
                            t.ParentRelations.Remove(relName)
                            CType(DataProvider, EddTable).ChildRelations.Remove(relName)
                            If CType(t.Columns(dpCol), EddColumn).ParentRelations IsNot Nothing Then
                                CType(t.Columns(dpCol), EddColumn).ParentRelations = Nothing
                            End If

                            If DP_Lookup.ContainsKey(t.TableName) AndAlso _
                               DP_Lookup(t.TableName).ContainsKey(dpCol) Then
                                CType(t.Columns(dpCol), EddColumn).Lookup = DP_Lookup(t.TableName)(dpCol)
                            End If

                            errType = EddErrors.Err65
                        End If

                    Next

                    ' errType comes from the last column's pass, but the branch test does not
                    ' depend on the column, so every column in the table took the same branch.
                    removeDPErrors(t, dpColumns, errType)

                End If
            Next
        Catch ex As Exception
            ' Any exception is shown to the user and the handler returns; relations or lookups
            ' already changed for earlier tables stay as they are.
            Message.Show(ex)
        End Try

    End Sub

    '  [#7264] 20110223 Added cross-checking for Task Code
    Public Sub Task_CrossCheck(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        ' Mirrors DRP_CrossCheck for the task table. It uses Task_HasDataRow, TC_Lookup, the
        ' task_code column and relation names of the form FK_task_code_<table>_<column>, with the
        ' same once-per-status-change rule.
        Try
            Dim Add As Boolean = False
            Dim Remove As Boolean = False

            'always a remove?
            If e.Row.RowState = DataRowState.Deleted OrElse _
             e.Row.RowState = DataRowState.Detached Then
                Remove = True 'all removes at least

                'need to check if parent has data data rows
                'to add errors back to even though one was deleted
                Task_HasDataRow = False ' reset the flag to calculate again
                For Each drCheck As DataRow In e.Row.Table.Rows
                    If Not IsEmptyRow(drCheck) AndAlso Not IsCommentRow(drCheck) Then
                        Remove = False
                        Task_HasDataRow = True
                        Exit For
                    End If
                Next
            ElseIf Not Task_HasDataRow AndAlso Not IsEmptyRow(e.Row) AndAlso Not IsCommentRow(e.Row) Then
                '[#7536] check row to ensure it is not empty or comments
                Task_HasDataRow = True
                Add = True 'all adds and updates become add
            End If

            If Not Add AndAlso Not Remove Then Return

            For Each t As EddTable In e.Row.Table.DataSet.Tables
                Dim taskColumns As List(Of String) = GetTaskColumns(t)
                If t.TableName.Equals(Task.TableName) Then Continue For
                If taskColumns.Count > 0 Then

                    Dim errType As EddErrors
                    For Each taskCol As String In taskColumns
                        '-----------------------------------------------------------------------------
                        ' relation name format - FK_task_code_<tablename>_<columnname>
                        '-----------------------------------------------------------------------------
                        Dim relName As String = String.Format("FK_task_code_{0}_{1}", t.TableName, taskCol)

                        ' Adds relations while the changed row is live and the task table has
                        ' rows; otherwise it takes the removal path.
                        If e.Row.RowState <> DataRowState.Detached AndAlso _
                           e.Row.RowState <> DataRowState.Deleted AndAlso _
                           Task.Rows.Count > 0 Then

                            '[#7807] check if data rows exist before adding relationship
                            If Not Task.DataSet.Relations.Contains(relName) Then
                                Dim parentcols() As DataColumn = {Task.Columns("task_code")}
                                Dim childcols() As DataColumn = {t.Columns(taskCol)}
                                Dim newRelation As New EddRelation(New DataRelation(relName, parentcols, childcols), parentcols, childcols)
                                t.ParentRelations.Add(newRelation)
                                CType(Task, EddTable).ChildRelations.Add(newRelation)
                            End If

                            '[#7355] check if key already exists
                            If Not TC_Lookup.ContainsKey(t.TableName) Then
                                ' The lookup is saved only once for the same reason as in
                                ' DRP_CrossCheck: a repeat add would otherwise store the Nothing
                                ' set below.
                                Dim newDict As New Dictionary(Of String, EddLookup)
                                newDict.Add(taskCol, CType(t.Columns(taskCol), EddColumn).Lookup)
                                TC_Lookup.Add(t.TableName, newDict)
                            ElseIf TC_Lookup.ContainsKey(t.TableName) AndAlso _
                                   Not TC_Lookup(t.TableName).ContainsKey(taskCol) Then
                                TC_Lookup(t.TableName).Add(taskCol, CType(t.Columns(taskCol), EddColumn).Lookup)
                            End If

                            'remove lookup
                            CType(t.Columns(taskCol), EddColumn).Lookup = Nothing
                            errType = EddErrors.Err69
                        Else
                            ' Removes the relation from both sides, clears the column's
                            ' ParentRelations, and restores the saved lookup when one exists.
                            t.ParentRelations.Remove(relName)
                            CType(Task, EddTable).ChildRelations.Remove(relName)
                            If CType(t.Columns(taskCol), EddColumn).ParentRelations IsNot Nothing Then
                                CType(t.Columns(taskCol), EddColumn).ParentRelations = Nothing
                            End If

                            If TC_Lookup.ContainsKey(t.TableName) AndAlso _
                               TC_Lookup(t.TableName).ContainsKey(taskCol) Then
                                CType(t.Columns(taskCol), EddColumn).Lookup = TC_Lookup(t.TableName)(taskCol)
                            End If

                            errType = EddErrors.Err65
                        End If

                    Next


                    ' The task columns and the chosen error code go to the same removeDPErrors
                    ' routine that the data provider check uses.
                    removeDPErrors(t, taskColumns, errType)

                End If
            Next
        Catch ex As Exception
            Message.Show(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Only EddColumn columns are examined, and whitespace-only text counts as empty. A row whose
    ''' only value is "  " is treated as empty, and so is a row filled only in non-EddColumn
    ''' columns.
    ''' </summary>
    Private Function IsEmptyRow(ByVal dr As DataRow) As Boolean
        '[#7072] 20110216 added empty row check so the cross-check 
        'doesn't trigger when all of the columns in a row are null or empty
        For Each col As DataColumn In dr.Table.Columns
            If TypeOf col Is EddColumn Then
                If Not dr.IsNull(col) AndAlso dr(col).ToString.Trim.Length > 0 Then
                    Return False
                End If
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Matches "facility_code" case-insensitively but returns the column's own spelling. A table
    ''' without the column gives an empty list.
    ''' </summary>
    Private Function GetFacilityColumns(ByVal table As DataTable) As List(Of String)
        Dim col_names As New List(Of String)
        For Each col As DataColumn In table.Columns
            Select Case col.ColumnName.ToLower()
                Case "facility_code" ' the target column to facility table
                    col_names.Add(col.ColumnName)
            End Select
        Next
        Return col_names
    End Function

    ''' <summary>
    ''' An empty list is what Task_CrossCheck uses to skip a table, so only tables with a task_code
    ''' column, in any case, take part.
    ''' </summary>
    Private Function GetTaskColumns(ByVal table As DataTable) As List(Of String)

        Dim col_names As New List(Of String)

        For Each col As DataColumn In table.Columns
            Select Case col.ColumnName.ToLower()
                Case "task_code" ' the target column to task table
                    col_names.Add(col.ColumnName)
            End Select
        Next

        Return col_names

    End Function

    ''' <summary>
    ''' Calls RemoveError with the given code for every row and each listed column, so its cost
    ''' grows with rows times columns.
    ''' </summary>
    Private Sub removeTCErrors(ByVal table As DataTable, _
                                ByVal taskColumns As List(Of String), _
                                ByVal errorType As EddErrors)
        For Each row As DataRow In table.Rows
            For Each colName As String In taskColumns
                RemoveError(row, row.Table.Columns(colName), errorType)
            Next
        Next
    End Sub

End Class
