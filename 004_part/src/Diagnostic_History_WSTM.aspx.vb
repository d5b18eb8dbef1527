' Lets a user pick a set of device IDs and a date-time range, then queries readings left-joined to
' diagnostic and node-status rows by timestamp and binds the result to a grouping grid. The chosen
' IDs live as comma-separated text in SelectedNodeID_TextBox, filled by the dropdown, the Add
' button or the all-nodes checkbox. Page_Load runs on every request and, whenever that list passes
' IsNodeIdListValid, calls Update before any button, menu or checkbox handler runs. Dates are
' typed in the browser's first preferred culture, parsed with it and rewritten in en-US form for
' the SQL text. Export runs Update again and streams the grid's DataTable as tab-separated text.
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports System.Web.UI.HtmlControls
Imports Syncfusion.Windows.Forms.Grid.Grouping
Imports Syncfusion.Windows.Forms
Imports Syncfusion.Windows.Forms.Grid
Imports System.Text


Partial Public Class Diagnostic_History_WSTM
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' A new page instance serves each request, so SortType starts empty every time; the sort
    ''' values handed to Update come from session instead.
    ''' </summary>
    Dim SortField, SortType As String
    ''' <summary>
    ''' Shared helper used for parsing the ID list, logging, error text and setting the culture.
    ''' </summary>
    Dim globalObject As CGlobal = New CGlobal()
    Dim ModuleName As String = "Diagnostic_History_WSTM"

    ''' <summary>
    ''' To display the diagnostic readings for the inputs selected
    ''' </summary>
    Protected Sub Update_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Update_Button.Click
        ' An unusable ID list clears the grid rather than leaving rows from an earlier selection
        ' on screen.
        If (IsNodeIdListValid() = False) Then
            GridGroupingControl_WSTMDiagnosticHistory.DataSource = Nothing
            GridGroupingControl_WSTMDiagnosticHistory.DataBind()
            Exit Sub
        End If
        Update(Session("SortField"), Session("SortType"))
    End Sub

    ''' <summary>
    ''' To check if the list of Node IDs is valid
    ''' </summary>
    ''' <returns>True/False</returns>
    Private Function IsNodeIdListValid() As Boolean
        Dim NodeIdArray() As String
        ' Empty text fails at once; otherwise only the last piece after splitting on commas is
        ' checked.
        If (SelectedNodeID_TextBox.Text = "") Then
            Return False
        End If
        NodeIdArray = SelectedNodeID_TextBox.Text.Split(",")
        ' A trailing comma, as in "3,7,", splits into {"3","7",""} and is rejected; an empty piece
        ' in the middle, as in "3,,7", is not caught here.
        If (NodeIdArray(NodeIdArray.Length - 1) = "") Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' To display the diagnostic readings for the selected nodes and time range
    ''' </summary>
    Private Sub Update(ByVal Sortfield1 As String, ByVal Sorttype1 As String)
        Dim ConStr As String = ConfigurationManager.ConnectionStrings.Item("TALVITRADataConnectionString").ConnectionString
        Dim sqlQuery As String = ""
        Dim dateString As String = ""
        ' Blank sort values fall back to NodeID ascending.
        If (Sortfield1 = "") Then
            Sortfield1 = "NodeID"
        End If
        If (SortType = "") Then
            SortType = "ASC"
        End If
        Dim myConnection As SqlConnection = Nothing

        Try
            Dim NodeIDString As String
            'form node string from WIM chosen node ID
            Dim NodeIDList As List(Of Integer)
            NodeIDList = globalObject.GetNodeList(SelectedNodeID_TextBox.Text)
            NodeIDString = ""
            Dim i As Integer
            If (NodeIDList IsNot Nothing) Then
                ' Joins the parsed IDs back into a comma list, e.g. {3, 7, 12} gives "3,7,12",
                ' which is placed straight into the SQL IN clause.
                For i = 0 To NodeIDList.Count - 1
                    If (NodeIDString <> "") Then
                        NodeIDString = NodeIDString & "," & NodeIDList.Item(i)
                    Else
                        NodeIDString = NodeIDList.Item(i)
                    End If
                Next
            End If
            Dim StartTime As DateTime
            Dim EndTime As DateTime
            ' Date text plus the hour dropdown value, e.g. the date followed by " 14:00".
            Dim StartDateString As String = Me.StartDT_Text.Text + " " + Me.StartTime_DropDownList.SelectedValue
            Dim EndDateString As String = Me.EndDT_Text.Text + " " + Me.EndTime_DropDownList.SelectedValue
            ' The first Accept-Language entry, or "" when the browser sends none.
            Dim userLang As String = If(Request.UserLanguages Is Nothing, "", Request.UserLanguages(0))

            ' A tag with a region such as "de-DE" is parsed with that culture; a bare tag like
            ' "de", or none, falls back to the thread's current culture, which InitializeCulture
            ' may already have set.
            If (userLang.Contains("-")) Then
                StartTime = DateTime.Parse(StartDateString, New System.Globalization.CultureInfo(userLang))
            Else
                StartTime = DateTime.Parse(StartDateString)
            End If

            ' Rewriting in en-US (month/day/year with AM/PM) gives SQL Server one fixed text
            ' format no matter which culture the user typed in.
            Dim StartTime_string As String = StartTime.ToString(New System.Globalization.CultureInfo("en-US"))
            If (userLang.Contains("-")) Then
                EndTime = DateTime.Parse(EndDateString, New System.Globalization.CultureInfo(userLang))
            Else
                EndTime = DateTime.Parse(EndDateString)
            End If

            Dim EndTime_string As String = EndTime.ToString(New System.Globalization.CultureInfo("en-US"))


            ' With no IDs the method returns without rebinding, so the grid keeps whatever it
            ' held.
            If (NodeIDString <> "") Then
                ' Readings for the chosen devices within the inclusive BETWEEN range are
                ' left-joined to diagnostics on timestamp alone, then to node status on timestamp,
                ' with Expr1 and Expr2 renamed to the raw battery and temperature columns; rows
                ' come newest first.
                sqlQuery = "select a.*, NS.BatteryStatus,NS.Temperature,NS.Expr1 as Battery_Raw,NS.Expr2 as Temp_Raw from ( Select RE.timestamp,RE.DeviceID,RE.Condition,DG.Sequence, DG.[RXPercent], DG.[RSSI0], DG.[RSSI1], DG.[RSSI2], DG.[RSSI3], DG.[RSSI4], DG.[Path0],  DG.[Path1], DG.[Path2], DG.[Path3], DG.[Path4], RE.Name, RE.InletTemp, RE.OutletTemp, RE.DeltaTemp  from dbo.WSTMReadings_EngValue RE LEFT join  TALVITRAData.dbo.Diagnostic DG ON DG.Timestamp = RE.Timestamp " _
                             + " where RE.DeviceID in (" + NodeIDString + ") and RE.Timestamp between '" + StartTime_string + "' and '" + EndTime_string + "' ) a  Left Join dbo.WTRNode_Status_And_Health NS ON NS.Timestamp = a.Timestamp ORDER by a.Timestamp DESC"
            Else
                Exit Sub
            End If

            myConnection = New SqlConnection(ConStr)
            myConnection.Open()
            Dim sqlCmd As SqlCommand
            sqlCmd = New SqlCommand(sqlQuery, myConnection)

            Dim myReader As SqlDataReader = sqlCmd.ExecuteReader()
            Dim dtblAdReq As DataTable = New DataTable
            ' Load reads the reader to the end, so it can be closed straight after.
            dtblAdReq.Load(myReader)
            myReader.Close()

            ' Export reads this same DataTable back out of DataSource, so it must stay a
            ' DataTable.
            GridGroupingControl_WSTMDiagnosticHistory.DataSource = dtblAdReq
            GridGroupingControl_WSTMDiagnosticHistory.DataBind()
            myConnection.Close()
        Catch ex As Exception
            ' A parse, connection or query failure is logged and shown as a generic message; the
            ' grid keeps its earlier binding.
            Dim newGlobal As CGlobal = New CGlobal()
            newGlobal.WriteToEventLog(ex.Message, Diagnostics.EventLogEntryType.Error)
            ErrorDisplay_Label.Text = "Please verify the input and try again."
            If (Not (myConnection Is Nothing)) Then
                myConnection.Close()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Clear session variables on dispose
    ''' </summary>
    Protected Sub Page_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        ' Runs at the end of each request, so the sort values Page_Load stores do not outlive it.
        Session("SortField") = ""
        Session("SortType") = ""
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Errors shown on a previous request are cleared before this one does any work.
        ErrorDisplay_Label.Text = ""

        ' On first load the range runs from two hours ago to one hour ahead on whole hours, e.g.
        ' at 14:35 it is 12:00 to 15:00; Hour has no leading zero, so the dropdowns need values
        ' like "9:00".
        If (IsPostBack = False) Then
            StartCalendar.Visible = False
            EndCalendar.Visible = False
            StartTime_DropDownList.SelectedValue = (Now.AddHours(-2)).Hour & ":00"
            StartDT_Text.Text = (Now.AddHours(-2)).Date
            EndTime_DropDownList.SelectedValue = (Now.AddHours(1)).Hour & ":00"
            EndDT_Text.Text = (Now.AddHours(1)).Date

            FillNodeList()
            Session("SortField") = "NodeID"
            Session("SortType") = "ASC"

            ' Sets the display format of the timestamp column only; the query's values are not
            ' changed.
            CType(GridGroupingControl_WSTMDiagnosticHistory.TableDescriptor.Columns.GetColumnDescriptor("timestamp").Appearance.AnyCell, GridStyleInfo).Format = "MM/dd/yyyy HH:mm:ss"

        End If
        ' This check and the query run on postbacks too, before the event handler for the click or
        ' change.
        If (IsNodeIdListValid() = False) Then
            GridGroupingControl_WSTMDiagnosticHistory.DataSource = Nothing
            GridGroupingControl_WSTMDiagnosticHistory.DataBind()
            Exit Sub
        End If

        ' Because Load precedes control events, a handler that changes the inputs and calls Update
        ' makes the page query twice in one request.
        Update(Session("SortField"), Session("SortType"))
    End Sub

    ''' <summary>
    ''' Export data to a tab-separated file
    ''' </summary>
    Protected Sub Export_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Export_Button.Click
        ' Queries again with the current inputs; if Update returns early, DataSource may still be
        ' Nothing and the export stops.
        Update(Session("SortField"), Session("SortType"))
        Dim dt As DataTable = CType(GridGroupingControl_WSTMDiagnosticHistory.DataSource, DataTable)
        If (dt Is Nothing) Then
            Exit Sub
        End If
        Dim context As System.Web.HttpContext = HttpContext.Current

        ' Clears the buffered page output so only the data rows reach the download.
        context.Response.Clear()
        Dim iColCount As Integer = dt.Columns.Count
        Dim sb As StringBuilder = New StringBuilder()
        For i As Integer = 0 To iColCount - 1
            ' Each column name is followed by a tab, so every line, header included, ends with a
            ' tab.
            sb.Append(dt.Columns(i).ToString & vbTab)
        Next i
        context.Response.Write(sb.ToString)
        context.Response.Write(System.Environment.NewLine)
        ' export every row
        For Each row As DataRow In dt.Rows
            For i As Integer = 0 To iColCount - 1
                ' Semicolons are removed from every cell value before it is written.
                context.Response.Write(row(i).ToString().Replace(";", String.Empty) & vbTab)
            Next i
            context.Response.Write(System.Environment.NewLine)

        Next row
        ' Tab-separated text is sent as text/csv under an .xls file name.
        context.Response.ContentType = "text/csv"
        context.Response.AppendHeader("Content-Disposition", "attachment; filename=" + "WSTMDiagnosticHistory" + ".xls")
        ' Flushing sends the data; suppressing content and ending the response stop the normal
        ' page markup from being appended.
        context.Response.Flush() : context.Response.SuppressContent = True
        context.Response.End()

    End Sub

    ''' <summary>
    ''' To fill the node list dropdown
    ''' </summary>
    Private Sub FillNodeList()
        'SET DB PARAMETERS
        Dim ConStr As String = ConfigurationManager.ConnectionStrings.Item("TALVITRADataConnectionString").ConnectionString
        Dim sqlQuery As String = ""
        Dim NodeString As String = ""

        ' Item 0 is always the "Select" placeholder, which the all-nodes handler skips by starting
        ' at index 1.
        StartNodeID_DropDownList.Items.Clear()
        StartNodeID_DropDownList.Items.Add("Select")

        'GET SQL QUERY
        sqlQuery = "SELECT [DeviceID],[Name] FROM [dbo].[DeviceInfo]"
        Using myConnection As New SqlConnection(ConStr)
            'OPEN DB
            myConnection.Open()

            Dim sqlCmd As New SqlCommand(sqlQuery, myConnection)
            Dim myReader As SqlDataReader = sqlCmd.ExecuteReader()

            ' Leaving early from inside Using still disposes the connection, leaving only the
            ' placeholder item.
            If (myReader.HasRows = False) Then
                Exit Sub
            End If
            While myReader.Read()
                ' Items read "ID-Name", e.g. "17-Pump"; other handlers split on "-" and keep the
                ' first part, "17".
                NodeString = myReader(0) & "-" & myReader(1)
                StartNodeID_DropDownList.Items.Add(NodeString)
            End While
            myConnection.Close()
        End Using

    End Sub

    ''' <summary>
    ''' Allows controls to be rendered outside of a server form
    ''' </summary>
    Public Overrides Sub VerifyRenderingInServerForm(ByVal control As Control)
    End Sub

    ''' <summary>
    ''' Add next node when Add button is clicked
    ''' </summary>
    Protected Sub AddNode_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles AddNode_Button.Click


        If (SelectedNodeID_TextBox.Text <> "") Then
            ' Appends the dropdown's current ID without the duplicate check the dropdown handler
            ' makes.
            SelectedNodeID_TextBox.Text = SelectedNodeID_TextBox.Text + "," + StartNodeID_DropDownList.Text.Split(New Char() {"-"})(0)
        Else
            SelectedNodeID_TextBox.Text = StartNodeID_DropDownList.Text.Split(New Char() {"-"})(0)
        End If

    End Sub

    ''' <summary>
    ''' Add all nodes when checkbox is ticked
    ''' </summary>
    Protected Sub AllNodes_CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles AllNodes_CheckBox.CheckedChanged
        ' Entry and exit are logged around the rebuild.
        globalObject.Log("Enter AllNodes_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)

        If (AllNodes_CheckBox.Checked = True) Then
            SelectedNodeID_TextBox.Text = ""
            Dim NodeID As String = ""
            ' The first real item supplies the first ID, and the loop adds the rest with commas,
            ' e.g. items "Select","3-A","7-B" give "3,7".
            If (StartNodeID_DropDownList.Items.Count > 1) Then
                NodeID = StartNodeID_DropDownList.Items(1).Text.Split(New Char() {"-"})(0)
            End If
            For Index As Integer = 2 To StartNodeID_DropDownList.Items.Count - 1
                NodeID = NodeID + "," + StartNodeID_DropDownList.Items(Index).Text.Split(New Char() {"-"})(0)
            Next
            SelectedNodeID_TextBox.Text = NodeID
        Else
            SelectedNodeID_TextBox.Text = ""
        End If
        ' Blank sort values make Update use its NodeID/ASC defaults.
        Update("", "")
        globalObject.Log("Exit AllNodes_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)
    End Sub

    Protected Sub Menu1_MenuItemClick(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.MenuEventArgs) Handles Menu1.MenuItemClick
        Dim EndTime, StartTime As Date
        Dim EndDate As String
        Try
            Dim SubractValue As Integer = 0
            If (e.Item.Text <> "") Then
                ' Menu item text holds a day count, e.g. "7"; non-numeric text throws and is
                ' caught below.
                SubractValue = CInt(e.Item.Text)
            End If
            Dim userLang As String = If(Request.UserLanguages Is Nothing, "", Request.UserLanguages(0))

            Dim StartDateString As String = Me.StartDT_Text.Text
            EndDate = Me.EndDT_Text.Text

            If (userLang.Contains("-")) Then
                StartTime = DateTime.Parse(StartDateString, New System.Globalization.CultureInfo(userLang))
            Else
                StartTime = DateTime.Parse(StartDateString)
            End If

            Dim START_string As String = StartTime.ToString(New System.Globalization.CultureInfo("en-US"))

            If (userLang.Contains("-")) Then
                EndTime = DateTime.Parse(EndDate, New System.Globalization.CultureInfo(userLang))
            Else
                EndTime = DateTime.Parse(EndDate)
            End If

            ' Start becomes end minus that many days, e.g. "7" sets start a week before the end
            ' date; the start parsed above is discarded.
            StartTime = EndTime.AddDays(0 - SubractValue)
            ' Assigned as a Date, the text takes the current culture's string form.
            Me.StartDT_Text.Text = StartTime
            ' This compares the new start with the end.
            ' If start is after end, no reload happens.
            If (StartTime.CompareTo(EndTime) = 1) Then
                Exit Sub
            End If

            ' Calls Page_Load directly to revalidate and requery; IsPostBack is true here, so
            ' first-load defaults are not reapplied.
            Page_Load(sender, e)
        Catch ex As Exception
            ' Parse or conversion failures show the helper's message and log the exception text.
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
    End Sub


    Protected Sub StartNodeID_DropDownList_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles StartNodeID_DropDownList.SelectedIndexChanged
        ' The placeholder item adds nothing.
        If (StartNodeID_DropDownList.Text = "Select") Then
            Exit Sub
        End If
        If (SelectedNodeID_TextBox.Text <> "") Then
            ' Skips an ID already in the list, e.g. text "3,7" and item "7-B" leaves the text
            ' unchanged.
            If Array.IndexOf(SelectedNodeID_TextBox.Text.Split(New Char() {","}), StartNodeID_DropDownList.Text.Split(New Char() {"-"})(0)) >= 0 Then
                Exit Sub
            End If
            SelectedNodeID_TextBox.Text = SelectedNodeID_TextBox.Text + "," + StartNodeID_DropDownList.Text.Split(New Char() {"-"})(0)
        Else
            SelectedNodeID_TextBox.Text = StartNodeID_DropDownList.Text.Split(New Char() {"-"})(0)
        End If
    End Sub

    ''' <summary>
    ''' Deselect the menu items when the start date is changed
    ''' </summary>
    Protected Sub StartDT_Text_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles StartDT_Text.TextChanged

        Dim item As MenuItem

        ' After a manual start-date edit no range preset stays marked as selected.
        For Each item In Menu1.Items
            Try : item.Selected = False : Catch ex As NullReferenceException : End Try ' Mono's Menu throws once it has cleared the selected item
        Next

    End Sub
    ''' <summary>
    ''' To align the column header cells
    ''' </summary>
    Protected Sub GridGroupingControl_WSTMDiagnosticHistory_QueryCellStyleInfo(ByVal sender As System.Object, ByVal e As Syncfusion.Web.UI.WebControls.Grid.Grouping.GridTableCellStyleInfoEventArgs) Handles GridGroupingControl_WSTMDiagnosticHistory.QueryCellStyleInfo
        ' Only column header cells are centred; marking them handled applies the style, while
        ' other cells keep their default styling.
        If e.TableCellIdentity.TableCellType = Syncfusion.Web.UI.WebControls.Grid.Grouping.GridTableCellType.ColumnHeaderCell Then
            e.Style.HorizontalAlignment = GridHorizontalAlignment.Center
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' To set the culture of the page
    ''' </summary>
    Protected Overrides Sub InitializeCulture()
        MyBase.InitializeCulture()
        Dim lang As String = ""
        ' Uses the first preferred language, so date parsing in Update and Menu1_MenuItemClick
        ' happens under the culture set here.
        If (Request.UserLanguages IsNot Nothing AndAlso Request.UserLanguages.Length > 0) Then
            lang = Request.UserLanguages(0)
        End If

        ' With no language header the page keeps its default culture.
        If lang <> "" Then
            globalObject.SetCulture(lang, lang)
        End If

    End Sub

    ''' <summary>
    ''' To set start date text based on the date picked from start date calendar
    ''' </summary>
    Protected Sub StartCalendar_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles StartCalendar.SelectionChanged
        ' The text is written as a short date in the culture that Update reads it with.
        Me.StartDT_Text.Text = Me.StartCalendar.SelectedDate.ToShortDateString()
        ' The calendar hides again once a date is picked.
        Me.StartCalendar.Visible = False
    End Sub

    ''' <summary>
    ''' To show start date calendar on click of popup
    ''' </summary>
    Protected Sub StartCalendarImageBtn_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Each click toggles the start calendar's visibility.
        If (Me.StartCalendar.Visible = True) Then
            Me.StartCalendar.Visible = False
        Else
            Me.StartCalendar.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' To set end date text based on the date picked from end date calendar
    ''' </summary>
    Protected Sub EndCalendar_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles EndCalendar.SelectionChanged
        ' Written as a short date in the current culture, matching how Update parses it back.
        Me.EndDT_Text.Text = Me.EndCalendar.SelectedDate.ToShortDateString()
        Me.EndCalendar.Visible = False
    End Sub

    ''' <summary>
    ''' To show end date calendar on click of end popup button
    ''' </summary>
    Protected Sub EndCalendarImageBtn_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Each click toggles the end calendar's visibility.
        If (Me.EndCalendar.Visible = True) Then
            Me.EndCalendar.Visible = False
        Else
            Me.EndCalendar.Visible = True
        End If
    End Sub
End Class
