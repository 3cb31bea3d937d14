' Stand-in for the EDD processor's database connection (EarthSoft.Common.Data). It hands the
' handler's SQL, as it is, to the PostgreSQL replacement of the host database through Npgsql.
' Settings (environment variables): WELVORA_DB, an Npgsql connection string (with none, the
' processor has no connection and Connection.FromSettings gives Nothing); WELVORA_FACILITY_ID
' (default 1); WELVORA_SECURITY_MODE (Restricted or Unrestricted, default Unrestricted).
Imports System.Data
Imports Npgsql

Namespace EarthSoft.Common.Data

    Public Class SafeSqlString
        Public ReadOnly Sql As String

        Public Sub New(ByVal sql As String)
            Me.Sql = sql
        End Sub

        Public Overrides Function ToString() As String
            Return Sql
        End Function
    End Class

    Public Class Connection
        Public Enum SecurityModes
            Unrestricted
            Restricted
        End Enum

        Public Enum Ids
            SampleId
        End Enum

        Private ReadOnly _connectionString As String

        Public Property SecurityMode As SecurityModes
        Public Property FacilityId As Integer

        Public Sub New(ByVal connectionString As String, ByVal facilityId As Integer, ByVal securityMode As SecurityModes)
            _connectionString = connectionString
            Me.FacilityId = facilityId
            Me.SecurityMode = securityMode
        End Sub

        Public Shared Function FromSettings() As Connection
            Dim connectionString As String = Environment.GetEnvironmentVariable("WELVORA_DB")
            If String.IsNullOrEmpty(connectionString) Then Return Nothing
            Dim facility As String = Environment.GetEnvironmentVariable("WELVORA_FACILITY_ID")
            Dim mode As String = Environment.GetEnvironmentVariable("WELVORA_SECURITY_MODE")
            Return New Connection(connectionString, If(String.IsNullOrEmpty(facility), 1, CInt(facility)),
                If(String.IsNullOrEmpty(mode), SecurityModes.Unrestricted, CType([Enum].Parse(GetType(SecurityModes), mode, True), SecurityModes)))
        End Function

        Public ReadOnly Property Database As String
            Get
                Return New NpgsqlConnectionStringBuilder(_connectionString).Database
            End Get
        End Property

        Private Function Open() As NpgsqlConnection
            Dim connection As New NpgsqlConnection(_connectionString)
            connection.Open()
            Return connection
        End Function

        Public Sub Fill(ByVal data As DataSet, ByVal table As String, ByVal sql As SafeSqlString)
            Fill(data, table, sql.Sql)
        End Sub

        Public Sub Fill(ByVal data As DataSet, ByVal table As String, ByVal sql As String)
            Fill(data, table, sql, New Object() {})
        End Sub

        ''' <summary>
        ''' The processor's own fills: the values stand in the SQL as parameters @p0, @p1, ...
        ''' </summary>
        Friend Sub Fill(ByVal data As DataSet, ByVal table As String, ByVal sql As String, ByVal values() As Object)
            Using connection As NpgsqlConnection = Open(), adapter As New NpgsqlDataAdapter(sql, connection)
                For i As Integer = 0 To values.Length - 1
                    adapter.SelectCommand.Parameters.AddWithValue("p" & i, values(i))
                Next
                adapter.Fill(data, table)
            End Using
        End Sub

        Public Function ExecuteScalar(ByVal sql As String) As Object
            Using connection As NpgsqlConnection = Open(), command As New NpgsqlCommand(sql, connection)
                Return command.ExecuteScalar
            End Using
        End Function

        ''' <summary>
        ''' A fresh id from the id's sequence in the database.
        ''' </summary>
        Public Function NewId(ByVal id As Ids) As Integer
            Using connection As NpgsqlConnection = Open(), command As New NpgsqlCommand("select nextval(@sequence)", connection)
                command.Parameters.AddWithValue("sequence", "sample_id_seq")
                Return CInt(command.ExecuteScalar)
            End Using
        End Function
    End Class

    Public Class SqlConnection
        Inherits Connection

        Public Sub New(ByVal connectionString As String, ByVal facilityId As Integer, ByVal securityMode As SecurityModes)
            MyBase.New(connectionString, facilityId, securityMode)
        End Sub
    End Class

End Namespace
