' The host's part, and no more: it loads the WELVORA format and its reference values, creates
' the handler, calls AddDataHandlers, opens EDD files through the handler and prints the errors.
Imports System.IO
Imports EarthSoft.EDP

Public Module Program

    ''' <summary>
    ''' Loads the format, creates the handler as the processor does and opens each file (the
    ''' section is the last dot-separated part of the file's name), then runs the check pass.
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
            handler.Open(file, efd, name.Substring(name.LastIndexOf("."c) + 1))
        Next
        efd.Check()
        Return efd
    End Function

    Public Function Main(ByVal args() As String) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: example check FILE...")
            Return 2
        End If
        Dim files() As String = args.Skip(1).ToArray
        Select Case args(0)
            Case "check"
                Dim efd As EddFormatDefinition = Load(files)
                Dim errors As List(Of String) = efd.ErrorList
                errors.ForEach(AddressOf Console.WriteLine)
                Console.WriteLine("{0} error(s)", errors.Count)
            Case Else
                Console.Error.WriteLine("unknown command: " & args(0))
                Return 2
        End Select
        Return 0
    End Function

End Module
