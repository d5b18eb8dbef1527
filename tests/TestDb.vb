Imports System.Data.SqlClient

' The VB test projects' one way to the database (the SQL Server stand-in): a statement with @p0, @p1.. values.
Public Module TestDb
    Public Const ConnStr As String = "Data Source=127.0.0.1,1433;Initial Catalog=TALVITRAData;User ID=sa;Password=sa"

    Public Function Sql(text As String, ParamArray values() As Object) As Object
        Using c As New SqlConnection(ConnStr)
            c.Open()
            Dim cmd As New SqlCommand(text, c)
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function
End Module
