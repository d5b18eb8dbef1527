' Shows an alarm history for chosen devices: readings within a date-hour window whose battery
' value is not 100 or whose condition is not 'Good'. Device IDs are gathered into a
' comma-separated text box from a dropdown of "ID-Name" entries, or all at once by a check box.
' The start and end dates and hours are read in the browser's culture and rewritten in en-US for
' the query. Update runs the query and binds a DataTable to the grid, and the export handler
' writes that same table out as tab-separated text. Sort field and sort type live in session, are
' set on first load and are cleared when the page is disposed.
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Syncfusion.Windows.Forms.Grid
Imports Syncfusion.Windows.Forms.Grid.Grouping
Imports Syncfusion.Web.UI.WebControls.Grid.Grouping
Imports Syncfusion.Web.UI.WebControls.Shared
Imports Syncfusion.Web.UI.WebControls
Imports System.Drawing
Imports System.Text
Imports System.Globalization
Imports System.Configuration

Partial Public Class AlarmHistory_ST
    Inherits System.Web.UI.Page


    Dim globalObject As CGlobal = New CGlobal
    Private SortField As String
    Private SortType As String
    ''' <summary>
    ''' Passed as the module name to every Log call so entries can be traced to this page.
    ''' </summary>
    Private ModuleName As String = "AlarmHistory_ST.aspx.vb"

    Protected Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click

    End Sub

    ''' <summary>
    ''' On first load the window defaults to two hours ago through one hour ahead, at whole hours.
    ''' At 14:30 the start is "12:00" today and the end "15:00". At 01:10 the start hour is 23 and
    ''' its date is the previous day, because both the hour and the date come from the same shifted
    ''' time.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        globalObject.Log("Enter Page_Load()", "TALVITRAWebApp", ModuleName)


        Me.ErrorDisplay_Label.Text = ""

        If IsPostBack = False Then
            'hide Calendar for start and end datetime
            StartCalendar.Visible = False
            EndCalendar.Visible = False
            'Init GUI
            StartTime_DropDownList.SelectedValue = Now.AddHours(-2).Hour & ":00"
            StartDT_Text.Text = Now.AddHours(-2).Date


            EndTime_DropDownList.SelectedValue = Now.AddHours(1).Hour & ":00"
            EndDT_Text.Text = Now.AddHours(1).Date

            'Get Node List and save to Dropdown list control
            FillNodeList()

            Session("SortField") = "NodeID"
            Session("SortType") = "ASC"

        End If
        ' Runs on every request, postbacks included, so the grid is refilled whenever the selected
        ' list is usable and emptied otherwise.
        If IsNodeIdListValid() = False Then
            Me.GridGroupingControl_WSTMAlarmHistory.DataSource = Nothing
            Me.GridGroupingControl_WSTMAlarmHistory.DataBind()
            Exit Sub
        End If
        Update(CType(Session("SortField"), String), CType(Session("SortType"), String))
    End Sub
    
    ''' <summary>
    ''' Fills the device dropdown with a "Select" placeholder at index 0, then one "DeviceID-Name"
    ''' entry per DeviceInfo row. The add and select-all handlers take the text before the first "-"
    ''' as the ID, so the entries must keep this order and separator.
    ''' </summary>
    Private Sub FillNodeList()
        Dim sConnStr As String = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString


        'get node list
        StartNodeID_DropDownList.Items.Clear()
        StartNodeID_DropDownList.Items.Add("Select")

        Dim sSQL As String = ""
        Dim tempSQL As String = ""

        sSQL = "SELECT [DeviceID],[Name] FROM [dbo].[DeviceInfo]"

        Using myConnection As New SqlConnection(sConnStr)
            myConnection.Open()
            Dim SelectNodes As New SqlCommand(sSQL, myConnection)
            Dim Reader As SqlDataReader = SelectNodes.ExecuteReader()

            '// If not found, close this DB and exit.
            If Not Reader.HasRows Then
                ' With no rows, only the placeholder is left in the list.
                Exit Sub
            End If

            Do While Reader.Read()
                tempSQL = Reader.Item(0) & "-" & Reader.Item(1)
                StartNodeID_DropDownList.Items.Add(tempSQL)
            Loop

            '// Close DB connection.
            myConnection.Close()
        End Using

        

    End Sub

    Protected Sub Update_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Update_Button.Click
        globalObject.Log("Enter Update_Button_Click()", "TALVITRAWebApp", ModuleName)

        If IsNodeIdListValid() = False Then
            Me.GridGroupingControl_WSTMAlarmHistory.DataSource = Nothing
            Me.GridGroupingControl_WSTMAlarmHistory.DataBind()
            Exit Sub
        End If

        Update(CType(Session("SortField"), String), CType(Session("SortType"), String))

        globalObject.Log("Exit Update_Button_Click()", "TALVITRAWebApp", ModuleName)
    End Sub

    ''' <summary>
    ''' Accepts a non-empty list whose last comma-separated piece is not empty. "3,7" passes, while
    ''' "3,7," splits into a final "" and fails. Inner empty pieces such as "3,,7" are not checked
    ''' here.
    ''' </summary>
    Private Function IsNodeIdListValid() As Boolean
        Dim IsValid As Boolean
        Dim arr As String()


        If SelectedNodeID_TextBox.Text <> "" Then
            arr = SelectedNodeID_TextBox.Text.Split(",")
            If arr(arr.Length - 1) = "" Then
                IsValid = False
            Else
                IsValid = True
            End If
        Else
            IsValid = False
        End If

        Return IsValid
    End Function


    ''' <summary>
    ''' Resets the sort values kept in session at the end of each request's page lifetime.
    ''' </summary>
    Protected Sub Page_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        Session("SortField") = ""
        Session("SortType") = ""
    End Sub

    ''' <summary>
    ''' Builds the device IN list, normalises both ends of the window and binds the matching rows.
    ''' Any exception is logged and replaced on screen by the shared error message, and the grid
    ''' keeps whatever it had.
    ''' </summary>
    Private Sub Update(ByVal Sortfield1 As String, ByVal Sorttype1 As String)
        Dim sConnStr As String = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
        Dim i As Integer
        Dim DTEnd As Date
        Dim DTStart As Date
        Dim endDateTime As String
        Dim endDateTime_text As String
        Dim startDateTime As String
        Dim startDateTime_Text As String
        Dim arrayNodeSort As New List(Of Integer)
        Dim sSQL As String = ""
        Dim tempSQL As String = ""
        Dim NodeIdSQL As String = ""

        Try


            If Sortfield1 = "" Then
                Sortfield1 = "NodeID"
            End If
            If Me.SortType = "" Then
                Me.SortType = "ASC"
            End If
            'if node list not selected yet, return w/o action.
            If Me.SelectedNodeID_TextBox.Text = "" Then
                Return
            End If

            'parse Node list for multinodeID SQL
            arrayNodeSort = globalObject.GetNodeList(SelectedNodeID_TextBox.Text)

            For i = 0 To arrayNodeSort.Count - 1
                If (tempSQL <> "") Then
                    tempSQL = tempSQL & "," & arrayNodeSort(i)
                Else
                    tempSQL = arrayNodeSort(i)
                End If
            Next

            'Set up time params
            startDateTime = StartDT_Text.Text & " " & StartTime_DropDownList.SelectedValue
            endDateTime = EndDT_Text.Text & " " & EndTime_DropDownList.SelectedValue

           

            ' Only the browser's first listed language is used, and an empty string when it sends
            ' none.
            Dim ClientLanguages As String = If(Request.UserLanguages Is Nothing, "", Request.UserLanguages(0))

            ' A tag with a region part, such as "fr-FR", parses the typed text with that culture.
            ' Otherwise the thread's current culture is used, which InitializeCulture may already
            ' have set. A day-first entry thus reads correctly and is then rewritten month-first
            ' in en-US for the SQL literal.
            If ClientLanguages.Contains("-") Then
                DTStart = Date.Parse(startDateTime, New CultureInfo(ClientLanguages))
            Else
                DTStart = Date.Parse(startDateTime)
            End If

            startDateTime_Text = DTStart.ToString(New CultureInfo("en-US"))


            If ClientLanguages.Contains("-") Then
                DTEnd = Date.Parse(endDateTime, New CultureInfo(ClientLanguages))
            Else
                DTEnd = Date.Parse(endDateTime)
            End If

            endDateTime_text = DTEnd.ToString(New CultureInfo("en-US"))


            '======================

            sSQL = "Select DeviceID, TimeStamp,InletTemp, OutletTemp, DeltaTemp, Name, Location, Application, Pressure, Manufacturer, Model, Size, Battery, RSSI, ColdJunctionTemp, Condition,Type " _
                & " from dbo.WSTMReadings_engValue " _
                & " where (DeviceID in (" + tempSQL + ") and  [Timestamp] between '" + startDateTime_Text + "' and '" + endDateTime_text + "') and (Battery<>100 or Condition<>'Good') ORDER by DeviceID ASC,[timestamp] DESC"

            Using myConnection As New SqlConnection(sConnStr)
                myConnection.Open()
                Dim SelectDB As New SqlCommand(sSQL, myConnection)
                Dim Reader As SqlDataReader = SelectDB.ExecuteReader()

                ' The reader is fully loaded into a DataTable before closing, so the grid and the
                ' export work on an in-memory copy after the connection ends.
                Dim dt As New DataTable
                dt.Load(Reader)
                Reader.Close()

                Me.GridGroupingControl_WSTMAlarmHistory.DataSource = dt
                Me.GridGroupingControl_WSTMAlarmHistory.DataBind()

                myConnection.Close()
            End Using


        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            Me.ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try

    End Sub

    ''' <summary>
    ''' Reruns the query first, so the export holds the current filter and not the grid's previous
    ''' binding. If the grid has no table, nothing is written and the page renders normally.
    ''' </summary>
    Protected Sub Export_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Export_Button.Click
        globalObject.Log("Enter Export_Button_Click()", "TALVITRAWebApp", ModuleName)
        Update(CType(Session("SortField"), String), CType(Session("SortType"), String))
        Dim dt As DataTable = DirectCast(GridGroupingControl_WSTMAlarmHistory.DataSource, DataTable)
        If dt Is Nothing Then
            Exit Sub
        End If
        Dim context As HttpContext = HttpContext.Current
        context.Response.Clear()
        Dim iColumnCount As Integer = dt.Columns.Count
        Dim colHeaders As New StringBuilder    ' Create something to hold the column names.

        For iColumns As Integer = 0 To iColumnCount - 1
            colHeaders.Append(dt.Columns(iColumns).ToString + vbTab)
        Next

        context.Response.Write(colHeaders.ToString())
        context.Response.Write(Environment.NewLine)


        For Each row As DataRow In dt.Rows
            For iRows As Integer = 0 To iColumnCount - 1
                ' Each cell is followed by a tab and has any semicolons removed. Rows end with a
                ' newline, under one header line of column names.
                context.Response.Write(row(iRows).ToString.Replace(";", "") + vbTab)
            Next

            context.Response.Write(Environment.NewLine)
        Next


        context.Response.ContentType = "text/csv"
        ' The body is tab-separated but is sent with a CSV content type and an .xls file name, so
        ' it opens as a spreadsheet download.
        context.Response.AppendHeader("Content-Disposition", "attachment; filename=AlarmHistory_ST.xls")
        ' Suppressing content after the flush and then ending the response keeps the page's own
        ' HTML out of the downloaded file.
        context.Response.Flush() : context.Response.SuppressContent = True
        context.Response.End()

    End Sub


    ''' <summary>
    ''' An empty override skips the page's check that controls render inside a server form.
    ''' </summary>
    Public Overrides Sub VerifyRenderingInServerForm(ByVal control As Control)
        ' Verifies that the control is rendered 
    End Sub


    ''' <summary>
    ''' Ignores the placeholder; otherwise it appends the chosen device's ID, adding a comma only
    ''' when the list already has entries. Re-adding a device gives a duplicate ID.
    ''' </summary>
    Protected Sub AddNode_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles AddNode_Button.Click
        If (StartNodeID_DropDownList.Text = "Select") Then
            Exit Sub
        End If
        If SelectedNodeID_TextBox.Text <> "" Then
            SelectedNodeID_TextBox.Text = SelectedNodeID_TextBox.Text + "," + StartNodeID_DropDownList.Text.Split("-")(0)
        Else
            SelectedNodeID_TextBox.Text = StartNodeID_DropDownList.Text.Split("-")(0)

        End If
    End Sub


    ''' <summary>
    ''' When checked, it rebuilds the list from every dropdown entry after the placeholder. For
    ''' entries "Select", "3-A" and "7-B" the list becomes "3,7". When unchecked, it clears the
    ''' list. Both cases then rerun Update.
    ''' </summary>
    Protected Sub AllNodes_CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles AllNodes_CheckBox.CheckedChanged

        If (AllNodes_CheckBox.Checked = True) Then
            SelectedNodeID_TextBox.Text = ""
            Dim i As Integer
            Dim temp As String = ""

            ' Starts at index 1 to skip the placeholder. With no device in the list, the
            ' selection stays empty.
            If StartNodeID_DropDownList.Items.Count > 1 Then
                temp = StartNodeID_DropDownList.Items(1).Text.Split("-")(0)
            End If
            For i = 2 To StartNodeID_DropDownList.Items.Count - 1
                temp = temp + "," + StartNodeID_DropDownList.Items(i).Text.Split("-")(0)
            Next
            SelectedNodeID_TextBox.Text = temp

        Else
            SelectedNodeID_TextBox.Text = ""
        End If
        Update("", "") ' update will take whole node ID list if sort field input is ""


    End Sub

    ''' <summary>
    ''' A menu item's text is a number of days, and the start date becomes the end date minus that
    ''' many days. Empty text gives 0, which sets the start to the end date itself.
    ''' </summary>
    Protected Sub Menu1_MenuItemClick(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.MenuEventArgs) Handles Menu1.MenuItemClick
        'set start date to day before menu item day-valued
        Try
            Dim day As Integer = 0

            If e.Item.Text <> "" Then
                day = CInt(e.Item.Text)
            End If

            Dim startDateTime_Text As String
            Dim DTEnd As Date
            Dim DTStart As Date
            Dim ClientLanguages As String = If(Request.UserLanguages Is Nothing, "", Request.UserLanguages(0))

            If ClientLanguages.Contains("-") Then
                ' The start date is parsed the same way as in Update. A failed parse, like
                ' non-numeric item text, ends in the catch block.
                DTStart = Date.Parse(StartDT_Text.Text, New CultureInfo(ClientLanguages))
            Else
                DTStart = Date.Parse(StartDT_Text.Text)
            End If

            startDateTime_Text = DTStart.ToString(New CultureInfo("en-US"))

            If ClientLanguages.Contains("-") Then
                DTEnd = Date.Parse(EndDT_Text.Text, New CultureInfo(ClientLanguages))
            Else
                DTEnd = Date.Parse(EndDT_Text.Text)
            End If

            Me.StartDT_Text.Text = DTEnd.AddDays(-day)

            ' This compares the new start with the end. If it is after the end, the grid is not
            ' reloaded.
            If DTEnd.AddDays(-day).CompareTo(DTEnd) = 1 Then
                Exit Sub
            End If

            ' Reruns Page_Load. Because this is a postback, the defaults are not reapplied, and
            ' only the validity check and Update run.
            Page_Load(sender, e)

        Catch ex As Exception
            Me.ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
    End Sub

    Protected Sub StartNodeID_DropDownList_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles StartNodeID_DropDownList.SelectedIndexChanged
        If (StartNodeID_DropDownList.Text = "Select") Then
            Exit Sub
        End If

        If SelectedNodeID_TextBox.Text <> "" Then
            SelectedNodeID_TextBox.Text = SelectedNodeID_TextBox.Text + "," + StartNodeID_DropDownList.Text.Split("-")(0)
        Else
            SelectedNodeID_TextBox.Text = StartNodeID_DropDownList.Text.Split("-")(0)

        End If

    End Sub


    ''' <summary>
    ''' After the start date is edited by hand, each item of the day menu is deselected.
    ''' </summary>
    Protected Sub StartDT_Text_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles StartDT_Text.TextChanged
        'Clean the menu selected flag.
        Dim items As MenuItem
        For Each items In Me.Menu1.Items
            Try : items.Selected = False : Catch ex As NullReferenceException : End Try ' Mono's Menu throws once it has cleared the selected item
        Next
    End Sub

    ''' <summary>
    ''' Runs before Page_Load, handing the browser's first language to SetCulture as both values.
    ''' With no language header, the culture is left unchanged.
    ''' </summary>
    Protected Overrides Sub InitializeCulture()

        MyBase.InitializeCulture()

        Dim selectedLanguage As String
        selectedLanguage = ""
        If Request.UserLanguages IsNot Nothing AndAlso Request.UserLanguages.Length > 0 Then
            selectedLanguage = Request.UserLanguages(0)
        End If

        If selectedLanguage <> "" Then
            globalObject.SetCulture(selectedLanguage, selectedLanguage)
        End If
    End Sub

    ''' <summary>
    ''' Centers only the column header cells. Handled marks those cells as styled by this handler.
    ''' </summary>
    Protected Sub GridGroupingControl_WSTMAlarmHistory_QueryCellStyleInfo(ByVal sender As Object, ByVal e As Syncfusion.Web.UI.WebControls.Grid.Grouping.GridTableCellStyleInfoEventArgs) Handles GridGroupingControl_WSTMAlarmHistory.QueryCellStyleInfo
        If (e.TableCellIdentity.TableCellType = Syncfusion.Web.UI.WebControls.Grid.Grouping.GridTableCellType.ColumnHeaderCell) Then
            e.Style.HorizontalAlignment = Syncfusion.Windows.Forms.Grid.GridHorizontalAlignment.Center
            e.Handled = True
        End If
    End Sub

    Protected Sub StartCalendar_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles StartCalendar.SelectionChanged
        ' Calendar picks are written in the short date form of the culture used to read them back.
        StartDT_Text.Text = StartCalendar.SelectedDate.ToShortDateString()
        StartCalendar.Visible = False

    End Sub
    ''' <summary>
    ''' Toggles the start calendar. A pick then writes the date and hides it again.
    ''' </summary>
    Protected Sub StartCalendarImageBtn_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If StartCalendar.Visible Then
            StartCalendar.Visible = False
        Else
            StartCalendar.Visible = True

        End If

    End Sub
    Protected Sub EndCalendar_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles EndCalendar.SelectionChanged
        ' Writes the picked end date in the current culture's short form, which Update parses back
        ' with the same culture rules.
        EndDT_Text.Text = EndCalendar.SelectedDate.ToShortDateString()
        EndCalendar.Visible = False
    End Sub
    ''' <summary>
    ''' Toggles the end calendar's visibility in the same way as the start calendar.
    ''' </summary>
    Protected Sub EndCalendarImageBtn_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If EndCalendar.Visible Then
            EndCalendar.Visible = False
        Else
            EndCalendar.Visible = True

        End If

    End Sub


End Class
