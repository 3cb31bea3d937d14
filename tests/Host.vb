Imports System.IO
Imports System.Threading
Imports EarthSoft.EDP

''' <summary>
''' Loads files of tests/data through the example's host part and reads the codes on a cell.
''' </summary>
Public Module Host
    Public Function Data(ByVal name As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", name)
    End Function

    Public Function LoadData(ByVal ParamArray names() As String) As EddFormatDefinition
        Return Program.Load(Array.ConvertAll(names, AddressOf Data))
    End Function

    ''' <summary>
    ''' Answers the modal dialogs the next calls open: each xdotool command runs after a pause.
    ''' </summary>
    Public Sub Answer(ByVal ParamArray commands() As String)
        Dim answer As New Thread(Sub()
                                     For Each command As String In commands
                                         Thread.Sleep(2500)
                                         Process.Start("xdotool", command).WaitForExit()
                                     Next
                                 End Sub)
        answer.Start()
    End Sub

    Public Function Codes(ByVal row As DataRow, Optional ByVal column As String = Nothing) As EddErrors()
        Return New EddError(If(column Is Nothing, row.RowError, row.GetColumnError(column)), Nothing).Codes.ToArray
    End Function
End Module
