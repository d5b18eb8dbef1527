' Lets a user clear tripped alarm flags in the NodeSettings table and then rebinds GridView1 so
' the cleared flags show. Button1 clears the lower and upper limit flags on every node whose
' devicedetail is WFM in one statement. A grid row command clears those two flags plus the battery
' flag for the single node behind that row. Both paths open their own connection from the
' TALVITRADataConnectionString setting and share only the logging object and the grid.
Imports System.Web.UI.WebControls

Public Class AlarmReset_Freezer
    Inherits System.Web.UI.Page

    Protected WithEvents Button1 As Global.System.Web.UI.WebControls.Button
    Protected WithEvents SqlDataSource1 As Global.System.Web.UI.WebControls.SqlDataSource
    Protected WithEvents GridView1 As Global.System.Web.UI.WebControls.GridView

    ''' <summary>
    ''' Logging helper; each entry from this page is tagged with the application name and
    ''' ModuleName.
    ''' </summary>
    Private globalObject As New CGlobal()
    Private ModuleName As String = "AlarmReset_Freezer.aspx"

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        globalObject.Log("Enter Page_Load()", "TALVITRAWebApp", ModuleName)
    End Sub

    Protected Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim queryString As String = System.Configuration.ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
        Dim sqlQuery As String = ""
        ' Fixed statement with no parameters; BATT_Tripped is left unchanged here, unlike in the
        ' per-node reset.
        sqlQuery = "UPDATE [dbo].[NodeSettings] SET [LCL_Tripped] = 0,[UCL_Tripped] = 0 where devicedetail='WFM'"
        Try
            Using connection As New System.Data.SqlClient.SqlConnection(queryString)
                connection.Open()
                Dim query As System.Data.SqlClient.SqlCommand = New System.Data.SqlClient.SqlCommand(sqlQuery, connection)
                Dim ds = query.ExecuteScalar()
                'Close Connection
                query = Nothing
                connection.Close()
            End Using
        Catch ex As Exception
            ' A failure is logged and then raised again, so the grid below is not rebound and the
            ' user sees the error.
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            Throw
        End Try

        ' Reached only when the update succeeded, so the grid re-queries and shows the cleared
        ' flags.
        GridView1.DataBind()
    End Sub

    Protected Sub GridView1_RowCommand(sender As Object, e As GridViewCommandEventArgs) Handles GridView1.RowCommand
        Dim cmd As String = e.CommandName
        ' CommandArgument must be the row index as text, e.g. "2" selects DataKeys(2), the key of
        ' the third row on the current page; a non-numeric argument makes Integer.Parse throw.
        Dim index As Integer = Integer.Parse(e.CommandArgument)
        Dim NodeID As String = GridView1.DataKeys(index).Value
        ' The command name is not checked, so any row command resets that row's node.
        ResetAlarmForNodeID(NodeID)
    End Sub

    Private Sub ResetAlarmForNodeID(NodeID As String)
        Dim queryString As String = System.Configuration.ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
        Dim sqlQuery As String = ""
        sqlQuery = "UPDATE [dbo].[NodeSettings] SET [LCL_Tripped] = 0,[UCL_Tripped] = 0, [BATT_Tripped]=0 where NodeID=@NodeID"
        Try
            Using connection As New System.Data.SqlClient.SqlConnection(queryString)
                connection.Open()
                Dim query As System.Data.SqlClient.SqlCommand = New System.Data.SqlClient.SqlCommand(sqlQuery, connection)
                ' NodeID is passed as a parameter, so the key value is never spliced into the SQL
                ' text.
                query.Parameters.AddWithValue("@NodeID", NodeID)
                Dim ds = query.ExecuteScalar()
                'Close Connection
                query = Nothing
                connection.Close()
            End Using
        Catch ex As Exception
            ' Unlike the button handler, the error is logged but not raised again, so the grid
            ' below is rebound even after a failed update.
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try

        GridView1.DataBind()
    End Sub
End Class
