Imports System.Data.SqlClient

' The VB test projects' one way to the database (the SQL Server stand-in): a statement with @p0, @p1.. values.
Public Module TestDb
    Public Const ConnStr As String = "Data Source=127.0.0.1,1433;Initial Catalog=TALVITRAData;User ID=sa;Password=sa"

    Private Function Command(c As SqlConnection, text As String, values() As Object) As SqlCommand
        Dim cmd As New SqlCommand(text, c)
        For i = 0 To values.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, values(i))
        Next
        Return cmd
    End Function

    Public Function Sql(text As String, ParamArray values() As Object) As Object
        Using c As New SqlConnection(ConnStr)
            c.Open()
            Return Command(c, text, values).ExecuteScalar()
        End Using
    End Function

    ''' <summary>The first row the query answers, by column name (Nothing when none).</summary>
    Public Function Row(query As String, ParamArray values() As Object) As Dictionary(Of String, Object)
        Using c As New SqlConnection(ConnStr)
            c.Open()
            Using r = Command(c, query, values).ExecuteReader()
                If Not r.Read() Then Return Nothing
                Dim d As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                For i = 0 To r.FieldCount - 1
                    d(r.GetName(i)) = r.GetValue(i)
                Next
                Return d
            End Using
        End Using
    End Function
End Module
