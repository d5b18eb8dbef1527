' The page loads readings for a chosen set of node IDs over a date and time range into a grouping
' grid, and can send that same result as a tab-separated download. Node IDs are kept as a
' comma-separated list in SelectedNodeID_TextBox. That list is filled from the node drop-down, the
' add button or the all-nodes check box. IsNodeIdListValid decides whether anything is loaded, and
' Update builds the query, runs it through CGlobal and binds the grid. Page_Load calls Update on
' every request that has a valid list, and the menu handler moves the start date and then calls
' Page_Load again. Dates the user types are parsed in the browser's first language and rewritten
' in en-US form for the query.
Imports System.Configuration
Imports System.Data.SqlClient
Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports System.Globalization
Imports System.Collections.Generic
Imports Syncfusion.Web.UI.WebControls.Grid.Grouping

Partial Public Class Table_Freezer
    Inherits System.Web.UI.Page
    Private SortField As String
    ''' <summary>
    ''' Read and set only inside Update; the sort choice carried between requests lives in Session
    ''' instead.
    ''' </summary>
    Private SortType As String
    ''' <summary>
    ''' One helper per page instance, so per request; it does the logging, culture setup, event log
    ''' writes and all database reads here.
    ''' </summary>
    Dim globalObject As New CGlobal
    Private Const ModuleName As String = "Table_WFM.aspx.vb"
    ''' <summary>
    ''' Read when the page is constructed; if the named entry is missing, the lookup returns Nothing
    ''' and this line throws before any handler runs.
    ''' </summary>
    Private ConnectionString As String = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
    ''' <summary>
    ''' Taken from the DataType query-string value in Page_Load and passed to every
    ''' GetDBSelectResult call; it stays empty when the query string has no such key.
    ''' </summary>
    Private DataType As String = ""

    Protected Sub Update_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Update_Button.Click

        globalObject.Log("Enter Update_Button_Click()", _
                                "TALVITRAWebApp", ModuleName)

        ' Page_Load has already called Update on this postback, so a valid list is queried a
        ' second time here.
        Dim isNodeListValid As Boolean = IsNodeIdListValid()

        If (Not isNodeListValid) Then
            Me.GridGroupingControl_WFMTable.DataSource = Nothing
            Me.GridGroupingControl_WFMTable.DataBind()
            Exit Sub

        End If

        Update(CType(Session("SortField"), String), CType(Session("SortType"), String))
        globalObject.Log("Exit Update_Button_Click()", _
                         "TALVITRAWebApp", ModuleName)

    End Sub

    ''' <summary>
    ''' True only when the text is non-empty and its last comma-separated piece is non-empty: "3,5"
    ''' gives True, "3,5," gives False because the last piece is "", and "" gives False; an empty
    ''' piece elsewhere, as in ",5", still passes.
    ''' </summary>
    Private Function IsNodeIdListValid() As Boolean

        If (Not SelectedNodeID_TextBox.Text = "") Then

            Dim nodeList As String() = SelectedNodeID_TextBox.Text.Split(","c)

            If (nodeList(nodeList.Length - 1) = "") Then
                Return False
            Else
                Return True
            End If

        End If
        Return False
    End Function

    Private Sub Update(ByVal Sortfield1 As String, ByVal Sorttype1 As String)
        Try
            ' An empty list unbinds the grid so no stale rows stay on screen.
            If SelectedNodeID_TextBox.Text = "" Then

                Me.GridGroupingControl_WFMTable.DataSource = Nothing
                Me.GridGroupingControl_WFMTable.DataBind()

                Exit Sub
            End If

            Dim strSQL As String = ""
            Dim srtFldSQL As String = ""
            If (Sortfield1 = "") Then
                Sortfield1 = "NodeID"
            End If
            If (SortType = "") Then
                SortType = "ASC"

            End If


            If SelectedNodeID_TextBox.Text = "" Then
                Exit Sub
            End If

            Dim nodeList As List(Of Integer)
            ' CGlobal.GetNodeList turns the text into integers, and the loop joins them again with
            ' commas, so [3, 5] becomes "3,5" for the IN clause; an empty list yields "in ()",
            ' whose database error ends in the Catch below.
            nodeList = globalObject.GetNodeList(SelectedNodeID_TextBox.Text)

            Dim nodeIDS As String = ""
            For i As Integer = 0 To nodeList.Count - 1

                If Not (nodeIDS = "") Then
                    nodeIDS = nodeIDS & "," & CStr(nodeList.Item(i))
                Else
                    nodeIDS = CStr(nodeList.Item(i))
                End If

            Next

            ' Combines the date text with the selected time value, such as "9:00", into one string
            ' to parse.
            Dim tempUserDT As String = StartDT_Text.Text & " " & StartTime_DropDownList.SelectedValue
            Dim tempEndDT As String = EndDT_Text.Text & " " & EndTime_DropDownList.SelectedValue

            ' A language with a region part, such as "de-DE", is parsed in that culture; otherwise
            ' parsing uses the thread culture set in InitializeCulture.
            Dim cultureStr As String = If(Request.UserLanguages Is Nothing, "", Request.UserLanguages(0))

            Dim startDt As DateTime
            If cultureStr.Contains("-") Then
                startDt = DateTime.Parse(tempUserDT, New CultureInfo(cultureStr))
            Else
                startDt = DateTime.Parse(tempUserDT)
            End If

            ' Rewritten in en-US form (month/day/year) so the database reads the literal the same
            ' way whatever the browser language.
            Dim sqlUserDT As String = startDt.ToString(New CultureInfo("en-US"))

            Dim endDt As DateTime
            If cultureStr.Contains("-") Then
                endDt = DateTime.Parse(tempEndDT, New CultureInfo(cultureStr))
            Else
                endDt = DateTime.Parse(tempEndDT)
            End If

            Dim sqlEndDT As String = endDt.ToString(New CultureInfo("en-US"))


            ' BETWEEN includes both ends; rows come back grouped by node, newest first inside each
            ' node.
            strSQL = "Select NodeID, TimeStamp,Reading1, Reading2,Reading5, Reading4, Description " & _
                "from dbo.WTRReadings_engValue   " & _
                "where NodeID in (" & nodeIDS & ") " & _
                "and  [Timestamp] between '" & sqlUserDT & "' and '" & sqlEndDT & _
                "' ORDER by NodeID ASC,[timestamp] DESC"

            Dim dt As DataTable = globalObject.GetDBSelectResult(strSQL, DataType)
            ' An empty result is bound as well, so the grid clears. Export reads DataSource back, so
            ' this is the table it writes.
            If dt IsNot Nothing Then
                Me.GridGroupingControl_WFMTable.DataSource = dt
                Me.GridGroupingControl_WFMTable.DataBind()
            End If

        Catch e As Exception
            ' The grid keeps whatever it was bound to before; the user sees only the generic
            ' message from CGlobal.
            globalObject.WriteToEventLog(e.Message, EventLogEntryType.Error)
            ErrorDisplay_Label.Text = globalObject.Error_Message

            globalObject.Log(e.Message, _
                           "TALVITRAWebApp", ModuleName)
        End Try
    End Sub


    ''' <summary>
    ''' Runs when the page instance is released; Update treats the emptied values as NodeID and ASC.
    ''' </summary>
    Protected Sub Page_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        Session("SortField") = ""
        Session("SortType") = ""
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ErrorDisplay_Label.Text = ""

        ' Read on every request, postbacks included, because the field starts empty on each new
        ' page instance.
        If Not Request.QueryString("DataType") Is Nothing Then
            DataType = Request.QueryString("DataType")
        End If
        If Not (Me.IsPostBack) Then

            StartCalendar.Visible = False
            EndCalendar.Visible = False

            ' The default range runs from two hours before now to one hour after, on whole hours:
            ' at 14:25 it is 12:00 to 15:00, and at 00:30 the start falls on the previous day at
            ' 22:00. The drop-downs must hold values in this unpadded form, such as "9:00", or
            ' setting SelectedValue throws.
            StartTime_DropDownList.SelectedValue = Now.AddHours(-2).Hour & ":00"
            ' Converting a midnight Date to text gives the date alone, in the current culture.
            StartDT_Text.Text = Now.AddHours(-2).Date
            EndTime_DropDownList.SelectedValue = Now.AddHours(1).Hour & ":00"
            EndDT_Text.Text = Now.AddHours(1).Date

            FillNodeList()
            Session("SortField") = "NodeID"
            Session("SortType") = "ASC"
        End If

        ' This runs on every request, so the grid is requeried before any control handler of the
        ' same postback runs.
        Dim nodeListIsValid As Boolean = IsNodeIdListValid()

        If (Not nodeListIsValid) Then
            Me.GridGroupingControl_WFMTable.DataSource = Nothing
            Me.GridGroupingControl_WFMTable.DataBind()
            Exit Sub

        End If

        Update(CType(Session("SortField"), String), CType(Session("SortType"), String))
    End Sub

    Protected Sub Export_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Export_Button.Click
        globalObject.Log("Enter Export_Button_Click()", _
                      "TALVITRAWebApp", ModuleName)

        Dim currentContext As HttpContext
        Dim count As Integer
        Dim x1 As Integer
        Dim x2 As Integer
        Dim dt As DataTable

        Dim commandLine As System.Text.StringBuilder

        Try

            ' Re-runs the query so DataSource holds a fresh table; if nothing was bound, dt is
            ' Nothing and the column count below throws into the general Catch.
            Update(CType(Session("SortField"), String), CType(Session("SortType"), String))

            dt = CType(GridGroupingControl_WFMTable.DataSource, DataTable)

            currentContext = HttpContext.Current
            currentContext.Response.Clear()

            count = dt.Columns.Count
            commandLine = New System.Text.StringBuilder
            For x1 = 0 To count - 1

                commandLine.Append(dt.Columns(x1).ToString() + vbTab)
            Next

            ' Only the header text is renamed; the rows keep the column order of the SELECT.
            commandLine.Replace("Reading1", "LSCurrent")
            commandLine.Replace("Reading2", "HSCurrent")
            commandLine.Replace("Reading5", "Temperature")
            commandLine.Replace("Reading4", "DoorSwitch")
            currentContext.Response.Write(commandLine.ToString())
            currentContext.Response.Write(Environment.NewLine)

            For Each drow As DataRow In dt.Rows
                For x2 = 0 To count - 1

                    ' Each value has its semicolons removed and is followed by a tab, so each line
                    ' ends with a trailing tab.
                    currentContext.Response.Write(drow(x2).ToString().Replace(";", String.Empty) + vbTab)
                Next

                currentContext.Response.Write(Environment.NewLine)
            Next

            currentContext.Response.ContentType = "text/csv"
            currentContext.Response.AppendHeader("Content-Disposition", "attachment; filename=TableHistory_WFM.xls")
            ' Flush sends the written text, and SuppressContent keeps the page's own markup out of
            ' the download.
            currentContext.Response.Flush() : currentContext.Response.SuppressContent = True
            currentContext.Response.End()

        Catch ex As System.Threading.ThreadAbortException
            ' Response.End ends the request with this exception.
        Catch ex As Exception
            globalObject.WriteToEventLog(ex.Message, EventLogEntryType.Error)
            ErrorDisplay_Label.Text = globalObject.Error_Message

            globalObject.Log(ex.Message, _
                           "TALVITRAWebApp", ModuleName)


        End Try

        ' Reached only when the Try ends without the abort; ThreadAbortException is raised again
        ' at the end of its Catch.
        globalObject.Log("Exit Export_Button_Click()", _
                        "TALVITRAWebApp", ModuleName)
    End Sub

    ''' <summary>
    ''' Index 0 is the "Select" placeholder, and AllNodes_CheckBox_CheckedChanged relies on real
    ''' nodes starting at index 1.
    ''' </summary>
    Private Sub FillNodeList()
        StartNodeID_DropDownList.Items.Clear()
        StartNodeID_DropDownList.Items.Add("Select")

        Dim dt As DataTable
        Dim i As Integer
        Dim strSQL As String = ""
        Dim node As String = ""

        strSQL = "SELECT distinct [DeviceID],[description],[NodeID] FROM [dbo].[Nodesettings] where DeviceDetail='WFM'"


        Try

            dt = globalObject.GetDBSelectResult(strSQL, DataType)

            For i = 0 To dt.Rows.Count - 1

                ' Only rows whose DeviceID equals their NodeID are listed, as "id-description";
                ' the handlers take the text before the first '-' as the ID.
                If (dt.Rows(i).Item(0) = dt.Rows(i).Item(2)) Then

                    node = dt.Rows(i).Item(0) & "-" & dt.Rows(i).Item(1)
                    StartNodeID_DropDownList.Items.Add(node)

                End If

            Next

        Catch ex As Exception
            globalObject.WriteToEventLog(ex.Message, EventLogEntryType.Error)
            ErrorDisplay_Label.Text = globalObject.Error_Message

            globalObject.Log(ex.Message, _
                           "TALVITRAWebApp", "Table.aspx.vb")

        End Try

    End Sub

    ''' <summary>
    ''' An empty override removes the check that server controls render inside a server form.
    ''' </summary>
    Public Overrides Sub VerifyRenderingInServerForm(ByVal control As Control)
    End Sub
    ''' <summary>
    ''' Appends the ID part of the selected item with no duplicate check, unlike
    ''' StartNodeID_DropDownList_SelectedIndexChanged.
    ''' </summary>
    Protected Sub AddNode_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AddNode_Button.Click

        If Not SelectedNodeID_TextBox.Text = "" Then

            SelectedNodeID_TextBox.Text = SelectedNodeID_TextBox.Text & "," & StartNodeID_DropDownList.Text.Split("-"c)(0)

        Else
            SelectedNodeID_TextBox.Text = StartNodeID_DropDownList.Text.Split("-"c)(0)

        End If

    End Sub

    ''' <summary>
    ''' Checking builds the list from every real item: items Select, "3-A" and "5-B" give "3,5".
    ''' With fewer than two items it exits before Update, leaving the list empty. Unchecking clears
    ''' the list, and Update then unbinds the grid.
    ''' </summary>
    Protected Sub AllNodes_CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles AllNodes_CheckBox.CheckedChanged

        globalObject.Log("Enter AllNodes_CheckBox_CheckedChanged()", _
                        "TALVITRAWebApp", ModuleName)

        If (AllNodes_CheckBox.Checked()) Then

            Dim count As Integer

            SelectedNodeID_TextBox.Text = ""

            Dim tempNodeId As String = ""
            If (StartNodeID_DropDownList.Items.Count < 2) Then
                Exit Sub
            End If
            tempNodeId = StartNodeID_DropDownList.Items(1).Text.Split("-"c)(0)

            For count = 2 To StartNodeID_DropDownList.Items.Count - 1
                tempNodeId = tempNodeId & "," & StartNodeID_DropDownList.Items(count).Text.Split("-"c)(0)
            Next
            SelectedNodeID_TextBox.Text = tempNodeId
        Else
            SelectedNodeID_TextBox.Text = ""
        End If


        Update("", "")
        globalObject.Log("Exit AllNodes_CheckBox_CheckedChanged()", _
                        "TALVITRAWebApp", ModuleName)
    End Sub


    ''' <summary>
    ''' The clicked item's text is a number of days; the new start date is the end date minus that
    ''' many days, so 7 with the end on a Friday puts the start on the previous Friday. Non-numeric
    ''' text throws in CType and ends in the Catch.
    ''' </summary>
    Protected Sub Menu1_MenuItemClick(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.MenuEventArgs) Handles Menu1.MenuItemClick
        Try
            Dim EndDT As DateTime
            Dim EndDT_Text1 As String
            Dim StartDT_Text1 As String
            Dim StartDT As DateTime


            Dim offset As Integer = 0

            If Not e.Item.Text = "" Then
                offset = CType(e.Item.Text, Integer)
            End If

            Dim cultureStr As String = If(Request.UserLanguages Is Nothing, "", Request.UserLanguages(0))

            StartDT_Text1 = StartDT_Text.Text
            EndDT_Text1 = EndDT_Text.Text

            If cultureStr.Contains("-") Then
                StartDT = DateTime.Parse(StartDT_Text1, New CultureInfo(cultureStr))
            Else
                StartDT = DateTime.Parse(StartDT_Text1)
            End If

            Dim sqStartDT As String = StartDT.ToString(New CultureInfo("en-US"))

            If cultureStr.Contains("-") Then
                EndDT = DateTime.Parse(EndDT_Text1, New CultureInfo(cultureStr))
            Else
                EndDT = DateTime.Parse(EndDT_Text1)
            End If

            ' Only the date text changes; the start time drop-down keeps its value.
            StartDT_Text.Text = EndDT.AddDays(-offset)


            ' This compares the new start with the end. If the new start is after the end, it is
            ' shown but not queried.
            If (EndDT.AddDays(-offset).CompareTo(EndDT) = 1) Then
                Exit Sub
            End If

            ' Page_Load has already run once this request; calling it again requeries with the new
            ' start date.
            Page_Load(sender, e)
        Catch ex As Exception

            ErrorDisplay_Label.Text = globalObject.Error_Message

            globalObject.Log(ex.Message, _
           "TALVITRAWebApp", ModuleName)


        End Try

    End Sub


    Protected Sub StartNodeID_DropDownList_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles StartNodeID_DropDownList.SelectedIndexChanged

        ' The placeholder item carries no node ID.
        If (StartNodeID_DropDownList.Text = "Select") Then
            Exit Sub
        End If

        'add nodeID to nodeID list only if it is not already on the list
        If Not SelectedNodeID_TextBox.Text = "" Then

            ' Matching is exact text comparison of the list pieces, so " 5" and "5" count as
            ' different.
            If (Array.IndexOf(SelectedNodeID_TextBox.Text.Split(","c), StartNodeID_DropDownList.Text.Split("-"c)(0)) >= 0) Then
                Exit Sub
            Else
                SelectedNodeID_TextBox.Text = SelectedNodeID_TextBox.Text & "," & StartNodeID_DropDownList.Text.Split("-"c)(0)
            End If
        Else
            SelectedNodeID_TextBox.Text = StartNodeID_DropDownList.Text.Split("-"c)(0)
        End If

        Update("", "")
    End Sub

    Protected Sub StartDT_Text_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles StartDT_Text.TextChanged
        Dim menuItem As MenuItem
        ' Clears every menu selection when the start date is edited by hand.
        For Each menuItem In Menu1.Items
            Try : menuItem.Selected = False : Catch ex As NullReferenceException : End Try ' Mono's Menu throws once it has cleared the selected item
        Next
    End Sub


    ''' <summary>
    ''' Runs before controls load, so the culture set here governs how Page_Load writes default
    ''' dates and how dates without a region culture are parsed.
    ''' </summary>
    Protected Overrides Sub InitializeCulture()
        MyBase.InitializeCulture()
        Dim cultureStr As String = ""
        If Request.UserLanguages IsNot Nothing AndAlso Request.UserLanguages.Length > 0 Then cultureStr = Request.UserLanguages(0)

        If Not cultureStr = "" Then
            ' The first browser language is passed as both arguments.
            Me.globalObject.SetCulture(cultureStr, cultureStr)
        End If
    End Sub

    Protected Sub GridGroupingControl_WFMTable_QueryCellStyleInfo(ByVal sender As Object, ByVal e As Syncfusion.Web.UI.WebControls.Grid.Grouping.GridTableCellStyleInfoEventArgs) Handles GridGroupingControl_WFMTable.QueryCellStyleInfo

        ' Only cells of this table cell type are right-aligned; marking the event handled ends
        ' style lookup for them.
        If e.TableCellIdentity.TableCellType = CType(12, GridTableCellType) Then

            e.Style.HorizontalAlignment = Syncfusion.Windows.Forms.Grid.GridHorizontalAlignment.Right
            e.Handled = True

        End If

    End Sub
    Protected Sub StartCalendar_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs) Handles StartCalendar.SelectionChanged
        ' The date is written in the short form of the current culture, like the default text set
        ' in Page_Load. Update parses it in the browser culture.
        StartDT_Text.Text = StartCalendar.SelectedDate.ToShortDateString()
        StartCalendar.Visible = False
    End Sub
    ''' <summary>
    ''' Toggles the start calendar; StartCalendar_SelectionChanged hides it again once a date is
    ''' picked.
    ''' </summary>
    Protected Sub StartCalendarImageBtn_Click(ByVal sender As Object, ByVal e As EventArgs)

        If StartCalendar.Visible Then

            StartCalendar.Visible = False
        Else
            StartCalendar.Visible = True
        End If

    End Sub
    ''' <summary>
    ''' Writes the short date in the current culture, like the start calendar, so Update parses both
    ''' ends the same way.
    ''' </summary>
    Protected Sub EndCalendar_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs) Handles EndCalendar.SelectionChanged
        EndDT_Text.Text = EndCalendar.SelectedDate.ToShortDateString()
        EndCalendar.Visible = False
    End Sub

    Protected Sub EndCalendarImageBtn_Click(ByVal sender As Object, ByVal e As EventArgs)

        If EndCalendar.Visible Then

            EndCalendar.Visible = False
        Else
            EndCalendar.Visible = True
        End If

    End Sub

End Class
