' Code-behind for a page that shows the alarm history of WFM freezer nodes in a grouping grid and
' can export it as a tab-separated file. The user builds a comma-separated list of node IDs in
' SelectedNodeID_TextBox from the node drop-down, or by ticking the all-nodes box, then picks a
' start and end date and hour. Page_Load, the update button, the all-nodes box, the export button
' and the day-range menu all lead to Update, which queries the readings and binds the grid. Dates
' are typed in the browser's culture and rewritten in en-US form for the SQL text.
Imports System
Imports System.Configuration
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Text
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Profile
Imports System.Web.Security
Imports Syncfusion.Windows.Forms.Grid
Imports Syncfusion.Windows.Forms.Grid.Grouping
Imports Syncfusion.Shared


Partial Public Class AlarmHistory_freezer
    Inherits System.Web.UI.Page


    Dim globalObject As New CGlobal

    Dim SortField, SortType As String
    ''' <summary>
    ''' Passed as the source argument on every globalObject.Log call in this page.
    ''' </summary>
    Dim ModuleName As String = "AlarmHistory_Freezer.aspx.vb"

    Protected Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click


    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        globalObject.Log("Enter Page_Load()", "TALVITRAWebApp", ModuleName)
        ErrorDisplay_Label.Text = ""
        ' Defaults are set only on the first request so later postbacks keep what the user chose.
        ' The window runs from two hours ago to one hour ahead; at 14:30 the start list gets
        ' "12:00" and the end list gets "15:00". The hour has no leading zero, so the time lists
        ' must hold values in that form. Each date comes from the same shifted time as its hour,
        ' so at 00:30 the start is 22:00 on the previous day.
        If Not IsPostBack Then  'Need to setup form when first loading the page
            StartCalendar.Visible = False
            EndCalendar.Visible = False
            StartTime_DropDownList.SelectedValue = (DateAndTime.Now.AddHours(-2).Hour) & ":00"
            StartDT_Text.Text = (DateAndTime.Now.AddHours(-2).Date)

            EndTime_DropDownList.SelectedValue = (DateAndTime.Now.AddHours(1).Hour) & ":00"
            EndDT_Text.Text = (DateAndTime.Now.AddHours(1).Date)
            FillNodeList()

            Session("SortField") = "NodeID"
            Session("SortType") = "ASC"
        End If

        ' An empty or unfinished node list clears the grid instead of querying, so a new visit
        ' with no nodes chosen shows an empty table.
        If (IsNodeIdListValid() = False) Then
            GridGroupingControl_WFMAlarmHistory.DataSource = Nothing
            GridGroupingControl_WFMAlarmHistory.DataBind()
        Else
            Update(Session("SortField"), Session("SortType"))
        End If

    End Sub

    ''' <summary>
    ''' Fills the node drop-down with "NodeID-description" items for WFM devices. "Select" always
    ''' stays at index 0, and other handlers skip it by starting at index 1. Only rows whose
    ''' DeviceID equals their NodeID are listed. With no rows the Exit Sub leaves just "Select"; the
    ''' Using block still closes the connection.
    ''' </summary>
    Private Sub FillNodeList()
        StartNodeID_DropDownList.Items.Clear()
        StartNodeID_DropDownList.Items.Add("Select")
        Dim connectionString As String = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
        Dim queryString As String
        Dim deviceId1 As String = ""
        Dim deviceDetail1 As String = ""
        deviceDetail1 = ""
        queryString = "SELECT DeviceID, [NodeID],[description] FROM [dbo].[Nodesettings] where DeviceDetail='WFM'"
        Using connection As New SqlConnection(connectionString)
            connection.Open()
            Dim cmd As New SqlCommand(queryString, connection)
            Dim reader As SqlDataReader
            reader = cmd.ExecuteReader()
            If Not reader.HasRows Then
                Exit Sub
            Else
                While reader.Read()
                If reader(0) = reader(1) Then
                    deviceDetail1 = reader(1) & "-" & reader(2)
                    StartNodeID_DropDownList.Items.Add(deviceDetail1)
                End If

                End While

            End If

            connection.Close()
        End Using

    End Sub


    Protected Sub Update_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Update_Button.Click
        globalObject.Log("Enter Update_Button_Click()", "TALVITRAWebApp", ModuleName)
        ' Same guard as Page_Load: the grid is cleared unless the node list is complete.
        If (IsNodeIdListValid() = False) Then
            GridGroupingControl_WFMAlarmHistory.DataSource = Nothing
            GridGroupingControl_WFMAlarmHistory.DataBind()
        Else
            Update(Session("SortField"), Session("SortType"))
            globalObject.Log("Exit Update_Button_Click()", "TALVITRAWebApp", ModuleName)
        End If

    End Sub


    ''' <summary>
    ''' Checks only that the list is non-empty and does not end in a comma. "12,15" gives True, but
    ''' "12,15," splits to "12", "15" and "" and gives False. This stops a query from being built
    ''' while the user is still adding nodes. The entries are not checked to be numbers here.
    ''' </summary>
    Private Function IsNodeIdListValid() As Boolean
        If (SelectedNodeID_TextBox.Text <> "") Then
            Dim userinputNodeList As String() = SelectedNodeID_TextBox.Text.Split(",")
            If userinputNodeList(userinputNodeList.Length - 1) = "" Then
                Return False
            Else
                Return True
            End If
        Else
            Return False
        End If
    End Function


    Protected Sub Page_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        Session("SortField") = ""
        Session("SortType") = ""

    End Sub

    ''' <summary>
    ''' Runs the alarm query and binds the result to the grid. The rows are always ordered by NodeID
    ''' ascending and then by timestamp descending, whatever sort values are passed in. Any
    ''' exception is logged and shown through ErrorDisplay_Label, and the grid keeps its earlier
    ''' data.
    ''' </summary>
    Private Sub Update(ByVal Sortfield1 As String, ByVal Sorttype1 As String)
        Dim connectionString As String = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
        Try
            Dim dash As Integer
            Dim dstr As New DateTime
            Dim dt As New DateTime
            Dim My_datestring As String
            Dim My_datestring1 As String
            Dim nodeIDList As List(Of Integer)
            Dim nodeliststr As String
            My_datestring = ""
            My_datestring1 = ""

            Dim queryString As String = ""
            queryString = ""
            If Sortfield1 = "" Then
                Sortfield1 = "NodeID"
            End If

            If SortType = "" Then
                SortType = "ASC"
            End If
            If SelectedNodeID_TextBox.Text = "" Then

                Exit Sub
            End If

            ' GetNodeList turns the typed text into integers. They are joined back with commas, so
            ' "12,15" becomes the SQL IN list (12,15).
            nodeIDList = globalObject.GetNodeList(SelectedNodeID_TextBox.Text)
            nodeliststr = ""

            For dash = 0 To nodeIDList.Count - 1 Step 1
                If (nodeliststr <> "") Then
                    nodeliststr = nodeliststr & "," & nodeIDList(dash)
                Else
                    nodeliststr = nodeIDList(dash)
                End If

            Next

            My_datestring = StartDT_Text.Text & " " & StartTime_DropDownList.SelectedValue
            My_datestring1 = EndDT_Text.Text & " " & EndTime_DropDownList.SelectedValue

            ' The first browser language decides how the typed dates are read. A tagged culture
            ' such as "de-DE" reads day-first text. A bare tag or no header falls back to the
            ' thread culture, which InitializeCulture set earlier in the request.
            Dim userLocalCulture As String = If(Request.UserLanguages Is Nothing, "", Request.UserLanguages(0))

            If userLocalCulture.Contains("-") Then
                dt = DateTime.Parse(My_datestring, New System.Globalization.CultureInfo(userLocalCulture))
            Else
                dt = DateTime.Parse(My_datestring)
            End If

            ' Rewriting both ends in en-US form gives the SQL string one fixed month-first layout,
            ' whatever culture the user typed in.
            Dim _from As String = dt.ToString(New System.Globalization.CultureInfo("en-US"))

            If userLocalCulture.Contains("-") Then
                dstr = DateTime.Parse(My_datestring1, New System.Globalization.CultureInfo(userLocalCulture))
            Else
                dstr = DateTime.Parse(My_datestring1)
            End If

            Dim _till As String = dstr.ToString(New System.Globalization.CultureInfo("en-US"))

            ' Selects readings where the door reading is OPEN or a control limit flag is set.
            ' Above_UCL5 becomes "Upper Ctrl Limit" and Below_LCL5 becomes "Lower Ctrl Limit",
            ' with the upper limit checked first. Battery status is joined from the health table
            ' only where NodeID and Timestamp both match, so readings with no matching health row
            ' are left out. BETWEEN includes both ends.
            queryString = "select ENG.NodeID,ENG.[TimeStamp],ENG.[Reading1],ENG.Reading2,ENG.Reading5,ENG.Reading4,ENG.[description], CASE When ENG.Above_UCL5='TRUE' THEN 'Upper Ctrl Limit' WHEN ENG.Below_LCL5='TRUE' THEN 'Lower Ctrl Limit' else ''end as FreezerStatus, NSH.BatteryStatus from WTRReadings_engValue ENG  JOIN Node_Status_and_Health NSH on NSH.NodeID = ENG.NodeID and NSH.Timestamp = ENG.Timestamp where (ENG.Reading4='OPEN' or (ENG.Above_UCL5='TRUE' or ENG.Below_LCL5='TRUE'))  and  (ENG.NodeID in (" & nodeliststr & ")) and  ENG.Timestamp between '" & _from & "' and '" & _till & "' " & " order by ENG.NodeID ASC,ENG.[timestamp] DESC "

            Using connection As New SqlConnection(connectionString)
                connection.Open()
                Dim nodeSettingSelect As New SqlCommand(queryString, connection)
                Dim nodeDT As SqlDataReader = nodeSettingSelect.ExecuteReader
                Dim dt1 As New DataTable()
                ' The reader is loaded fully into a DataTable, so the grid and the export keep the
                ' rows after the connection closes.
                dt1.Load(nodeDT)
                nodeDT.Close()
                GridGroupingControl_WFMAlarmHistory.DataSource = dt1
                GridGroupingControl_WFMAlarmHistory.DataBind()
                connection.Close()
            End Using

        Catch ex As Exception
            'Log errors and show error message to the user
            globalObject.WriteToEventLog(ex.Message, EventLogEntryType.Error)
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try

    End Sub

    ''' <summary>
    ''' Runs the query again so the export holds the same rows the grid would show. It then writes
    ''' them straight into the response as a download instead of rendering the page.
    ''' </summary>
    Protected Sub Export_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Export_Button.Click
        globalObject.Log("Enter Export_Button_Click()", "TALVITRAWebApp", ModuleName)
        Try
            Update(Session("SortField"), Session("SortType"))
            Dim dtNew As DataTable = CType(GridGroupingControl_WFMAlarmHistory.DataSource, DataTable)
            Dim Response As HttpResponse = HttpContext.Current.Response
            'clear the response
            Response.Clear()
            Dim cols As Integer
            ' Headers and cells are written tab-separated in DataTable column order. The four
            ' reading columns are renamed to readable labels, and the other names stay as they
            ' are.
            cols = dtNew.Columns.Count
            ' write the column headers with tab separation
            Dim i As Integer
            Dim colHeaderBuilder As New StringBuilder
            For i = 0 To cols - 1
                colHeaderBuilder.Append(dtNew.Columns(i).ToString() & vbTab)
            Next
            colHeaderBuilder.Replace("Reading1", "LSCurrent")
            colHeaderBuilder.Replace("Reading2", "HSCurrent")
            colHeaderBuilder.Replace("Reading5", "Temperature")
            colHeaderBuilder.Replace("Reading4", "DoorSwitch")

            Response.Write(colHeaderBuilder.ToString())

            ' Move to the next line
            Response.Write(Environment.NewLine)
            Dim row As DataRow
            ' Write all rows in the data table to the response
            For Each row In dtNew.Rows

                Dim j As Integer

                For j = 0 To cols - 1

                    ' Semicolons are stripped from each cell value before it is written.
                    Response.Write(row(j).ToString().Replace(";", String.Empty) & vbTab)

                Next

                ' Move to the next line
                Response.Write(Environment.NewLine)

            Next

            Response.ContentType = "text/csv"
            Response.AppendHeader("Content-Disposition", "attachment; filename=" + "AlarmTableHistory_WFM.xls")

            ' SuppressContent stops the page markup from being added after the data. Response.End
            ' then ends the request by throwing ThreadAbortException.
            HttpContext.Current.Response.Flush() : HttpContext.Current.Response.SuppressContent = True
            HttpContext.Current.Response.End()
        Catch ex As System.Threading.ThreadAbortException
            ' Re-thrown so that ending the response is not logged as an error by the general
            ' handler below.
            Throw
        Catch ex As Exception
            globalObject.WriteToEventLog(ex.Message, EventLogEntryType.Error)
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)

        End Try
        ' Reached only when the general handler above caught an error, because a normal export
        ' ends with Response.End.
        globalObject.Log("exit Export_Button_Click()", "TALVITRAWebApp", ModuleName)

    End Sub

    ''' <summary>
    ''' Left empty so ASP.NET does not raise its check that server controls must sit inside a server
    ''' form.
    ''' </summary>
    Public Overloads Overrides Sub VerifyRenderingInServerForm(ByVal control As Control)

    End Sub

    ''' <summary>
    ''' Appends the node ID part of the chosen item. "12-Cold room" adds "12", giving "5,12" when
    ''' "5" is already listed.
    ''' </summary>
    Protected Sub AddNode_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AddNode_Button.Click

        If SelectedNodeID_TextBox.Text <> "" Then
            SelectedNodeID_TextBox.Text = SelectedNodeID_TextBox.Text & "," & StartNodeID_DropDownList.Text.Split("-")(0)
        Else
            SelectedNodeID_TextBox.Text = StartNodeID_DropDownList.Text.Split("-")(0)
        End If

    End Sub


    ''' <summary>
    ''' Ticking the box replaces the list with every node in the drop-down from index 1 on, skipping
    ''' "Select". Unticking empties it. Update then runs either way; with an empty list it returns
    ''' before querying and leaves the grid as it was.
    ''' </summary>
    Protected Sub AllNodes_CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles AllNodes_CheckBox.CheckedChanged
        globalObject.Log("Enter AllNodes_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)
        Dim i As Integer
        If AllNodes_CheckBox.Checked Then
            SelectedNodeID_TextBox.Text = ""
            Dim listOfNodes As String = ""

            If StartNodeID_DropDownList.Items.Count > 1 Then listOfNodes = StartNodeID_DropDownList.Items(1).Text.Split("-")(0)

            For i = 2 To StartNodeID_DropDownList.Items.Count - 1 Step 1
                listOfNodes = listOfNodes & "," & StartNodeID_DropDownList.Items(i).Text.Split("-")(0)
            Next
            SelectedNodeID_TextBox.Text = listOfNodes

        Else
            SelectedNodeID_TextBox.Text = ""

        End If
        Update("", "")
        globalObject.Log("Exit AllNodes_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)
    End Sub

    ''' <summary>
    ''' A menu item's text is taken as a number of days. The start date is moved to that many days
    ''' before the end date, so "7" with a given end date gives a start seven days earlier. Text
    ''' that is not a number throws on conversion and goes to the error label.
    ''' </summary>
    Protected Sub Menu1_MenuItemClick(ByVal sender As Object, ByVal e As MenuEventArgs) Handles Menu1.MenuItemClick

        Try
            Dim daynumber As Integer = 0
            If (e.Item.Text <> "") Then
                daynumber = e.Item.Text
            End If
            Dim dt1 As DateTime
            Dim dt2 As DateTime
            Dim My_datestring As String
            Dim My_datestring1 As String
            Dim userLocalCulture As String = If(Request.UserLanguages Is Nothing, "", Request.UserLanguages(0))
            My_datestring = StartDT_Text.Text
            My_datestring1 = EndDT_Text.Text

            If userLocalCulture.Contains("-") Then
                dt1 = DateTime.Parse(My_datestring, New System.Globalization.CultureInfo(userLocalCulture))
            Else
                dt1 = DateTime.Parse(My_datestring)
            End If

            Dim _from As String = dt1.ToString(New System.Globalization.CultureInfo("en-US"))

            If userLocalCulture.Contains("-") Then
                dt2 = DateTime.Parse(My_datestring1, New System.Globalization.CultureInfo(userLocalCulture))
            Else
                dt2 = DateTime.Parse(My_datestring1)
            End If

            ' The DateTime is turned into text in the current thread culture, so the start box
            ' gets the same culture-dependent form that Update reads back.
            StartDT_Text.Text = dt2.AddDays(-daynumber)

            Dim result As Integer
            ' dt1 holds the start date from before the change. The grid is refreshed through
            ' Page_Load only when that old start was not later than the end date.
            result = dt1.CompareTo(dt2)

            If result = 1 Then

            Else
                Page_Load(sender, e)

            End If



        Catch ex As Exception

            'Log errors and show error message to the user
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)

        End Try

    End Sub

    ' TextChangeAction For AddNode
    Protected Sub StartNodeID_DropDownList_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles StartNodeID_DropDownList.SelectedIndexChanged
        If StartNodeID_DropDownList.Text = "Select" Then

        Else
            If SelectedNodeID_TextBox.Text <> "" Then
                SelectedNodeID_TextBox.Text = SelectedNodeID_TextBox.Text & "," & StartNodeID_DropDownList.Text.Split("-")(0)
            Else
                SelectedNodeID_TextBox.Text = StartNodeID_DropDownList.Text.Split("-")(0)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Typing a start date by hand clears the highlighted day-range item, since the dates no longer
    ''' match a preset.
    ''' </summary>
    Protected Sub StartDT_Text_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles StartDT_Text.TextChanged

        For Each menuitem1 As MenuItem In Menu1.Items
            Try : menuitem1.Selected = False : Catch ex As NullReferenceException : End Try ' Mono's Menu throws once it has cleared the selected item
        Next
    End Sub


    ''' <summary>
    ''' Runs before the controls load, so the culture is in place before any handler parses or
    ''' formats a date. The first browser language is passed to SetCulture for both of its
    ''' arguments; with no language header nothing is changed.
    ''' </summary>
    Protected Overrides Sub InitializeCulture()
        MyBase.InitializeCulture()
        Dim selectedLanguage As String = ""
        If Me.Request.UserLanguages IsNot Nothing Then selectedLanguage = Me.Request.UserLanguages(0) 'will get the language preference of user 
        If (selectedLanguage <> "") Then
            globalObject.SetCulture(selectedLanguage, selectedLanguage)
        End If
    End Sub

    ''' <summary>
    ''' Centers every column header cell. Setting Handled marks the style as done for that cell.
    ''' </summary>
    Protected Sub GridGroupingControl_WFMAlarmHistory_QueryCellStyleInfo(sender As Object, e As Syncfusion.Web.UI.WebControls.Grid.Grouping.GridTableCellStyleInfoEventArgs) Handles GridGroupingControl_WFMAlarmHistory.QueryCellStyleInfo
        If e.TableCellIdentity.TableCellType = Syncfusion.Web.UI.WebControls.Grid.Grouping.GridTableCellType.ColumnHeaderCell Then
            e.Style.HorizontalAlignment = Syncfusion.Windows.Forms.Grid.GridHorizontalAlignment.Center
            e.Handled = True
        End If
    End Sub

    Protected Sub StartCalendar_SelectionChanged(sender As Object, e As EventArgs) Handles StartCalendar.SelectionChanged 'Start Calendar changed

        ' The calendar writes the date as a short date in the current culture, the same form
        ' the page uses for its default dates.
        StartDT_Text.Text = StartCalendar.SelectedDate.ToShortDateString()
        StartCalendar.Visible = False
    End Sub

    ''' <summary>
    ''' Toggles the start calendar's visibility. Picking a date hides it again.
    ''' </summary>
    Protected Sub StartCalendarImageBtn_Click(sender As Object, e As EventArgs)
        If StartCalendar.Visible Then
            StartCalendar.Visible = False
        Else
            StartCalendar.Visible = True
        End If


    End Sub

    ''' <summary>
    ''' Writes the picked date as a short date in the current culture, then hides the calendar, like
    ''' the start calendar does.
    ''' </summary>
    Protected Sub EndCalendar_SelectionChanged(sender As Object, e As EventArgs) Handles EndCalendar.SelectionChanged
        EndDT_Text.Text = EndCalendar.SelectedDate.ToShortDateString()
        EndCalendar.Visible = False
    End Sub

    Protected Sub EndCalendarImageBtn_Click(sender As Object, e As EventArgs)
        If EndCalendar.Visible Then
            EndCalendar.Visible = False
        Else
            EndCalendar.Visible = True
        End If
    End Sub

End Class
