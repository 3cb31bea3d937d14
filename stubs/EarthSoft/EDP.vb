' Stand-in for the EDD processor's library, namespace EarthSoft.EDP: the handler base class, the
' error codes and the error store, and the format definition with its tables, columns,
' relations and lookups. Only the members the handler calls, plus what the example (the host's
' own part) needs to drive them. Errors are kept on the rows themselves, as the row error and
' the column errors, in the text form of EddError.
Imports System.IO
Imports System.Data
Imports System.Collections.Generic

Namespace EarthSoft.EDP

    ''' <summary>
    ''' The rule codes: ErrN has the number N; the named codes stand above 1000.
    ''' </summary>
    Public Enum EddErrors
        Err1 = 1
        Err2
        Err3
        Err4
        Err5
        Err6
        Err7
        Err8
        Err9
        Err10
        Err11
        Err12
        Err13
        Err14
        Err15
        Err16
        Err17
        Err18
        Err19
        Err20
        Err21
        Err22
        Err23
        Err24
        Err25
        Err26
        Err27
        Err28
        Err29
        Err30
        Err31
        Err32
        Err33
        Err34
        Err35
        Err36
        Err37
        Err38
        Err39
        Err40
        Err41
        Err42
        Err43
        Err44
        Err45
        Err46
        Err47
        Err48
        Err49
        Err50
        Err51
        Err52
        Err53
        Err54
        Err55
        Err56
        Err57
        Err58
        Err59
        Err60
        Err61
        Err62
        Err63
        Err64
        Err65
        Err66
        Err67
        Err68
        Err69
        Err70
        Err100 = 100
        Err101
        Err102
        Err103
        Err104
        Err105
        Err106
        Err107
        Err108
        Err109
        Err110
        Err111
        Err112
        Err113
        Err114
        Err115
        Err116
        Err117
        Err118
        Err119
        Err120
        Err121
        Err122
        Err123
        Err124
        Err125
        Err126
        Err127
        Err128
        Err129
        Err130
        Err159 = 159
        Err176 = 176
        Err186 = 186
        Err187
        Err188
        Err189
        Err190
        Err191
        Err192
        Err193
        Err194
        Err195
        Err196
        Err197
        ConditionalData = 1001
        DateConflict
        DependentFieldsMissing
        InconsistentData
        IncorrectLocationElevZero
        IncorrectReporting
        InvalidCoordinate
        InvalidData
        InvalidReference
        InvalidSampleElevation
        KeyConflict
        MissingChildRecords
        MissingDepthData
        MissingDiameterUnit
        MissingParentSample
        MissingResultValue
        MissingUnits
        Missing_loc_num_NA
        NegativeValue
        NoReferentialIntegrity
        ParentSampleRequired
        RecordAlreadyExists
        RemarkRequired
        ReportingLimitRequired
        RequiredDataMissing
    End Enum

    ''' <summary>
    ''' A set of error codes, read from and written to the text kept on a row or cell, and the
    ''' status (error or warning) of each code.
    ''' </summary>
    Public Class EddError
        Public Enum ErrorStatus
            [ERROR]
            WARNING
        End Enum

        Private ReadOnly _codes As New List(Of EddErrors)
        Private ReadOnly _statuses As New Dictionary(Of EddErrors, ErrorStatus)

        Public Sub New(ByVal message As String, ByVal owner As Object)
            Parse(message)
        End Sub

        Public ReadOnly Property Codes As List(Of EddErrors)
            Get
                Return _codes
            End Get
        End Property

        Public Sub SetStatus(ByVal err As EddErrors, ByVal status As ErrorStatus)
            _statuses(err) = status
        End Sub

        Public Function Status(ByVal err As EddErrors) As ErrorStatus
            If _statuses.ContainsKey(err) Then Return _statuses(err)
            Return ErrorStatus.ERROR
        End Function

        ''' <summary>
        ''' Takes the codes of a row or cell error text ("26;1005"); anything else is no code.
        ''' </summary>
        Public Sub Parse(ByVal text As String)
            _codes.Clear()
            If text Is Nothing Then Return
            For Each part As String In text.Split(";"c)
                Dim code As Integer
                If Integer.TryParse(part.Trim, code) AndAlso Not _codes.Contains(CType(code, EddErrors)) Then _codes.Add(CType(code, EddErrors))
            Next
        End Sub

        Public Sub Add(ByVal err As EddErrors)
            If Not _codes.Contains(err) Then _codes.Add(err)
        End Sub

        Public Sub Remove(ByVal err As EddErrors)
            _codes.Remove(err)
        End Sub

        Public Function Check(ByVal err As EddErrors) As Boolean
            Return _codes.Contains(err)
        End Function

        ''' <summary>
        ''' Adds a code to a cell's error text, or removes it.
        ''' </summary>
        Friend Shared Sub SetCode(ByVal row As DataRow, ByVal column As DataColumn, ByVal err As EddErrors, ByVal isSet As Boolean)
            Dim codes As New EddError(row.GetColumnError(column), Nothing)
            If isSet Then codes.Add(err) Else codes.Remove(err)
            row.SetColumnError(column, codes.ToString)
        End Sub

        Public Overrides Function ToString() As String
            Return String.Join(";", _codes.ConvertAll(Function(c) CInt(c).ToString))
        End Function
    End Class

    ''' <summary>
    ''' The base of a format's custom handler. The host creates it, sets Err, and calls
    ''' AddDataHandlers; the default bodies do what a format without a handler gets.
    ''' </summary>
    Public Class EddCustomHandler
        Protected _Err As EddError = New EddError(String.Empty, Me)

        Public Structure TestAlternateKey
            Public sample_id As Integer
            Public analytic_method As String
            Public analysis_date As Date
            Public fraction As String
            Public test_type As String
            Public column_number As String
        End Structure

        Public Class EventArguments
        End Class

        Public Overridable ReadOnly Property edpSubmit_Url As String
            Get
                Return String.Empty
            End Get
        End Property

        Public ReadOnly Property edpSubmit As EarthSoft.enterprise.earthsoft.com.edpSubmit
            Get
                Return New EarthSoft.enterprise.earthsoft.com.edpSubmit With {.Url = edpSubmit_Url}
            End Get
        End Property

        Public Overridable Property Err As EddError
            Get
                Return _Err
            End Get
            Set(ByVal value As EddError)
                _Err = value
            End Set
        End Property

        ''' <summary>
        ''' The base text of a code the handler gives none for.
        ''' </summary>
        Public Overridable Function ErrorMessage(ByVal err As EddErrors) As String
            If err = EddErrors.Err65 Then Return "Error: The value has no parent row."
            If err = EddErrors.Err69 Then Return "Error: The value is not among the reference values."
            If err > 1000 Then Return String.Format("Error: {0}.", err.ToString.Replace("_", " "))
            Return String.Format("Error: Rule {0} is not met.", err)
        End Function

        Public Overridable Sub AddDataHandlers(ByRef Efd As EddFormatDefinition)
        End Sub

        Public Overridable Sub Grid_AfterCellUpdate(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        End Sub

        Public Overridable Sub Grid_ClickCellButton(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        End Sub

        Public Overridable Sub SetupOpenFileDialog(ByVal dialog As Object, ByVal FormatName As String)
        End Sub

        Public Overridable Function Open(ByVal filename As String, ByRef Efd As EddFormatDefinition, Optional ByVal tablename As String = "") As Boolean
            Return False
        End Function

        Protected Sub AddError(ByVal row As DataRow, ByVal err As EddErrors)
            Dim codes As New EddError(row.RowError, Me)
            codes.Add(err)
            row.RowError = codes.ToString
        End Sub

        Protected Sub AddError(ByVal row As DataRow, ByVal column As DataColumn, ByVal err As EddErrors)
            EddError.SetCode(row, column, err, True)
        End Sub

        Protected Sub RemoveError(ByVal row As DataRow, ByVal err As EddErrors)
            Dim codes As New EddError(row.RowError, Me)
            codes.Remove(err)
            row.RowError = codes.ToString
        End Sub

        Protected Sub RemoveError(ByVal row As DataRow, ByVal column As DataColumn, ByVal err As EddErrors)
            EddError.SetCode(row, column, err, False)
        End Sub
    End Class

    ''' <summary>
    ''' A section of the format. The loaders raise BeforeDataLoad and AfterDataLoad around a load.
    ''' </summary>
    Public Class EddTable
        Inherits DataTable

        Public Event BeforeDataLoad(ByVal table As EddTable)
        Public Event AfterDataLoad(ByVal table As EddTable)

        Friend Format As EddFormatDefinition
        Public Shadows ReadOnly Property ParentRelations As EddRelationCollection
        Public Shadows ReadOnly Property ChildRelations As EddRelationCollection

        Public Sub New(ByVal name As String)
            MyBase.New(name)
            ParentRelations = New EddRelationCollection(Me, MyBase.ParentRelations)
            ChildRelations = New EddRelationCollection(Me, MyBase.ChildRelations)
        End Sub

        Public Function IsCommentRow(ByVal row As DataRow) As Boolean
            Return Format IsNot Nothing AndAlso Format.IsCommentRow(row)
        End Function

        ''' <summary>
        ''' A loader's work: adds each row whole, its values in the order of header, then enters the
        ''' cells of the added rows, all between BeforeDataLoad and AfterDataLoad. Columns the
        ''' section lacks and empty values are left out; a row that cannot be added (a key given
        ''' twice) is reported and the load goes on.
        ''' </summary>
        Friend Sub LoadRows(ByVal header As IList(Of String), ByVal rows As IEnumerable(Of Object()))
            RaiseEvent BeforeDataLoad(Me)
            Try
                Dim added As New List(Of DataRow)
                For Each values As Object() In rows
                    Dim items(Columns.Count - 1) As Object
                    For i As Integer = 0 To Math.Min(header.Count, values.Length) - 1
                        If Columns.Contains(header(i)) AndAlso values(i) IsNot Nothing AndAlso Not IsDBNull(values(i)) AndAlso values(i).ToString.Length > 0 Then items(Columns(header(i)).Ordinal) = values(i)
                    Next
                    Try
                        added.Add(Me.Rows.Add(items))
                    Catch ex As Exception
                        EarthSoft.Common.Message.Show(ex)
                    End Try
                Next
                added.ForEach(AddressOf Enter)
            Finally
                RaiseEvent AfterDataLoad(Me)
            End Try
        End Sub

        ''' <summary>
        ''' Enters every cell of a row again, as the processor does when it checks a row, so each
        ''' column's checks run on the whole row. Comment rows are not checked.
        ''' </summary>
        Friend Sub Enter(ByVal row As DataRow)
            If IsCommentRow(row) Then Return
            For Each column As DataColumn In Columns
                If Not column.AutoIncrement Then row(column) = row(column)
            Next
        End Sub

        ''' <summary>
        ''' After the handler's checks, the processor's own on the cell: a value its column's lookup
        ''' does not hold (in the lookup's column of the cell's name, else its sort key) gets
        ''' Err69; a value of a relation's child column with no parent row gets Err65. An empty
        ''' value gets neither.
        ''' </summary>
        Protected Overrides Sub OnColumnChanged(ByVal e As DataColumnChangeEventArgs)
            MyBase.OnColumnChanged(e)
            If DataSet Is Nothing OrElse e.Row.RowState = DataRowState.Detached Then Return
            Dim value As String = e.Row(e.Column).ToString
            Dim lookup As EddLookup = TryCast(e.Column, EddColumn)?.Lookup
            If lookup IsNot Nothing Then
                Dim key As String = If(lookup.Table.Columns.Contains(e.Column.ColumnName), e.Column.ColumnName, lookup.Sort)
                EddError.SetCode(e.Row, e.Column, EddErrors.Err69, value.Length > 0 AndAlso lookup.Table.Select(String.Format("[{0}] = '{1}'", key, value.Replace("'", "''"))).Length = 0)
            End If
            For Each relation As DataRelation In DataSet.Relations
                If relation.ChildColumns.Length = 1 AndAlso relation.ChildColumns(0) Is e.Column Then EddError.SetCode(e.Row, e.Column, EddErrors.Err65, value.Length > 0 AndAlso e.Row.GetParentRows(relation).Length = 0)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' A section's parent or child relations. A relation belongs to the format once, so adding it
    ''' on both its tables, or removing it from both, is done once.
    ''' </summary>
    Public Class EddRelationCollection
        Private ReadOnly _table As DataTable
        Private ReadOnly _relations As DataRelationCollection

        Friend Sub New(ByVal table As DataTable, ByVal relations As DataRelationCollection)
            _table = table
            _relations = relations
        End Sub

        Default Public ReadOnly Property Item(ByVal name As String) As DataRelation
            Get
                Return _relations(name)
            End Get
        End Property

        Public Sub Add(ByVal relation As DataRelation)
            If Not _table.DataSet.Relations.Contains(relation.RelationName) Then _table.DataSet.Relations.Add(relation)
        End Sub

        Public Sub Remove(ByVal name As String)
            If _table.DataSet.Relations.Contains(name) Then _table.DataSet.Relations.Remove(name)
        End Sub
    End Class

    Public Class EddColumn
        Inherits DataColumn

        Public Property DefinedLength As Integer
        Public Property Lookup As EddLookup
        Public Property ParentRelations As Object

        Public Sub New(ByVal name As String, ByVal type As Type)
            MyBase.New(name, type)
        End Sub
    End Class

    ''' <summary>
    ''' The reference values a column is checked against, sorted by the column they match.
    ''' </summary>
    Public Class EddLookup
        Inherits DataView

        Public Sub New(ByVal table As DataTable, ByVal key As String)
            MyBase.New(table, "", key, DataViewRowState.CurrentRows)
        End Sub
    End Class

    Public Class EddRelation
        Inherits DataRelation

        Public Sub New(ByVal relation As DataRelation, ByVal parentColumns() As DataColumn, ByVal childColumns() As DataColumn)
            MyBase.New(relation.RelationName, parentColumns, childColumns, False)
        End Sub

        Public Sub New(ByVal name As String, ByVal parentColumns() As DataColumn, ByVal childColumns() As DataColumn)
            MyBase.New(name, parentColumns, childColumns, False)
        End Sub

        Public Function GetChildRows(ByVal row As DataRow) As DataRow()
            Return row.GetChildRows(Me)
        End Function

        Public Function GetParentRow(ByVal row As DataRow) As DataRow
            Return row.GetParentRow(Me)
        End Function
    End Class

    Public Class EddSchema
        Public Property Id As String
    End Class

    ''' <summary>
    ''' The reference values and the database connection of the processor. Connection is Nothing
    ''' when no database is set, as in the processor's standalone mode.
    ''' </summary>
    Public Class EddPackage
        Inherits DataSet

        Public Property Connection As EarthSoft.Common.Data.Connection
    End Class

End Namespace

Namespace EarthSoft.EDP.Checks

    ''' <summary>
    ''' The processor's own qualifier check, in its plainest form: its rules are not rebuilt here,
    ''' so every qualifier passes and the handler's own qualifier rules decide.
    ''' </summary>
    Public Class Result
        Private ReadOnly _handler As EddCustomHandler

        Public Sub New(ByVal handler As EddCustomHandler)
            _handler = handler
        End Sub

        Public Sub VerifyQualifiers(ByVal e As DataColumnChangeEventArgs)
        End Sub
    End Class

End Namespace
