' Stand-in for the EDD processor's file loaders (EarthSoft.EDP.IO). Text files are
' tab-delimited (or comma-delimited and quoted) with a header row of column names; a zip or .edd
' holds one such text entry a section, named by the section; XML is a DataSet's XML; a workbook
' holds a sheet per section. Access databases (.mdb) cannot be read here: their loader says so.
' Each loader adds the rows whole, then enters their cells (EddTable.LoadRows), between
' BeforeDataLoad and AfterDataLoad; the check pass (EddFormatDefinition.Check) runs once all files are open.
Imports System.IO
Imports System.IO.Compression
Imports System.Data
Imports System.Text
Imports System.Linq
Imports System.Collections.Generic

Namespace EarthSoft.EDP.IO

    Public Class TextFile
        Public Shared Function LoadFile(ByVal filename As String, ByVal table As EddTable) As Boolean
            Return LoadFile(filename, table, ControlChars.Tab, Nothing)
        End Function

        Public Shared Function LoadFile(ByVal filename As String, ByVal table As EddTable, ByVal delimiter As Char, ByVal quote As Char) As Boolean
            Using reader As New StreamReader(filename)
                Return Load(reader, table, delimiter, quote)
            End Using
        End Function

        Friend Shared Function Load(ByVal reader As TextReader, ByVal table As EddTable, ByVal delimiter As Char, ByVal quote As Char) As Boolean
            If table Is Nothing Then Return False
            Dim header() As String = Array.ConvertAll(Split(reader.ReadLine, delimiter, quote), Function(h) h.Trim)
            table.LoadRows(header, Lines(reader, delimiter, quote))
            Return True
        End Function

        Private Shared Iterator Function Lines(ByVal reader As TextReader, ByVal delimiter As Char, ByVal quote As Char) As IEnumerable(Of Object())
            Dim line As String = reader.ReadLine
            While line IsNot Nothing
                If line.Trim.Length > 0 Then Yield Split(line, delimiter, quote)
                line = reader.ReadLine
            End While
        End Function

        Private Shared Function Split(ByVal line As String, ByVal delimiter As Char, ByVal quote As Char) As String()
            If quote = Nothing Then Return line.Split(delimiter)
            Dim values As New List(Of String)
            Dim value As New StringBuilder
            Dim quoted As Boolean = False
            For i As Integer = 0 To line.Length - 1
                Dim c As Char = line(i)
                If c = quote Then
                    If quoted AndAlso i + 1 < line.Length AndAlso line(i + 1) = quote Then
                        value.Append(quote)
                        i += 1
                    Else
                        quoted = Not quoted
                    End If
                ElseIf c = delimiter AndAlso Not quoted Then
                    values.Add(value.ToString)
                    value.Clear()
                Else
                    value.Append(c)
                End If
            Next
            values.Add(value.ToString)
            Return values.ToArray
        End Function

        ''' <summary>
        ''' Writes a section as the tab-delimited text this loader reads.
        ''' </summary>
        Friend Shared Sub Write(ByVal writer As TextWriter, ByVal table As DataTable)
            Dim columns As New List(Of DataColumn)
            For Each column As DataColumn In table.Columns
                If Not column.AutoIncrement Then columns.Add(column)
            Next
            writer.WriteLine(String.Join(ControlChars.Tab, columns.ConvertAll(Function(c) c.ColumnName)))
            For Each row As DataRow In table.Rows
                writer.WriteLine(String.Join(ControlChars.Tab, columns.ConvertAll(Function(c) row(c).ToString)))
            Next
        End Sub
    End Class

    Public Class ZipFile
        Public Shared Function LoadFile(ByVal filename As String, ByVal efd As EddFormatDefinition) As Boolean
            Using zip As System.IO.Compression.ZipArchive = System.IO.Compression.ZipFile.OpenRead(filename)
                For Each table As DataTable In efd.Tables
                    For Each entry As ZipArchiveEntry In zip.Entries
                        If Path.GetFileNameWithoutExtension(entry.Name) = table.TableName Then
                            Using reader As New StreamReader(entry.Open)
                                TextFile.Load(reader, CType(table, EddTable), ControlChars.Tab, Nothing)
                            End Using
                        End If
                    Next
                Next
            End Using
            Return True
        End Function
    End Class

    Public Class XmlFile
        Public Shared Function LoadFile(ByVal filename As String, ByVal efd As EddFormatDefinition) As Boolean
            Dim data As New DataSet
            data.ReadXml(filename)
            For Each table As DataTable In efd.Tables
                If Not data.Tables.Contains(table.TableName) Then Continue For
                Dim source As DataTable = data.Tables(table.TableName)
                CType(table, EddTable).LoadRows(source.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToList, source.Rows.Cast(Of DataRow).Select(Function(r) r.ItemArray))
            Next
            Return True
        End Function
    End Class

    ''' <summary>
    ''' A workbook holds a sheet per section, named by the section, with a header row. The served
    ''' package ExcelDataReader reads .xlsx (and .xls).
    ''' </summary>
    Public Class ExcelFile
        Public Shared Function LoadWorkbook(ByVal filename As String, ByVal efd As EddFormatDefinition) As Boolean
            Using stream As FileStream = File.OpenRead(filename), reader As ExcelDataReader.IExcelDataReader = ExcelDataReader.ExcelReaderFactory.CreateReader(stream)
                Do
                    If Not efd.Tables.Contains(reader.Name) OrElse Not reader.Read Then Continue Do
                    Dim table As EddTable = efd.GetTable(reader.Name)
                    Dim header As New List(Of String)
                    For i As Integer = 0 To reader.FieldCount - 1
                        header.Add(Convert.ToString(reader.GetValue(i)))
                    Next
                    table.LoadRows(header, Rows(reader))
                Loop While reader.NextResult
            End Using
            Return True
        End Function

        Private Shared Iterator Function Rows(ByVal reader As ExcelDataReader.IExcelDataReader) As IEnumerable(Of Object())
            While reader.Read
                Dim values(reader.FieldCount - 1) As Object
                For i As Integer = 0 To values.Length - 1
                    values(i) = If(reader.GetValue(i) Is Nothing, Nothing, Convert.ToString(reader.GetValue(i), Globalization.CultureInfo.InvariantCulture))
                Next
                Yield values
            End While
        End Function
    End Class

    ''' <summary>
    ''' Access databases cannot be read here: the loader says so and loads nothing.
    ''' </summary>
    Public Class MdbFile
        Public Shared Function LoadDatabase(ByVal filename As String, ByVal efd As EddFormatDefinition) As Boolean
            EarthSoft.Common.Message.Show("Access databases (.mdb) cannot be read by this stand-in; save the sections as text.", EarthSoft.Common.Message.Type.Info, "", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxDefaultButton.Button1)
            Return False
        End Function
    End Class

End Namespace
