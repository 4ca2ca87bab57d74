' Plain stand-in for the host program's database connection. The host's database server can't be
' had: SqlConnection does the work over PostgreSQL (Npgsql), on the database that stubs/db makes.
Imports Npgsql

Namespace EarthSoft.Common.Data

    Public Class Facility
        Public Code As String
    End Class

    Public MustInherit Class Connection
        Public Enum Ids
            SampleId
        End Enum

        Public FacilityId As Integer
        Public MustOverride ReadOnly Property SelectedFacility As Facility
        ''' <summary>Adds the query's rows to ds's table: a table that exists keeps only its own columns, a new
        ''' one takes the query's.</summary>
        Public MustOverride Sub Fill(ds As DataSet, table As String, sql As String)
        ''' <summary>The first value of the query's first row; Nothing when there is no row.</summary>
        Public MustOverride Function ExecuteScalar(sql As String) As Object
        ''' <summary>The newest id of that kind in the facility.</summary>
        Public MustOverride Function CurrentId(id As Ids) As Integer
    End Class

    ''' <summary>The connection string and facility id are settings: EDD_CONNECTION and EDD_FACILITY_ID,
    ''' with a localhost default.</summary>
    Public Class SqlConnection
        Inherits Connection

        Private ReadOnly connectionString As String

        Public Sub New()
            connectionString = If(Environment.GetEnvironmentVariable("EDD_CONNECTION"), "Host=localhost;Username=edd;Password=edd;Database=edd")
            FacilityId = CInt(If(Environment.GetEnvironmentVariable("EDD_FACILITY_ID"), "1"))
        End Sub

        Private Function Command(sql As String) As NpgsqlCommand
            Dim db As New NpgsqlConnection(connectionString)
            db.Open()
            Dim cmd As New NpgsqlCommand(sql, db)
            If sql.Contains("@facility") Then cmd.Parameters.AddWithValue("facility", FacilityId)
            Return cmd
        End Function

        Public Overrides ReadOnly Property SelectedFacility As Facility
            Get
                Return New Facility With {.Code = CStr(ExecuteScalar("select facility_code from dt_facility where facility_id = @facility"))}
            End Get
        End Property

        Public Overrides Sub Fill(ds As DataSet, table As String, sql As String)
            Using cmd = Command(sql), reader = cmd.ExecuteReader()
                Dim target As DataTable = ds.Tables(table)
                If target Is Nothing Then
                    target = ds.Tables.Add(table)
                    For i = 0 To reader.FieldCount - 1
                        If Not target.Columns.Contains(reader.GetName(i)) Then target.Columns.Add(reader.GetName(i), reader.GetFieldType(i))
                    Next
                End If
                While reader.Read()
                    Dim row As DataRow = target.NewRow()
                    For i = 0 To reader.FieldCount - 1
                        If target.Columns.Contains(reader.GetName(i)) Then row(reader.GetName(i)) = reader.GetValue(i)
                    Next
                    target.Rows.Add(row)
                End While
                cmd.Connection.Close()
            End Using
        End Sub

        Public Overrides Function ExecuteScalar(sql As String) As Object
            Using cmd = Command(sql)
                ExecuteScalar = cmd.ExecuteScalar()
                cmd.Connection.Close()
            End Using
        End Function

        Public Overrides Function CurrentId(id As Ids) As Integer
            Return CInt(ExecuteScalar("select max(sample_id) from dt_sample where facility_id = @facility"))
        End Function
    End Class

End Namespace
