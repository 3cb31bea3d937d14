' Stand-in for the EDD processor's format definition (EarthSoft.EDP): the sections of a format as
' EddTables built from the format's schema file, its reference values as the package, the
' check pass the processor runs over loaded rows, the error list it shows, and SignAndSave.
' The schema file holds one line a section ("section<TAB>name<TAB>columns", where *col is the
' key, col:Type a typed column and col+ a line counter), "relation", "lookup" and "comment"
' lines. The reference file holds "table<TAB>name<TAB>columns" lines, each followed by its
' tab-delimited rows up to a blank line.
Imports System.IO
Imports System.IO.Compression
Imports System.Data
Imports System.Collections.Generic

Namespace EarthSoft.EDP

    Partial Public Class EddFormatDefinition
        Inherits DataSet

        Public Property package As New EddPackage
        Public Property CommentIndicator As New List(Of String)
        Public Property EddFilename As String = String.Empty
        Public Property Schema As New EddSchema
        Public Property CustomHandler As EddCustomHandler

        ''' <summary>
        ''' Reads the format's schema and reference values; the schema id is the schema file's
        ''' name up to its first dot.
        ''' </summary>
        Public Shared Function Load(ByVal schemaFile As String, ByVal referenceFile As String) As EddFormatDefinition
            Dim efd As New EddFormatDefinition
            efd.Schema.Id = Path.GetFileName(schemaFile).Split("."c)(0)
            efd.DataSetName = efd.Schema.Id
            Dim lookups As New List(Of String())
            For Each line As String In File.ReadAllLines(schemaFile)
                Dim parts() As String = line.Split(ControlChars.Tab)
                Select Case parts(0)
                    Case "comment"
                        efd.CommentIndicator.Add(parts(1))
                    Case "section"
                        Dim table As New EddTable(parts(1)) With {.Format = efd}
                        AddColumns(table, parts(2), True)
                        efd.Tables.Add(table)
                    Case "relation"
                        efd.Relations.Add(New EddRelation(parts(1), {efd.Tables(parts(2)).Columns(parts(3))}, {efd.Tables(parts(4)).Columns(parts(5))}))
                    Case "lookup"
                        lookups.Add(parts)
                End Select
            Next
            ' Lookups view the reference values, so they are bound once those are read.
            ReadReference(efd.package, referenceFile)
            For Each parts() As String In lookups
                CType(efd.Tables(parts(1)).Columns(parts(2)), EddColumn).Lookup = New EddLookup(efd.package.Tables(parts(3)), parts(4))
            Next
            Return efd
        End Function

        Private Shared Sub AddColumns(ByVal table As DataTable, ByVal spec As String, ByVal edd As Boolean)
            Dim keys As New List(Of DataColumn)
            For Each word As String In spec.Split(" "c)
                If word.Length = 0 Then Continue For
                Dim column As DataColumn = TypedColumn(word.TrimStart("*"c).TrimEnd("+"c), edd)
                If word.EndsWith("+") Then
                    column.DataType = GetType(Integer)
                    column.AutoIncrement = True
                    column.AutoIncrementSeed = 1
                End If
                table.Columns.Add(column)
                If word.StartsWith("*") Then keys.Add(column)
            Next
            If keys.Count > 0 Then table.PrimaryKey = keys.ToArray
        End Sub

        ''' <summary>
        ''' A column from "name" (text) or "name:Type" (a System type).
        ''' </summary>
        Friend Shared Function TypedColumn(ByVal spec As String, ByVal edd As Boolean) As DataColumn
            Dim parts() As String = spec.Split(":"c)
            Dim type As Type = If(parts.Length > 1, System.Type.GetType("System." & parts(1)), GetType(String))
            Return If(edd, New EddColumn(parts(0), type), New DataColumn(parts(0), type))
        End Function

        Private Shared Sub ReadReference(ByVal package As DataSet, ByVal referenceFile As String)
            Dim table As DataTable = Nothing
            For Each line As String In File.ReadAllLines(referenceFile)
                Dim parts() As String = line.Split(ControlChars.Tab)
                If parts(0) = "table" Then
                    table = New DataTable(parts(1))
                    AddColumns(table, parts(2), False)
                    package.Tables.Add(table)
                ElseIf line.Trim.Length = 0 Then
                    table = Nothing
                ElseIf table IsNot Nothing Then
                    table.Rows.Add(Array.ConvertAll(parts, Function(p) If(p.Length = 0, CObj(DBNull.Value), p)))
                End If
            Next
            package.AcceptChanges()
        End Sub

        Public Function GetTable(ByVal name As String) As EddTable
            Return CType(Tables(name), EddTable)
        End Function

        ''' <summary>
        ''' A comment row is one whose first cell starts with a comment indicator.
        ''' </summary>
        Public Function IsCommentRow(ByVal row As DataRow) As Boolean
            If row.IsNull(0) Then Return False
            For Each indicator As String In CommentIndicator
                If row(0).ToString.StartsWith(indicator) Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' The processor's check pass, once all files are open: every cell of every loaded row is
        ''' entered again, section by section in the format's order.
        ''' </summary>
        Public Sub Check()
            For Each table As EddTable In Tables
                For Each row As DataRow In table.Rows
                    If row.RowState <> DataRowState.Deleted Then table.Enter(row)
                Next
            Next
        End Sub

        ''' <summary>
        ''' One line an error: section, row (from 1), column (empty for a row error), code,
        ''' severity and the handler's text.
        ''' </summary>
        Public Function ErrorList() As List(Of String)
            Dim list As New List(Of String)
            Dim codes As New EddError(String.Empty, Me)
            For Each table As DataTable In Tables
                For i As Integer = 0 To table.Rows.Count - 1
                    Dim row As DataRow = table.Rows(i)
                    codes.Parse(row.RowError)
                    AddErrors(list, table, i, String.Empty, codes)
                    For Each column As DataColumn In row.GetColumnsInError
                        codes.Parse(row.GetColumnError(column))
                        AddErrors(list, table, i, column.ColumnName, codes)
                    Next
                Next
            Next
            Return list
        End Function

        Private Sub AddErrors(ByVal list As List(Of String), ByVal table As DataTable, ByVal index As Integer, ByVal column As String, ByVal codes As EddError)
            For Each code As EddErrors In codes.Codes
                list.Add(String.Join(ControlChars.Tab, table.TableName, (index + 1).ToString, column, code.ToString,
                    CustomHandler.Err.Status(code).ToString.ToLower, CustomHandler.ErrorMessage(code)))
            Next
        End Sub

        ''' <summary>
        ''' Writes the sections that hold rows into a zip, one tab-delimited entry a section (the
        ''' form the zip loader reads), with a signature entry of the user and the hashed password.
        ''' </summary>
        Public Function SignAndSave(ByVal filename As String, ByVal user As String, ByVal pwd As String) As Boolean
            Using stream As New FileStream(filename, FileMode.Create)
                Return SignAndSave(stream, user, pwd)
            End Using
        End Function

        Public Function SignAndSave(ByVal stream As Stream, ByVal user As String, ByVal pwd As String) As Boolean
            Using zip As New ZipArchive(stream, ZipArchiveMode.Create, True)
                For Each table As DataTable In Tables
                    If table.Rows.Count = 0 Then Continue For
                    Using writer As New StreamWriter(zip.CreateEntry(table.TableName & ".txt").Open)
                        IO.TextFile.Write(writer, table)
                    End Using
                Next
                Using writer As New StreamWriter(zip.CreateEntry("signature").Open)
                    writer.Write(user & ControlChars.Tab & pwd)
                End Using
            End Using
            Return True
        End Function
    End Class

End Namespace
