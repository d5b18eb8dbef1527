' Lets an operator clear tripped alarm flags in the NodeSettings table and shows the affected rows
' in GridView1. Page_Load reads DeviceDetail from the query string on each request, and only the
' value "WBC" rebinds the grid to WBC/WBM rows whose DeviceDetail is null or 'UPS'. Button1 clears
' LCL/UCL flags in bulk, while a grid row command clears one node's flags, including BATT_Tripped.
' Both rebind the grid afterwards, and errors are logged through CGlobal.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Configuration
Imports System.Web.Configuration
Imports System
Imports System.Data.Sql
Imports System.Data.SqlClient

Partial Class AlarmReset_UPS
    Inherits System.Web.UI.Page
    Dim globalObject As New CGlobal
    Dim ModuleName As String = "AlarmReset_UPS.aspx"
    ''' <summary>
    ''' Starts empty on every request, so a request without the query key skips Update and takes the
    ''' 'UPS' branch in Button1_Click.
    ''' </summary>
    Dim DeviceDetail As String = ""

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        globalObject.Log("Enter Page_Load()", "TALVITRAWebApp", ModuleName)

        ' Load fires before Button1_Click and GridView1_RowCommand, so those handlers see the
        ' value set here.
        If Not Request.QueryString("DeviceDetail") Is Nothing Then
            DeviceDetail = Request.QueryString("DeviceDetail")
        End If

        ' The match is case-sensitive, so "wbc" does not match; any other value leaves
        ' SqlDataSource1's SelectCommand untouched here.
        If DeviceDetail = "WBC" Then
            Update()
        End If
    End Sub

    Private Sub Update()
        Dim connectionString As String = Nothing
        connectionString = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString

        Try
            Dim sqlcommand As String = ""

            ' Only "WBC" reaches this line, so the IN list becomes ('WBC', 'WBM').
            sqlcommand = "SELECT [NodeID], [Description], [SMSAlarm], [LCL_Tripped], [UCL_Tripped], [Excursion_Limit], [DeviceID], [LCL], [UCL] FROM [NodeSettings] where DeviceType in ('" + DeviceDetail + "', 'WBM') and (DeviceDetail IS NULL OR DeviceDetail = 'UPS')"

            ' Replacing the query and then calling DataBind makes the grid run the new select at
            ' once.
            SqlDataSource1.SelectCommand = sqlcommand
            GridView1.DataBind()

        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try

    End Sub

    Protected Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim connectionString As String = Nothing
        connectionString = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
        Dim sqlcommand As String = ""
        ' For "WBC" the reset targets the rows the grid shows; any other value clears every row whose
        ' DeviceType is 'UPS'.
        If DeviceDetail = "WBC" Then
            sqlcommand = "UPDATE [dbo].[NodeSettings] SET [LCL_Tripped] = 0,[UCL_Tripped] = 0 where DeviceType in ('" + DeviceDetail + "', 'WBM') and (DeviceDetail IS NULL OR DeviceDetail = 'UPS')"
        Else
            sqlcommand = "UPDATE [dbo].[NodeSettings] SET [LCL_Tripped] = 0,[UCL_Tripped] = 0 where DeviceType='UPS'"
        End If

        Try
            Using connection As New SqlConnection(connectionString)
                connection.Open()
                Dim command As New SqlCommand(sqlcommand, connection)
                Dim ret = command.ExecuteScalar()

                command = Nothing
                connection.Close()
            End Using
        Catch ex As Exception
            Dim writeToEventLog As New CGlobal
            writeToEventLog.WriteToEventLog(ex.Message, EventLogEntryType.Error)
            ' Only the bulk reset alerts the browser; single-row failures are logged only.
            ClientScript.RegisterStartupScript(Me.GetType(), "AlarmResetFailed", "alert('Alarm reset failed. Alarms were not cleared.');", True)
        End Try

        ' Rebinding runs even after a failure, so the grid shows the flags as they now stand in
        ' the database.
        GridView1.DataBind()

    End Sub

    Protected Sub GridView1_RowCommand(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewCommandEventArgs) Handles GridView1.RowCommand
        Dim commandName As String = e.CommandName
        ' CommandArgument carries the row index on the grid's current page, and DataKeys uses the
        ' same index. For example, "2" selects the third visible row's NodeID.
        Dim index As Integer = Int32.Parse(CStr(e.CommandArgument))
        Dim NodeID As String = CStr(GridView1.DataKeys(index).Value)
        ResetAlarmForNodeID(NodeID)
    End Sub

    Private Sub ResetAlarmForNodeID(ByVal NodeID As String)
        Dim connectionString As String = Nothing
        connectionString = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
        Dim sqlcommand As String = ""

        ' Unlike the bulk reset, this also clears BATT_Tripped, and NodeID is passed as a
        ' parameter.
        sqlcommand = "UPDATE [dbo].[NodeSettings] SET [LCL_Tripped] = 0,[UCL_Tripped] = 0, [BATT_Tripped]=0 where NodeID=@NodeID"

        Try
            Using connection As New SqlConnection(connectionString)
                connection.Open()
                Dim command As New SqlCommand(sqlcommand, connection)
                command.Parameters.AddWithValue("@NodeID", NodeID)
                Dim ret = command.ExecuteScalar()

                command = Nothing
                connection.Close()
            End Using
        Catch ex As Exception
            Dim writeToEventLog As New CGlobal
            writeToEventLog.WriteToEventLog(ex.Message, EventLogEntryType.Error)
        End Try

        GridView1.DataBind()
    End Sub
End Class
