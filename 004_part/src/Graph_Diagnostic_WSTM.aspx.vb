' Draws a Syncfusion line chart of per-device readings over a chosen date and hour window, for the
' devices whose IDs are collected as a comma-separated list in SelectedNodeID_TextBox. Every load
' restyles the chart (InitializeControlSettings, then UpdateChartUserSettings), empties it
' (ClearAllGraph) and, while UpdateGraph is True, rebuilds it in AddNode. AddNode parses the
' window with the browser's culture and orders the IDs through NodeOrderlist. It then fetches all
' rows in one GetDataForGraph_WSTM call and splits them per device with a DataView filter. GetData
' turns each device's rows into an X/Y table bound by a ChartOversizedDataBindModel. Event
' handlers change control state and then call Page_Load again, and a query string with CR=1
' replots for the device list, site and dates it carries.
Imports System.Configuration.ConfigurationManager
Imports System.Web.Configuration
Imports System.Drawing.Color
Imports System.Drawing
Imports System.Data.SqlClient
Imports Syncfusion.Windows.Forms.Chart
Imports Syncfusion.Web.UI.WebControls.Chart
Imports Syncfusion
Imports Syncfusion.Shared
Imports Syncfusion.Web
Imports Syncfusion.Drawing
Imports System.Text
Imports System.Web.UI
Imports System.Linq
Imports System.Globalization
Imports System.Web

''' <summary>
'''This class is for the WSTM Node Packet Graph
''' </summary>
Partial Class Graph_Diagnostic_WSTM
    Inherits System.Web.UI.Page

#Region "Members"
    '***Adding the global object into this module, So that the global methods can be accessed directly by the global object name***
    Private globalObject As New CGlobal
    ''' <summary>
    ''' Each request creates a new page instance, so this starts True and Page_Load plots on every
    ''' load; only Menu1_MenuItemClick sets it False before calling Page_Load again.
    ''' </summary>
    Private UpdateGraph As Boolean = True
    ''' <summary>
    ''' Passed as the source name to every Log call on this page.
    ''' </summary>
    Private Const ModuleName As String = "Graph_Diagnostic_WSTM"
    ''' <summary>
    ''' If the TALVITRADataConnectionString entry is missing, reading ConnectionString throws when the
    ''' page is constructed.
    ''' </summary>
    Private ConnectionString As String = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
#End Region

#Region "Methods"

#Region "Events"
    ''' <summary>
    ''' Page_Load
    ''' </summary> 
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        globalObject.Log("Enter Page_Load()", "TALVITRAWebApp", ModuleName)

        ''Clear the error message
        ErrorDisplay_Label.Text = ""


        ' Defaults are set only on the first request; on postbacks the dates, hours and node list
        ' keep the values held in view state.
        If Not Page.IsPostBack Then

            'Takes the calendar as an outside html  form for better cross browser support
            'Hiding calendar
            StartCalendar.Visible = False
            EndCalendar.Visible = False

            'Setting default selected start time in dropdown to suit the times when the graphs are plotted
            StartTime_DropDownList.SelectedValue = Now.AddHours(-2).Hour & ":00"
            ' A Date with no time part is turned into a short date string in the current culture,
            ' which InitializeCulture set from the browser.
            StartDT_Text.Text = Now.AddHours(-2).Date

            EndTime_DropDownList.SelectedValue = Now.AddHours(1).Hour & ":00"
            EndDT_Text.Text = Now.AddHours(1).Date
            'Populating the dropdownlist(combobox)
            FillNodeList()

            'Setting default export type
            Chart1.AutoTempFileCleanUp = True
            Chart1.OutputFormat = Syncfusion.Web.UI.ImageProviderOutputFormat.Png

        End If

        'Initializing the chart and series settings
        InitializeControlSettings()

        ' Clear all graph series
        ClearAllGraph()

        ' The date text and hour value are joined as "<short date> 12:00", and AddNode parses that
        ' string back with the browser culture.
        Dim StartDate As String = StartDT_Text.Text & " " & StartTime_DropDownList.SelectedValue
        Dim EndDate As String = EndDT_Text.Text & " " & EndTime_DropDownList.SelectedValue


        ' Menu1_MenuItemClick is the only place that turns this off, and it does so when the new
        ' start falls after the end.
        If (UpdateGraph) Then
            ' Create graph according to user selected values
            AddNode(StartDate, EndDate)
        End If


        'Clear the text in the graph when there are no series plotted
        If (Chart1.Series.Count = 0) Then
            ' With nothing plotted, the legend text is emptied and the legend hidden so the chart
            ' shows no stale entries.
            Chart1.Legend.Text = ""
            Chart1.Legend.Visible = False
        End If

        ' Code to create the graph image from Query String

        Dim SiteID As String = Context.Request.QueryString("SID")
        Dim NodeID As String = Context.Request.QueryString("NID")
        Dim FilePath As String = Context.Request.QueryString("FP")
        Dim StartDate1 As String = Context.Request.QueryString("SD")
        Dim EndDate1 As String = Context.Request.QueryString("ED")

        ' QueryString returns Nothing for an absent key, and in VB Nothing = "" is True, so
        ' missing keys also get these defaults.
        If (NodeID = "") Then
            ' An absent NID becomes the text "1-255", which CreateImage puts in the node text box
            ' for GetNodeList to read.
            NodeID = "1-255"
        End If

        If (SiteID = "") Then
            SiteID = "0"
        End If

        If (StartDate1 = "") Then
            ' Without SD and ED, the window runs from midnight a day ago to midnight today,
            ' written as culture-formatted date strings.
            StartDate1 = Now.AddDays(-1).Date
        End If
        If (EndDate1 = "") Then
            EndDate1 = Now.Date
        End If

        Dim create As String = Context.Request.QueryString("CR")
        ' Only CR=1 starts this path, and it runs after the normal plot above, so its series
        ' replace whatever that plot added.
        If (create = "1") Then
            CreateImage(SiteID, NodeID, FilePath, StartDate1, EndDate1)
        End If


    End Sub

    ''' <summary>
    ''' Hook the Load Complete event (Personalization)
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Sub Page_LoadComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LoadComplete
        globalObject.Log("Enter Page_LoadComplete()", "TALVITRAWebApp", ModuleName)

    End Sub
    ' Removing Graph from Chart1
    Protected Sub Remove_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Remove_Button.Click
        globalObject.Log("Enter Remove_Button_Click()", "TALVITRAWebApp", ModuleName)
        ' Zoom and series are cleared for this response only; the node text box keeps its IDs, so
        ' the next postback's Page_Load plots them again.
        ResetGraph()
        Chart1.Series.Clear()

        'Clear the text in the graph when there are no series plotted
        If (Chart1.Series.Count = 0) Then
            Chart1.Legend.Text = ""
            Chart1.Legend.Visible = False
        End If

        globalObject.Log("Exit Remove_Button_Click()", "TALVITRAWebApp", ModuleName)
    End Sub

    ' Adding Node Group
    Protected Sub Add_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Add_Button.Click
        UpdateGraph = True
        globalObject.Log("Enter Add_Button_Click()", "TALVITRAWebApp", ModuleName)
        globalObject.Log("Exit Add_Button_Click()", "TALVITRAWebApp", ModuleName)
    End Sub

    'Clear all series from chart
    Private Sub ClearAllGraph()
        ' The bound is read once before the loop, so removing index 0 that many times empties the
        ' collection; with three series, three passes each drop the current first one.
        For index As Integer = 0 To Chart1.Series.Count - 1
            Chart1.Series.RemoveAt(0)
        Next
    End Sub


    Protected Sub AutoScale_CheckBox_CheckedChanged(sender As Object, e As EventArgs) Handles AutoScale_CheckBox.CheckedChanged
        globalObject.Log("Enter AutoScale_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)
        If (AutoScale_CheckBox.Checked) Then

            '***Grey out or disable Max and Min boxes if AutoScale is ticked. 
            '***Because if the AutoScale is Ticked if nost needed to enter Max and Min manually 

            Max_TextBox.Enabled = False
            Min_TextBox.Enabled = False

        Else

            '***If AutoScale is not ticked and the graph requires to be re=ploted manually - Max and Min boxes needs to be enabled

            Max_TextBox.Enabled = True
            Min_TextBox.Enabled = True

        End If
        UpdateGraph = True
        ' Page_Load already ran earlier in this request, because load comes before postback
        ' events; calling it again clears the series and rebuilds them with the new Max and Min
        ' state.
        Page_Load(sender, e)
        globalObject.Log("Exit AutoScale_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)
    End Sub

    'In case of all nodes Checkbox is checked, populate all node IDs in nodeID text box
    Protected Sub AllNodes_CheckBox_CheckedChanged(sender As Object, e As EventArgs) Handles AllNodes_CheckBox.CheckedChanged
        globalObject.Log("Enter AllNodes_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)
        If (AllNodes_CheckBox.Checked) Then

            ' The box is cleared first so checking the box replaces any hand-picked list instead
            ' of appending to it.
            SelectedNodeID_TextBox.Text = ""
            Dim i As Integer
            Dim strNodeIDList As String = ""
            ' Index 0 holds the "Select" placeholder that FillNodeList adds, so fewer than two
            ' items means no devices were loaded and the box is left empty.
            If StartNodeID_DropDownList.Items.Count < 2 Then
                Exit Sub
            End If

            ' Items read "ID-name", so the text before the first hyphen is the ID; items "12-Pump"
            ' and "15-Fan" give "12,15".
            strNodeIDList = StartNodeID_DropDownList.Items.Item(1).Text.Split("-"c)(0)
            For i = 2 To StartNodeID_DropDownList.Items.Count - 1

                strNodeIDList = strNodeIDList + "," + StartNodeID_DropDownList.Items.Item(i).Text.Split(CChar("-"))(0)

            Next
            SelectedNodeID_TextBox.Text = strNodeIDList

        Else
            SelectedNodeID_TextBox.Text = ""
        End If
        globalObject.Log("Exit AllNodes_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)
    End Sub

    ''' <summary>
    ''' Reset the Graph zoom to original value
    ''' </summary>
    Protected Sub ResetZoom_Button_Click(sender As Object, e As EventArgs) Handles ResetZoom_Button.Click
        ' The flag is already True by default; the zoom factors go back to 1 before Page_Load
        ' replots, so the new chart opens unzoomed.
        UpdateGraph = True
        Chart1.ZoomOutIncrement = 1
        Chart1.PrimaryXAxis.ZoomFactor = 1
        Chart1.PrimaryYAxis.ZoomFactor = 1
        Page_Load(sender, e)
        
    End Sub

    ' Reset Zoom value and Graph display
    Private Sub ResetGraph()
        ' Setting both axis zoom factors to 1 returns the view to the full axis range.
        Chart1.ZoomOutIncrement = 1
        Chart1.PrimaryXAxis.ZoomFactor = 1
        Chart1.PrimaryYAxis.ZoomFactor = 1
    End Sub


    ' on button click, selected node ID is added to the node ID list
    Protected Sub AddNode_Button_Click(sender As Object, e As EventArgs) Handles AddNode_Button.Click

        If (SelectedNodeID_TextBox.Text <> "") Then

            ' Unlike the drop-down handler, this appends the selected ID without checking whether
            ' the list already holds it.
            SelectedNodeID_TextBox.Text = SelectedNodeID_TextBox.Text + "," + StartNodeID_DropDownList.Text.Split(CChar("-"))(0)

        Else

            SelectedNodeID_TextBox.Text = StartNodeID_DropDownList.Text.Split(CChar("-"))(0)

        End If

    End Sub

    ' tooptips display event
    Protected Sub Tooltip_CheckBox_CheckedChanged(sender As Object, e As EventArgs) Handles Tooltip_CheckBox.CheckedChanged
        globalObject.Log("Enter Tooltip_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)
        globalObject.Log("Exit Tooltip_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)

    End Sub

    Protected Sub YAXISZOOM_CheckBox_CheckedChanged(sender As Object, e As EventArgs) Handles YAXISZOOM_CheckBox.CheckedChanged
        globalObject.Log("Enter YAXISZOOM_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)
        'YAXISZOOM_CheckBox changed event
        globalObject.Log("Exit YAXISZOOM_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)
    End Sub


    ''' <summary>
    ''' The clicked menu item's text is a day count, and the new start is set to the end date minus
    ''' that many days before the chart is rebuilt.
    ''' </summary>
    Protected Sub Menu1_MenuItemClick(sender As Object, e As System.Web.UI.WebControls.MenuEventArgs) Handles Menu1.MenuItemClick
        Try
            UpdateGraph = True

            Dim DT, DT1 As DateTime
            Dim EndDate, StartDate As String
            Dim Days As Integer = 0

            If (e.Item.Text <> "") Then

                ' CInt throws on text that is not a number, and the Catch below then shows the
                ' page's error message.
                Days = CInt(e.Item.Text)
            End If
            ' Request.UserLanguages lists the browser's Accept-Language tags, and the first one,
            ' such as "en-GB", is used.
            Dim UserCulture1 As String = If(Request.UserLanguages IsNot Nothing AndAlso Request.UserLanguages.Length > 0, Request.UserLanguages(0), "") 'gets the user language
            StartDate = StartDT_Text.Text
            EndDate = EndDT_Text.Text

            ' Only a tag with a region part such as "de-DE" is used as a parse culture; a neutral
            ' tag such as "de", or none, falls back to the current thread culture.
            If (UserCulture1.Contains("-")) Then
                DT = DateTime.Parse(StartDate, New CultureInfo(UserCulture1))
            Else
                DT = DateTime.Parse(StartDate)
            End If

            Dim sDate As String
            'Updating date format to use the argument culture info
            sDate = DT.ToString(New CultureInfo("en-US"))

            If (UserCulture1.Contains("-")) Then
                DT1 = DateTime.Parse(EndDate, New CultureInfo(UserCulture1))
            Else
                DT1 = DateTime.Parse(EndDate)
            End If

            ' An item text of "7" with end date D puts D minus seven days in the start box,
            ' written as a culture-formatted date.
            StartDT_Text.Text = DT1.AddDays(-Days)


            ' The graph is suppressed only when the new start is after the end.
            If (DT1.AddDays(-Days).CompareTo(DT1) = 1) Then
                UpdateGraph = False
            End If

            ' Rebuilds the chart from the updated start box; if UpdateGraph is False, the series
            ' stay cleared.
            Page_Load(sender, e)

        Catch ex As Exception
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)

        End Try
    End Sub

    ''' <summary>
    ''' Formats horizontal axis labels from the X values of the series that holds the most points.
    ''' </summary>
    Protected Sub Chart1_ChartFormatAxisLabel(sender As Object, e As Syncfusion.Windows.Forms.Chart.ChartFormatAxisLabelEventArgs) Handles Chart1.ChartFormatAxisLabel
        Dim index As Integer
        Dim xVal As DateTime
        Dim model As ChartImportData.ChartOversizedDataBindModel
        If e.AxisOrientation = Syncfusion.Windows.Forms.Chart.ChartOrientation.Horizontal Then
            If Chart1.Series.Count = 0 Then
                Return
            End If
            Dim seriesCount As Integer = Chart1.Series.Count
            Dim maxPointCnt As Integer = 0
            Dim indexMaxData As Integer = 0
            ' The series with the most points is picked, and on a tie the first such series wins.
            For i As Integer = 0 To seriesCount - 1
                If Chart1.Series(i).Points.Count > maxPointCnt Then
                    maxPointCnt = Chart1.Series(i).Points.Count
                    indexMaxData = i
                End If
            Next
            model = TryCast(Chart1.Series(indexMaxData).SeriesModel, ChartImportData.ChartOversizedDataBindModel)
            ' Series that are not bound through ChartOversizedDataBindModel give no X data here,
            ' so the chart keeps its own label.
            If model Is Nothing Then
                Return
            End If
            ' The axis value is truncated to use as a row index; with a value of 45000.5 and a
            ' 300-row model, the index 45000 is out of range, so the value itself is read as an
            ' OLE date.
            index = CInt(Fix(e.Value))
            xVal = DateTime.FromOADate(e.Value)
            If index < model.Count Then
                Dim indexXval As DateTime = CDate(model.GetXData(CInt(Fix(e.Value))))
                e.Label = GetFormattedLabelText(indexXval)
            Else
                e.Label = GetFormattedLabelText(xVal)
            End If
            ' Setting Handled makes the chart use e.Label instead of its own text.
            e.Handled = True
        End If
    End Sub

    ' on selection change, selected nodeID is added to the node ID list
    Protected Sub StartNodeID_DropDownList_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles StartNodeID_DropDownList.SelectedIndexChanged

        ' The "Select" placeholder item adds nothing to the list.
        If StartNodeID_DropDownList.Text = "Select" Then


        Else
            If SelectedNodeID_TextBox.Text <> "" Then

                'Provide fix to add Start to the list only once
                If SelectedNodeID_TextBox.Text.Split(","c).Contains(StartNodeID_DropDownList.Text.Split(CChar("-"))(0)) Then

                Else
                    SelectedNodeID_TextBox.Text = SelectedNodeID_TextBox.Text + "," + StartNodeID_DropDownList.Text.Split(CChar("-"))(0)
                End If
            Else

                SelectedNodeID_TextBox.Text = StartNodeID_DropDownList.Text.Split(CChar("-"))(0)

            End If
        End If


    End Sub


    Protected Sub StartDT_Text_TextChanged(sender As Object, e As EventArgs) Handles StartDT_Text.TextChanged
        ' Typing a start date by hand clears the selection of every Menu1 item, so no day-count
        ' item stays marked as chosen.
        For Each menuItem As System.Web.UI.WebControls.MenuItem In Menu1.Items
            Try : menuItem.Selected = False : Catch ex As NullReferenceException : End Try ' Mono's Menu throws once it has cleared the selected item
        Next
    End Sub

    ''' <summary>
    ''' Runs before the controls load their values, so the culture chosen here governs every CDate,
    ''' Date-to-string conversion and ToShortDateString on the page.
    ''' </summary>
    Protected Overrides Sub InitializeCulture()
        MyBase.InitializeCulture()

        Dim userCulture As String = ""
        If Request.UserLanguages IsNot Nothing AndAlso Request.UserLanguages.Length > 0 Then
            userCulture = If(Request.UserLanguages Is Nothing, "", Request.UserLanguages(0)) 'gets the user language
        End If

        ' With no browser language the call is skipped and the culture stays at its default;
        ' otherwise the same tag, such as "fr-FR", is passed for both arguments.
        If userCulture <> "" Then

            globalObject.SetCulture(userCulture, userCulture)

        End If


    End Sub

    Protected Sub StartCalendar_SelectionChanged(sender As Object, e As EventArgs) Handles StartCalendar.SelectionChanged
        ' The calendar writes a short date in the current culture, set from the browser.
        StartDT_Text.Text = StartCalendar.SelectedDate.ToShortDateString()
        StartCalendar.Visible = False
    End Sub

    Protected Sub StartCalendarImageBtn_Click(sender As Object, e As EventArgs)
        ' Each click flips the start calendar between shown and hidden.
        If (StartCalendar.Visible = True) Then
            StartCalendar.Visible = False
        Else
            StartCalendar.Visible = True
        End If
    End Sub

    Protected Sub EndCalendar_SelectionChanged(sender As Object, e As EventArgs) Handles EndCalendar.SelectionChanged
        ' Only a date is written; the end hour comes from EndTime_DropDownList when Page_Load
        ' builds the end string.
        EndDT_Text.Text = EndCalendar.SelectedDate.ToShortDateString()
        EndCalendar.Visible = False
    End Sub

    Protected Sub EndCalendarImageBtn_Click(sender As Object, e As EventArgs)
        If (EndCalendar.Visible = True) Then
            EndCalendar.Visible = False
        Else
            EndCalendar.Visible = True
        End If
    End Sub
#End Region

#Region "Functions"

    'Initializing the chart and series settings
    Private Sub InitializeControlSettings()
        ' Applies the fixed look of the chart and then the user's options; Page_Load calls it on
        ' every request before the series are rebuilt.
        Chart1.BackInterior = New Syncfusion.Drawing.BrushInfo(GradientStyle.Vertical, White, White)
        Chart1.ChartArea.BackInterior = New Syncfusion.Drawing.BrushInfo(GradientStyle.Vertical, Transparent, Transparent)
        Chart1.ChartInterior = New Syncfusion.Drawing.BrushInfo(GradientStyle.Vertical, Color.White, Color.White)
        Chart1.LegendPosition = ChartDock.Bottom
        ' Twenty-three colours are listed, and the Custom palette on the next assignment makes the
        ' chart draw series in them.
        Chart1.CustomPalette = New Color() {Color.SandyBrown, _
         Color.Red, _
         Color.BlueViolet, _
         Color.Green, _
         Color.LightPink, _
         Color.MediumBlue, _
         Color.Black, _
         Color.Brown, _
         Color.BurlyWood, _
         Color.CadetBlue, _
         Color.Chocolate, _
         Color.Coral, _
         Color.MediumOrchid, _
         Color.Crimson, _
         Color.LightSlateGray, _
         Color.MediumOrchid, _
         Color.PeachPuff, _
         Color.LimeGreen, _
         Color.Moccasin, _
         Color.Orange, _
         Color.Chartreuse, _
         Color.YellowGreen, _
         Color.Turquoise}
        Chart1.Palette = ChartColorPalette.Custom
        Chart1.BorderAppearance.SkinStyle = ChartBorderSkinStyle.Emboss
        Chart1.PrimaryXAxis.GridLineType.ForeColor = Color.LightGray
        Chart1.PrimaryYAxis.GridLineType.ForeColor = Color.LightGray
        Chart1.PrimaryXAxis.TickColor = Color.OrangeRed
        Chart1.PrimaryXAxis.TickSize = New Size(3, 5)
        Chart1.PrimaryXAxis.SmallTickSize = New Size(2, 2)
        Chart1.PrimaryXAxis.LabelAlignment = StringAlignment.Near
        Chart1.PrimaryXAxis.LabelIntersectAction = ChartLabelIntersectAction.None
        Chart1.PrimaryXAxis.LabelRotate = True
        ' With LabelRotate on, an angle of 270 turns the date-time labels upright so long labels
        ' do not overlap.
        Chart1.PrimaryXAxis.LabelRotateAngle = 270
        Chart1.PrimaryXAxis.Font = New Font("Arial", 9, FontStyle.Bold)
        Chart1.PrimaryXAxis.DrawGrid = True
        Chart1.PrimaryXAxis.GridLineType.BackColor = Transparent
        Chart1.PrimaryXAxis.GridLineType.ForeColor = Color.LightGray
        Chart1.PrimaryXAxis.GridLineType.Width = 1
        Chart1.EnableXZooming = True
        Chart1.PrimaryXAxis.HidePartialLabels = True
        ErrorDisplay_Label.Text = ""
        ' This must run after the styling above, since it reads the check boxes and date boxes
        ' that override parts of it.
        UpdateChartUserSettings()
    End Sub

    ''' <summary>
    ''' Update chart based on user selected check boxes and text boxes
    ''' </summary>
    Private Sub UpdateChartUserSettings()
        ' This section is used to update the chart layout based on what the user has selected in the EMS page
        Try

            'The properties AllowMultipleSelection, EnableYZooming, EnableXZooming, EnablePointSelection and EnableSelection
            'must be true before we can select or zoom into a point in the chart.

            'Mag_checkbox - YAXIS ZooM
            If (YAXISZOOM_CheckBox.Checked) Then
                Chart1.EnableYZooming = True
            Else
                Chart1.EnableYZooming = False
            End If

            ' Legend_checkbox
            If (Legend_CheckBox.Checked) Then
                Chart1.Legend.Visible = True
                Chart1.Legend.RepresentationType = ChartLegendRepresentationType.PointsAndSeries
                Chart1.Legend.ShowSymbol = True
            Else
                Chart1.Legend.Visible = False
            End If

            'Clear the text in the graph when there are no series plotted
            If (Chart1.Series.Count = 0) Then
                Chart1.Legend.Text = ""
            End If


            'This is to set the chart X-AXIS to datetime datatype, so that chart labels can be of the format "dd:mmm yyy

            Chart1.PrimaryXAxis.ValueType = ChartValueType.DateTime

            'Computing the chart extent and setting it based on user selected start date and end date.
            Dim StartDate As DateTime = CDate(StartDT_Text.Text)
            Dim EndDate As DateTime = CDate(EndDT_Text.Text)

            Dim dStartDate As Double = StartDate.AddSeconds(0).ToOADate
            Dim dEndDate As Double = EndDate.AddSeconds(0).ToOADate
            ' A one-day window spans 1.0 in OLE date units, so the interval is 0.1 days, which is
            ' 2.4 hours between major ticks.
            Dim inteval As Double = (dEndDate - dStartDate) / 10
            Chart1.PrimaryXAxis.Range = New Syncfusion.Windows.Forms.Chart.MinMaxInfo(dStartDate, dEndDate, inteval)
            If (Tooltip_CheckBox.Checked) Then
                ' Region calculation is switched on together with tooltips and switched off with
                ' them.
                Chart1.CalcRegions = True
                Chart1.ShowToolTips = True
            Else
                Chart1.CalcRegions = False
                Chart1.ShowToolTips = False
            End If

            ' Log_checkbox
            If (Log_CheckBox.Checked) Then
                ' Only the checked case is set here; GetData also drops zero readings when this
                ' box is ticked, because a log scale cannot place zero.
                Chart1.PrimaryYAxis.ValueType = ChartValueType.Logarithmic
            End If
            'Graph Title
            Chart1.Text = "WSTM Node Packet Graph"
            Chart1.PrimaryXAxis.Title = "Timestamp"
            Chart1.PrimaryYAxis.Title = "WSTM NodeID"


        Catch ex As System.Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
            Return

        End Try

    End Sub


    ''' <summary>
    ''' Replaces the page's dates and node list with the query-string values and replots them
    ''' through the same AddNode path that the form uses.
    ''' </summary>
    Private Sub CreateImage(ByVal SiteID As String, ByVal NodeID As String, ByVal FilePath As String, ByVal StartDate As String, ByVal EndDate As String)
        ' Clear all graph series

        ClearAllGraph()

        'Setting the start date
        StartDT_Text.Text = StartDate


        'Setting the end date
        EndDT_Text.Text = EndDate


        SelectedNodeID_TextBox.Text = NodeID
        ' Create graph according to user selected values

        AddNode(StartDate, EndDate)


        Dim ImageName As String
        ImageName = FilePath + "\NodeReading_" + SiteID + "_" + NodeID + ".png"

    End Sub
    ''' <summary>
    ''' An empty node list leaves the chart as it is; otherwise all series are rebuilt inside one
    ''' BeginUpdate/EndUpdate pair.
    ''' </summary>
    Private Sub AddNode(ByVal StartDate As String, ByVal EndDate As String)

        If (SelectedNodeID_TextBox.Text = "") Then

        Else
            ' EndUpdate sits in the Finally block, so the series collection leaves update mode
            ' even when a step below throws.
            Chart1.Series.BeginUpdate()
            Chart1.Series.Clear()

            Dim UserCulture1 As String
            Dim StDate As DateTime
            Dim EndDT As DateTime

            Try
                UserCulture1 = If(Request.UserLanguages IsNot Nothing AndAlso Request.UserLanguages.Length > 0, Request.UserLanguages(0), "") 'gets the user language

                If (UserCulture1.Contains("-")) Then
                    StDate = DateTime.Parse(StartDate, New CultureInfo(UserCulture1))
                Else
                    StDate = DateTime.Parse(StartDate)
                End If


                ' The times are re-written in the en-US month/day/year form for the SQL parameters
                ' in NodeOrderlist and GetDataForGraph_WSTM, whatever the browser culture.
                Dim sDatetime As String = StDate.ToString(New CultureInfo("en-US"))

                If (UserCulture1.Contains("-")) Then
                    EndDT = DateTime.Parse(EndDate, New CultureInfo(UserCulture1))
                Else
                    EndDT = DateTime.Parse(EndDate)
                End If
                Dim edDatetime As String = EndDT.ToString(New CultureInfo("en-US"))


                ' create graph for only selected nodes
                'Getting the table for the given Node ID
                Dim GraphTitle As String = ""
                Dim TotalRowCount As Integer = 0
                Dim NodeIDList As List(Of Integer) = globalObject.GetNodeList(SelectedNodeID_TextBox.Text)
                ' NodeOrderlist returns the IDs that have readings in the window, ordered by
                ' descending ID, so series are added in that order.
                Dim intNodeID_list As List(Of Integer) = NodeOrderlist(NodeIDList, sDatetime, edDatetime)
                Dim NodeData As DataTable
                Dim tempDict As Dictionary(Of DateTime, Double) = New Dictionary(Of DateTime, Double)()
                Dim firstNodeID As String = ""

                Dim count1 As Integer = 0
                Dim count As Integer = 0
                Dim NodeIdList_int As Integer = 0
                Dim tempCount As Integer
                Dim tempStr As String
                Dim str As New StringBuilder
                Dim filteredData As DataTable
                Dim dataFilter As DataView

                ' The ordered IDs are joined into a comma list such as "15,12" so all devices are
                ' fetched in one call.
                For count = 0 To intNodeID_list.Count - 1
                    If count <> 0 Then
                        str.Append(",")
                        str.Append(intNodeID_list(count))
                    Else
                        str.Append(intNodeID_list(count))
                    End If
                Next
                NodeData = globalObject.GetDataForGraph_WSTM(str.ToString(), sDatetime, edDatetime, "")

                For count = 0 To intNodeID_list.Count - 1

                    NodeIdList_int = intNodeID_list(count)
                    tempStr = ""
                    tempCount = 0
                    ' The same DefaultView is reused, and each pass replaces its RowFilter;
                    ' ToTable copies only the rows matching the current device.
                    dataFilter = NodeData.DefaultView

                    ' For device 15 the filter is "DeviceID=15".
                    dataFilter.RowFilter = "DeviceID=" & NodeIdList_int

                    filteredData = dataFilter.ToTable()

                    TotalRowCount = filteredData.Rows.Count

                    ' A device with no rows in the window gets no series.
                    If TotalRowCount = 0 Then
                        Continue For
                    End If
                    ' StDate.ToString() uses the current culture, and GetData converts the string
                    ' back with that same culture, so the selected hours survive the round trip.
                    ' tempStr comes back holding the column-4 text of the last row kept.
                    Dim modelDataTable = GetData(NodeIdList_int, StDate.ToString(), EndDT.ToString(), tempStr, filteredData)

                    ' The series name is the device ID, a hyphen and that text, such as
                    ' "15-Boiler"; series_PrepareStyle splits the name on the hyphen to get the ID
                    ' back.
                    tempStr = NodeIdList_int & "-" & tempStr
                    ' A name already on the chart is skipped, so an ID listed twice plots once.
                    If ContainsSeries(tempStr) > -1 Then

                        Continue For
                    End If

                    Dim series As New ChartSeries(tempStr, ChartSeriesType.Line)
                    ' The model reads the "X" and "Y" columns that GetData created.
                    Dim model As New ChartImportData.ChartOversizedDataBindModel(Chart1, modelDataTable, "X", "Y")
                    ' Called once per series; every call applies the same Y range settings, so the
                    ' last call decides the axis.
                    InitChartBasedOnModel(model)
                    series.SeriesModel = model

                    ' PrepareStyle is raised per point and builds that point's tooltip text.
                    AddHandler series.PrepareStyle, AddressOf series_PrepareStyle
                    Chart1.Series.Add(series)
                    AddHandler Chart1.ChartFormatAxisLabel, AddressOf Chart1_ChartFormatAxisLabel

                    series.Style.Symbol.Size = New Size(3, 3)
                    series.Style.Symbol.Shape = ChartSymbolShape.Circle
                    series.Style.Symbol.ResetColor()
                    ' Symbols and their borders take the series' own colour, so the markers match
                    ' the line.
                    series.Style.Symbol.Color = series.BackColor

                    series.Style.DisplayText = False
                    series.Style.Symbol.Border.Color = series.BackColor
                    If Tooltip_CheckBox.Checked = True Then
                        ' series_PrepareStyle replaces this format with "{2}" and sets each
                        ' point's tooltip text itself.
                        series.PointsToolTipFormat = "{1}{2}"
                    End If
                Next

            Catch ex As Exception

                globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName) 
                ErrorDisplay_Label.Text = globalObject.Error_Message

            Finally
                Chart1.Series.EndUpdate()
            End Try
        End If
    End Sub

    Private Sub InitChartBasedOnModel(model As ChartImportData.ChartOversizedDataBindModel)

        Try

            ' Auto lets the chart fit the Y axis to the data; otherwise the axis uses the typed
            ' Min and Max values.
            If AutoScale_CheckBox.Checked Then
                Chart1.PrimaryYAxis.RangeType = ChartAxisRangeType.Auto
            Else
                Chart1.PrimaryYAxis.RangeType = ChartAxisRangeType.Set
                ' The interval is a tenth of the span from Min to Max. For example, Min 0 and Max 500 give
                ' steps of 50. Empty or non-numeric boxes make CDbl throw, and the error is shown
                ' in the label.
                Chart1.PrimaryYAxis.Range = New Syncfusion.Windows.Forms.Chart.MinMaxInfo(CDbl(Min_TextBox.Text), CDbl(Max_TextBox.Text), (CDbl(Max_TextBox.Text) - CDbl(Min_TextBox.Text)) / 10)
            End If
        Catch ex As Exception

            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message

        End Try
    End Sub

    ''' <summary>
    ''' Builds the X/Y table for one device from its filtered rows and sets the X axis range to the
    ''' exact selected window. SeriesName is returned by reference.
    ''' </summary>
    Private Function GetData(ByVal NodeID As Integer, ByVal StartDate As String, ByVal EndDate As String, ByRef SeriesName As String, Node_DataTable As DataTable) As DataTable
        Try


            ' The strings convert with the current thread culture, which InitializeCulture sets.
            ' AddNode passes the parsed start and end times here, so the range keeps the
            ' selected hours.
            Dim StDate As DateTime = StartDate
            Dim EndDT As DateTime = EndDate

            'Create data table for Node Data
            Dim myDataTable As New DataTable()

            ' Declare variables for DataColumn and DataRow objects.
            Dim myDataColumn As DataColumn

            ' Create new DataColumn with DataType and 
            ' ColumnName and add to DataTable.    
            myDataColumn = New DataColumn("X", GetType(System.DateTime))
            myDataTable.Columns.Add(myDataColumn)

            ' Create second column.
            myDataTable.Columns.Add(New DataColumn("Y"))

            Dim tempDict As Dictionary(Of DateTime, Double) = New Dictionary(Of DateTime, Double)()

            Dim rowCount As Integer = Node_DataTable.Rows.Count


            Dim PacketCount As Double = 0
            Dim NewRow As DataRow
            For i As Integer = 0 To Node_DataTable.Rows.Count - 1
                ' With the log box ticked, rows whose column-5 value is zero are left out because
                ' a log axis cannot show them.
                If Log_CheckBox.Checked AndAlso Node_DataTable.Rows(i)(5) = 0 Then
                    Continue For
                End If

                ' Overwritten on every kept row, so it ends as the last kept row's column-4 text,
                ' or stays empty when every row was skipped.
                SeriesName = CStr(Node_DataTable.Rows(i)(4))
                ' Column 0 holds the reading time and column 5 the plotted value.
                Dim CurrentDT As DateTime = CDate(Node_DataTable.Rows(i)(0))
                PacketCount = CDbl(Node_DataTable.Rows(i)(5))
                NewRow = myDataTable.NewRow()
                NewRow(0) = CurrentDT
                NewRow(1) = PacketCount
                myDataTable.Rows.Add(NewRow)

            Next

            ' This replaces the date-only X range from UpdateChartUserSettings with the hour-exact
            ' window. A 12:00 to 15:00 window spans 0.125 days, giving an interval of 0.0125 days,
            ' or 18 minutes.
            Chart1.PrimaryXAxis.RangeType = ChartAxisRangeType.Set
            '*** Get the interval to be divided in x and y axis
            Dim StDT As DateTime = StartDate
            Dim EndDT1 As DateTime = EndDate

            'Computing the chart extent and setting it based on user selected start date and end date.
            Dim dStartDate As Double = StDT.AddSeconds(0).ToOADate()
            Dim dEndDate As Double = EndDT1.AddSeconds(0).ToOADate()
            Dim inteval As Double = (dEndDate - dStartDate) / 10
            Chart1.PrimaryXAxis.Range = New Syncfusion.Windows.Forms.Chart.MinMaxInfo(dStartDate, dEndDate, inteval)

            Return myDataTable

        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message

            ' On error the message is logged and shown, and Nothing is returned in place of a
            ' table.
            Return Nothing
        End Try

    End Function

    Private Sub series_PrepareStyle(sender As Object, args As ChartPrepareStyleInfoEventArgs)
        Try
            Dim series As ChartSeries = TryCast(sender, ChartSeries)
            ' DirectCast is used because AddNode attaches this handler only to series bound to a
            ' ChartOversizedDataBindModel.
            Dim model As ChartImportData.ChartOversizedDataBindModel = DirectCast(series.SeriesModel, ChartImportData.ChartOversizedDataBindModel)
            series.PointsToolTipFormat = "{2}"
            If args IsNot Nothing Then
                Dim yVals As Double()
                ' args.Index is the point's row in the model, so the X time and Y value come from
                ' the same row.
                Dim xVals As DateTime = CDate(model.GetXData(args.Index))
                yVals = model.GetY(args.Index)
                Dim yVal As Double = yVals(0)
                ' For series "15-Boiler" and a value of 41.6, the tooltip reads "15", then the
                ' formatted time followed by ";", then "42" on separate lines, since F0 rounds to
                ' a whole number.
                args.Style.ToolTip = series.Text.Split("-"c)(0) & "<br/>" & GetFormattedLabelText(xVals) & ";<br/>" & yVal.ToString("F0")
            End If
            ' Handled tells the chart to keep the style changes made here.
            args.Handled = True
        Catch ex As Exception

            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub

    ''' <summary>
    ''' Both the axis labels and the point tooltips go through this method, so this single spot sets
    ''' how times are written. DateTime.ToString() uses the current culture's general format.
    ''' </summary>
    Private Function GetFormattedLabelText(ByVal dtX As DateTime) As String
        ' Change tooltip string based requirement
        Dim result As String = dtX.ToString()
        Return result
    End Function

    ''' <summary>
    ''' Returns the IDs, ordered by descending device ID, of devices that have a reading in the
    ''' window; the time strings are bound as query parameters.
    ''' </summary>
    Private Function NodeOrderlist(ByVal NodeIDListCol As List(Of Integer), ByVal stDatetime As String, ByVal edDatetime As String) As List(Of Integer)
        Dim i As Integer = 0
        Dim builderVal As New StringBuilder()
        For i = 0 To NodeIDListCol.Count - 1
            builderVal.Append(NodeIDListCol(i))
            If (i < NodeIDListCol.Count - 1) Then
                builderVal.Append(",")
            End If
        Next

        Dim strSQL As String = ""
        Dim ReturnNodeIDList As New List(Of Integer)
        ' With zero or one ID there is nothing to order, and the list comes back without a query.
        If NodeIDListCol.Count <= 1 Then
            ReturnNodeIDList = NodeIDListCol
            Return ReturnNodeIDList
        End If
        ' The inner query finds each device's latest timestamp in the window, and the join keeps
        ' that device's row at that time. Devices without a reading in the window drop out, and a
        ' device with two rows at its latest time appears twice.
        strSQL = "select" & vbTab & "re.DeviceID, re.timestamp, re.InletTemp" +
                    " from    dbo.WSTMReadings_EngValue re Join ( SELECT" & vbTab & "DeviceID, MAX([timestamp]) AS [timestamp] FROM dbo.WSTMReadings_EngValue where timestamp between @StartDate" +
                " and @EndDate Group BY DeviceID ) reMax" +
                " ON re.DeviceID = reMax.DeviceID AND re.timestamp = reMax.timestamp" +
                " where" & vbTab & "re.DeviceID in (" + builderVal.ToString() + ") " +
                " order by re.DeviceID DESC "
        Try

            Using connection As New SqlConnection(ConnectionString)
                connection.Open()
                Dim command As New SqlCommand(strSQL, connection)
                command.Parameters.AddWithValue("@StartDate", stDatetime)
                command.Parameters.AddWithValue("@EndDate", edDatetime)
                Dim reader As SqlDataReader = command.ExecuteReader()

                ' If no listed device has a reading in the window, the original list is returned
                ' in its original order.
                If Not reader.HasRows Then Return NodeIDListCol

                While reader.Read()
                    ReturnNodeIDList.Add(CInt(reader(0)))
                End While
                connection.Close()

            End Using

        Catch ex As Exception
            Dim obj As New CGlobal
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)

        End Try

        ' After an exception the list holds only the IDs read before it, possibly none, so AddNode
        ' then plots fewer series or none.
        Return ReturnNodeIDList
    End Function

    ''' <summary>
    ''' Counts one device's rows between the two time strings, returning 0 when the query fails or
    ''' returns no row.
    ''' </summary>
    Private Function GetTotalRowCount(ByVal NodeID As Integer, ByVal STDatetime As String, ByVal EndDatetime As String) As Integer
        Dim TotalRowCount As Integer = 0
        Dim builderVal As New StringBuilder()

        Dim strSQL As String = ""
        Dim NodeIDList As New List(Of Integer)
        strSQL = "select count(*) as count from WSTMReadings_EngValue where DeviceID in(" & NodeID & ") and timestamp between @StartDate and @EndDate"
        Try
            Using connection As New SqlConnection(ConnectionString)
                connection.Open()
                Dim command As New SqlCommand(strSQL, connection)
                command.Parameters.AddWithValue("@StartDate", STDatetime)
                command.Parameters.AddWithValue("@EndDate", EndDatetime)
                Dim reader As SqlDataReader = command.ExecuteReader()
                If Not reader.HasRows Then Return 0
                TotalRowCount = 0
                ' count(*) yields a single row, so the loop reads that one value.
                While reader.Read()
                    TotalRowCount = CInt(reader(0))
                End While
                connection.Close()

            End Using

        Catch ex As Exception
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)

        End Try

        Return TotalRowCount
    End Function


    'Populating the dropdownlist(combobox) and setting the default value in the NodeID textbox
    Private Sub FillNodeList()
        ' Index 0 is the "Select" placeholder; AllNodes_CheckBox_CheckedChanged starts reading at
        ' index 1 and the drop-down handler ignores "Select".
        StartNodeID_DropDownList.Items.Clear()
        StartNodeID_DropDownList.Items.Add("Select")
        Dim ConnectionString As String = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
        Dim strSQL As String = ""
        Dim NodeID As String = ""
        strSQL = "select di.deviceid, di.name from deviceinfo di "
        Try

            Using connection As New SqlConnection(ConnectionString)
                connection.Open()
                Dim command As New SqlCommand(strSQL, connection)
                Dim reader As SqlDataReader = command.ExecuteReader()
                ' With no devices, the list holds only the placeholder.
                If Not reader.HasRows Then Return

                While reader.Read()
                    ' Items read "ID-name", such as "12-Pump"; handlers keep only the text before
                    ' the first hyphen, so a hyphen inside the name does not change the ID.
                    NodeID = CStr(reader(0) & "-" & reader(1))
                    StartNodeID_DropDownList.Items.Add(NodeID)
                End While

                connection.Close()
            End Using

        Catch ex As Exception
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
    End Sub

    'Check whether series is already present in the chart
    Private Function ContainsSeries(ByVal SeriesName As String) As Integer

        ' Returns the index of the first series whose name matches exactly, or -1 when no series
        ' matches; AddNode only tests the result against -1.
        For i As Integer = 0 To Chart1.Series.Count - 1
            If (Chart1.Series(i).Name = SeriesName) Then
                Return i
            End If
        Next
        Return -1
    End Function

#End Region
#End Region

End Class
