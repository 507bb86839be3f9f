' Stands in for the host program's database layer (EarthSoft.Common.Data) over PostgreSQL through
' Npgsql: the connection of one facility, SQL text and the st_config settings.
Imports Npgsql

Namespace EarthSoft.Common.Data

    Public Class Connection
        Private ReadOnly _connectionString As String

        Public ReadOnly Property FacilityId As Integer

        Public Sub New(ByVal connectionString As String, ByVal facilityId As Integer)
            _connectionString = connectionString
            Me.FacilityId = facilityId
        End Sub

        Public Function Clone() As Connection
            Return New Connection(_connectionString, FacilityId)
        End Function

        Public ReadOnly Property SelectedFacility As Facility
            Get
                Return New Facility With {.Code = ExecuteScalar("select facility_code from dt_facility where facility_id = @p0", FacilityId).ToString()}
            End Get
        End Property

        ''' <summary>The first field of the first row; Nothing when there is no row.</summary>
        Public Function ExecuteScalar(ByVal sql As String, ByVal ParamArray values() As Object) As Object
            Using connection As New NpgsqlConnection(_connectionString), command As New NpgsqlCommand(sql, connection)
                AddParameters(command, values)
                connection.Open()
                Return command.ExecuteScalar()
            End Using
        End Function

        ''' <summary>Fills the table of the DataSet with the rows of the query; its values are @p0, @p1 and so on.</summary>
        Public Sub Fill(ByVal dataSet As DataSet, ByVal tableName As String, ByVal sql As SafeSqlString, ByVal ParamArray values() As Object)
            Using adapter As New NpgsqlDataAdapter(sql.ToString(), _connectionString)
                AddParameters(adapter.SelectCommand, values)
                adapter.Fill(dataSet, tableName)
            End Using
        End Sub

        Private Shared Sub AddParameters(ByVal command As NpgsqlCommand, ByVal values() As Object)
            For i As Integer = 0 To values.Length - 1
                command.Parameters.AddWithValue("p" & i, values(i))
            Next
        End Sub
    End Class

    Public Class Facility
        Public Property Code As String
    End Class

    Public Class SafeSqlString
        Private ReadOnly _sql As String

        Public Sub New(ByVal sql As String)
            _sql = sql
        End Sub

        Public Overrides Function ToString() As String
            Return _sql
        End Function
    End Class

    Public Class Config
        ''' <summary>The string_value of the st_config row; an empty string when there is none.</summary>
        Public Shared Function getString(ByVal section As String, ByVal key As String, ByVal objectType As String, ByVal objectValue As String, ByVal connection As Connection) As String
            Dim value As Object = connection.ExecuteScalar("select string_value from st_config where config_section = @p0 and config_key = @p1 " &
                                                           "and coalesce(object_type, '') = @p2 and coalesce(object_value, '') = @p3",
                                                           section, key, If(objectType, ""), If(objectValue, ""))
            Return If(value Is Nothing, "", value.ToString())
        End Function
    End Class

End Namespace

Namespace EarthSoft.Common.Utilities
    Public Class [String]
        Public Shared Function ToUpper(ByVal value As Object) As String
            Return value.ToString().ToUpper()
        End Function
    End Class
End Namespace
