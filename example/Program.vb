' The host's part, and no more: it loads the WELVORA format and its reference values, creates
' the handler, calls AddDataHandlers, opens EDD files through the handler and prints the errors.
Imports System.IO
Imports EarthSoft.EDP
Imports Infragistics.Win.UltraWinGrid

Public Module Program

    ''' <summary>
    ''' Loads the format, creates the handler as the processor does and opens each file (the
    ''' section is the last dot-separated part of the file's name), reporting a file that cannot be
    ''' opened and going on, then runs the check pass.
    ''' </summary>
    Public Function Load(ByVal ParamArray files() As String) As EddFormatDefinition
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        Dim efd As EddFormatDefinition = EddFormatDefinition.Load(Path.Combine(folder, "WELVORA.format.txt"), Path.Combine(folder, "WELVORA.reference.txt"))
        efd.package.Connection = EarthSoft.Common.Data.Connection.FromSettings()
        Dim handler As New WELVORAHandler
        handler.Err = New EddError(String.Empty, handler)
        efd.CustomHandler = handler
        handler.AddDataHandlers(efd)
        For Each file As String In files
            Dim name As String = Path.GetFileNameWithoutExtension(file)
            efd.EddFilename = file
            Try
                handler.Open(file, efd, name.Substring(name.LastIndexOf("."c) + 1))
            Catch ex As Exception
                EarthSoft.Common.Message.Show(ex)
            End Try
        Next
        efd.Check()
        Return efd
    End Function

    ''' <summary>
    ''' The grid event of a cell of a section's row (row counted from 1).
    ''' </summary>
    Public Function CellEvent(ByVal efd As EddFormatDefinition, ByVal section As String, ByVal row As Integer, ByVal column As String) As CellEventArgs
        Return New CellEventArgs(New UltraGridCell(New UltraGridRow(efd.Tables(section).Rows(row - 1)), column))
    End Function

    ''' <summary>
    ''' A cell edit as the grid makes it: the value is set, then the handler hears of it.
    ''' </summary>
    Public Sub Edit(ByVal efd As EddFormatDefinition, ByVal section As String, ByVal row As Integer, ByVal column As String, ByVal value As String)
        Dim e As CellEventArgs = CellEvent(efd, section, row, column)
        e.Cell.Value = If(value.Length = 0, DBNull.Value, CObj(value))
        efd.CustomHandler.Grid_AfterCellUpdate(Nothing, e, New EddGrids(efd))
    End Sub

    <STAThread>
    Public Function Main(ByVal args() As String) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: example check FILE... | edit FILE... SECTION ROW COLUMN VALUE | attach FILE... ROW | create FILE... | sign FILE...")
            Return 2
        End If
        Dim files() As String = args.Skip(1).ToArray
        Select Case args(0)
            Case "check"
                Dim efd As EddFormatDefinition = Load(files)
                Dim errors As List(Of String) = efd.ErrorList
                errors.ForEach(AddressOf Console.WriteLine)
                Console.WriteLine("{0} error(s)", errors.Count)
            Case "edit"
                Dim efd As EddFormatDefinition = Load(files.Take(files.Length - 4).ToArray)
                Dim section As String = files(files.Length - 4)
                Dim row As Integer = CInt(files(files.Length - 3))
                Edit(efd, section, row, files(files.Length - 2), files(files.Length - 1))
                For Each line As String In efd.ErrorList
                    If line.StartsWith(section & vbTab & row & vbTab) Then Console.WriteLine(line)
                Next
            Case "attach"
                Dim efd As EddFormatDefinition = Load(files.Take(files.Length - 1).ToArray)
                Dim row As Integer = CInt(files.Last)
                efd.CustomHandler.Grid_ClickCellButton(Nothing, CellEvent(efd, "Files_v5", row, "file_name"), New EddGrids(efd))
                Dim data As DataRow = efd.Tables("Files_v5").Rows(row - 1)
                Console.WriteLine("file_name={0}{4}file_type={1}{4}file_date={2}{4}content={3}", data("file_name"), data("file_type"), data("file_date"), data("content"), vbLf)
            Case "create"
                Dim efd As EddFormatDefinition = Load(files)
                If efd.package.Connection Is Nothing Then
                    Console.Error.WriteLine("create writes to the database: set WELVORA_DB")
                    Return 1
                End If
                For Each table As DataTable In efd.Create(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "WELVORA.create.txt"), 1).Tables
                    Dim written() As DataRow = table.Select("", "", DataViewRowState.Added)
                    If written.Length = 0 Then Continue For
                    Console.WriteLine("{0}{1}{2}", table.TableName, vbLf, String.Join(vbTab, table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))
                    For Each row As DataRow In written
                        Console.WriteLine(String.Join(vbTab, row.ItemArray))
                    Next
                Next
            Case "sign"
                Dim efd As EddFormatDefinition = Load(files)
                System.Windows.Forms.Application.Run(New SignSubmit(efd))
            Case Else
                Console.Error.WriteLine("unknown command: " & args(0))
                Return 2
        End Select
        Return 0
    End Function

End Module
