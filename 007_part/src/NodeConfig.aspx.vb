' Serves a page that lists node configuration rows in a grouping grid and lets the user delete
' nodes, open a details popup, and move the configuration in and out as a tab-separated file.
' Page_Load copies the DeviceDetail query-string value into a field, attaches client-side click
' scripts, binds the grid through a stored procedure filtered by that value and, on the first
' request only, picks the visible columns. Button handlers run after Page_Load in the same
' request. Export writes rows from NodeSettings (or, for "WSTM", from a join with device and
' alarm-profile tables) to one fixed server path and streams that file back. Import saves the
' upload to the same path, reads it back and updates or inserts each row. LoRa rows are stored as
' integers but shown and exported in a slash form, and humidity limits are unpacked for display
' and packed again on import, so the grid, export and import must stay in step.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration
Imports Microsoft.VisualBasic.ControlChars
Imports Microsoft.VisualBasic.Strings
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.IO
Imports System.IO.Stream
Imports System.Collections.Generic
Imports Syncfusion.Windows.Forms.Grid
Imports Syncfusion.Web.UI.WebControls.Grid
Imports Syncfusion.Web.UI.WebControls.Grid.Grouping
Imports System.Web.UI.WebControls.Expressions
Imports Syncfusion.Grouping
Imports AjaxControlToolkit
Imports Microsoft.Win32

Partial Public Class NodeConfig
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Shared helper for logging, error text, node lists and LoRa ID conversions. A new page
    ''' instance, and so a new helper, is created for each request.
    ''' </summary>
    Private globalObject As New CGlobal
    ''' <summary>
    ''' Filled from the database on every Page_Load and searched by GetNodeConfigDetails. It stays
    ''' Nothing if Page_Load throws before the line that loads it.
    ''' </summary>
    Private NodeList() As CGlobal.NodeInfo
    Private myLabel As New Label
    Private myLabel1 As New Label
    ''' <summary>
    ''' Passed as the module tag on every Log call in this page.
    ''' </summary>
    Private MainModule As String = "NodeConfig.aspx.vb"
    ''' <summary>
    ''' Download name offered to the browser. The server-side path is written out separately in each
    ''' import and export routine.
    ''' </summary>
    Private Const NodeConfigFileName As String = "Nodeconfiguration.xls"
    Private DeviceDetail As String = ""

    ''' <summary>
    ''' Server-side handler for the add button. Page_Load attaches an onclick script whose branches
    ''' all return false, so a normal click opens the details popup in the browser instead of
    ''' posting back here. When the handler does run, empty text, or text that GetNodeList turns
    ''' into no IDs, ends it quietly, and any exception shows globalObject.Error_Message in the
    ''' error label.
    ''' </summary>
    Protected Sub AddButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles AddButton.Click
        globalObject.Log("Enter AddButton_Click()", "TALVITRAWebApp", MainModule)

        Try
            If (NodeIDTextBox.Text = "") Then
                Exit Sub
            End If

            Dim NodeList As List(Of Integer) = globalObject.GetNodeList(NodeIDTextBox.Text)
            If (NodeList.Count = 0) Then
                Exit Sub
            End If

            AddNodes(NodeList)
        Catch ex As Exception
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try

        globalObject.Log("Exit AddButton_Click()", "TALVITRAWebApp", MainModule)
    End Sub

    ''' <summary>
    ''' Reads every NodeID from NodeSettings and returns True when one of them, written as text,
    ''' equals NodeIDTextBox.Text exactly. For example, "7" matches node 7, but "07" or " 7" does
    ''' not. The loop keeps reading after a match. A database error is logged and shown in the error
    ''' label, and the function returns False.
    ''' </summary>
    Private Function NodeIDExists(ByVal NodeID As Integer) As Boolean
        Dim connectionString As String = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
        Dim sqlQuery As String = "SELECT [NodeID] FROM [dbo].[NodeSettings]"
        Dim connection As SqlConnection = Nothing
        Dim ExistingNodeID As Boolean = False

        Try
            connection = New SqlConnection(connectionString)
            connection.Open()

            Dim cmd As SqlCommand = New SqlCommand(sqlQuery, connection)
            Dim reader As SqlDataReader = cmd.ExecuteReader()
            While reader.Read()
                NodeID = reader(0)
                If (NodeID.ToString() = NodeIDTextBox.Text) Then
                    ExistingNodeID = True
                End If
            End While

            connection.Close()

            If ExistingNodeID Then
                Return ExistingNodeID
            End If

            sqlQuery = String.Empty
        Catch ex As System.Exception

            If connection IsNot Nothing Then connection.Close()

            globalObject.Log(ex.Message, "TALVITRAWebApp", MainModule)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try

        Return ExistingNodeID
    End Function

    '============================
    Private Sub AddNodes(ByVal NodeIDList As List(Of Integer))

    End Sub

    'Delete button is clicked
    Protected Sub Delete_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Delete_Button.Click
        ' Runs after the confirm dialog attached in Page_Load returns true. An empty text box ends
        ' the handler without deleting anything. The exit log line is written only on success, and
        ' an exception logs its message and shows the common error text instead.
        globalObject.Log("Enter Delete_Button_Click()", "TALVITRAWebApp", MainModule)
        Try
            If (NodeIDTextBox.Text = "") Then
                Exit Sub
            End If

            ' GetNodeList turns the text box contents into the IDs to delete. DeleteNodes later
            ' skips any ID that is not in the database, without reporting it.
            Dim NodeList As List(Of Integer) = globalObject.GetNodeList(NodeIDTextBox.Text)
            DeleteNodes(NodeList)
            ' Page_Load already bound the grid earlier in this request, because Load fires before
            ' postback events. The grid is therefore reloaded here so the deleted rows disappear
            ' from the returned page.
            UpdateData()
            globalObject.Log("Exit Delete_Button_Click()", "TALVITRAWebApp", MainModule)
        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", MainModule)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub

    'Data will be removed from NodeSettings table.
    Private Sub DeleteNodes(ByVal NodeIDList As List(Of Integer))
        Dim connectionString As String = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
        Dim sqlQuery As String = ""
        Dim connection As SqlConnection = Nothing
        Try
            connection = New SqlConnection(connectionString)
            connection.Open()
            Dim i As Integer = 0
            ' And does not short-circuit, but an absent value simply compares unequal to "WSTM",
            ' so nothing throws. For "WSTM", each requested ID is looked for among the values, not
            ' the keys, of the node-to-device map, and every hit runs sp_WSTM_DeleteDevice.
            ' ContainsValue scans the whole map for each ID. Any other value, including none, uses
            ' the table deletes in the Else branch.
            If Not Request.QueryString("DeviceDetail") Is Nothing And Request.QueryString("DeviceDetail") = "WSTM" Then
                Dim NodeDeviceIDList As SortedDictionary(Of Integer, Int64) = globalObject.GetNodeAndDeviceIDListFromDB()
                For i = 0 To NodeIDList.Count - 1
                    If NodeDeviceIDList.ContainsValue(NodeIDList(i)) Then
                        ' The IDs come from a List(Of Integer), so the command text holds only
                        ' digits after the procedure name.
                        sqlQuery = "exec sp_WSTM_DeleteDevice " & NodeIDList(i)
                        Dim myCommand As SqlCommand = New SqlCommand(sqlQuery, connection)
                        Dim o = myCommand.ExecuteScalar()
                        myCommand = Nothing
                        globalObject.Log("NodeID " & NodeIDList(i) & " deleted.", "NodeConfig_Trace", "")
                        ' The text box is cleared on every WSTM hit. The non-WSTM branch leaves
                        ' the typed IDs in place.
                        NodeIDTextBox.Text = ""
                    End If
                Next
            Else
                ' The existing NodeIDs are fetched once, before the loop. An ID repeated in the
                ' list therefore passes the check again and runs a second batch that matches no
                ' rows.
                Dim NodeList As List(Of Integer) = globalObject.GetNodeIDListFromDB
                For i = 0 To NodeIDList.Count - 1
                    If NodeList.Contains(NodeIDList(i)) Then
                        ' One batch per ID clears the node's rows from Readings, WTRReadings,
                        ' Nodestatus and Diagnostic, and then removes its NodeSettings row.
                        sqlQuery = "DELETE from dbo.Readings where NODEID=" & NodeIDList(i) _
                        & " DELETE from dbo.WTRReadings where NODEID=" & NodeIDList(i) _
                        & " DELETE from dbo.Nodestatus where NODEID=" & NodeIDList(i) _
                        & " DELETE from dbo.Diagnostic where NODEID=" & NodeIDList(i) _
                        & " DELETE from dbo.Nodesettings where NODEID=" & NodeIDList(i)

                        Dim myCommand As SqlCommand = New SqlCommand(sqlQuery, connection)
                        Dim o = myCommand.ExecuteScalar()
                        myCommand = Nothing
                        globalObject.Log("NodeID " & NodeIDList(i) & " deleted.", "NodeConfig_Trace", "")
                    End If
                Next
            End If
            connection.Close()

        Catch ex As System.Exception
            ' A failure stops the loop at the failing ID. IDs handled before it stay deleted,
            ' because each one ran as its own batch with no transaction around the loop.
            If connection IsNot Nothing Then connection.Close()
            globalObject.Log(ex.Message, "TALVITRAWebApp", MainModule)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            ' This is read on every request, postbacks included. Page fields are not kept between
            ' requests, and UpdateData and the export filter both depend on this one.
            If Not Request.QueryString("DeviceDetail") Is Nothing Then
                DeviceDetail = Request.QueryString("DeviceDetail")
            End If

            ' Marks the response no-cache, so going back or reloading in the browser fetches the
            ' grid again rather than showing a stored copy.
            Response.Cache.SetCacheability(HttpCacheability.NoCache)

            ' Unauthenticated users go to the login page with the full current URL as ReturnUrl.
            ' The query string is included, so the DeviceDetail value comes back after login.
            If Not User.Identity.IsAuthenticated Then Response.Redirect("login.aspx?ReturnUrl=" & Request.Url.ToString())

            ' Reloaded on each request. GetNodeConfigDetails searches this array.
            NodeList = globalObject.GetNodeInfoListFromDB()
            ' Opens a LocalMachine key for reading. OpenSubKey returns Nothing when the key is
            ' absent; the next line then throws, and the catch shows the error text and skips the
            ' rest of this setup, grid binding included. A missing Version value compares equal to
            ' "" and leaves the label unchanged.
            Dim SysMgrKey As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\Cypress", False)
            If SysMgrKey.GetValue("Version") <> "" Then
                Version_Label.Text = "Version - " & SysMgrKey.GetValue("Version")
            End If
            SysMgrKey.Close()
            ErrorDisplay_Label.Text = String.Empty
            ' Default client script, used when DeviceDetail matches none of the branches below. It
            ' finds the text box by its rendered client ID, which depends on the master page and
            ' placeholder names. A positive number or empty text opens NodeDetails.aspx in the
            ' popup; anything else, for example "0", "-3" or "abc", shows an alert. Every path
            ' returns false, so the button never posts back.
            Dim showConfigPopupClick As String = "javascript:NodeID=window.document.getElementById('ctl00_ContentPlaceHolder1_NodeIDTextBox').value;var str1='NodeDetails.aspx?NodeID='+NodeID;if ((NodeID>0) || (NodeID=='')) { openPopup(str1);return false; } else { alert('Invalid NodeID-'+ NodeID); return false; }"

            ' Each branch passes its family to NodeDetails.aspx through DeviceDetail and sets the
            ' button tooltips. "WBC" uses the same "UPS" page parameter as "UPS", and "TALVITRA"
            ' leaves the tooltips unchanged.
            If DeviceDetail = "WSTM" Then
                showConfigPopupClick = "javascript:NodeID=window.document.getElementById('ctl00_ContentPlaceHolder1_NodeIDTextBox').value;var str1='NodeDetails.aspx?NodeID='+NodeID+'&DeviceDetail=WSTM';if ((NodeID>0) || (NodeID=='')) { openPopup(str1);return false; } else { alert('Invalid NodeID-'+ NodeID); return false; }"
                AddButton.ToolTip = "Add a new WSTM Node or Device"
                Delete_Button.ToolTip = "Delete existing WSTM Node or Device"
            ElseIf DeviceDetail = "WFM" Then
                showConfigPopupClick = "javascript:NodeID=window.document.getElementById('ctl00_ContentPlaceHolder1_NodeIDTextBox').value;var str1='NodeDetails.aspx?NodeID='+NodeID+'&DeviceDetail=WFM';if ((NodeID>0) || (NodeID=='')) { openPopup(str1);return false; } else { alert('Invalid NodeID-'+ NodeID); return false; }"
                AddButton.ToolTip = "Add a new WFM Node or Device"
                Delete_Button.ToolTip = "Delete existing WFM Node or Device"
            ElseIf DeviceDetail = "TALVITRA" Then
                ' TALVITRA opens the details page with DeviceDetail=TALVITRA/WTR, covering both families.
                showConfigPopupClick = "javascript:NodeID=window.document.getElementById('ctl00_ContentPlaceHolder1_NodeIDTextBox').value;var str1='NodeDetails.aspx?NodeID='+NodeID+'&DeviceDetail=TALVITRA/WTR';if ((NodeID>0) || (NodeID=='')) { openPopup(str1);return false; } else { alert('Invalid NodeID-'+ NodeID); return false; } "
            ElseIf DeviceDetail = "UPS" Or DeviceDetail = "WBC" Then
                showConfigPopupClick = "javascript:NodeID=window.document.getElementById('ctl00_ContentPlaceHolder1_NodeIDTextBox').value;var str1='NodeDetails.aspx?NodeID='+NodeID+'&DeviceDetail=UPS';if ((NodeID>0) || (NodeID=='')) { openPopup(str1);return false; } else { alert('Invalid NodeID-'+ NodeID); return false; }"
                AddButton.ToolTip = "Add a new WBM Node or Device"
                Delete_Button.ToolTip = "Delete existing WBM Node or Device"
            End If
            AddButton.Attributes.Add("onclick", showConfigPopupClick)
            ' The delete script blocks an empty ID with an alert. Otherwise it returns the user's
            ' confirm answer, so the postback to Delete_Button_Click goes through only on OK.
            Delete_Button.Attributes.Add("onclick", "javascript:NodeID=window.document.getElementById('ctl00_ContentPlaceHolder1_NodeIDTextBox').value; if (NodeID==''){ alert('Please enter NodeID to delete.'); return false;} else { return confirm('Are you sure to delete the Node?')}")

            ' Opens the log page in a new window and returns false, so this button never posts
            ' back.
            Button1.Attributes.Add("onclick", "javascript:window.open('logdata.aspx?NODECONFIG'); return false;")

            ' Runs on every request, postbacks included, before any button handler of the same
            ' request.
            UpdateData()

            ' Column visibility is set only on the first request; postbacks do not call it again.
            If Not Page.IsPostBack Then
                ShowHideColumns()
            End If

        Catch ex As System.Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", MainModule)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub

    ''' <summary>
    ''' Chooses the grid's visible columns from the DeviceDetail query-string value, read from the
    ''' request rather than from the field. Adding a name to VisibleColumns shows that column, and
    ''' removing it hides it. "TALVITRA" only hides four device columns, while the other families
    ''' first add their own set and then remove MinValue, MaxValue, LCL and UCL, among others. Any
    ''' other value, including none, leaves the grid's column setup unchanged.
    ''' </summary>
    Private Sub ShowHideColumns()
        If Request.QueryString("DeviceDetail") = "TALVITRA" Then
            Me.GridGroupingControl_Nodeconfig.TableDescriptor.VisibleColumns.Remove("Manufacturer")
            Me.GridGroupingControl_Nodeconfig.TableDescriptor.VisibleColumns.Remove("Type")
            Me.GridGroupingControl_Nodeconfig.TableDescriptor.VisibleColumns.Remove("Pressure")
            Me.GridGroupingControl_Nodeconfig.TableDescriptor.VisibleColumns.Remove("Location")
        ElseIf Request.QueryString("DeviceDetail") = "UPS" Or Request.QueryString("DeviceDetail") = "WBC" Then
            ' UPS and WBC share one layout: identity, description, SMS alarm and device-detail
            ' columns, with every limit and device-property column hidden.
            Me.GridGroupingControl_Nodeconfig.TableDescriptor.VisibleColumns.Add("Edit")
            Me.GridGroupingControl_Nodeconfig.TableDescriptor.VisibleColumns.Add("NodeID")
            Me.GridGroupingControl_Nodeconfig.TableDescriptor.VisibleColumns.Add("DeviceID")
            Me.GridGroupingControl_Nodeconfig.TableDescriptor.VisibleColumns.Add("Description")
            Me.GridGroupingControl_Nodeconfig.TableDescriptor.VisibleColumns.Add("SMSAlarm")
            Me.GridGroupingControl_Nodeconfig.TableDescriptor.VisibleColumns.Add("DeviceDetail")
            Me.GridGroupingControl_Nodeconfig.TableDescriptor.VisibleColumns.Remove("MinValue")
            Me.GridGroupingControl_Nodeconfig.TableDescriptor.VisibleColumns.Remove("MaxValue")
            Me.GridGroupingControl_Nodeconfig.TableDescriptor.VisibleColumns.Remove("LCL")
            Me.GridGroupingControl_Nodeconfig.TableDescriptor.VisibleColumns.Remove("UCL")
            Me.GridGroupingControl_Nodeconfig.TableDescriptor.VisibleColumns.Remove("Units")
            Me.GridGroupingControl_Nodeconfig.TableDescriptor.VisibleColumns.Remove("Manufacturer")
            Me.GridGroupingControl_Nodeconfig.TableDescriptor.VisibleColumns.Remove("Type")
            Me.GridGroupingControl_Nodeconfig.TableDescriptor.VisibleColumns.Remove("Pressure")
            Me.GridGroupingControl_Nodeconfig.TableDescriptor.VisibleColumns.Remove("Location")
        ElseIf Request.QueryString("DeviceDetail") = "WSTM" Then
            ' WSTM keeps Manufacturer, Type, Pressure, Location and Units visible, unlike WFM and
            ' UPS/WBC, while still hiding the four limit columns.
            Me.GridGroupingControl_Nodeconfig.TableDescriptor.VisibleColumns.Add("Edit")
            Me.GridGroupingControl_Nodeconfig.TableDescriptor.VisibleColumns.Add("NodeID")
            Me.GridGroupingControl_Nodeconfig.TableDescriptor.VisibleColumns.Add("DeviceID")
            Me.GridGroupingControl_Nodeconfig.TableDescriptor.VisibleColumns.Add("Description")
            Me.GridGroupingControl_Nodeconfig.TableDescriptor.VisibleColumns.Add("SMSAlarm")
            Me.GridGroupingControl_Nodeconfig.TableDescriptor.VisibleColumns.Add("Manufacturer")
            Me.GridGroupingControl_Nodeconfig.TableDescriptor.VisibleColumns.Add("Type")
            Me.GridGroupingControl_Nodeconfig.TableDescriptor.VisibleColumns.Add("Pressure")
            Me.GridGroupingControl_Nodeconfig.TableDescriptor.VisibleColumns.Add("Location")
            Me.GridGroupingControl_Nodeconfig.TableDescriptor.VisibleColumns.Add("Units")
            Me.GridGroupingControl_Nodeconfig.TableDescriptor.VisibleColumns.Add("DeviceDetail")
            Me.GridGroupingControl_Nodeconfig.TableDescriptor.VisibleColumns.Remove("MinValue")
            Me.GridGroupingControl_Nodeconfig.TableDescriptor.VisibleColumns.Remove("MaxValue")
            Me.GridGroupingControl_Nodeconfig.TableDescriptor.VisibleColumns.Remove("LCL")
            Me.GridGroupingControl_Nodeconfig.TableDescriptor.VisibleColumns.Remove("UCL")
        ElseIf Request.QueryString("DeviceDetail") = "WFM" Then
            ' Same column set as the UPS/WBC branch.
            Me.GridGroupingControl_Nodeconfig.TableDescriptor.VisibleColumns.Add("Edit")
            Me.GridGroupingControl_Nodeconfig.TableDescriptor.VisibleColumns.Add("NodeID")
            Me.GridGroupingControl_Nodeconfig.TableDescriptor.VisibleColumns.Add("DeviceID")
            Me.GridGroupingControl_Nodeconfig.TableDescriptor.VisibleColumns.Add("Description")
            Me.GridGroupingControl_Nodeconfig.TableDescriptor.VisibleColumns.Add("SMSAlarm")
            Me.GridGroupingControl_Nodeconfig.TableDescriptor.VisibleColumns.Add("DeviceDetail")
            Me.GridGroupingControl_Nodeconfig.TableDescriptor.VisibleColumns.Remove("MinValue")
            Me.GridGroupingControl_Nodeconfig.TableDescriptor.VisibleColumns.Remove("MaxValue")
            Me.GridGroupingControl_Nodeconfig.TableDescriptor.VisibleColumns.Remove("LCL")
            Me.GridGroupingControl_Nodeconfig.TableDescriptor.VisibleColumns.Remove("UCL")
            Me.GridGroupingControl_Nodeconfig.TableDescriptor.VisibleColumns.Remove("Units")
            Me.GridGroupingControl_Nodeconfig.TableDescriptor.VisibleColumns.Remove("Manufacturer")
            Me.GridGroupingControl_Nodeconfig.TableDescriptor.VisibleColumns.Remove("Type")
            Me.GridGroupingControl_Nodeconfig.TableDescriptor.VisibleColumns.Remove("Pressure")
            Me.GridGroupingControl_Nodeconfig.TableDescriptor.VisibleColumns.Remove("Location")
        End If
    End Sub

    Private Sub UpdateData()
        Try
            Dim sqlQuery As String = "sp_GetNodeConfiguration"
            Dim connection As SqlConnection = Nothing
            Dim adapter As SqlDataAdapter
            Dim myData As DataTable
            connection = New SqlConnection(ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString)
            connection.Open()
            Dim cmd = New SqlCommand(sqlQuery, connection) 'setup your Command using SQL and the connection.
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.AddWithValue("@DeviceType", DeviceDetail)

            Dim reader As SqlDataReader = cmd.ExecuteReader()

            myData = New DataTable 'Create an empty table.
            ' DataTable.Load consumes the whole reader, so the reader can be closed right after.
            myData.Load(reader) 'Load the table with the data contained in the reader.
            reader.Close()

            Me.GridGroupingControl_Nodeconfig.DataSource = myData 'Set the datasource.
            Me.GridGroupingControl_Nodeconfig.DataBind() 'Databind the data to the grid.

        Catch ex As System.Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", MainModule)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub


    ''' <summary>
    ''' Linear search of the NodeList array loaded in Page_Load. It returns the NodeConfigDetail of
    ''' the first entry whose NodeID matches. It returns "" when NodeList is Nothing, when no entry
    ''' matches, or when the search throws.
    ''' </summary>
    Private Function GetNodeConfigDetails(ByVal NodeID As Integer) As String
        Try
            Dim NodeIndex As Integer = 0
            If NodeList Is Nothing Then
                globalObject.Log("GetNodeConfigDetails() Error: NodeList in nothing", "TALVITRAWebApp", MainModule)
                Return ""
            End If
            For NodeIndex = 0 To NodeList.Length - 1
                If (NodeID = NodeList(NodeIndex).NodeID) Then
                    Return NodeList(NodeIndex).NodeConfigDetail
                End If
            Next
        Catch ex As Exception
            globalObject.Log("GetNodeConfigDetails() Error;" & ex.Message, "TALVITRAWebApp", MainModule)
        End Try
        Return ""
    End Function


    ''' <summary>
    ''' Reads one node's settings row and returns its twelve columns joined by semicolons, in the
    ''' query's order from NodeID to Excursion_Limit, e.g.
    ''' "5;Boiler;600;C;0;100;10;90;True;False;False;3". The ByRef NodeInfo1 receives the node ID
    ''' and its MinValue and MaxValue. With no matching row, the result is "" and NodeInfo1 is left
    ''' unchanged. With several rows, the last one read wins.
    ''' </summary>
    Private Function GetNodeConfigData(ByVal NodeID As Integer, ByRef NodeInfo1 As CGlobal.NodeInfo) As String
        Dim ConfigData As String = ""
        Dim connectionString As String = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
        ' For TALVITRA LoRa humidity rows, LCL and UCL are cast to Decimal with the default scale
        ' of 0, so they come back with no fractional part. Other rows return the stored values.
        Dim sqlQuery As String = "SELECT [NodeID],[Description],[SampleRateSec],[Units],[MinValue],[MaxValue], case when ((CHARINDEX('LoRa', NodeDetail) > 0 and CHARINDEX('Humidity', NodeDetail) > 0 and DeviceType='TALVITRA')) then CAST(LCL as Decimal) else LCL end AS 'LCL', case when ((CHARINDEX('LoRa', NodeDetail) > 0 and CHARINDEX('Humidity', NodeDetail) > 0 and DeviceType='TALVITRA')) then CAST(UCL as Decimal) else UCL end as 'UCL',[SMSAlarm],[LCL_Tripped],[UCL_Tripped], [Excursion_Limit]  FROM [dbo].[NodeSettings] where NodeID=" & NodeID

        Dim connection As SqlConnection = Nothing
        Try
            connection = New SqlConnection(connectionString)
            connection.Open()

            Dim cmd As SqlCommand = New SqlCommand(sqlQuery, connection)

            Dim reader As SqlDataReader = cmd.ExecuteReader()
            Dim FirstRow As Boolean = False
            While reader.Read()
                ConfigData = reader(0) & ";" & reader(1) & ";" & reader(2) & ";" & reader(3) & ";" & reader(4) & ";" & reader(5) & ";" & reader(6) & ";" & reader(7) & ";" & reader(8) & ";" & reader(9) & ";" & reader(10) & ";" & reader(11)
                NodeInfo1.NodeID = NodeID
                NodeInfo1.MinValue = reader(4)
                NodeInfo1.MaxValue = reader(5)
            End While

            connection.Close()

        Catch ex As System.Exception
            connection.Close()
            globalObject.Log(ex.Message, "TALVITRAWebApp", MainModule)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
        Return ConfigData
    End Function

    ''' <summary>
    ''' Attaches an onClick script that opens PagePath with window.open and then returns false, so
    ''' the control does not post back.
    ''' </summary>
    Public Shared Sub OpenPopUp(ByVal opener As WebControl, ByVal PagePath As String, ByVal windowName As String, ByVal width As Integer, ByVal height As Integer)
        Dim features As String = "width=" & width & "px,height=" & height & "px,left='+((screen.width -" & width & ") / 2)+',top='+ (screen.height - " & height & ") / 2+'"
        Dim script As String = "window.open('" & PagePath & "');return false;"
        opener.Attributes.Add("onClick", script)
    End Sub

    Private Sub ShowConfigPopup(ByVal opener As WebControl)
        OpenPopUp(opener, "NodeDetails.aspx?UPDATE=False" & "&NodeID=<%# Eval('NodeIDTextBox.Text') %>", "Node Details", 676, 420)
    End Sub

    Protected Sub FileImport_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles FileImport_Button.Click
        globalObject.Log("Enter FileImport_Button_Click()", "TALVITRAWebApp", MainModule)


        ' WSTM files have a different column layout and go to FileImport_WSTM. Every other value,
        ' including none, takes the NodeSettings path below. AndAlso skips the comparison when the
        ' value is absent.
        If Not Request.QueryString("DeviceDetail") Is Nothing AndAlso Request.QueryString("DeviceDetail") = "WSTM" Then
            DeviceDetail = Request.QueryString("DeviceDetail")
            FileImport_WSTM()
        Else

            Dim connection As SqlConnection = Nothing
            Try
                ' The upload is saved to a fixed server path, the same one export writes, and this
                ' branch reads it back. A missing, empty or oversize upload ends the handler with
                ' no message and no exit log line.
                If Not UploadFile() Then
                    Exit Sub
                End If

                ' The whole file is read and split on carriage returns only, so every piece after
                ' the first starts with the line feed of a CRLF pair. The Trim calls below strip
                ' that line feed.
                Dim oSR As StreamReader = New StreamReader("c:/WGRlog/Nodeconfiguration.xls")
                Dim ImportData() As String = oSR.ReadToEnd().Split(vbCr)
                Dim ImportDataRow(0) As String

                oSR.Close()

                ImportDataRow(0) = ""
                Dim rowCount As Integer = 0
                ' Existing nodes are fetched once, before any row is written. A NodeID that
                ' appears twice in the file is therefore checked against the old list both times;
                ' if it was new, both rows take the INSERT path.
                Dim nodes() As CGlobal.NodeInfo = globalObject.GetNodeInfoListFromDB()
                Dim NodeIDmatch As Boolean = False
                Dim nodeIndex As Integer = 0
                Dim NodeIDFromDB As Integer = 0

                Dim connectionString As String = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
                Dim sqlQuery As String = ""
                connection = New SqlConnection(connectionString)
                connection.Open()

                ' Starts at 1 because the first line is the header that the export writes.
                For rowCount = 1 To ImportData.Length - 1
                    Dim IPAddress As String = ""
                    Dim APMACAddress As Integer = 0
                    Dim NodeDetail As String = ""
                    Dim NodeConfigDetail As String = ""
                    Dim DeviceType As String = ""
                    ' This local hides the page's DeviceDetail field for the rest of the loop body
                    ' and starts empty on each row.
                    Dim DeviceDetail As String = ""
                    Dim Precision As String = ""

                    'Skip blank/empty rows
                    If ImportData(rowCount).Trim() = "" Then
                        Continue For
                    End If

                    Dim Fields() As String
                    Dim NodeID As Integer

                    ' Only "UPS" files may be comma-separated: a row with no tab splits into one
                    ' piece and is split again on commas. Quotes are removed from every row first,
                    ' so a quoted value that itself holds the delimiter is split apart.
                    If Request.QueryString("DeviceDetail") = "UPS" Then
                        If ImportData(rowCount).Trim().Split(vbTab).Length = 1 Then
                            ' For UPS file which is delimited by , instead of tab.
                            ImportData(rowCount) = ImportData(rowCount).Replace("""", "")
                            Fields = ImportData(rowCount).Trim().Split(",")
                        Else
                            ImportData(rowCount) = ImportData(rowCount).Replace("""", "")
                            Fields = ImportData(rowCount).Trim().Split(vbTab)
                        End If
                    Else
                        ImportData(rowCount) = ImportData(rowCount).Replace("""", "")
                        Fields = ImportData(rowCount).Trim().Split(vbTab)
                    End If

                    ' LoRa IDs (NodeID and the DeviceID in column 12) arrive in slash-separated
                    ' form. Four parts select the old scheme, and any other count selects the new
                    ' one. The export and the grid choose the scheme differently, by whether
                    ' NodeDetail contains "Mode".
                    If Fields(0).Contains("/") Then
                        ' check LoRa Zone - Node scheme
                        Dim FieldOptions As Integer = Fields(0).Split("/").Length
                        If FieldOptions = 4 Then
                            ' old scheme
                            NodeID = globalObject.GetLoRaDBNodeID(Fields(0))
                            ' Column 12 is converted with the same scheme as column 0. The scheme
                            ' is chosen from the NodeID's part count alone; the DeviceID's own
                            ' format is not checked.
                            Fields(12) = globalObject.GetLoRaDBNodeID(Fields(12))
                        Else
                            'new scheme
                            NodeID = globalObject.GetLoRaDBNodeID_NewScheme(Fields(0))
                            Fields(12) = globalObject.GetLoRaDBNodeID_NewScheme(Fields(12))
                        End If

                    Else
                        ' Int on a string converts it to a number and rounds down, so "12" gives
                        ' 12. A non-numeric ID throws, which ends the whole import with the rows
                        ' before it already saved.
                        NodeID = Int(Fields(0))
                    End If

                    nodeIndex = 0
                    NodeIDmatch = False

                    ' The search stops at the first entry whose NodeID is 0, so entries after it
                    ' are never compared. A match selects UPDATE below, and no match selects
                    ' INSERT.
                    For nodeIndex = 0 To nodes.Length - 1
                        If nodes(nodeIndex).NodeID = 0 Then
                            Exit For
                        End If

                        If NodeID = nodes(nodeIndex).NodeID Then
                            NodeIDmatch = True
                            Exit For
                        End If
                    Next

                    ' The optional trailing columns are chosen by count. The locals do not follow
                    ' the export header: NodeConfigDetail takes column 14 (the header's
                    ' NodeDetail), DeviceType takes 15, DeviceDetail 16, IPAddress 17 and
                    ' NodeDetail 18. The UPDATE and INSERT parameters map each one back to the
                    ' table column its header names. A count under 14, or of 15 or 16, reads a
                    ' missing index and stops the import.
                    If Fields.Length = 14 Then
                        NodeDetail = ""
                        APMACAddress = 0
                    ElseIf Fields.Length = 17 Then
                        NodeDetail = ""
                        APMACAddress = 0
                        NodeConfigDetail = Fields(14)
                        DeviceType = Fields(15)
                        DeviceDetail = Fields(16)
                        ' For a 17-column UPS row, column 16 is also copied to IPAddress, which
                        ' the statements below store in DeviceDetail.
                        If Request.QueryString("DeviceDetail") = "UPS" Then
                            IPAddress = DeviceDetail
                        End If
                    ElseIf Fields.Length = 18 Then
                        NodeDetail = ""
                        APMACAddress = 0
                        NodeConfigDetail = Fields(14)
                        DeviceType = Fields(15)
                        DeviceDetail = Fields(16)
                        IPAddress = Fields(17)
                    Else
                        NodeConfigDetail = Fields(14)
                        DeviceType = Fields(15)
                        DeviceDetail = Fields(16)
                        IPAddress = Fields(17)
                        NodeDetail = Fields(18)
                        APMACAddress = 0
                    End If

                    ' Column 13 must exist in every row. An empty value is stored as "-1".
                    If (Fields(13) = "") Then
                        Precision = "-1"
                    Else
                        Precision = Fields(13)
                    End If

                    ' The export writes a LoRa humidity row's limits as "humidity / temperature",
                    ' the temperature in whole degrees of the row's units, and its excursion limits
                    ' as "first / second". They are packed again as NodeDetails stores them: tenths
                    ' of a degree Celsius above the low byte, and the second excursion limit above
                    ' the low 16 bits. "0 / 0" is a stored 0.
                    If NodeConfigDetail.Contains("LoRa") AndAlso NodeConfigDetail.Contains("Humidity") Then
                        ' Example in °F: "45 / 68" gives (68 - 32) / 1.8 = 20, times 10 = 200,
                        ' shifted left 8 = 51200, plus 45 = 51245. Math.Round on a Decimal rounds
                        ' halves to even, so 22.25 °C becomes 222, not 223. A value with no slash
                        ' is left as typed.
                        For Each c As Integer In {6, 7}
                            Dim Pair() As String = Fields(c).Split("/")
                            If Pair.Length > 1 AndAlso Fields(c).Replace(" ", "") = "0/0" Then
                                Fields(c) = "0"
                            ElseIf Pair.Length > 1 Then
                                Dim LimitTemp As Decimal = Val(Pair(1))
                                If Not (Fields(3) = "C" Or Fields(3) = "°C") Then LimitTemp = (LimitTemp - CDec(32)) / 1.8
                                Fields(c) = ((Decimal.ToInt32(Math.Round(LimitTemp * CDec(10), 0)) << 8) + CInt(Val(Pair(0)))).ToString()
                            End If
                        Next
                        Dim Limits() As String = Fields(11).Split("/")
                        If Limits.Length > 1 Then
                            ' Example: "3 / 5" packs to 5 shifted left 16 plus 3 = 327683. The
                            ' export unpacks it with the low and high 16-bit masks.
                            Fields(11) = ((CInt(Val(Limits(1))) << 16) + CInt(Val(Limits(0)))).ToString()
                        End If
                    End If

                    If (NodeIDmatch) Then
                        ' The comparison ignores case: FALSE or False (as the export writes it)
                        ' stores 0, and any other value, including 0, stores 1. An UPDATE never
                        ' touches LCL_Tripped or UCL_Tripped. Only the INSERT takes them, from
                        ' columns 9 and 10.
                        sqlQuery = "UPDATE [dbo].[NodeSettings]" _
                        & "Set [Description]=@Description" _
                        & ",[SampleRateSec]=@SampleRateSec" _
                        & ",[Units]=@Units" _
                        & ",[MinValue]=@MinValue" _
                        & ",[MaxValue]=@MaxValue" _
                        & ",[LCL]=@LCL" _
                        & ",[UCL]=@UCL" _
                        & ",[SMSAlarm]=" & IIf(UCase(Fields(8)) = "FALSE", "0", "1") _
                        & ",[Excursion_Limit]=@Excursion_Limit" _
                        & ",[DeviceID]=@DeviceID" _
                        & ",[Precision]=@Precision" _
                        & ",[NodeDetail]=@NodeDetail" _
                        & ",[NodeConfigDetail]=@NodeConfigDetail" _
                        & ",[DeviceType]=@DeviceType" _
                        & ",[DeviceDetail]=@DeviceDetail" _
                        & ",[IPAddress]=@IPAddress" _
                        & ",[APMACAddress]=" & APMACAddress _
                        & " Where [NodeID]=" & NodeID


                        Dim myCommand3 As SqlCommand = New SqlCommand(sqlQuery, connection)
                        myCommand3.Parameters.AddWithValue("@Description", Fields(1))
                        myCommand3.Parameters.AddWithValue("@Units", Fields(3))
                        myCommand3.Parameters.AddWithValue("@SampleRateSec", Fields(2))
                        myCommand3.Parameters.AddWithValue("@MinValue", Fields(4))
                        myCommand3.Parameters.AddWithValue("@MaxValue", Fields(5))
                        myCommand3.Parameters.AddWithValue("@LCL", Fields(6))
                        myCommand3.Parameters.AddWithValue("@UCL", Fields(7))
                        myCommand3.Parameters.AddWithValue("@Excursion_Limit", Fields(11))
                        myCommand3.Parameters.AddWithValue("@DeviceID", Fields(12))
                        myCommand3.Parameters.AddWithValue("@Precision", Precision)
                        myCommand3.Parameters.AddWithValue("@NodeDetail", NodeConfigDetail)
                        myCommand3.Parameters.AddWithValue("@NodeConfigDetail", DeviceType)
                        myCommand3.Parameters.AddWithValue("@DeviceType", DeviceDetail)
                        myCommand3.Parameters.AddWithValue("@DeviceDetail", IPAddress)
                        myCommand3.Parameters.AddWithValue("@IPAddress", NodeDetail)
                        Dim o3 = myCommand3.ExecuteScalar()
                        globalObject.Log("NodeID " & NodeIDTextBox.Text & " updated.", "NodeConfig_Trace", "")
                    Else
                        ' The NodeID, the three alarm flags and APMACAddress are written into the
                        ' SQL text; every other value goes in as a parameter.
                        sqlQuery = "INSERT INTO [dbo].[NodeSettings]" _
                        & "([NodeID],[Description],[SampleRateSec],[Units],[MinValue],[MaxValue],[LCL],[UCL],[SMSAlarm],[LCL_Tripped],[UCL_Tripped], [Excursion_Limit], [DeviceID],[Precision],[NodeDetail]" _
                        & ", [NodeConfigDetail], [DeviceType],[DeviceDetail],[IPAddress],[APMACAddress])" _
                        & "VALUES(" & NodeID _
                        & ",@Description" _
                        & ",@SampleRateSec" _
                        & ",@Units" _
                        & ",@MinValue" _
                        & ",@MaxValue" _
                        & ",@LCL" _
                        & ",@UCL" _
                        & "," & IIf(UCase(Fields(8)) = "FALSE", "0", "1") _
                        & "," & IIf(UCase(Fields(9)) = "FALSE", "0", "1") _
                        & "," & IIf(UCase(Fields(10)) = "FALSE", "0", "1") _
                        & ",@Excursion_Limit" _
                        & ",@DeviceID" _
                        & ",@Precision" _
                        & ",@NodeDetail" _
                        & ",@NodeConfigDetail" _
                        & ",@DeviceType" _
                        & ",@DeviceDetail" _
                        & ",@IPAddress" _
                        & "," & APMACAddress _
                        & ")"


                        Dim myCommand3 As SqlCommand = New SqlCommand(sqlQuery, connection)
                        myCommand3.Parameters.AddWithValue("@Description", Fields(1))
                        myCommand3.Parameters.AddWithValue("@Units", Fields(3))
                        myCommand3.Parameters.AddWithValue("@SampleRateSec", Fields(2))
                        myCommand3.Parameters.AddWithValue("@MinValue", Fields(4))
                        myCommand3.Parameters.AddWithValue("@MaxValue", Fields(5))
                        myCommand3.Parameters.AddWithValue("@LCL", Fields(6))
                        myCommand3.Parameters.AddWithValue("@UCL", Fields(7))
                        myCommand3.Parameters.AddWithValue("@Excursion_Limit", Fields(11))
                        myCommand3.Parameters.AddWithValue("@DeviceID", Fields(12))
                        myCommand3.Parameters.AddWithValue("@Precision", Precision)
                        myCommand3.Parameters.AddWithValue("@NodeDetail", Fields(14))
                        myCommand3.Parameters.AddWithValue("@NodeConfigDetail", Fields(15))
                        myCommand3.Parameters.AddWithValue("@DeviceType", Fields(16))
                        myCommand3.Parameters.AddWithValue("@DeviceDetail", IPAddress)
                        myCommand3.Parameters.AddWithValue("@IPAddress", NodeDetail)
                        Dim o3 = myCommand3.ExecuteScalar()
                        globalObject.Log("New NodeID " & NodeIDTextBox.Text & " added.", "NodeConfig_Trace", "")
                    End If

                    sqlQuery = ""
                Next

                ' Each row was written by its own statement with no transaction, so an exception
                ' partway through leaves the earlier rows saved.
                connection.Close()
                ' Called once, after all rows, and only when the loop finishes; a failed import
                ' skips it.
                globalObject.NodeIsDirty()

                'if there is added NODE, MD should be updated. 

                GridGroupingControl_Nodeconfig.DataBind()
            Catch ex As System.Exception
                If connection IsNot Nothing Then
                    connection.Close()
                End If
                globalObject.Log(ex.Message, "TALVITRAWebApp", MainModule)
                ErrorDisplay_Label.Text = globalObject.Error_Message
            End Try
            globalObject.Log("Exit FileImport_Button_Click()", "TALVITRAWebApp", MainModule)

        End If
    End Sub
    Private Sub FileImport_WSTM()

        globalObject.Log("Exit FileImport_WSTM()", "TALVITRAWebApp", MainModule)
        Dim connection As SqlConnection = Nothing
        Try
            ' Uses the same upload, fixed path, CR split and header skip as the NodeSettings
            ' import. Each row then becomes one sp_WSTM_SetDeviceCfg call that receives node,
            ' device and alarm-profile values together.
            If Not UploadFile() Then
                Exit Sub
            End If

            Dim oSR As StreamReader = New StreamReader("c:/WGRlog/Nodeconfiguration.xls")
            Dim ImportData() As String = oSR.ReadToEnd().Split(vbCr)
            Dim ImportDataRow(0) As String

            oSR.Close()

            ImportDataRow(0) = ""
            Dim rowCount As Integer = 0
            Dim nodes() As CGlobal.NodeInfo = globalObject.GetNodeInfoListFromDB()
            Dim NodeIDmatch As Boolean = False
            Dim nodeIndex As Integer = 0
            Dim NodeIDFromDB As Integer = 0

            Dim connectionString As String = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
            Dim sqlQuery As String = ""
            connection = New SqlConnection(connectionString)
            connection.Open()

            ' These three objects are created once and reused for every row. Fields with no Else
            ' branch below are assigned only when their cell is non-empty, so a blank cell keeps
            ' the previous row's value. Fields with an Else branch fall back to the defaults
            ' declared at the top of the loop.
            Dim NodeInfoAll As New CGlobal.NodeInfoAll()
            Dim WSTMDeviceInfo As New CGlobal.WSTMDeviceInfo()
            Dim WSTMDeviceAlarmProfileInfo As New CGlobal.WSTMDeviceAlarmProfileInfo()

            For rowCount = 1 To ImportData.Length - 1
                Dim IPAddress As String = ""
                Dim APMACAddress As Integer = 0
                Dim NodeDetail As String = ""
                Dim NodeConfigDetail As String = ""
                Dim DeviceType As String = ""
                Dim DeviceDetail As String = "WSTM"
                Dim Precision As String = "-1"
                Dim Str1 As String = ""

                Dim Description() As String
                Dim DeviceID1 As String = ""

                ' Fallbacks used when the matching device or alarm-profile cell is blank.
                Dim LineNumber As String = ""
                Dim MfrName As String = "ArmStrong"
                Dim SizeStr As String = "1.4''"
                Dim PressureString As String = ""
                Dim PressureUnits As String = "psi"
                Dim Location As String = ""
                Dim ModelNumber As String = ""
                Dim Application As String = "Process"


                Dim AP_AlarmEnabled As String = "1"
                Dim AP_AlarmProfileID As String = "1"
                Dim AP_ExcursionLimit As String = "2"
                Dim AP_InletMinGoodTemp As String = ""
                Dim AP_InletMaxOSTemp As String = ""
                Dim AP_OutletMaxLeakingTemp As String = ""
                Dim AP_OutletMaxGoodTemp As String = ""
                Dim AP_OutletMaxOSTemp As String = ""
                Dim SampleRateSec As String = "600"

                Dim SPName As String = "WSTM_Node"
                Dim TempUnit As String = "C"
                Dim Type As String = "Bi-Metal"

                Dim newAlarmProfileFlag As Boolean
                Dim newDeviceFlag As Boolean

                'Skip blank/empty rows
                If ImportData(rowCount).Trim() = "" Then
                    Continue For
                End If

                ImportData(rowCount) = ImportData(rowCount).Replace("""", "")
                ' Unlike the main import, rows here are split on tabs only.
                Description = ImportData(rowCount).Trim().Split(vbTab)
                ' Column 0 is the DeviceID, which the WSTM export writes under the name NodeID. It
                ' is matched against each node's DeviceID, not its NodeID.
                NodeIDFromDB = Int(Description(0))

                nodeIndex = 0
                newDeviceFlag = False

                ' newDeviceFlag becomes True when an existing node already has this DeviceID. The
                ' search stops at the first entry whose NodeID is 0.
                For nodeIndex = 0 To nodes.Length - 1
                    If nodes(nodeIndex).NodeID = 0 Then
                        Exit For
                    End If

                    If NodeIDFromDB = nodes(nodeIndex).DeviceID Then
                        newDeviceFlag = True
                        Exit For
                    End If
                Next

                ' Column order follows the WSTM export: 0-8 node settings, 9-17 device
                ' information, 18-26 alarm profile, and 27 the second NodeConfigDetail. Column 27
                ' is read unconditionally, so a row with fewer than 28 columns throws and ends the
                ' import.
                If Description(0) <> "" Then
                    NodeInfoAll.DeviceID = Int(Description(0))
                End If
                If Description(1) <> "" Then
                    NodeInfoAll.Description = Description(1)
                End If
                If Description(2) <> "" Then
                    NodeInfoAll.SampleRateSec = Description(2)
                End If
                If Description(3) <> "" Then
                    NodeInfoAll.Units = Description(3)
                End If
                If Description(4) <> "" Then
                    NodeInfoAll.Precision = Description(4)
                End If
                If Description(5) <> "" Then
                    NodeInfoAll.NodeDetail = Description(5)
                End If
                If Description(6) <> "" Then
                    NodeConfigDetail = Description(6)
                End If
                If Description(7) <> "" Then
                    NodeInfoAll.DeviceType = Description(7)
                End If
                If Description(8) <> "" Then
                    NodeInfoAll.DeviceDetail = Description(8)
                End If

                If Description(9) <> "" Then
                    WSTMDeviceInfo.Name = Description(9)
                End If
                If Description(10) <> "" Then
                    WSTMDeviceInfo.Location = Description(10)
                Else
                    WSTMDeviceInfo.Location = Location
                End If
                If Description(11) <> "" Then
                    WSTMDeviceInfo.ModelNumber = Description(11)
                Else
                    WSTMDeviceInfo.ModelNumber = ModelNumber
                End If
                If Description(12) <> "" Then
                    WSTMDeviceInfo.Application = Description(12)
                Else
                    WSTMDeviceInfo.Application = Application
                End If
                If Description(13) <> "" Then
                    WSTMDeviceInfo.Type = Description(13)
                Else
                    WSTMDeviceInfo.Type = Type
                End If
                If Description(14) <> "" Then
                    WSTMDeviceInfo.Mfr = Description(14)
                Else
                    WSTMDeviceInfo.Mfr = MfrName
                End If
                If Description(15) <> "" Then
                    WSTMDeviceInfo.Size = Description(15)
                Else
                    WSTMDeviceInfo.Size = SizeStr
                End If
                If Description(16) <> "" Then
                    WSTMDeviceInfo.Pressure = Description(16)
                Else
                    WSTMDeviceInfo.Pressure = PressureString
                End If
                If Description(17) <> "" Then
                    WSTMDeviceInfo.PressureUnit = Description(17)
                Else
                    WSTMDeviceInfo.PressureUnit = PressureUnits
                End If

                If Description(18) <> "" Then
                    WSTMDeviceAlarmProfileInfo.Name = Description(18)
                End If
                If Description(19) <> "" Then
                    WSTMDeviceAlarmProfileInfo.AlarmEnabled = Description(19)
                Else
                    WSTMDeviceAlarmProfileInfo.AlarmEnabled = AP_AlarmEnabled
                End If
                If Description(20) <> "" Then
                    WSTMDeviceAlarmProfileInfo.ExcursionLimit = Description(20)
                End If
                If Description(21) <> "" Then
                    WSTMDeviceAlarmProfileInfo.InletMinGoodTemp = Description(21)
                End If
                If Description(22) <> "" Then
                    WSTMDeviceAlarmProfileInfo.InletMaxOSTemp = Description(22)
                End If
                If Description(23) <> "" Then
                    WSTMDeviceAlarmProfileInfo.OutletMaxLeakingTemp = Description(23)
                End If
                If Description(24) <> "" Then
                    WSTMDeviceAlarmProfileInfo.OutletMaxGoodTemp = Description(24)
                End If
                If Description(25) <> "" Then
                    WSTMDeviceAlarmProfileInfo.OutletMaxOSTemp = Description(25)
                End If
                If Description(26) <> "" Then
                    WSTMDeviceAlarmProfileInfo.AlarmProfileID = Description(26)
                Else
                    WSTMDeviceAlarmProfileInfo.AlarmProfileID = AP_AlarmProfileID
                End If
                If Description(27) <> "" Then
                    Str1 = Description(27)
                End If

                ' Asks IsAlarmProfileIDNew about the profile ID from column 26, or the default "1"
                ' when that cell is blank. The answer goes to the procedure as @newProfileFlag.
                newAlarmProfileFlag = globalObject.IsAlarmProfileIDNew(WSTMDeviceAlarmProfileInfo.AlarmProfileID)

                If Description.Length = 27 Then
                    DeviceType = Description(14)
                    IPAddress = Description(16)
                    DeviceDetail = Description(17)
                Else
                    DeviceType = Description(14)
                    IPAddress = Description(16)
                    DeviceDetail = Description(17)
                    NodeDetail = Description(18)
                    APMACAddress = 0
                End If

                If (Description(13) = "") Then
                    Precision = "-1"
                Else
                    Precision = Description(13)
                End If
                sqlQuery = "sp_WSTM_SetDeviceCfg"

                Dim cmd As SqlCommand = New SqlCommand(sqlQuery, connection)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@DeviceID", NodeInfoAll.DeviceID)
                cmd.Parameters.AddWithValue("@Name", WSTMDeviceInfo.Name)
                cmd.Parameters.AddWithValue("@SampleRateSec", NodeInfoAll.SampleRateSec)
                cmd.Parameters.AddWithValue("@TempUnit", NodeInfoAll.Units)
                cmd.Parameters.AddWithValue("@NodeDetail", NodeInfoAll.NodeDetail.ToString())
                ' Column 6 goes in as the first NodeConfigDetail, and column 27 is passed as both
                ' the second and the third.
                cmd.Parameters.AddWithValue("@NodeConfigDetail1", NodeConfigDetail)                'NodeConfigDetail
                cmd.Parameters.AddWithValue("@NodeConfigDetail2", Str1)                             'NodeConfigDetail
                cmd.Parameters.AddWithValue("@NodeConfigDetail3", Str1)                             'NodeConfigDetail
                cmd.Parameters.AddWithValue("@Precision", NodeInfoAll.Precision)
                cmd.Parameters.AddWithValue("@DeviceType", NodeInfoAll.DeviceType)
                cmd.Parameters.AddWithValue("@DeviceDetail", NodeInfoAll.DeviceDetail)
                cmd.Parameters.AddWithValue("@Location", WSTMDeviceInfo.Location)
                cmd.Parameters.AddWithValue("@ModelNumber", WSTMDeviceInfo.ModelNumber)
                cmd.Parameters.AddWithValue("@AppName", WSTMDeviceInfo.Application)
                cmd.Parameters.AddWithValue("@TypeName", WSTMDeviceInfo.Type)
                cmd.Parameters.AddWithValue("@MfrName", WSTMDeviceInfo.Mfr)
                cmd.Parameters.AddWithValue("@SizeStr", WSTMDeviceInfo.Size)
                cmd.Parameters.AddWithValue("@Pressure", WSTMDeviceInfo.Pressure)
                cmd.Parameters.AddWithValue("@PUnitName", WSTMDeviceInfo.PressureUnit)
                cmd.Parameters.AddWithValue("@ProfileID", WSTMDeviceAlarmProfileInfo.AlarmProfileID)
                cmd.Parameters.AddWithValue("@ProfileName", WSTMDeviceAlarmProfileInfo.Name)
                cmd.Parameters.AddWithValue("@AlarmEnabled", WSTMDeviceAlarmProfileInfo.AlarmEnabled)
                cmd.Parameters.AddWithValue("@ExcursionLimit", WSTMDeviceAlarmProfileInfo.ExcursionLimit)
                cmd.Parameters.AddWithValue("@InletMinGoodTemp", WSTMDeviceAlarmProfileInfo.InletMinGoodTemp)
                cmd.Parameters.AddWithValue("@InletMaxOSTemp", WSTMDeviceAlarmProfileInfo.InletMaxOSTemp)
                cmd.Parameters.AddWithValue("@OutletMaxLeakingTemp", WSTMDeviceAlarmProfileInfo.OutletMaxLeakingTemp)
                cmd.Parameters.AddWithValue("@OutletMaxGoodTemp", WSTMDeviceAlarmProfileInfo.OutletMaxGoodTemp)
                cmd.Parameters.AddWithValue("@OutletMaxOSTemp", WSTMDeviceAlarmProfileInfo.OutletMaxOSTemp)
                ' Inverted, so the procedure receives True when no existing node had this
                ' DeviceID.
                cmd.Parameters.AddWithValue("@newDeviceFlag", Not newDeviceFlag)
                cmd.Parameters.AddWithValue("@newProfileFlag", newAlarmProfileFlag)
                Dim ReturnCode = 0
                ' The return code comes back through a ReturnValue parameter. ADO.NET fills it
                ' only after the reader is closed, so the reader is opened and closed before the
                ' value is read.
                cmd.Parameters.AddWithValue("@Return", ReturnCode)
                cmd.Parameters("@Return").Direction = ParameterDirection.ReturnValue
                Dim reader As SqlDataReader = cmd.ExecuteReader()
                reader.Close()
                ReturnCode = cmd.Parameters("@Return").Value
                ' A non-zero code logs and shows the error text, but the loop moves on to the next
                ' row and the trace line below is still written.
                If (ReturnCode <> 0) Then
                    globalObject.Log("Error while adding Node data, Error#=" & ReturnCode, "TALVITRAWebApp", MainModule)
                    ErrorDisplay_Label.Text = globalObject.Error_Message
                End If

                globalObject.Log("NodeID " & NodeInfoAll.DeviceID & " updated.", "NodeConfig_Trace", "")

                sqlQuery = ""
            Next

            connection.Close()
            ' As in the other import, the node list is marked dirty only when every row got
            ' through without an exception.
            globalObject.NodeIsDirty()

            'if there is added NODE, MD should be updated. 

            GridGroupingControl_Nodeconfig.DataBind()
        Catch ex As System.Exception
            If connection IsNot Nothing Then
                connection.Close()
            End If
            globalObject.Log(ex.Message, "TALVITRAWebApp", MainModule)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
        globalObject.Log("Exit FileImport_WSTM()", "TALVITRAWebApp", MainModule)
    End Sub

    Private Function UploadFile() As Boolean
        ' The posted file must be no larger than 10,000,000 bytes; a file of exactly that size is
        ' accepted.
        Dim FileSizeLimitBytes As Integer = 10000000     ' Set file size limit
        Dim UpLoadPath As String = "c:/WGRlog/Nodeconfiguration.xls"     ' Set file path on server
        Dim MyFile As HttpPostedFile = FileUpload1.PostedFile

        ' Returns False when nothing was posted, when the file is empty or over the limit, or when
        ' saving throws.
        If MyFile Is Nothing = False And MyFile.ContentLength > 0 Then
            Dim FileName As String = Path.GetFileName(FileUpload1.PostedFile.FileName)
            Try
                If (FileUpload1.PostedFile.ContentLength <= FileSizeLimitBytes) Then
                    ' SaveAs writes to the fixed path, so each upload replaces the previous file,
                    ' including one left there by an export.
                    FileUpload1.PostedFile.SaveAs(UpLoadPath)
                Else
                    Return False
                End If
            Catch ex As Exception
                Return False
            End Try
        Else
            Return False
        End If
        Return True
    End Function

    Protected Sub FileExport_Button_Click(sender As Object, e As EventArgs) Handles FileExport_Button.Click
        ' And does not short-circuit, but an absent value compares unequal to "WSTM". WSTM data
        ' comes from several joined tables and is written by FileExport_WSTM.
        If Not Request.QueryString("DeviceDetail") Is Nothing And Request.QueryString("DeviceDetail") = "WSTM" Then
            DeviceDetail = Request.QueryString("DeviceDetail")
            FileExport_WSTM()
        Else
            Dim connection As SqlConnection = Nothing
            Dim sqlQuery As String = ""
            Dim ConnectionString As String = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
            ' Filters on the DeviceDetail field read in Page_Load. With no query string the filter
            ' value is "", so only rows whose DeviceDetail is an empty string are exported.
            Dim sqlQuery1 As String = "SELECT [NodeID],[Description],[SampleRateSec],[Units],[MinValue],[MaxValue], [LCL],[UCL],[SMSAlarm],[LCL_Tripped],[UCL_Tripped], [Excursion_Limit], [DeviceID],[Precision],[NodeDetail], [NodeConfigDetail], [DeviceType],[DeviceDetail],[IPAddress],[APMACAddress]  FROM [dbo].[NodeSettings] where DeviceDetail=@DeviceDetail"
            If DeviceDetail = "TALVITRA" Then
                ' TALVITRA exports both TALVITRA and WTR rows. @DeviceDetail is still added below but this
                ' query does not use it. CAST to Decimal with no scale gives scale 0, so LoRa
                ' humidity limits come out as whole numbers before conversion.
                sqlQuery1 = "SELECT [NodeID],[Description],[SampleRateSec],[Units],[MinValue],[MaxValue], case when ((CHARINDEX('LoRa', NodeDetail) > 0 and CHARINDEX('Humidity', NodeDetail) > 0 and DeviceType='TALVITRA')) then CAST(LCL as Decimal) else LCL end AS 'LCL', case when ((CHARINDEX('LoRa', NodeDetail) > 0 and CHARINDEX('Humidity', NodeDetail) > 0 and DeviceType='TALVITRA')) then CAST(UCL as Decimal) else UCL end as 'UCL',[SMSAlarm],[LCL_Tripped],[UCL_Tripped], [Excursion_Limit], [DeviceID],[Precision],[NodeDetail], [NodeConfigDetail], [DeviceType],[DeviceDetail],[IPAddress],[APMACAddress]  FROM [dbo].[NodeSettings] where DeviceDetail='TALVITRA' or DeviceDetail='WTR'"
            End If

            connection = Nothing
            Try
                connection = New SqlConnection(ConnectionString)
                connection.Open()

                Dim myCommand As SqlCommand = New SqlCommand(sqlQuery1, connection)
                myCommand.Parameters.AddWithValue("@DeviceDetail", DeviceDetail)
                Dim myReader As SqlDataReader = myCommand.ExecuteReader()
                Dim myData As New DataTable

                Dim MyNodeID, TmpNodeID As String
                Dim strFileName As String
                Dim strSuggestedFileName As String

                ' Overwrites the same fixed server path that uploads use. The file is
                ' tab-separated text with a CRLF after each line, which the import splits on CR.
                Dim strFile As IO.StreamWriter = New IO.StreamWriter("c:/WGRlog/Nodeconfiguration.xls")


                ' Header line. The import skips the first line without reading it, so only the
                ' order of the twenty data columns has to match what the import expects.
                sqlQuery = "[NodeID]    [Description]  [SampleRateSec]  [Units]  [MinValue]   [MaxValue]    [LCL]  [UCL]    [SMSAlarm] [LCL_Tripped]    [UCL_Tripped]   [Excursion_Limit]  [DeviceID]  [Precision] [NodeDetail]    [NodeConfigDetail]  [DeviceType]    [DeviceDetail]  [IPAddress] [APMACAddress]" & vbCrLf

                strFile.Write(sqlQuery)
                Dim TabSeparator As String = Chr(9)
                TmpNodeID = String.Empty
                MyNodeID = String.Empty
                Dim strLCLHum As String = String.Empty
                Dim strUCLHum As String = String.Empty
                Dim strThresHold As String = String.Empty
                While myReader.Read()
                    ' LoRa rows write NodeID and DeviceID in the form returned by the
                    ' GetLoRaNodeID functions rather than the stored integers. Humidity rows also
                    ' convert LCL, UCL and the excursion pair; the import packs them again.
                    If myReader(14).ToString().Contains("LoRa") Then
                        ' Both IDs of a row are written with the same scheme, picked from that
                        ' row's NodeDetail.
                        If myReader(14).ToString().Contains("Mode") Then
                            TmpNodeID = globalObject.GetLoRaNodeID_NewScheme((myReader(0)))
                            MyNodeID = globalObject.GetLoRaNodeID_NewScheme((myReader(12)))
                        Else
                            TmpNodeID = globalObject.GetLoRaNodeID((myReader(0)))
                            MyNodeID = globalObject.GetLoRaNodeID((myReader(12)))
                        End If
                        If myReader(14).ToString().Contains("Humidity") Then
                            ' The Celsius flag is True only for a Units value of exactly "C" or
                            ' "°C". Any other text, for example "c" or "degC", counts as not
                            ' Celsius here, and the import applies the same exact test.
                            strLCLHum = globalObject.GetLoRaHumidityTempLimit(CDec(myReader(6)), (myReader(3) = "C" Or myReader(3) = "°C"))
                            strUCLHum = globalObject.GetLoRaHumidityTempLimit(CDec(myReader(7)), (myReader(3) = "C" Or myReader(3) = "°C"))
                            ' The low 16 bits are written first and the high 16 bits second, in
                            ' the "first / second" order that the import packs again.
                            strThresHold = CStr((myReader(11) And &HFFFF) & " / " & ((myReader(11) >> 16) And &HFFFF))
                        Else
                            strLCLHum = CStr(myReader(6))
                            strUCLHum = CStr(myReader(7))
                            strThresHold = CStr(myReader(11))
                        End If
                    Else
                        ' Non-LoRa rows write the stored values unchanged; a DBNull column becomes
                        ' an empty cell.
                        TmpNodeID = myReader(0)
                        MyNodeID = myReader(12)
                        strLCLHum = myReader(6).ToString()
                        strUCLHum = myReader(7).ToString()
                        strThresHold = myReader(11).ToString()
                    End If
                    ' Twenty tab-separated columns per line, in the header's order. Columns 0, 6,
                    ' 7, 11 and 12 are taken from the values prepared above.
                    sqlQuery = TmpNodeID & TabSeparator & myReader(1) & TabSeparator & myReader(2) & TabSeparator & myReader(3) & TabSeparator &
                    myReader(4) & TabSeparator & myReader(5) & TabSeparator & strLCLHum & TabSeparator & strUCLHum & TabSeparator &
                    myReader(8) & TabSeparator & myReader(9) & TabSeparator & myReader(10) & TabSeparator & strThresHold & TabSeparator &
                    MyNodeID & TabSeparator & myReader(13) & TabSeparator & myReader(14) & TabSeparator & myReader(15) & TabSeparator &
                    myReader(16) & TabSeparator & myReader(17) & TabSeparator & myReader(18) & TabSeparator & myReader(19) & vbCrLf
                    strFile.Write(sqlQuery)
                End While

                'close reader, connection and file
                strFile.Close()
                myReader.Close()
                connection.Close()

                strFileName = New String("c:/WGRlog/Nodeconfiguration.xls")
                strSuggestedFileName = New String(NodeConfigFileName)
                ' The writer was closed above, so SendFile measures and streams the complete file.
                SendFile(strFileName, strSuggestedFileName)
            Catch ex As System.Exception
                connection.Close()
                globalObject.Log(ex.Message, "TALVITRAWebApp", MainModule)
                ErrorDisplay_Label.Text = globalObject.Error_Message
            End Try
        End If
    End Sub

    Private Sub FileExport_WSTM()
        Dim connection As SqlConnection = Nothing
        Dim sqlQuery As String = ""
        Dim ConnectionString As String = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
        Dim sqlQuery1 As String = ""
        ' Joins each device's settings row to its information, its category names and its alarm
        ' profile. The category joins are left joins, so a missing category gives an empty cell.
        ' The profile join is an inner join, so a device with no matching profile is left out. The
        ' WHERE on NS drops devices that have no WSTM settings row. Column 0 is the DeviceID under
        ' the name NodeID, which is what the WSTM import matches on.
        sqlQuery1 = " SELECT NS.DeviceID as NodeID, NS.[Description],NS.[SampleRateSec],NS.[Units], NS.[Precision], NS.[NodeDetail],NS.[NodeConfigDetail], NS.[DeviceType],NS.[DeviceDetail], DI.Name, DI.Location, DI.ModelNumber, DI.Application, " _
        & " DI.Type, DI.Manufacturer, DI.Size, DI.Pressure, DI.Pressureunit, AP.Name, AP.AlarmEnabled, AP.[ExcursionLimit], AP.InletMinGoodTemp, AP.InletMaxOSTemp, AP.OutletMaxLeakingTemp, AP.OutletMaxGoodTemp, AP.OutletMaxOSTemp,AP.AlarmProfileID " _
        & " FROM [dbo].[NodeSettings] NS RIGHT JOIN ( SELECT d.DeviceID, d.Name, d.Location, d.Pressure, d.ModelNumber, d.AlarmProfileID, " _
        & " cda.Data as [Application], cdm.Data as [Manufacturer], cds.Data as [Size],cdt.Data as [Type], " _
        & " cdpu.Data as [PressureUnit] FROM [dbo].[DeviceInfo] d " _
        & " LEFT JOIN CategoryData cda " _
        & " ON d.ApplicationID = cda.ID " _
        & " LEFT JOIN CategoryData cdm " & vbTab & "ON d.MfrID = cdm.ID LEFT JOIN CategoryData cds " & vbTab & "ON d.SizeID = cds.ID " _
        & " LEFT JOIN [dbo].[CategoryData] cdt ON d.TypeID=cdt.ID LEFT JOIN CategoryData cdpu ON d.PressureUnitID=cdpu.ID ) as DI on DI.DeviceID=NS.DeviceID " _
        & " JOIN AlarmProfiles AP on AP.AlarmProfileID=DI.AlarmprofileID " _
        & " where (NS.DeviceDetail='WSTM') "

        connection = Nothing
        Try
            connection = New SqlConnection(ConnectionString)
            connection.Open()

            Dim myCommand As SqlCommand = New SqlCommand(sqlQuery1, connection)
            Dim myReader As SqlDataReader = myCommand.ExecuteReader()
            Dim myData As New DataTable

            Dim strFileName As String
            Dim strSuggestedFileName As String

            Dim strFile As IO.StreamWriter = New IO.StreamWriter("c:/WGRlog/Nodeconfiguration.xls")


            ' Header for the 28 columns written per device; the import skips this line.
            sqlQuery = "[NodeID]    [Description]  [SampleRateSec]  [Units]  [Precision] [NodeDetail]    [NodeConfigDetail1]  [DeviceType]    [DeviceDetail]  [Name] [Location]  [ModelNumber]  [Application]  [Type]    [Manufacturer]  [Size]  [Pressure] [Pressureunit]    [Name]  [AlarmEnabled]  [ExcursionLimit]      [InletMinGoodTemp]   [InletMaxOSTemp]  [OutletMaxLeakingTemp]  [OutletMaxGoodTemp]  [OutletMaxOSTemp]  [AlarmProfileID]   [NodeConfigDetail2]  " & vbCrLf


            strFile.Write(sqlQuery)
            Dim TabSeparator As String = Chr(9)
            ' Rows are taken in groups of three. The first row supplies columns 0-26. The second
            ' adds its NodeConfigDetail as column 27 and ends the line. The third is read but not
            ' written, after which the counter returns to 1. A last group of only one or two rows
            ' is never written.
            Dim line As Integer = 1
            While myReader.Read()
                If line = 1 Then
                    sqlQuery = myReader(0) & TabSeparator & myReader(1) & TabSeparator & myReader(2) & TabSeparator & myReader(3) & TabSeparator &
                    myReader(4) & TabSeparator & myReader(5) & TabSeparator & myReader(6) & TabSeparator & myReader(7) & TabSeparator &
                    myReader(8) & TabSeparator & myReader(9) & TabSeparator & myReader(10) & TabSeparator & myReader(11) & TabSeparator &
                    myReader(12) & TabSeparator & myReader(13) & TabSeparator & myReader(14) & TabSeparator & myReader(15) & TabSeparator &
                    myReader(16) & TabSeparator & myReader(17) & TabSeparator & myReader(18) & TabSeparator & myReader(19) & TabSeparator &
                    myReader(20) & TabSeparator & myReader(21) & TabSeparator & myReader(22) & TabSeparator & myReader(23) & TabSeparator &
                    myReader(24) & TabSeparator & myReader(25) & TabSeparator & myReader(26)
                End If
                If line = 2 Then
                    Dim str As String = ""
                    ' A null NodeConfigDetail becomes an empty cell, because CStr would throw on
                    ' DBNull.
                    If myReader(6) Is DBNull.Value Then
                        str = ""
                    Else
                        str = CStr(myReader(6))
                    End If
                    sqlQuery = sqlQuery & TabSeparator & str & vbCrLf
                End If
                If line > 1 And (line Mod 3 = 0) Then
                    strFile.Write(sqlQuery)
                    line = 1
                Else
                    line = line + 1
                End If

            End While

            'close reader, connection and file
            strFile.Close()
            myReader.Close()
            connection.Close()

            strFileName = New String("c:/WGRlog/Nodeconfiguration.xls")
            strSuggestedFileName = New String(NodeConfigFileName)
            SendFile(strFileName, strSuggestedFileName)
        Catch ex As System.Exception
            connection.Close()
            globalObject.Log(ex.Message, "TALVITRAWebApp", MainModule)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub

    ''' <summary>
    ''' Streams the file as an attachment and completes the request; the rest of the page is
    ''' suppressed.
    ''' </summary>
    Private Sub SendFile(ByVal strPath As String, ByVal strSuggestedName As String)
        Try
            Dim strFilePath As String
            Dim filPath As FileInfo
            strFilePath = strPath
            filPath = New FileInfo(strFilePath)
            ' A missing file only logs. The page then renders normally with no download and no
            ' error text.
            If (filPath.Exists) Then
                With Response
                    '-- Set the content type
                    .ContentType = "application/octet-stream"

                    '-- Set the Header with content Length and Suggested Filename
                    .AddHeader("Content-Disposition", "attachment; filename=" & strSuggestedName)
                    ' Content-Length is taken from the file on disk, so the writer must be closed
                    ' before this call.
                    .AddHeader("Content-Length", filPath.Length.ToString())

                    '-- Write the file content to browser
                    .WriteFile(filPath.FullName)
                    '-- Flush the output, stop processing this page
                    .Flush()
                    ' No Response.End: on Mono its abort, caught below, stayed pending and failed a later request.
                    .SuppressContent = True : HttpContext.Current.ApplicationInstance.CompleteRequest()
                End With

            Else
                globalObject.Log("Error while saving the file.", "TALVITRAWebApp", MainModule)
            End If
        Catch ex As System.Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", MainModule)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try

    End Sub

    Protected Sub Page_LoadComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LoadComplete
    End Sub

    Protected Sub GridGroupingControl_Nodeconfig_QueryCellStyleInfo(ByVal sender As Object, ByVal e As Syncfusion.Web.UI.WebControls.Grid.Grouping.GridTableCellStyleInfoEventArgs) Handles GridGroupingControl_Nodeconfig.QueryCellStyleInfo

        ' Runs for each cell as the grid renders and changes only the displayed cell, not the
        ' bound data. Header, caption and summary cells pass through untouched.
        If (e.TableCellIdentity.TableCellType = GridTableCellType.RecordFieldCell OrElse e.TableCellIdentity.TableCellType = GridTableCellType.AlternateRecordFieldCell) Then
            Dim record As Record = e.TableCellIdentity.DisplayElement.ParentRecord
            ' NodeDetail is read again for every record cell, so each cell of a row repeats this
            ' lookup.
            Dim NodeDetail As String = record.GetValue("NodeDetail")

            ' For LoRa rows, the NodeID and DeviceID cells show the slash form, with the scheme
            ' chosen by "Mode" as in the export. Humidity rows show LCL and UCL through
            ' GetLoRaHumidityTempLimit, using the same exact "C"/"°C" test as the export.
            If NodeDetail.Contains("LoRa") Then
                Dim NodeID As Integer = record.GetValue("NodeID")
                Dim DeviceID As Integer = record.GetValue("DeviceID")
                If e.TableCellIdentity.Column.Name = "NodeID" Then
                    If NodeDetail.Contains("Mode") Then
                        e.Style.CellValue = globalObject.GetLoRaNodeID_NewScheme(NodeID)
                    Else
                        e.Style.CellValue = globalObject.GetLoRaNodeID(NodeID)
                    End If

                ElseIf e.TableCellIdentity.Column.Name = "DeviceID" Then
                    If NodeDetail.Contains("Mode") Then
                        e.Style.CellValue = globalObject.GetLoRaNodeID_NewScheme(DeviceID)
                    Else
                        e.Style.CellValue = globalObject.GetLoRaNodeID(DeviceID)
                    End If
                End If

                If NodeDetail.Contains("Humidity") AndAlso e.TableCellIdentity.Column.Name = "LCL" Then
                    e.Style.CellValue = globalObject.GetLoRaHumidityTempLimit(CDec(record.GetValue("LCL")), (record.GetValue("Units") = "C" Or record.GetValue("Units") = "°C"))
                End If
                If NodeDetail.Contains("Humidity") AndAlso e.TableCellIdentity.Column.Name = "UCL" Then
                    e.Style.CellValue = globalObject.GetLoRaHumidityTempLimit(CDec(record.GetValue("UCL")), (record.GetValue("Units") = "C" Or record.GetValue("Units") = "°C"))
                End If

            End If

            ' The Edit column gets a tooltip and an underlined font.
            If e.TableCellIdentity.Column.Name = "Edit" Then
                e.Style.CellTipText = "Click here to edit Node"
                Dim cellAppearance As GridCellAppearance = e.Style.CellAppearance
                cellAppearance = GridCellAppearance.Sunken
                e.Style.Font.Underline = True
            End If

        End If

    End Sub

    Protected Sub GridGroupingControl_Nodeconfig_TemplateCommand(ByVal sender As Object, ByVal args As Syncfusion.Web.UI.WebControls.Grid.Grouping.TemplateCommandEventArgs) Handles GridGroupingControl_Nodeconfig.TemplateCommand
        Dim rowdescription As String = args.GridRow.Record.GetValue("Description")
    End Sub


    Protected Function GetGridData(ByVal gridCell As GridCell) As String
        Dim gridRow As GridSummaryRow = TryCast(gridCell.RowElement, GridSummaryRow)
        Return "NodeDetails.aspx?UPDATE=True&NodeID=1"

    End Function

End Class
