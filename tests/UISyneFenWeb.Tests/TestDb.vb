Imports System.Configuration

' All tests share one running site and database; they run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Puts a test's own rows into the database and reads back what the site stored, through the
' same SQL Server connection string the site uses. Values are bound as @p0, @p1, ...
Public Module TestDb
    Private Function Command(cn As SqlConnection, sql As String, values() As Object) As SqlCommand
        Dim cm As New SqlCommand(sql, cn)
        For i = 0 To values.Length - 1
            cm.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
        Next
        Return cm
    End Function

    Public Function Exec(sql As String, ParamArray values() As Object) As Integer
        Using cn As New SqlConnection(ConfigurationManager.ConnectionStrings("ConnectionString").ConnectionString)
            cn.Open()
            Return Command(cn, sql, values).ExecuteNonQuery()
        End Using
    End Function

    Public Function Table(sql As String, ParamArray values() As Object) As DataTable
        Using cn As New SqlConnection(ConfigurationManager.ConnectionStrings("ConnectionString").ConnectionString)
            Dim dt As New DataTable
            Call New SqlDataAdapter(Command(cn, sql, values)).Fill(dt)
            Return dt
        End Using
    End Function

    Public Function Scalar(sql As String, ParamArray values() As Object) As Object
        Dim dt = Table(sql, values)
        Return If(dt.Rows.Count = 0, Nothing, dt.Rows(0)(0))
    End Function
End Module
