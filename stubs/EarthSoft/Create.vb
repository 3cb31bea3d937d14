' Stand-in for the EDD processor's create step (EarthSoft.EDP): it writes the loaded EDD rows into
' target rows, as the format's create mapping says, calling the handler's gate and value
' functions by name. The target rows go into a DataSet of their own (the rows the processor would
' commit to the database, in the Added state), which also holds the target tables the functions
' look into and the facility's samples of the database (unchanged), which the EDD's rows refer to.
' Each target row gets the facility id of the connection and the batch number; the ids a row's key
' functions give are handed to the same EDD row's other target rows where their function gives -1.
' A target row equal to one already written to its table (the id it numbers aside) is that
' record: it is not written again, and that row's id is handed on.
Imports System.IO
Imports System.Data
Imports System.Reflection
Imports System.Linq
Imports System.Text.RegularExpressions
Imports System.Collections.Generic

Namespace EarthSoft.EDP

    Partial Public Class EddFormatDefinition

        ''' <summary>
        ''' Runs the create step over the loaded, non-comment rows and returns the target rows.
        ''' </summary>
        Public Function Create(ByVal mappingFile As String, ByVal ebatch As Integer) As DataSet
            Dim target As New DataSet("target")
            Dim maps As New List(Of String())
            For Each line As String In File.ReadAllLines(mappingFile)
                Dim parts() As String = line.Split(ControlChars.Tab)
                If parts(0) = "table" Then
                    AddTargetTable(target, parts(1), parts(2).Split(" "c), False)
                ElseIf parts(0) = "create" Then
                    maps.Add(parts)
                    AddTargetTable(target, parts(2), Words(parts(4)), True)
                End If
            Next
            If package.Connection IsNot Nothing AndAlso target.Tables.Contains("dt_sample") Then
                package.Connection.Fill(target, "dt_sample", "select * from dt_sample where facility_id = @p0", New Object() {package.Connection.FacilityId})
                target.Tables("dt_sample").AcceptChanges()
            End If
            ' Sections are written in the order the mapping first names them, so parents come first.
            For Each section As String In maps.ConvertAll(Function(m) m(1)).Distinct
                For Each row As DataRow In Tables(section).Rows
                    If row.RowState = DataRowState.Deleted OrElse IsCommentRow(row) Then Continue For
                    Dim ids As New Dictionary(Of String, Object)
                    For Each map As String() In maps
                        If map(1) = section Then CreateRow(target.Tables(map(2)), row, map(3), Words(map(4)), ebatch, ids)
                    Next
                Next
            Next
            Return target
        End Function

        ''' <summary>
        ''' The column specs of a mapping line: split at spaces outside quotes.
        ''' </summary>
        Private Shared Function Words(ByVal text As String) As String()
            Return Regex.Matches(text, "(?:'[^']*'|\S)+").Cast(Of Match).Select(Function(m) m.Value).ToArray
        End Function

        Private Shared Sub AddTargetTable(ByVal target As DataSet, ByVal name As String, ByVal columns() As String, ByVal hostColumns As Boolean)
            If Not target.Tables.Contains(name) Then
                target.Tables.Add(name)
                For Each column As String In If(hostColumns, {"facility_id", "ebatch"}, {})
                    target.Tables(name).Columns.Add(column, GetType(Integer))
                Next
            End If
            For Each spec As String In columns
                Dim column As DataColumn = TypedColumn(spec.Split("="c)(0).TrimStart("*"c), False)
                If Not target.Tables(name).Columns.Contains(column.ColumnName) Then target.Tables(name).Columns.Add(column)
            Next
        End Sub

        Private Sub CreateRow(ByVal table As DataTable, ByVal eddRow As DataRow, ByVal gate As String, ByVal columns() As String, ByVal ebatch As Integer, ByVal ids As Dictionary(Of String, Object))
            Dim targetRow As DataRow = table.NewRow
            If package.Connection IsNot Nothing Then targetRow("facility_id") = package.Connection.FacilityId
            targetRow("ebatch") = ebatch
            Dim numbered As String = Nothing
            If gate <> "-" Then
                For Each part As String In gate.Split("&"c)
                    If Not CBool(CallHandler(part, eddRow, targetRow)) Then Return
                Next
            End If
            For Each spec As String In columns
                Dim isId As Boolean = spec.StartsWith("*")
                Dim name As String = spec.Split("="c)(0).TrimStart("*"c).Split(":"c)(0)
                Dim source As String = If(spec.Contains("="), spec.Substring(spec.IndexOf("="c) + 1), name)
                Dim value As Object
                If source.StartsWith("'") Then
                    value = source.Trim("'"c)
                ElseIf HandlerMethod(source.Split(":"c)(0)) IsNot Nothing Then
                    value = CallHandler(source, eddRow, targetRow)
                ElseIf eddRow.Table.Columns.Contains(source) Then
                    value = eddRow(source)
                Else
                    Continue For
                End If
                If isId AndAlso Equals(value, -1) Then
                    value = If(table.Rows.Count = 0, 0, CInt(table.Compute("max(" & name & ")", ""))) + 1
                    ids(name) = value
                    numbered = name
                ElseIf Equals(value, -1) AndAlso ids.ContainsKey(name) Then
                    value = ids(name)
                ElseIf isId Then
                    ids(name) = value
                End If
                If value Is Nothing OrElse (TypeOf value Is Date AndAlso CDate(value) = Date.MinValue) OrElse (TypeOf value Is String AndAlso CStr(value).Length = 0) Then value = DBNull.Value
                targetRow(name) = value
            Next
            Dim same As DataRow = table.Select("", "", DataViewRowState.Added).FirstOrDefault(Function(r) table.Columns.Cast(Of DataColumn).All(Function(c) c.ColumnName = numbered OrElse Equals(r(c), targetRow(c))))
            If same Is Nothing Then
                table.Rows.Add(targetRow)
            ElseIf numbered IsNot Nothing Then
                ids(numbered) = same(numbered)
            End If
        End Sub

        Private Function HandlerMethod(ByVal name As String) As MethodInfo
            Return CustomHandler.GetType.GetMethod(name, BindingFlags.Public Or BindingFlags.Instance)
        End Function

        ''' <summary>
        ''' Calls a handler function with the EDD row, then the target row where it takes one, then
        ''' the text after a colon where it takes one.
        ''' </summary>
        Private Function CallHandler(ByVal call_ As String, ByVal eddRow As DataRow, ByVal targetRow As DataRow) As Object
            Dim parts() As String = call_.Split(":"c)
            Dim method As MethodInfo = HandlerMethod(parts(0))
            Dim args As New List(Of Object) From {eddRow}
            If method.GetParameters.Length > 1 AndAlso method.GetParameters(1).ParameterType Is GetType(DataRow) Then args.Add(targetRow)
            If parts.Length > 1 Then args.Add(parts(1))
            Return method.Invoke(CustomHandler, args.ToArray)
        End Function
    End Class

End Namespace
