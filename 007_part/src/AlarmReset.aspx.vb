' Clears alarm trip flags in the NodeSettings table and lists the nodes in GridView1. Button1
' clears lower and upper limit trips for every node whose DeviceDetail is one of five fixed
' values. A row command clears lower, upper and battery trips for just the node keyed by that row.
' Both paths open their own connection from the configured connection string, log the result, then
' rebind the grid so it shows the updated flags. OnRowDataBound rewrites the raw cell values of
' LoRa rows into display form.
Imports System.Web.UI.WebControls

Partial Public Class AlarmReset
    Inherits System.Web.UI.Page

    Private globalObject As New CGlobal
    Private ModuleName As String = "AlarmReset.aspx"

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        globalObject.Log("Enter Page_Load()", "TALVITRAWebApp", ModuleName)
    End Sub

    Protected Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click

        Dim SQLconnectionString = System.Configuration.ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
        Dim sqlCommand As String = ""

        ' The bulk reset leaves BATT_Tripped as it is, unlike the single-node reset, and changes
        ' only rows with one of the listed DeviceDetail values.
        sqlCommand = "UPDATE [dbo].[NodeSettings] SET [LCL_Tripped] = 0,[UCL_Tripped] = 0 where ((DeviceDetail='TALVITRA') or (DeviceDetail='WTR') or (DeviceDetail='WFM') or (DeviceDetail='WSTM') or (DeviceDetail='UPS')) "

        Try
            Using SQLconnection As New SqlClient.SqlConnection(SQLconnectionString)
                SQLconnection.Open()
                Dim cmd As New SqlClient.SqlCommand(sqlCommand, SQLconnection)
                ' ExecuteScalar runs the UPDATE, but its return value is never used and the number
                ' of affected rows is not checked.
                Dim ret = cmd.ExecuteScalar()
                cmd = Nothing
                SQLconnection.Close()

                globalObject.Log("All Nodes Alarm Reset.", "NodeConfig_Trace", "")

            End Using
        Catch ex As Exception
            ' Failures are logged and reported to the user, and the grid is still rebound below.
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ClientScript.RegisterStartupScript(Me.GetType(), "AlarmResetFailed", "alert('Alarm reset failed. Alarms were not cleared.');", True)
        End Try

        ' The grid is rebound whether or not the update succeeded.
        GridView1.DataBind()

    End Sub


    Protected Sub GridView1_RowCommand(sender As Object, e As GridViewCommandEventArgs) Handles GridView1.RowCommand

        Dim Sort As String

        Sort = e.CommandName

        ' Sort commands are left to the grid's own sorting, and any other command is treated as a
        ' reset request.
        If Sort = "Sort" Then Exit Sub


        ' CommandArgument holds the row index within the current page. That index selects the
        ' row's DataKeys entry, whose Value is the first key, the NodeID.
        Dim RowIndex As Integer = Integer.Parse(CStr(e.CommandArgument))
        Dim NodeID As String
        NodeID = CStr(GridView1.DataKeys(RowIndex).Value)


        ResetAlarmForNodeID(NodeID)


    End Sub

    Private Sub ResetAlarmForNodeID(ByVal NodeID As String)

        Dim SQLconnectionString = System.Configuration.ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
        Dim sqlCommand As String = ""

        sqlCommand = "UPDATE [dbo].[NodeSettings] SET [LCL_Tripped] = 0,[UCL_Tripped] = 0, [BATT_Tripped]=0 where NodeID=@NodeID"

        Try
            Using SQLconnection As New SqlClient.SqlConnection(SQLconnectionString)
                SQLconnection.Open()
                Dim cmd As New SqlClient.SqlCommand(sqlCommand, SQLconnection)
                ' NodeID is sent as a parameter rather than joined into the SQL text.
                cmd.Parameters.AddWithValue("@NodeID", NodeID)
                Dim ret = cmd.ExecuteScalar()
                cmd = Nothing
                SQLconnection.Close()

                globalObject.Log("NodeID " & NodeID & " Alarm Reset.", "NodeConfig_Trace", "")


            End Using
        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try

        GridView1.DataBind()

    End Sub

    Protected Sub OnRowDataBound(ByVal sender As Object, ByVal e As GridViewRowEventArgs)
        If e.Row.RowType = DataControlRowType.DataRow Then

            Dim devicetype As String
            Dim Units As String
            ' Each row's DataKeys entry must hold at least three values: index 1 is the device
            ' type and index 2 is the units.
            devicetype = GridView1.DataKeys(e.Row.RowIndex)(1).ToString()
            Units = GridView1.DataKeys(e.Row.RowIndex)(2).ToString()

            If devicetype.Contains("LoRa") Then

                If devicetype.Contains("Mode") Then
                    ' Device types containing "Mode" use the newer ID scheme. Cell 1 must hold an
                    ' integer, or Convert.ToInt32 throws.
                    e.Row.Cells(1).Text = globalObject.GetLoRaNodeID_NewScheme(Convert.ToInt32(e.Row.Cells(1).Text))
                Else
                    e.Row.Cells(1).Text = globalObject.GetLoRaNodeID(Convert.ToInt32(e.Row.Cells(1).Text))
                End If


                ' Only humidity devices get limit and battery conversion. Cell 10 packs two 16-bit
                ' values, so 131075 is shown as "3 / 2".
                If devicetype.Contains("Humidity") Then

                    ' The last argument is True only when Units is "C" or "°C".
                    e.Row.Cells(5).Text = globalObject.GetLoRaHumidityTempLimit(Convert.ToInt32(e.Row.Cells(5).Text), (Units = "C" Or Units = "°C")) ' LCL

                    e.Row.Cells(6).Text = globalObject.GetLoRaHumidityTempLimit(Convert.ToInt32(e.Row.Cells(6).Text), (Units = "C" Or Units = "°C")) ' UCL

                    'Battery: lower 16 bits / upper 16 bits

                    e.Row.Cells(10).Text = (Convert.ToInt32(e.Row.Cells(10).Text) And 65535) & " / " & ((Convert.ToInt32(e.Row.Cells(10).Text) >> 16) And 65535)


                End If

            End If
        End If
    End Sub

End Class
