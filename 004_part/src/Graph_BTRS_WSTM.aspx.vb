' Draws a web chart of battery, temperature, sequence and RSSI readings for a comma-separated list
' of node IDs over a chosen date and time window. Each request runs Page_Load, which sets defaults
' on first load, configures the chart and its three extra Y axes, clears the series and, when
' UpdateGraph is set, rebuilds them through AddNode. AddNode calls one routine per checked metric.
' Each routine parses the window, orders the nodes with NodeOrderlist, fetches every node's rows
' in one query, splits them by NodeID and turns each node's rows into an X/Y table through
' GetData. Postback handlers edit the node text box, dates and zoom; some call Page_Load again,
' because the automatic load already ran before the event fired. Fields are rebuilt on every
' request, so state carried between postbacks lives only in the controls.
Imports System.Drawing
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Globalization

Imports Syncfusion.Web.UI.WebControls.Chart
Imports Syncfusion.Windows.Forms.Chart


Public Class Graph_BTRS_WSTM
    Inherits System.Web.UI.Page

#Region " Controls "

    Protected WithEvents WaitingPopup1 As Syncfusion.Web.UI.WebControls.Shared.WaitingPopup
    Protected WithEvents AutoScale_CheckBox As System.Web.UI.WebControls.CheckBox
    Protected WithEvents Label6 As System.Web.UI.WebControls.Label
    Protected WithEvents Min_TextBox As System.Web.UI.WebControls.TextBox
    Protected WithEvents Label3 As System.Web.UI.WebControls.Label
    Protected WithEvents Max_TextBox As System.Web.UI.WebControls.TextBox
    Protected WithEvents YAXISZOOM_CheckBox As System.Web.UI.WebControls.CheckBox
    Protected WithEvents Tooltip_CheckBox As System.Web.UI.WebControls.CheckBox
    Protected WithEvents Log_CheckBox As System.Web.UI.WebControls.CheckBox
    Protected WithEvents Legend_CheckBox As System.Web.UI.WebControls.CheckBox
    Protected WithEvents ResetZoom_Button As System.Web.UI.WebControls.Button
    Protected WithEvents Label4 As System.Web.UI.WebControls.Label
    Protected WithEvents StartDT_Text As System.Web.UI.WebControls.TextBox
    Protected WithEvents StartCalendarImageBtn As System.Web.UI.WebControls.ImageButton
    Protected WithEvents StartCalendar As System.Web.UI.WebControls.Calendar
    Protected WithEvents StartTime_DropDownList As System.Web.UI.WebControls.DropDownList
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents StartNodeID_DropDownList As System.Web.UI.WebControls.DropDownList
    Protected WithEvents Add_Button As System.Web.UI.WebControls.Button
    Protected WithEvents Label5 As System.Web.UI.WebControls.Label
    Protected WithEvents EndDT_Text As System.Web.UI.WebControls.TextBox
    Protected WithEvents EndCalendarImageBtn As System.Web.UI.WebControls.ImageButton
    Protected WithEvents EndCalendar As System.Web.UI.WebControls.Calendar
    Protected WithEvents EndTime_DropDownList As System.Web.UI.WebControls.DropDownList
    Protected WithEvents AllNodes_CheckBox As System.Web.UI.WebControls.CheckBox
    Protected WithEvents SelectedNodeID_TextBox As System.Web.UI.WebControls.TextBox
    Protected WithEvents FilteredTextBoxExtender1 As AjaxControlToolkit.FilteredTextBoxExtender
    Protected WithEvents AddNode_Button As System.Web.UI.WebControls.Button
    Protected WithEvents Remove_Button As System.Web.UI.WebControls.Button
    Protected WithEvents Label7 As System.Web.UI.WebControls.Label
    Protected WithEvents Menu1 As System.Web.UI.WebControls.Menu
    Protected WithEvents Battery_CheckBox As System.Web.UI.WebControls.CheckBox
    Protected WithEvents Temperature_CheckBox As System.Web.UI.WebControls.CheckBox
    Protected WithEvents Sequence_CheckBox As System.Web.UI.WebControls.CheckBox
    Protected WithEvents RSSI_CheckBox As System.Web.UI.WebControls.CheckBox
    Protected WithEvents Button1 As System.Web.UI.WebControls.Button
    Protected WithEvents Panel1 As System.Web.UI.WebControls.Panel
    Protected WithEvents SqlDataSource1 As System.Web.UI.WebControls.SqlDataSource
    Protected WithEvents Chart1 As Syncfusion.Web.UI.WebControls.Chart.ChartWebControl
    Protected WithEvents ErrorDisplay_Label As System.Web.UI.WebControls.Label
    Protected WithEvents UpdatePanel1 As System.Web.UI.UpdatePanel

#End Region

#Region " Variables declaration "

    ''' <summary>
    ''' Shared helper for logging, culture, node-list parsing, database reads and data compression.
    ''' Every method on this page that logs or shows an error message goes through it.
    ''' </summary>
    Dim globalObject As New CGlobal
    ''' <summary>
    ''' Gates the call to AddNode in Page_Load. A new page object is created for each request, so
    ''' the flag starts True every time. Only the menu handler sets it False, and only before
    ''' calling Page_Load again itself.
    ''' </summary>
    Dim UpdateGraph As Boolean = True

    Private Const ModuleName As String = "Graph_BTRS_WSTM.aspx.vb"
    ''' <summary>
    ''' Read once when the page object is constructed. GetData and GetTotalRowCount use it to open
    ''' their own connections.
    ''' </summary>
    Dim ConnectionString As String = System.Configuration.ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
    ''' <summary>
    ''' Extra vertical axes for temperature, sequence and RSSI respectively; battery series stay on
    ''' the primary Y axis. InitializeControlSettings adds each one to the chart only when its
    ''' metric box is checked, and the matching AddNode routine then binds its series to it.
    ''' </summary>
    Dim secYAxis As New ChartAxis(ChartOrientation.Vertical)
    Dim terYAxis As New ChartAxis(ChartOrientation.Vertical)
    Dim fourthYAxis As New ChartAxis(ChartOrientation.Vertical)
    Dim Device_NodeID As New Dictionary(Of Integer, Integer)

#End Region

#Region " Page Event "

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Turns off response caching so each view of the page re-runs the queries instead of
        ' showing a stored chart.
        Response.Cache.SetCacheability(HttpCacheability.NoCache)

        'Resolve security issue
        If User.Identity.IsAuthenticated = False Or User.Identity.Name <> "master" Then
            ' Passes the full current URL as ReturnUrl so the login page can send the user back
            ' here, query string included. Because Or evaluates both sides, the name check also
            ' runs for anonymous users.
            Response.Redirect("login.aspx?ReturnUrl=" & Request.Url.ToString())
        End If

        ' Insert code to initialize the page here.
        globalObject.Log("Enter Page_Load()", "TALVITRAWebApp", ModuleName)
        ' Try the page cache.
        globalObject.SetPageCache(CType(Me, Page))

        ' Clears the error label so it only shows failures from this request.
        ' InitializeControlSettings clears it again later.
        ErrorDisplay_Label.Text = ""

        ' Runs only on the first visit. On postbacks the controls keep their own values, so the
        ' user's chosen window and node list are not overwritten.
        If Not Page.IsPostBack Then
            StartCalendar.Visible = False
            EndCalendar.Visible = False

            ' The default window runs from two whole hours before now to one hour after, using
            ' hour values only. At 14:35 the start is 12:00 and the end 15:00. Just after
            ' midnight, the start date becomes the previous day. The drop-down must hold values in
            ' the form H:00 without a leading zero, because Hour gives 9 rather than 09.
            StartTime_DropDownList.SelectedValue = Now.AddHours(-2).Hour & ":00"
            ' Assigning a Date to Text uses the Visual Basic string conversion. With a midnight
            ' time this writes only the date part, in the current culture.
            StartDT_Text.Text = Now.AddHours(-2).Date

            EndTime_DropDownList.SelectedValue = Now.AddHours(1).Hour & ":00"
            EndDT_Text.Text = Now.AddHours(1).Date

            ' Fills the node drop-down once. Later postbacks rely on the items being kept with the
            ' control.
            FillNodeList()

            ' Makes the chart remove its temporary image files itself and render them as PNG.
            Chart1.AutoTempFileCleanUp = True
            Chart1.OutputFormat = Syncfusion.Web.UI.ImageProviderOutputFormat.PNG

        End If

        'Added codes for setting chart user settings
        InitializeControlSettings()

        Dim STDatetime As String
        Dim EndDatetime As String
        ' Empties the chart before rebuilding. AddNode clears the series again, but clearing here
        ' also leaves the chart empty when UpdateGraph is False.
        Call ClearAllGraph()
        ' Each window end is the date text, a space and the hour value, for example the start date
        ' followed by " 12:00". These strings are parsed again in each AddNode routine.
        STDatetime = StartDT_Text.Text & " " & StartTime_DropDownList.SelectedValue
        EndDatetime = EndDT_Text.Text & " " & EndTime_DropDownList.SelectedValue

        If UpdateGraph Then
            Call AddNode(STDatetime, EndDatetime)
        End If

        ' When no series were added (no node selected, no data, or no metric checked), the legend
        ' is hidden and emptied so no stale entries show.
        If Chart1.Series.Count = 0 Then
            Chart1.Legend.Text = ""
            Chart1.Legend.Visible = False
        End If

        Dim NID As String
        Dim SID As String
        Dim FP As String
        Dim SD As String
        Dim ED As String
        ' Query string parameters used only by CreateImage. Missing values default to node text
        ' "1-255", site "0", a start at yesterday's date and an end at today's date. FP has no
        ' default.
        SID = Me.Context.Request.QueryString("SID")
        NID = Me.Context.Request.QueryString("NID")
        FP = Me.Context.Request.QueryString("FP")
        SD = Me.Context.Request.QueryString("SD")
        ED = Me.Context.Request.QueryString("ED")

        If NID = "" Then
            NID = "1-255"
        End If
        If SID = "" Then
            SID = "0"
        End If
        If SD = "" Then
            SD = Now.AddDays(-1).Date
        End If
        If ED = "" Then
            ED = Now.Date
        End If

        Dim IsCreateRequest As String = Me.Context.Request.QueryString("CR")
        ' Runs after the normal build, so a create request ends up with the series built from the
        ' query string values, not from the form.
        If IsCreateRequest = "1" Then
            Call CreateImage(SID, NID, FP, SD, ED)
        End If

    End Sub

#End Region

#Region " Initialization "

    ''' <summary>
    ''' Sets the chart's colours, palette and X axis styling, then sets up the three extra Y axes
    ''' with a fixed 0 to 120 range and a step of 20. InitChartBasedOnModel later replaces that
    ''' range when auto scale is off. Each axis is added to the chart only when its metric box is
    ''' checked and it is not already present. The method ends by applying the user's check-box
    ''' options through UpdateChartUserSettings.
    ''' </summary>
    Private Sub InitializeControlSettings()

        Chart1.BackInterior = New Syncfusion.Drawing.BrushInfo(Syncfusion.Drawing.GradientStyle.Vertical, Color.White, Color.White)
        Chart1.ChartArea.BackInterior = New Syncfusion.Drawing.BrushInfo(Syncfusion.Drawing.GradientStyle.Vertical, Color.Transparent, Color.Transparent)
        Chart1.ChartInterior = New Syncfusion.Drawing.BrushInfo(Syncfusion.Drawing.GradientStyle.Vertical, Color.White, Color.White)
        Chart1.LegendPosition = Syncfusion.Windows.Forms.Chart.ChartDock.Right
        ' Series take colours from this list in the order they are added. AddNode adds
        ' temperature, then battery, sequence and RSSI, so the colours follow that order per node.
        Chart1.CustomPalette = New Color() {Color.SandyBrown, Color.Red, Color.BlueViolet, Color.Green, Color.LightPink, Color.MediumBlue, Color.Black, Color.Brown, Color.BurlyWood, Color.CadetBlue, Color.Chocolate, Color.Coral, Color.MediumOrchid, Color.Crimson, Color.LightSlateGray, Color.MediumOrchid, Color.PeachPuff, Color.LimeGreen, Color.Moccasin, Color.Orange, Color.Chartreuse, Color.YellowGreen, Color.Turquoise}
        Chart1.Palette = Syncfusion.Windows.Forms.Chart.ChartColorPalette.Custom

        Chart1.BorderAppearance.SkinStyle = Syncfusion.Windows.Forms.Chart.ChartBorderSkinStyle.Raised

        Chart1.PrimaryXAxis.GridLineType.ForeColor = System.Drawing.Color.LightGray
        Chart1.PrimaryYAxis.GridLineType.ForeColor = System.Drawing.Color.LightGray

        Chart1.PrimaryXAxis.TickColor = Color.OrangeRed
        Chart1.PrimaryXAxis.TickSize = New Size(3, 5)
        Chart1.PrimaryXAxis.SmallTickSize = New Size(2, 2)

        Chart1.PrimaryXAxis.LabelAlignment = StringAlignment.Near
        Chart1.PrimaryXAxis.LabelIntersectAction = Syncfusion.Windows.Forms.Chart.ChartLabelIntersectAction.None
        Chart1.PrimaryXAxis.LabelRotate = True
        ' A 270 degree rotation sets the timestamp labels vertically. Labels that cross are left
        ' as they are, because the intersect action is None.
        Chart1.PrimaryXAxis.LabelRotateAngle = 270

        Chart1.PrimaryXAxis.Font = New Font("Arial", 9, FontStyle.Bold)

        Chart1.PrimaryXAxis.DrawGrid = True
        Chart1.PrimaryXAxis.GridLineType.BackColor = Color.Transparent
        Chart1.PrimaryXAxis.GridLineType.ForeColor = Color.LightGray
        Chart1.PrimaryXAxis.GridLineType.Width = 1

        ' Lets users zoom the time axis. Y zooming depends on a check box and is set in
        ' UpdateChartUserSettings.
        Chart1.EnableXZooming = True
        Chart1.PrimaryXAxis.HidePartialLabels = True

        ErrorDisplay_Label.Text = ""

        ' The three extra axes share the same setup: a grid, a default range of 0 to 120 in steps
        ' of 20, trimmed overlapping labels and light grey grid lines. All sit on the same side as
        ' the primary axis.
        secYAxis.DrawGrid = True

        'Second Y axis
        secYAxis.Range = New MinMaxInfo(0, 120, 20)
        secYAxis.HidePartialLabels = True
        secYAxis.OpposedPosition = False

        'Label customization
        '---------------------------------
        secYAxis.LabelIntersectAction = Syncfusion.Windows.Forms.Chart.ChartLabelIntersectAction.Trim
        secYAxis.ValueType = Syncfusion.Windows.Forms.Chart.ChartValueType.Double
        secYAxis.Orientation = Syncfusion.Windows.Forms.Chart.ChartOrientation.Vertical
        secYAxis.GridLineType.ForeColor = Color.LightGray
        '---------------------------------
        If Temperature_CheckBox.Checked = True AndAlso Not Chart1.Axes.Contains(secYAxis) Then
            ' The Contains test stops the same axis object from being added twice if this method
            ' runs more than once in a request, which happens when a handler calls Page_Load
            ' again.
            Chart1.Axes.Add(secYAxis)
        End If

        ' The Y axes are laid out side by side, so each metric keeps its own scale instead of
        ' being drawn over the others.
        Chart1.ChartArea.YAxesLayoutMode = Syncfusion.Windows.Forms.Chart.ChartAxesLayoutMode.SideBySide
        secYAxis.Title = "Temperature(Raw Data)"

        terYAxis.DrawGrid = True

        'Third Y axis
        terYAxis.Range = New MinMaxInfo(0, 120, 20)
        terYAxis.HidePartialLabels = True
        terYAxis.OpposedPosition = False

        'Label customization
        '---------------------------------
        terYAxis.LabelIntersectAction = Syncfusion.Windows.Forms.Chart.ChartLabelIntersectAction.Trim
        terYAxis.ValueType = Syncfusion.Windows.Forms.Chart.ChartValueType.Double
        terYAxis.Orientation = Syncfusion.Windows.Forms.Chart.ChartOrientation.Vertical
        terYAxis.GridLineType.ForeColor = Color.LightGray
        '---------------------------------
        If Sequence_CheckBox.Checked = True AndAlso Not Chart1.Axes.Contains(terYAxis) Then
            Chart1.Axes.Add(terYAxis)
        End If

        Chart1.ChartArea.YAxesLayoutMode = Syncfusion.Windows.Forms.Chart.ChartAxesLayoutMode.SideBySide
        terYAxis.Title = "Sequence"

        fourthYAxis.DrawGrid = True

        'Fourth Y axis
        fourthYAxis.Range = New MinMaxInfo(0, 120, 20)
        fourthYAxis.HidePartialLabels = True
        fourthYAxis.OpposedPosition = False

        'Label customization
        '---------------------------------
        fourthYAxis.LabelIntersectAction = Syncfusion.Windows.Forms.Chart.ChartLabelIntersectAction.Trim
        fourthYAxis.ValueType = Syncfusion.Windows.Forms.Chart.ChartValueType.Double
        fourthYAxis.Orientation = Syncfusion.Windows.Forms.Chart.ChartOrientation.Vertical
        fourthYAxis.GridLineType.ForeColor = Color.LightGray
        '---------------------------------
        If RSSI_CheckBox.Checked = True AndAlso Not Chart1.Axes.Contains(fourthYAxis) Then
            Chart1.Axes.Add(fourthYAxis)
        End If

        Chart1.ChartArea.YAxesLayoutMode = Syncfusion.Windows.Forms.Chart.ChartAxesLayoutMode.SideBySide
        fourthYAxis.Title = "RSSI"

        ' Non-indexed mode places points at their real X values, which here are OLE Automation
        ' date numbers. The X range set from the date boxes therefore lines up with the readings.
        Chart1.Indexed = False

        UpdateChartUserSettings()

    End Sub

    ''' <summary>
    ''' Applies the zoom, legend, tooltip and logarithmic check boxes to the chart. It sets the time
    ''' axis from the two date text boxes only; the hour drop-downs are ignored here. Any failure,
    ''' such as unparseable date text, is logged and shown in the error label, and the remaining
    ''' settings are skipped.
    ''' </summary>
    Private Sub UpdateChartUserSettings()

        Try

            Dim rangeMax As Double
            Dim rangeMin As Double
            Dim minTick As Double

            If YAXISZOOM_CheckBox.Checked Then
                Chart1.EnableYZooming = True
            Else
                Chart1.EnableYZooming = False
            End If

            If Legend_CheckBox.Checked Then
                Chart1.Legend.Visible = True
                Chart1.Legend.RepresentationType = ChartLegendRepresentationType.Custom
                Chart1.Legend.ShowSymbol = True
            Else
                Chart1.Legend.Visible = False
            End If

            If Chart1.Series.Count = 0 Then
                Chart1.Legend.Text = ""
            End If

            Chart1.PrimaryXAxis.ValueType = ChartValueType.DateTime

            ' CDate parses in the current thread culture, which InitializeCulture sets from the
            ' browser's first language. The time part is midnight, because the boxes hold only
            ' dates.
            Dim STDatetime As Date = CDate(StartDT_Text.Text)
            Dim EndDatetime As Date = CDate(EndDT_Text.Text)
            rangeMin = STDatetime.AddSeconds(0).ToOADate
            rangeMax = EndDatetime.AddSeconds(0).ToOADate
            ' The range is in OLE Automation days. Start and end dates one day apart give min and
            ' max 1.0 apart and a tick step of 0.1, about 2.4 hours. GetData sets this range again
            ' for each series it builds.
            minTick = (rangeMax - rangeMin) / 10
            Chart1.PrimaryXAxis.Range = New MinMaxInfo(rangeMin, rangeMax, minTick)

            If Tooltip_CheckBox.Checked Then
                ' Tooltips need region calculation turned on, so both flags are switched together.
                Chart1.CalcRegions = True
                Chart1.ShowToolTips = True
            Else
                Chart1.CalcRegions = False
                Chart1.ShowToolTips = False
            End If

            If Log_CheckBox.Checked Then
                ' Only the battery (primary) and temperature axes become logarithmic; the sequence
                ' and RSSI axes keep their Double type. GetData drops zero values whenever this
                ' box is checked, because zero has no logarithm.
                Chart1.PrimaryYAxis.ValueType = ChartValueType.Logarithmic
                secYAxis.ValueType = ChartValueType.Logarithmic
            End If
            Chart1.Text = "WSTM Node Battery/Temperature/Sequence/RSSI Status Graph"
            Chart1.PrimaryXAxis.Title = "Timestamp"
            Chart1.PrimaryYAxis.Title = "Battery(Raw Data)"

        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            'Error message display for user
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the chart for a request made through the query string. It writes the given dates
    ''' and node text into the form controls, so the AddNode routines and GetData read the same
    ''' values, then draws every checked metric for that window. The node text goes through the same
    ''' parsing as text typed by a user.
    ''' </summary>
    Private Sub CreateImage(ByVal SiteID As String, ByVal NodeID As String, ByVal FilePath As String, ByVal StartDate As String, ByVal EndDate As String)
        Dim FileName As String
        Dim STDatetime As String
        Dim EndDatetime As String

        Call ClearAllGraph()
        StartDT_Text.Text = StartDate
        EndDT_Text.Text = EndDate

        SelectedNodeID_TextBox.Text = NodeID
        STDatetime = StartDate
        EndDatetime = EndDate
        Call AddNode(STDatetime, EndDatetime)
        ' With the defaults and a path value FP, this composes FP\NodeReading_0_1-255.png.
        FileName = FilePath & "\NodeReading_" & SiteID & "_" & NodeID & ".png"
    End Sub

#End Region

#Region " Add Node "

    ''' <summary>
    ''' Entry point for rebuilding series. With an empty node box nothing is drawn. Otherwise it
    ''' clears the series and runs the routine for each checked metric in a fixed order:
    ''' temperature, battery, sequence, RSSI. Each routine runs its own queries and handles its own
    ''' errors, so one failing metric does not stop the others.
    ''' </summary>
    Private Sub AddNode(ByVal StartDate As String, ByVal EndDate As String)

        Try

            If SelectedNodeID_TextBox.Text = "" Then Exit Sub

            ' Set the graph data source.
            Chart1.Series.Clear()

            If Temperature_CheckBox.Checked = True Then
                Call AddNode_Temperature(StartDate, EndDate)
            End If
            If Battery_CheckBox.Checked = True Then
                Call AddNode_Battery(StartDate, EndDate)
            End If
            If Sequence_CheckBox.Checked = True Then
                Call AddNode_Sequence(StartDate, EndDate)
            End If
            If RSSI_CheckBox.Checked = True Then
                Call AddNode_RSSI(StartDate, EndDate)
            End If

        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            'Error message display for user
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try

    End Sub

    ''' <summary>
    ''' Builds one temperature line per node that has readings in the window, bound to the second Y
    ''' axis. It parses the window, orders the nodes, fetches all nodes' rows with one call, filters
    ''' them per node, converts them through GetData, wraps the table in an oversized data model and
    ''' adds the series. Nodes without rows, and names already on the chart, are skipped.
    ''' </summary>
    Private Sub AddNode_Temperature(ByVal StartDate As String, ByVal EndDate As String)

        If SelectedNodeID_TextBox.Text = "" Then Exit Sub

        ' Paired with EndUpdate on each exit after this point: the no-data return, the normal end
        ' and the catch block. The early return above happens before BeginUpdate, so it needs no
        ' pair.
        Chart1.Series.BeginUpdate()

        Try
            Dim STDatetime As Date
            Dim OrderSTCDT As String
            ' A browser language with a region part, such as en-GB, is used to read the date text.
            ' Otherwise the current culture is used. The parsed value is then written in en-US
            ' form for the database calls, so a day-first entry 03/04 becomes month-first 4/3 in
            ' the query string. An unknown culture name throws into the catch below.
            If Request.UserLanguages IsNot Nothing AndAlso Request.UserLanguages(0).Contains("-") Then
                STDatetime = DateTime.Parse(StartDate, New System.Globalization.CultureInfo(Request.UserLanguages(0)))
            Else
                STDatetime = DateTime.Parse(StartDate)
            End If
            OrderSTCDT = STDatetime.ToString(New System.Globalization.CultureInfo("en-US"))

            Dim EndDatetime As Date
            Dim OrderEDDT As String
            If Request.UserLanguages IsNot Nothing AndAlso Request.UserLanguages(0).Contains("-") Then
                EndDatetime = DateTime.Parse(EndDate, New System.Globalization.CultureInfo(Request.UserLanguages(0)))
            Else
                EndDatetime = DateTime.Parse(EndDate)
            End If
            OrderEDDT = EndDatetime.ToString(New System.Globalization.CultureInfo("en-US"))

            Dim errMsg As String = ""
            Dim totalRowCount As Integer = 0

            ' GetNodeList turns the comma-separated box text into IDs. NodeOrderlist can reorder
            ' them, leave out nodes without readings in the window, or repeat a node.
            Dim NodeIDList As List(Of Integer) = globalObject.GetNodeList(SelectedNodeID_TextBox.Text)
            Dim OredrNodeIDList As List(Of Integer) = NodeOrderlist(NodeIDList, OrderSTCDT, OrderEDDT)

            Dim i As Integer = 0
            Dim j As Integer = 0
            Dim DeviceID As Integer = 0
            Dim NodeID As Integer = 0
            Dim CompressDataDic As New Dictionary(Of DateTime, Double)
            Dim SeriesName7 As String = ""
            Dim sbNodesInput7 As New StringBuilder
            ' Joins the ordered IDs with commas and no spaces: 3, 1, 7 gives "3,1,7".
            For i = 0 To OredrNodeIDList.Count - 1
                If i <> 0 Then
                    sbNodesInput7.Append(",")
                    sbNodesInput7.Append(OredrNodeIDList(i))
                Else
                    sbNodesInput7.Append(OredrNodeIDList(i))
                End If
            Next

            ' Fetches all nodes' rows in one query. GetData reads column 0 as the timestamp,
            ' columns 1 to 4 as battery, temperature, sequence and RSSI, and column 5 as the name
            ' part of the series. A NodeID column is used for filtering.
            Dim dtAll = globalObject.GetDataForGraph_WSTM_BTRS(sbNodesInput7.ToString, OrderSTCDT, OrderEDDT)
            Dim TotalRowCountForWhileLoop As Integer

            'no data for the graph.
            If dtAll.Rows.Count = 0 Then
                Chart1.Series.EndUpdate()
                Exit Sub
            End If

            For j = 0 To OredrNodeIDList.Count - 1
                NodeID = OredrNodeIDList(j)
                DeviceID = NodeID
                Dim SeriesName As String = ""

                ' The table's shared default view gets a new filter for each node, and ToTable
                ' copies only that node's rows. Later code therefore works on a separate table,
                ' not on the view.
                Dim dv As DataView = dtAll.DefaultView
                dv.RowFilter = "NodeID=" & DeviceID
                Dim Node_DataTable As DataTable = dv.ToTable()
                TotalRowCountForWhileLoop = Node_DataTable.Rows.Count
                If TotalRowCountForWhileLoop = 0 Then
                    Continue For
                End If

                ' Unlike the other three metrics, this passes the combined date-and-time strings.
                ' When temperature is the only metric checked, GetData sets the time axis from the
                ' chosen hours rather than from midnight. Any metric that runs afterwards resets
                ' it from the date boxes.
                Dim SeriesDataTable As DataTable = GetData(DeviceID, StartDate, EndDate, SeriesName, "TEMPERATURE", TotalRowCountForWhileLoop, Node_DataTable)
                ' GetData sets SeriesName ByRef from column 5 of the node's last row. Node 7 with
                ' the name part Pump gives "7-Pump_Temperature". The tooltip handler later takes
                ' the text before the first hyphen, the node ID.
                SeriesName = NodeID & "-" & SeriesName & "_Temperature"

                ' A node can appear twice in the list, through repeated box entries or repeated
                ' rows from NodeOrderlist. The name check keeps each node's series from being
                ' added twice.
                If ContainsSeries(SeriesName) > -1 Then
                    Continue For
                End If
                Dim ChartSeries As New ChartSeries(SeriesName, ChartSeriesType.Line)

                ' Create the oversized data model.
                Dim model As New ChartImportData.ChartOversizedDataBindModel(Chart1, SeriesDataTable, "X", "Y")
                InitChartBasedOnModel(model)
                ' Associate with the chart series for data-binding.
                ChartSeries.SeriesModel = model

                ' The per-point style handler replaces the tooltip with a node, time and value
                ' text.
                AddHandler ChartSeries.PrepareStyle, New ChartPrepareStyleInfoHandler(AddressOf series_PrepareStyle_Temperature)

                Chart1.Series.Add(ChartSeries)
                ' The formatting handler is also bound by its Handles clause, so it may run
                ' several times per label. Each run computes the same text, so the repeats give
                ' the same label.
                AddHandler Chart1.ChartFormatAxisLabel, AddressOf Chart1_ChartFormatAxisLabel_Temperature

                ' The points are drawn as 3 by 3 circles whose fill and border take the series'
                ' own colour from the palette, and point values are not written on the chart.
                ChartSeries.Style.Symbol.Size = New Size(3, 3)
                ChartSeries.Style.Symbol.Shape = ChartSymbolShape.Circle
                ChartSeries.Style.Symbol.ResetColor()
                ChartSeries.Style.Symbol.Color = ChartSeries.BackColor
                ChartSeries.Style.DisplayText = False
                ChartSeries.Style.Symbol.Border.Color = ChartSeries.BackColor

                If Tooltip_CheckBox.Checked = True Then
                    ' This format applies only when tooltips are on. The style handler then sets
                    ' "{2}" and a custom tooltip for each point.
                    ChartSeries.PointsToolTipFormat = "{1}{2}"
                End If

                ' secYAxis is on the chart only when temperature is checked, which is the same
                ' condition that led to this routine.
                ChartSeries.YAxis = secYAxis

            Next

            Chart1.Series.EndUpdate()

        Catch ex As Exception
            Chart1.Series.EndUpdate()
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            'Error message display for user
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub

    ''' <summary>
    ''' Same steps as the temperature routine, but for battery values (column 1). It passes the date
    ''' text boxes, not the combined date-and-time strings, to GetData. It also sets no Y axis, so
    ''' battery lines stay on the primary Y axis, which is titled for battery.
    ''' </summary>
    Private Sub AddNode_Battery(ByVal StartDate As String, ByVal EndDate As String)

        If SelectedNodeID_TextBox.Text = "" Then Exit Sub

        Chart1.Series.BeginUpdate()

        Try

            Dim STDatetime As Date
            Dim OrderSTCDT As String
            If Request.UserLanguages IsNot Nothing AndAlso Request.UserLanguages(0).Contains("-") Then
                STDatetime = DateTime.Parse(StartDate, New System.Globalization.CultureInfo(Request.UserLanguages(0)))
            Else
                STDatetime = DateTime.Parse(StartDate)
            End If
            OrderSTCDT = STDatetime.ToString(New System.Globalization.CultureInfo("en-US"))

            Dim EndDatetime As Date
            Dim OrderEDDT As String
            If Request.UserLanguages IsNot Nothing AndAlso Request.UserLanguages(0).Contains("-") Then
                EndDatetime = DateTime.Parse(EndDate, New System.Globalization.CultureInfo(Request.UserLanguages(0)))
            Else
                EndDatetime = DateTime.Parse(EndDate)
            End If
            OrderEDDT = EndDatetime.ToString(New System.Globalization.CultureInfo("en-US"))

            Dim errMsg As String = ""
            Dim totalRowCount As Integer = 0

            Dim NodeIDList As List(Of Integer) = globalObject.GetNodeList(SelectedNodeID_TextBox.Text)
            Dim OredrNodeIDList As List(Of Integer) = NodeOrderlist(NodeIDList, OrderSTCDT, OrderEDDT)

            Dim i As Integer = 0
            Dim j As Integer = 0
            Dim DeviceID As Integer = 0
            Dim NodeID As Integer = 0
            Dim CompressDataDic As New Dictionary(Of DateTime, Double)
            Dim SeriesName7 As String = ""
            Dim sbNodesInput7 As New StringBuilder
            For i = 0 To OredrNodeIDList.Count - 1
                If i <> 0 Then
                    sbNodesInput7.Append(",")
                    sbNodesInput7.Append(OredrNodeIDList(i))
                Else
                    sbNodesInput7.Append(OredrNodeIDList(i))
                End If
            Next
            Dim dtAll = globalObject.GetDataForGraph_WSTM_BTRS(sbNodesInput7.ToString, OrderSTCDT, OrderEDDT)
            Dim TotalRowCountForWhileLoop As Integer

            'no data for the graph.
            If dtAll.Rows.Count = 0 Then
                Chart1.Series.EndUpdate()
                Exit Sub
            End If

            For j = 0 To OredrNodeIDList.Count - 1
                NodeID = OredrNodeIDList(j)
                DeviceID = NodeID
                Dim SeriesName As String = ""

                Dim dv As DataView = dtAll.DefaultView
                dv.RowFilter = "NodeID=" & DeviceID
                Dim Node_DataTable As DataTable = dv.ToTable()
                TotalRowCountForWhileLoop = Node_DataTable.Rows.Count
                If TotalRowCountForWhileLoop = 0 Then
                    Continue For
                End If

                ' The date boxes hold dates only, so GetData sets the time axis from midnight to
                ' midnight for this metric.
                Dim SeriesDataTable As DataTable = GetData(DeviceID, StartDT_Text.Text, EndDT_Text.Text, SeriesName, "BATTERY", TotalRowCountForWhileLoop, Node_DataTable)
                SeriesName = NodeID & "-" & SeriesName & "_Battery"

                If ContainsSeries(SeriesName) > -1 Then
                    Continue For
                End If
                Dim ChartSeries As New ChartSeries(SeriesName, ChartSeriesType.Line)

                ' Create the oversized data model.
                Dim model As New ChartImportData.ChartOversizedDataBindModel(Chart1, SeriesDataTable, "X", "Y")
                InitChartBasedOnModel(model)
                ' Associate with the chart series for data-binding.
                ChartSeries.SeriesModel = model

                AddHandler ChartSeries.PrepareStyle, New ChartPrepareStyleInfoHandler(AddressOf series_PrepareStyle_Battery)

                Chart1.Series.Add(ChartSeries)
                AddHandler Chart1.ChartFormatAxisLabel, AddressOf Chart1_ChartFormatAxisLabel_Battery

                ChartSeries.Style.Symbol.Size = New Size(3, 3)
                ChartSeries.Style.Symbol.Shape = ChartSymbolShape.Circle
                ChartSeries.Style.Symbol.ResetColor()
                ChartSeries.Style.Symbol.Color = ChartSeries.BackColor
                ChartSeries.Style.DisplayText = False
                ChartSeries.Style.Symbol.Border.Color = ChartSeries.BackColor

                If Tooltip_CheckBox.Checked = True Then
                    ChartSeries.PointsToolTipFormat = "{1}{2}"
                End If

            Next

            Chart1.Series.EndUpdate()

        Catch ex As Exception
            Chart1.Series.EndUpdate()
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            'Error message display for user
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub

    ''' <summary>
    ''' Same steps as the battery routine, for sequence values (column 3). The lines are bound to
    ''' the third Y axis, which InitializeControlSettings adds when sequence is checked.
    ''' </summary>
    Private Sub AddNode_Sequence(ByVal StartDate As String, ByVal EndDate As String)

        If SelectedNodeID_TextBox.Text = "" Then Exit Sub

        Chart1.Series.BeginUpdate()

        Try

            Dim STDatetime As Date
            Dim OrderSTCDT As String
            If Request.UserLanguages IsNot Nothing AndAlso Request.UserLanguages(0).Contains("-") Then
                STDatetime = DateTime.Parse(StartDate, New System.Globalization.CultureInfo(Request.UserLanguages(0)))
            Else
                STDatetime = DateTime.Parse(StartDate)
            End If
            OrderSTCDT = STDatetime.ToString(New System.Globalization.CultureInfo("en-US"))

            Dim EndDatetime As Date
            Dim OrderEDDT As String
            If Request.UserLanguages IsNot Nothing AndAlso Request.UserLanguages(0).Contains("-") Then
                EndDatetime = DateTime.Parse(EndDate, New System.Globalization.CultureInfo(Request.UserLanguages(0)))
            Else
                EndDatetime = DateTime.Parse(EndDate)
            End If
            OrderEDDT = EndDatetime.ToString(New System.Globalization.CultureInfo("en-US"))

            Dim errMsg As String = ""
            Dim totalRowCount As Integer = 0

            Dim NodeIDList As List(Of Integer) = globalObject.GetNodeList(SelectedNodeID_TextBox.Text)
            Dim OredrNodeIDList As List(Of Integer) = NodeOrderlist(NodeIDList, OrderSTCDT, OrderEDDT)

            Dim i As Integer = 0
            Dim j As Integer = 0
            Dim DeviceID As Integer = 0
            Dim NodeID As Integer = 0
            Dim CompressDataDic As New Dictionary(Of DateTime, Double)
            Dim SeriesName7 As String = ""
            Dim sbNodesInput7 As New StringBuilder
            For i = 0 To OredrNodeIDList.Count - 1
                If i <> 0 Then
                    sbNodesInput7.Append(",")
                    sbNodesInput7.Append(OredrNodeIDList(i))
                Else
                    sbNodesInput7.Append(OredrNodeIDList(i))
                End If
            Next
            Dim dtAll = globalObject.GetDataForGraph_WSTM_BTRS(sbNodesInput7.ToString, OrderSTCDT, OrderEDDT)
            Dim TotalRowCountForWhileLoop As Integer

            'no data for the graph.
            If dtAll.Rows.Count = 0 Then
                Chart1.Series.EndUpdate()
                Exit Sub
            End If

            For j = 0 To OredrNodeIDList.Count - 1
                NodeID = OredrNodeIDList(j)
                DeviceID = NodeID
                Dim SeriesName As String = ""

                Dim dv As DataView = dtAll.DefaultView
                dv.RowFilter = "NodeID=" & DeviceID
                Dim Node_DataTable As DataTable = dv.ToTable()
                TotalRowCountForWhileLoop = Node_DataTable.Rows.Count
                If TotalRowCountForWhileLoop = 0 Then
                    Continue For
                End If

                Dim SeriesDataTable As DataTable = GetData(DeviceID, StartDT_Text.Text, EndDT_Text.Text, SeriesName, "SEQUENCE", TotalRowCountForWhileLoop, Node_DataTable)
                SeriesName = NodeID & "-" & SeriesName & "_Sequence"

                If ContainsSeries(SeriesName) > -1 Then
                    Continue For
                End If
                Dim ChartSeries As New ChartSeries(SeriesName, ChartSeriesType.Line)

                ' Create the oversized data model.
                Dim model As New ChartImportData.ChartOversizedDataBindModel(Chart1, SeriesDataTable, "X", "Y")
                InitChartBasedOnModel(model)
                ' Associate with the chart series for data-binding.
                ChartSeries.SeriesModel = model

                AddHandler ChartSeries.PrepareStyle, New ChartPrepareStyleInfoHandler(AddressOf series_PrepareStyle_Sequence)

                Chart1.Series.Add(ChartSeries)
                AddHandler Chart1.ChartFormatAxisLabel, AddressOf Chart1_ChartFormatAxisLabel_Sequence

                ChartSeries.Style.Symbol.Size = New Size(3, 3)
                ChartSeries.Style.Symbol.Shape = ChartSymbolShape.Circle
                ChartSeries.Style.Symbol.ResetColor()
                ChartSeries.Style.Symbol.Color = ChartSeries.BackColor
                ChartSeries.Style.DisplayText = False
                ChartSeries.Style.Symbol.Border.Color = ChartSeries.BackColor

                If Tooltip_CheckBox.Checked = True Then
                    ChartSeries.PointsToolTipFormat = "{1}{2}"
                End If

                ' Sequence lines get their own axis, so their scale does not squeeze the battery
                ' and temperature lines.
                ChartSeries.YAxis = terYAxis

            Next

            Chart1.Series.EndUpdate()

        Catch ex As Exception
            Chart1.Series.EndUpdate()
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            'Error message display for user
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub

    ''' <summary>
    ''' Same steps as the sequence routine, for RSSI values (column 4). The lines are bound to the
    ''' fourth Y axis, which InitializeControlSettings adds when RSSI is checked.
    ''' </summary>
    Private Sub AddNode_RSSI(ByVal StartDate As String, ByVal EndDate As String)

        If SelectedNodeID_TextBox.Text = "" Then Exit Sub

        Chart1.Series.BeginUpdate()

        Try

            Dim STDatetime As Date
            Dim OrderSTCDT As String
            If Request.UserLanguages IsNot Nothing AndAlso Request.UserLanguages(0).Contains("-") Then
                STDatetime = DateTime.Parse(StartDate, New System.Globalization.CultureInfo(Request.UserLanguages(0)))
            Else
                STDatetime = DateTime.Parse(StartDate)
            End If
            OrderSTCDT = STDatetime.ToString(New System.Globalization.CultureInfo("en-US"))

            Dim EndDatetime As Date
            Dim OrderEDDT As String
            If Request.UserLanguages IsNot Nothing AndAlso Request.UserLanguages(0).Contains("-") Then
                EndDatetime = DateTime.Parse(EndDate, New System.Globalization.CultureInfo(Request.UserLanguages(0)))
            Else
                EndDatetime = DateTime.Parse(EndDate)
            End If
            OrderEDDT = EndDatetime.ToString(New System.Globalization.CultureInfo("en-US"))

            Dim errMsg As String = ""
            Dim totalRowCount As Integer = 0

            Dim NodeIDList As List(Of Integer) = globalObject.GetNodeList(SelectedNodeID_TextBox.Text)
            Dim OredrNodeIDList As List(Of Integer) = NodeOrderlist(NodeIDList, OrderSTCDT, OrderEDDT)

            Dim i As Integer = 0
            Dim j As Integer = 0
            Dim DeviceID As Integer = 0
            Dim NodeID As Integer = 0
            Dim CompressDataDic As New Dictionary(Of DateTime, Double)
            Dim SeriesName7 As String = ""
            Dim sbNodesInput7 As New StringBuilder
            For i = 0 To OredrNodeIDList.Count - 1
                If i <> 0 Then
                    sbNodesInput7.Append(",")
                    sbNodesInput7.Append(OredrNodeIDList(i))
                Else
                    sbNodesInput7.Append(OredrNodeIDList(i))
                End If
            Next
            Dim dtAll = globalObject.GetDataForGraph_WSTM_BTRS(sbNodesInput7.ToString, OrderSTCDT, OrderEDDT)
            Dim TotalRowCountForWhileLoop As Integer

            'no data for the graph.
            If dtAll.Rows.Count = 0 Then
                Chart1.Series.EndUpdate()
                Exit Sub
            End If

            For j = 0 To OredrNodeIDList.Count - 1
                NodeID = OredrNodeIDList(j)
                DeviceID = NodeID
                Dim SeriesName As String = ""

                Dim dv As DataView = dtAll.DefaultView
                dv.RowFilter = "NodeID=" & DeviceID
                Dim Node_DataTable As DataTable = dv.ToTable()
                TotalRowCountForWhileLoop = Node_DataTable.Rows.Count
                If TotalRowCountForWhileLoop = 0 Then
                    Continue For
                End If

                Dim SeriesDataTable As DataTable = GetData(DeviceID, StartDT_Text.Text, EndDT_Text.Text, SeriesName, "RSSI", TotalRowCountForWhileLoop, Node_DataTable)
                SeriesName = NodeID & "-" & SeriesName & "_RSSI"

                If ContainsSeries(SeriesName) > -1 Then
                    Continue For
                End If
                Dim ChartSeries As New ChartSeries(SeriesName, ChartSeriesType.Line)

                ' Create the oversized data model.
                Dim model As New ChartImportData.ChartOversizedDataBindModel(Chart1, SeriesDataTable, "X", "Y")
                InitChartBasedOnModel(model)
                ' Associate with the chart series for data-binding.
                ChartSeries.SeriesModel = model

                AddHandler ChartSeries.PrepareStyle, New ChartPrepareStyleInfoHandler(AddressOf series_PrepareStyle_RSSI)

                Chart1.Series.Add(ChartSeries)
                AddHandler Chart1.ChartFormatAxisLabel, AddressOf Chart1_ChartFormatAxisLabel_RSSI

                ChartSeries.Style.Symbol.Size = New Size(3, 3)
                ChartSeries.Style.Symbol.Shape = ChartSymbolShape.Circle
                ChartSeries.Style.Symbol.ResetColor()
                ChartSeries.Style.Symbol.Color = ChartSeries.BackColor
                ChartSeries.Style.DisplayText = False
                ChartSeries.Style.Symbol.Border.Color = ChartSeries.BackColor

                If Tooltip_CheckBox.Checked = True Then
                    ChartSeries.PointsToolTipFormat = "{1}{2}"
                End If

                ' RSSI lines use the fourth axis, so all four metrics can show at once, each on
                ' its own scale.
                ChartSeries.YAxis = fourthYAxis

            Next

            Chart1.Series.EndUpdate()

        Catch ex As Exception
            Chart1.Series.EndUpdate()
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            'Error message display for user
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub

    ''' <summary>
    ''' Called once for each series added, it applies the scale choice to all four Y axes, including
    ''' axes not on the chart. With auto scale each axis fits its own data. Otherwise every axis
    ''' gets the same user range, replacing the 0 to 120 default set in InitializeControlSettings.
    ''' </summary>
    Private Sub InitChartBasedOnModel(ByVal model As ChartImportData.ChartOversizedDataBindModel)
        Try

            ' Set the Y-axis range according to user input.
            If AutoScale_CheckBox.Checked = True Then
                Chart1.PrimaryYAxis.RangeType = ChartAxisRangeType.Auto
                secYAxis.RangeType = ChartAxisRangeType.Auto

                terYAxis.RangeType = ChartAxisRangeType.Auto
                fourthYAxis.RangeType = ChartAxisRangeType.Auto
            Else
                Chart1.PrimaryYAxis.RangeType = ChartAxisRangeType.Set
                secYAxis.RangeType = ChartAxisRangeType.Set

                terYAxis.RangeType = ChartAxisRangeType.Set
                fourthYAxis.RangeType = ChartAxisRangeType.Set

                ' The Min and Max text boxes apply to all four Y axes. The step is (Max - Min) / 10:
                ' Min 0 and Max 120 give a step of 12. CDbl parses in the current culture, and empty or
                ' non-numeric text throws into the handler below. The axes then stay in Set mode
                ' with the range they already had.
                Chart1.PrimaryYAxis.Range = New MinMaxInfo(CDbl(Min_TextBox.Text), CDbl(Max_TextBox.Text), (CDbl(Max_TextBox.Text) - CDbl(Min_TextBox.Text)) / 10)
                secYAxis.Range = New MinMaxInfo(CDbl(Min_TextBox.Text), CDbl(Max_TextBox.Text), (CDbl(Max_TextBox.Text) - CDbl(Min_TextBox.Text)) / 10)

                terYAxis.Range = New MinMaxInfo(CDbl(Min_TextBox.Text), CDbl(Max_TextBox.Text), (CDbl(Max_TextBox.Text) - CDbl(Min_TextBox.Text)) / 10)
                fourthYAxis.Range = New MinMaxInfo(CDbl(Min_TextBox.Text), CDbl(Max_TextBox.Text), (CDbl(Max_TextBox.Text) - CDbl(Min_TextBox.Text)) / 10)
            End If

        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            'Error message display for user
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub

    ''' <summary>
    ''' Turns one node's rows into a two-column table: X is the timestamp and Y the chosen metric's
    ''' value. With fewer than 3000 rows, each row with a value becomes a point. Larger sets are cut
    ''' to one value per timestamp and reduced by the helper's compression, using a delta looked up
    ''' for the node. Values are rounded to integers with CInt, which rounds halves to even: 12.6
    ''' gives 13 and 2.5 gives 2. On any error the method logs, shows the error message and returns
    ''' Nothing.
    ''' </summary>
    Private Function GetData(ByVal NodeID As Integer, ByVal StartDate As String, ByVal EndDate As String, ByRef SeriesName As String, ByVal DataType As String, ByVal TotalRowCount As Integer, ByVal Node_DataTable As System.Data.DataTable) As DataTable
        Try
            Dim STDatetime As Date = CDate(StartDate)
            Dim EndDatetime As Date = CDate(EndDate)

            Dim seriesTable As New DataTable()
            Dim xColumn As New DataColumn("X", GetType(DateTime))
            seriesTable.Columns.Add(xColumn)
            ' This column has no type given, so it gets the DataColumn default type and stores the
            ' integer values converted to that type.
            seriesTable.Columns.Add(New DataColumn("Y"))

            Dim sqlCon As SqlClient.SqlConnection = Nothing
            sqlCon = New SqlClient.SqlConnection(ConnectionString)

            Dim SeriesName2 As String = ""
            Dim CompressDataDic As New Dictionary(Of DateTime, Double)

            Dim i As Integer
            Dim TEMPVALUE As Integer = 0

            ' A node with 2500 rows takes this path, and every row is plotted. A node with 5000
            ' rows takes the compressed path below.
            If TotalRowCount < 3000 Then
                For i = 0 To Node_DataTable.Rows.Count - 1
                    ' Overwritten on every row, so the caller ends up with the name part from the
                    ' node's last row.
                    SeriesName = Node_DataTable.Rows(i)(5)
                    Dim xVal As DateTime = Node_DataTable.Rows(i)(0)
                    If DataType = "BATTERY" Then
                        If Node_DataTable.Rows(i)(1) Is DBNull.Value Then
                            Continue For
                        ElseIf Log_CheckBox.Checked = True AndAlso Node_DataTable.Rows(i)(1) = 0 Then
                            Continue For
                        Else
                            TEMPVALUE = CInt(Node_DataTable.Rows(i)(1))
                        End If
                    ElseIf DataType = "TEMPERATURE" Then
                        If Log_CheckBox.Checked = True AndAlso Node_DataTable.Rows(i)(2) = 0 Then
                            Continue For
                        ElseIf Node_DataTable.Rows(i)(2) Is DBNull.Value Then
                            Continue For
                        Else
                            TEMPVALUE = CInt(Node_DataTable.Rows(i)(2))
                        End If
                    ElseIf DataType = "SEQUENCE" Then
                        If Log_CheckBox.Checked = True AndAlso Node_DataTable.Rows(i)(3) = 0 Then
                            Continue For
                        ElseIf Node_DataTable.Rows(i)(3) Is DBNull.Value Then
                            Continue For
                        Else
                            TEMPVALUE = CInt(Node_DataTable.Rows(i)(3))
                        End If
                    ElseIf DataType = "RSSI" Then
                        If Log_CheckBox.Checked = True AndAlso Node_DataTable.Rows(i)(4) = 0 Then
                            Continue For
                        ElseIf Node_DataTable.Rows(i)(4) Is DBNull.Value Then
                            Continue For
                        Else
                            TEMPVALUE = CInt(Node_DataTable.Rows(i)(4))
                        End If
                    End If
                    Dim dataRow As DataRow = seriesTable.NewRow()
                    dataRow(0) = xVal
                    dataRow(1) = TEMPVALUE
                    seriesTable.Rows.Add(dataRow)
                Next
            Else
                ' Only the first row for each timestamp is kept, and rows whose metric value is
                ' null are left out before compression.
                CompressDataDic.Clear()
                For i = 0 To Node_DataTable.Rows.Count - 1
                    SeriesName = Node_DataTable.Rows(i)(5)

                    If CompressDataDic.ContainsKey(CDate(Node_DataTable.Rows(i)(0))) = False Then
                        If DataType = "BATTERY" Then
                            If Node_DataTable.Rows(i)(1) Is DBNull.Value Then
                                Continue For
                            Else
                                CompressDataDic.Add(CDate(Node_DataTable.Rows(i)(0)), CDbl(Node_DataTable.Rows(i)(1)))
                            End If
                        ElseIf DataType = "TEMPERATURE" Then
                            If Node_DataTable.Rows(i)(2) Is DBNull.Value Then
                                Continue For
                            Else
                                CompressDataDic.Add(CDate(Node_DataTable.Rows(i)(0)), CDbl(Node_DataTable.Rows(i)(2)))
                            End If
                        ElseIf DataType = "SEQUENCE" Then
                            If Node_DataTable.Rows(i)(3) Is DBNull.Value Then
                                Continue For
                            Else
                                CompressDataDic.Add(CDate(Node_DataTable.Rows(i)(0)), CDbl(Node_DataTable.Rows(i)(3)))
                            End If
                        ElseIf DataType = "RSSI" Then
                            If Node_DataTable.Rows(i)(4) Is DBNull.Value Then
                                Continue For
                            Else
                                CompressDataDic.Add(CDate(Node_DataTable.Rows(i)(0)), CDbl(Node_DataTable.Rows(i)(4)))
                            End If
                        End If
                    Else
                        Continue For
                    End If
                Next

                Dim DeltaX As Integer
                ' The per-node delta from the helper controls how strongly the data is compressed.
                DeltaX = globalObject.GetNodeIDDelta(NodeID)
                ' Compressed data.
                Dim CompressDataDic2 As Dictionary(Of DateTime, Double)
                CompressDataDic2 = globalObject.GetCompressedData(CompressDataDic, DeltaX)

                For Each kvp In CompressDataDic2
                    ' Zero values are removed after compression when the log scale is on, so the
                    ' logged point count can be higher than the number plotted.
                    If Log_CheckBox.Checked = True AndAlso kvp.Value = 0 Then
                        Continue For
                    End If
                    Dim xVal As DateTime = kvp.Key
                    Dim powerValue As Double = kvp.Value
                    TEMPVALUE = CInt(powerValue)

                    Dim dataRow As DataRow = seriesTable.NewRow()
                    dataRow(0) = xVal
                    dataRow(1) = TEMPVALUE
                    seriesTable.Rows.Add(dataRow)
                Next
                ' Logs the node ID, the row count before compression and the count after it, as
                ' one line.
                globalObject.Log(NodeID & " Data is compressed. PointsBeforeComp;PointsAfterComp" & TotalRowCount & ";" & CompressDataDic2.Count, "TALVITRAWebApp", ModuleName)
            End If

            'below code changes for set the proper chart.
            Chart1.PrimaryXAxis.RangeType = ChartAxisRangeType.Set
            Dim STDatetime1 As DateTime = CDate(StartDate)
            Dim EndDatetime1 As DateTime = CDate(EndDate)
            Dim rangeMin As Double = STDatetime1.AddSeconds(0).ToOADate
            Dim rangeMax As Double = EndDatetime1.AddSeconds(0).ToOADate
            Dim minTick As Double = (rangeMax - rangeMin) / 10
            Chart1.PrimaryXAxis.Range = New MinMaxInfo(rangeMin, rangeMax, minTick)

            sqlCon.Close()
            Dim DT As DataTable
            DT = seriesTable
            Return DT
        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            'Error message display for user
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Counts one device's readings within a timestamp window, passing the two window strings as
    ''' SQL parameters. The count query returns a single row, so the loop leaves that row's value.
    ''' It returns 0 when there is no row, and after logging, when the query fails.
    ''' </summary>
    Private Function GetTotalRowCount(ByVal NodeID As Integer, ByVal STDatetime As String, ByVal EndDatetime As String) As Integer
        Dim totalCount As Integer = 0

        Dim sqlStr As New StringBuilder
        Dim SQLCommand As String = ""
        Dim NodeListForInput As New List(Of Integer)

        Try
            SQLCommand = "select count(*) as count from WSTMReadings_EngValue where DeviceID in(" & NodeID & ") and timestamp between @StartDT and @EndDT"

            Using sqlCon As New SqlConnection(ConnectionString)
                sqlCon.Open()

                Dim sqlCmd As New SqlCommand(SQLCommand, sqlCon)
                sqlCmd.Parameters.AddWithValue("@StartDT", If(STDatetime, ""))
                sqlCmd.Parameters.AddWithValue("@EndDT", If(EndDatetime, ""))
                Dim reader As SqlDataReader = sqlCmd.ExecuteReader()

                If reader.HasRows = False Then
                    ' No data is found based on the requirement.
                    Return 0
                End If

                totalCount = 0
                While reader.Read()
                    totalCount = CInt(reader(0))
                End While
                sqlCon.Close()
            End Using
        Catch ex As Exception
            'Error message display for user
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try

        Return totalCount
    End Function
#End Region

#Region "User Defined Format "

    ''' <summary>
    ''' Builds each point's tooltip from three parts: the series text before its first hyphen (the
    ''' node ID), the timestamp formatted by GetFormattedLabelText, and the value rounded to a whole
    ''' number. For series 7-Pump_Temperature with a value of 23 this gives 7, the time and 23,
    ''' separated by line breaks, with a semicolon after the time. Setting Handled keeps this style
    ''' for the point.
    ''' </summary>
    Private Sub series_PrepareStyle_Temperature(ByVal sender As Object, ByVal args As ChartPrepareStyleInfoEventArgs)

        Try
            Dim chartSeries As ChartSeries = TryCast(sender, ChartSeries)
            Dim model As ChartImportData.ChartOversizedDataBindModel = CType(chartSeries.SeriesModel, ChartImportData.ChartOversizedDataBindModel)
            chartSeries.PointsToolTipFormat = "{2}"
            If args IsNot Nothing Then
                Dim xVal As Date = CDate(model.GetXData(args.Index))
                Dim y() As Double = model.GetY(args.Index)
                'Chart Value
                Dim PointValue As Double = y(0)
                ' The text uses HTML line breaks, so the tooltip shows the node, the time and the
                ' value on separate lines.
                args.Style.ToolTip = chartSeries.Text.Split(CChar("-"))(0) & "<br/>" & GetFormattedLabelText(xVal) & ";<br/>" & PointValue.ToString("F0")
            End If
            args.Handled = True
        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            'Error message display for user
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try

    End Sub

    ''' <summary>
    ''' Same tooltip as the temperature handler, for battery series. The series text up to its first
    ''' hyphen gives the node ID.
    ''' </summary>
    Private Sub series_PrepareStyle_Battery(ByVal sender As Object, ByVal args As ChartPrepareStyleInfoEventArgs)

        Try
            Dim chartSeries As ChartSeries = TryCast(sender, ChartSeries)
            Dim model As ChartImportData.ChartOversizedDataBindModel = CType(chartSeries.SeriesModel, ChartImportData.ChartOversizedDataBindModel)
            chartSeries.PointsToolTipFormat = "{2}"
            If args IsNot Nothing Then
                Dim xVal As Date = CDate(model.GetXData(args.Index))
                Dim y() As Double = model.GetY(args.Index)
                'Chart Value
                Dim PointValue As Double = y(0)

                args.Style.ToolTip = chartSeries.Text.Split(CChar("-"))(0) & "<br/>" & GetFormattedLabelText(xVal) & ";<br/>" & PointValue.ToString("F0")
            End If
            args.Handled = True
        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            'Error message display for user
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try

    End Sub

    ''' <summary>
    ''' Same tooltip as the temperature handler, for sequence series. The value is rounded with the
    ''' F0 format.
    ''' </summary>
    Private Sub series_PrepareStyle_Sequence(ByVal sender As Object, ByVal args As ChartPrepareStyleInfoEventArgs)

        Try
            Dim chartSeries As ChartSeries = TryCast(sender, ChartSeries)
            Dim model As ChartImportData.ChartOversizedDataBindModel = CType(chartSeries.SeriesModel, ChartImportData.ChartOversizedDataBindModel)
            chartSeries.PointsToolTipFormat = "{2}"
            If args IsNot Nothing Then
                Dim xVal As Date = CDate(model.GetXData(args.Index))
                Dim y() As Double = model.GetY(args.Index)
                'Chart Value
                Dim PointValue As Double = y(0)

                args.Style.ToolTip = chartSeries.Text.Split(CChar("-"))(0) & "<br/>" & GetFormattedLabelText(xVal) & ";<br/>" & PointValue.ToString("F0")
            End If
            args.Handled = True
        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            'Error message display for user
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try

    End Sub

    ''' <summary>
    ''' Same tooltip as the temperature handler, for RSSI series. The format is reset to "{2}" each
    ''' time a point style is prepared.
    ''' </summary>
    Private Sub series_PrepareStyle_RSSI(ByVal sender As Object, ByVal args As ChartPrepareStyleInfoEventArgs)

        Try
            Dim chartSeries As ChartSeries = TryCast(sender, ChartSeries)
            Dim model As ChartImportData.ChartOversizedDataBindModel = CType(chartSeries.SeriesModel, ChartImportData.ChartOversizedDataBindModel)
            chartSeries.PointsToolTipFormat = "{2}"
            If args IsNot Nothing Then
                Dim xVal As Date = CDate(model.GetXData(args.Index))
                Dim y() As Double = model.GetY(args.Index)
                'Chart Value
                Dim PointValue As Double = y(0)

                args.Style.ToolTip = chartSeries.Text.Split(CChar("-"))(0) & "<br/>" & GetFormattedLabelText(xVal) & ";<br/>" & PointValue.ToString("F0")
            End If
            args.Handled = True
        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            'Error message display for user
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try

    End Sub

    ''' <summary>
    ''' Formats a timestamp with DateTime.ToString() in the current thread culture, which
    ''' InitializeCulture set from the browser. Axis labels and tooltips share this format.
    ''' </summary>
    Private Function GetFormattedLabelText(ByVal dtX As DateTime) As String
        Dim dateStr As String
        dateStr = dtX.ToString()

        Return dateStr

    End Function

#End Region

#Region "Order LeftoverNodeList and SiteList"

    Private Function NodeOrderlist(ByVal NodeIDListCol As List(Of Integer), ByVal stDatetime As String, ByVal edDatetime As String) As List(Of Integer)
        'Orders the nodes by their latest inlet temperature, highest first

        Dim i As Integer = 0
        ' Joins the IDs with commas for the IN list, for example 4, 9 and 2 become "4,9,2".
        Dim NodeIDList As New StringBuilder
        For i = 0 To NodeIDListCol.Count - 1
            NodeIDList.Append(NodeIDListCol(i))
            If i < NodeIDListCol.Count - 1 Then
                NodeIDList.Append(",")
            End If
        Next

        Dim query As String = ""
        Dim OrderedList As New List(Of Integer)
        ' With zero or one node there is nothing to order, so the input list is returned as it is
        ' and no query runs.
        If NodeIDListCol.Count > 1 Then
            ' For each device, the inner query finds its latest timestamp within the window; the
            ' window is embedded as the en-US strings built by the callers. The join returns the
            ' reading at that timestamp. Devices with no reading in the window drop out of the
            ' result. A device with two readings at its latest timestamp appears twice.
            query = "select" & vbTab & "re.DeviceID, re.timestamp, re.InletTemp from    dbo.WSTMReadings_EngValue re " &
                            "Join " &
                            "( " &
                            "SELECT" & vbTab & "DeviceID, MAX([timestamp]) AS [timestamp] FROM dbo.WSTMReadings_EngValue where timestamp between '" & stDatetime & "' and '" & edDatetime & "' Group BY DeviceID " &
                            ") reMax " &
                            "ON re.DeviceID = reMax.DeviceID AND re.timestamp = reMax.timestamp" &
                            " where" & vbTab & "re.DeviceID in (" & NodeIDList.ToString & ")" &
                             "  order by re.InletTemp DESC "

            Try

                Dim dt As DataTable = globalObject.GetDBSelectResult(query, "")
                Dim j As Integer = 0
                For j = 0 To dt.Rows.Count - 1
                    OrderedList.Add(dt.Rows(j)(0))
                Next

                ' If no selected node has a reading in the window, the original order is kept. The
                ' callers then find no rows and draw nothing.
                If dt.Rows.Count = 0 Then
                    OrderedList = NodeIDListCol
                End If

            Catch ex As Exception
                'Error message display for user
                ErrorDisplay_Label.Text = globalObject.Error_Message
                ' After a failure, the list built up to that point is returned, which can be
                ' empty. The caller then has no nodes to query.
                globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            End Try
        Else
            OrderedList = NodeIDListCol
        End If
        Return OrderedList
    End Function
#End Region

#Region " Fill Node ID and Site ID "

    ''' <summary>
    ''' Fills the node drop-down with a "Select" placeholder at index 0 and one "deviceid-name"
    ''' entry per device row. The all-nodes handler skips index 0 because of this layout, and the
    ''' other selection handlers keep the text before the first hyphen. With no device rows, only
    ''' the placeholder remains. The Exit Sub inside Using still disposes the connection.
    ''' </summary>
    Private Sub FillNodeList()
        StartNodeID_DropDownList.Items.Clear()
        StartNodeID_DropDownList.Items.Add("Select")

        Dim connStr As String
        connStr = System.Configuration.ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString

        Dim sqlCmd As System.Data.SqlClient.SqlCommand
        Dim sqlDataReader As System.Data.SqlClient.SqlDataReader
        Dim sqlStr As String = ""
        Dim Node As String = ""
        sqlStr = "select di.deviceid, di.name from deviceinfo di "

        Try
            Using sqlCon As New SqlClient.SqlConnection(connStr)
                sqlCon.Open()

                sqlCmd = New SqlClient.SqlCommand(sqlStr, sqlCon)
                sqlDataReader = sqlCmd.ExecuteReader()
                If sqlDataReader.HasRows = False Then
                    Exit Sub
                End If

                While sqlDataReader.Read()
                    Node = sqlDataReader(0) & "-" & sqlDataReader(1)
                    StartNodeID_DropDownList.Items.Add(Node)
                End While

                sqlCon.Close()
            End Using

        Catch ex As Exception
            'Error message display for user
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try

    End Sub

#End Region

#Region " Other Events "
    ''' <summary>
    ''' Returns the index of the first series with exactly this name, or -1. The AddNode routines
    ''' use it to avoid adding a name twice.
    ''' </summary>
    Private Function ContainsSeries(ByVal SeriesName As String) As Integer
        Dim i As Integer
        For i = 0 To Chart1.Series.Count - 1
            If Chart1.Series.Item(i).Name = SeriesName Then
                Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Page_Load has already rebuilt the chart by the time this postback event runs, so this clears
    ''' the series it just built and hides the legend. The node text box is left as it is, so the
    ''' next postback draws those nodes again.
    ''' </summary>
    Protected Sub Remove_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Remove_Button.Click
        globalObject.Log("Enter Remove_Button_Click()", "TALVITRAWebApp", ModuleName)
        Call ResetZoom()
        Chart1.Series.Clear()
        If Chart1.Series.Count = 0 Then
            Chart1.Legend.Text = ""
            Chart1.Legend.Visible = False
        End If
        globalObject.Log("Exit Remove_Button_Click()", "TALVITRAWebApp", ModuleName)
    End Sub

    ''' <summary>
    ''' A zoom factor of 1 shows each axis's full range. Only the primary axes and the temperature
    ''' axis are reset.
    ''' </summary>
    Private Sub ResetZoom()
        Chart1.ZoomOutIncrement = 1
        Chart1.PrimaryXAxis.ZoomFactor = 1
        Chart1.PrimaryYAxis.ZoomFactor = 1
        secYAxis.ZoomFactor = 1
    End Sub

    ''' <summary>
    ''' Page_Load runs before this postback event and has already drawn the chart with the current
    ''' control values. Setting the flag here does not trigger another build.
    ''' </summary>
    Protected Sub Add_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Add_Button.Click
        UpdateGraph = True
        globalObject.Log("Enter Add_Button_Click()", "TALVITRAWebApp", ModuleName)
    End Sub

    ''' <summary>
    ''' Each removal shifts the remaining series down, so index 0 is removed Count times. The loop
    ''' bound is read once at the start: three series give three calls to RemoveAt(0).
    ''' </summary>
    Private Sub ClearAllGraph()
        Dim i As Integer
        For i = 0 To Chart1.Series.Count - 1
            Chart1.Series.RemoveAt(0)
        Next
    End Sub

    ''' <summary>
    ''' The min and max boxes only matter when auto scale is off, so they are disabled while it is
    ''' on. InitChartBasedOnModel reads the box's state when the series are built.
    ''' </summary>
    Protected Sub AutoScale_CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles AutoScale_CheckBox.CheckedChanged
        globalObject.Log("Enter AutoScale_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)
        If AutoScale_CheckBox.Checked Then
            Max_TextBox.Enabled = False
            Min_TextBox.Enabled = False
        Else
            Max_TextBox.Enabled = True
            Min_TextBox.Enabled = True
        End If
        UpdateGraph = True
        globalObject.Log("Exit AutoScale_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)
    End Sub

    ''' <summary>
    ''' Checking the box fills the node list with the ID part of every drop-down entry after the
    ''' placeholder. Entries "3-A", "5-B" and "12-C" give "3,5,12". Unchecking it empties the list.
    ''' Page_Load is then called again, so this response is drawn with the new selection, because
    ''' the automatic load ran before this event. With only the placeholder present, the method
    ''' returns without redrawing.
    ''' </summary>
    Protected Sub AllNodes_CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles AllNodes_CheckBox.CheckedChanged
        globalObject.Log("Enter AllNodes_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)
        If AllNodes_CheckBox.Checked Then
            Dim i As Integer
            SelectedNodeID_TextBox.Text = ""
            Dim Node As String = ""
            If StartNodeID_DropDownList.Items.Count < 2 Then
                Exit Sub
            Else
                ' Split at the first hyphen keeps the device ID, so "12-Pump-A" gives "12".
                Node = (StartNodeID_DropDownList.Items(1).Text).Split(CChar("-"))(0)
            End If

            For i = 2 To StartNodeID_DropDownList.Items.Count - 1
                Node = Node & "," & ((StartNodeID_DropDownList.Items(i).Text).Split(CChar("-"))(0))
            Next
            SelectedNodeID_TextBox.Text = Node
        Else
            SelectedNodeID_TextBox.Text = ""
        End If

        Page_Load(sender, e)
        globalObject.Log("Exit AllNodes_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)
    End Sub

    ''' <summary>
    ''' Same reset as ResetZoom. The chart was already rebuilt by Page_Load earlier in this request.
    ''' </summary>
    Protected Sub ResetZoom_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ResetZoom_Button.Click
        UpdateGraph = True
        Chart1.ZoomOutIncrement = 1
        Chart1.PrimaryXAxis.ZoomFactor = 1
        Chart1.PrimaryYAxis.ZoomFactor = 1
        secYAxis.ZoomFactor = 1
    End Sub

    ''' <summary>
    ''' Appends the chosen entry's ID after a comma, without checking for duplicates. Any repeated
    ''' series is skipped later by ContainsSeries.
    ''' </summary>
    Protected Sub AddNode_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles AddNode_Button.Click
        If SelectedNodeID_TextBox.Text <> "" Then
            SelectedNodeID_TextBox.Text = SelectedNodeID_TextBox.Text & "," & (StartNodeID_DropDownList.Text).Split(CChar("-"))(0)
        Else
            SelectedNodeID_TextBox.Text = (StartNodeID_DropDownList.Text).Split(CChar("-"))(0)
        End If
    End Sub

    Protected Sub Tooltip_CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Tooltip_CheckBox.CheckedChanged
        globalObject.Log("Enter Tooltip_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)
    End Sub

    Protected Sub YAXISZOOM_CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles YAXISZOOM_CheckBox.CheckedChanged
        globalObject.Log("Enter YAXISZOOM_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)
    End Sub

    Protected Sub Page_LoadComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LoadComplete
        globalObject.Log("Enter Page_LoadComplete()", "TALVITRAWebApp", ModuleName)
    End Sub

    ''' <summary>
    ''' The clicked item's text is read as a number of days. The start date becomes the end date
    ''' minus that many days, and the chart is rebuilt through Page_Load. An item of 7 sets the
    ''' start to seven days before the end date. Empty text gives 0, so the start equals the end
    ''' date. Non-numeric text throws, and the error is logged and shown.
    ''' </summary>
    Protected Sub Menu1_MenuItemClick(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.MenuEventArgs) Handles Menu1.MenuItemClick
        Try

            ' Insert code to handle the event here.
            UpdateGraph = True

            Dim STDatetime As Date
            Dim EndDatetime As Date
            Dim DayVal As Integer = 0
            Dim ChartLanguage As String
            If e.Item.Text <> "" Then
                DayVal = CInt(e.Item.Text)
            End If

            ' Uses the browser's first language, or an empty string when none is sent, so the
            ' Contains test below cannot fail on Nothing.
            ChartLanguage = If(Request.UserLanguages Is Nothing, "", Request.UserLanguages(0))
            Dim StartDate As String
            Dim EndDate As String
            StartDate = StartDT_Text.Text
            EndDate = EndDT_Text.Text
            If ChartLanguage.Contains("-") Then
                STDatetime = DateTime.Parse(StartDate, New System.Globalization.CultureInfo(ChartLanguage))
            Else
                STDatetime = DateTime.Parse(StartDate)
            End If
            Dim OrderSTDatetime As String
            OrderSTDatetime = STDatetime.ToString(New System.Globalization.CultureInfo("en-US"))

            If ChartLanguage.Contains("-") Then
                EndDatetime = DateTime.Parse(EndDate, New System.Globalization.CultureInfo(ChartLanguage))
            Else
                EndDatetime = DateTime.Parse(EndDate)
            End If
            ' The Date is converted with the Visual Basic string conversion in the current
            ' culture. The end text parses to midnight, so only the date is written.
            StartDT_Text.Text = EndDatetime.AddDays(-1 * DayVal)

            ' The new start is compared with the end. If it is after the end, no graph is drawn.
            If EndDatetime.AddDays(-1 * DayVal).CompareTo(EndDatetime) = 1 Then
                ' Only a negative day count moves the start past the end. The flag stops the extra
                ' Page_Load from drawing that window.
                UpdateGraph = False
            End If

            Page_Load(sender, e)

        Catch ex As Exception
            'Error message display for user
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the time-axis labels; vertical axis labels keep the chart's default. It finds the
    ''' series with the most points, taking the first one on ties, and truncates the axis value.
    ''' When the result is a valid point index in that series' model, the label uses that point's
    ''' timestamp. Otherwise the value is read as an OLE Automation date. Date values are day counts
    ''' in the tens of thousands, so series shorter than that use the second branch.
    ''' </summary>
    Protected Sub Chart1_ChartFormatAxisLabel_Temperature(ByVal sender As Object, ByVal e As ChartFormatAxisLabelEventArgs) Handles Chart1.ChartFormatAxisLabel
        If (e.AxisOrientation = ChartOrientation.Horizontal) Then
            If (Chart1.Series.Count = 0) Then
                Return
            End If
            Dim seriesCount As Integer = Chart1.Series.Count
            Dim maxPointCount As Integer = 0
            Dim longestSeriesIndex As Integer = 0
            Dim i As Integer
            For i = 0 To seriesCount - 1
                If (Chart1.Series(i).Points.Count > maxPointCount) Then
                    maxPointCount = Chart1.Series(i).Points.Count
                    longestSeriesIndex = i
                End If
            Next
            Dim model As ChartImportData.ChartOversizedDataBindModel = TryCast(Chart1.Series(longestSeriesIndex).SeriesModel, ChartImportData.ChartOversizedDataBindModel)
            If (model Is Nothing) Then
                Return
            End If
            Dim pointIndex As Integer = CInt(Fix(e.Value))
            Dim dtVal As DateTime = DateTime.FromOADate(e.Value)
            If (pointIndex < model.Count) Then
                Dim xVal As Date = CDate(model.GetXData(CInt(Fix(e.Value))))
                e.Label = GetFormattedLabelText(xVal)
            Else
                e.Label = GetFormattedLabelText(dtVal)
            End If
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Same label logic as the temperature handler. Any of the four handlers can format a label,
    ''' and all give the same result for the same axis value.
    ''' </summary>
    Protected Sub Chart1_ChartFormatAxisLabel_Battery(ByVal sender As Object, ByVal e As ChartFormatAxisLabelEventArgs) Handles Chart1.ChartFormatAxisLabel
        If (e.AxisOrientation = ChartOrientation.Horizontal) Then
            If (Chart1.Series.Count = 0) Then
                Return
            End If
            Dim seriesCount As Integer = Chart1.Series.Count
            Dim maxPointCount As Integer = 0
            Dim longestSeriesIndex As Integer = 0
            Dim i As Integer
            For i = 0 To seriesCount - 1
                If (Chart1.Series(i).Points.Count > maxPointCount) Then
                    maxPointCount = Chart1.Series(i).Points.Count
                    longestSeriesIndex = i
                End If
            Next
            Dim model As ChartImportData.ChartOversizedDataBindModel = TryCast(Chart1.Series(longestSeriesIndex).SeriesModel, ChartImportData.ChartOversizedDataBindModel)
            If (model Is Nothing) Then
                Return
            End If
            Dim pointIndex As Integer = CInt(Fix(e.Value))
            Dim dtVal As DateTime = DateTime.FromOADate(e.Value)
            If (pointIndex < model.Count) Then
                Dim xVal As Date = CDate(model.GetXData(CInt(Fix(e.Value))))
                e.Label = GetFormattedLabelText(xVal)
            Else
                e.Label = GetFormattedLabelText(dtVal)
            End If
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Same label logic as the temperature handler. It returns early when the chart has no series
    ''' or the longest series has no oversized model.
    ''' </summary>
    Protected Sub Chart1_ChartFormatAxisLabel_Sequence(ByVal sender As Object, ByVal e As ChartFormatAxisLabelEventArgs) Handles Chart1.ChartFormatAxisLabel
        If (e.AxisOrientation = ChartOrientation.Horizontal) Then
            If (Chart1.Series.Count = 0) Then
                Return
            End If
            Dim seriesCount As Integer = Chart1.Series.Count
            Dim maxPointCount As Integer = 0
            Dim longestSeriesIndex As Integer = 0
            Dim i As Integer
            For i = 0 To seriesCount - 1
                If (Chart1.Series(i).Points.Count > maxPointCount) Then
                    maxPointCount = Chart1.Series(i).Points.Count
                    longestSeriesIndex = i
                End If
            Next
            Dim model As ChartImportData.ChartOversizedDataBindModel = TryCast(Chart1.Series(longestSeriesIndex).SeriesModel, ChartImportData.ChartOversizedDataBindModel)
            If (model Is Nothing) Then
                Return
            End If
            Dim pointIndex As Integer = CInt(Fix(e.Value))
            Dim dtVal As DateTime = DateTime.FromOADate(e.Value)
            If (pointIndex < model.Count) Then
                Dim xVal As Date = CDate(model.GetXData(CInt(Fix(e.Value))))
                e.Label = GetFormattedLabelText(xVal)
            Else
                e.Label = GetFormattedLabelText(dtVal)
            End If
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Same label logic as the temperature handler. Setting Handled keeps the chart from replacing
    ''' the custom label.
    ''' </summary>
    Protected Sub Chart1_ChartFormatAxisLabel_RSSI(ByVal sender As Object, ByVal e As ChartFormatAxisLabelEventArgs) Handles Chart1.ChartFormatAxisLabel
        If (e.AxisOrientation = ChartOrientation.Horizontal) Then
            If (Chart1.Series.Count = 0) Then
                Return
            End If
            Dim seriesCount As Integer = Chart1.Series.Count
            Dim maxPointCount As Integer = 0
            Dim longestSeriesIndex As Integer = 0
            Dim i As Integer
            For i = 0 To seriesCount - 1
                If (Chart1.Series(i).Points.Count > maxPointCount) Then
                    maxPointCount = Chart1.Series(i).Points.Count
                    longestSeriesIndex = i
                End If
            Next
            Dim model As ChartImportData.ChartOversizedDataBindModel = TryCast(Chart1.Series(longestSeriesIndex).SeriesModel, ChartImportData.ChartOversizedDataBindModel)
            If (model Is Nothing) Then
                Return
            End If
            Dim pointIndex As Integer = CInt(Fix(e.Value))
            Dim dtVal As DateTime = DateTime.FromOADate(e.Value)
            If (pointIndex < model.Count) Then
                Dim xVal As Date = CDate(model.GetXData(CInt(Fix(e.Value))))
                e.Label = GetFormattedLabelText(xVal)
            Else
                e.Label = GetFormattedLabelText(dtVal)
            End If
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Picking the placeholder does nothing. Otherwise the entry's ID, the text before its first
    ''' hyphen, is added to the list: picking "12-Pump" with the list "3,5" gives "3,5,12". The
    ''' duplicate test compares whole strings, so an entry typed as " 12" with a space does not
    ''' match "12".
    ''' </summary>
    Protected Sub StartNodeID_DropDownList_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles StartNodeID_DropDownList.SelectedIndexChanged
        If StartNodeID_DropDownList.Text = "Select" Then Exit Sub

        If SelectedNodeID_TextBox.Text <> "" Then
            ' Skips appending when the ID is already one of the comma-separated selection entries.
            If Array.IndexOf(SelectedNodeID_TextBox.Text.Split(CChar(",")), (StartNodeID_DropDownList.Text).Split(CChar("-"))(0)) > -1 Then
                Exit Sub
            Else
                SelectedNodeID_TextBox.Text = SelectedNodeID_TextBox.Text & "," & (StartNodeID_DropDownList.Text).Split(CChar("-"))(0)
            End If
        Else
            SelectedNodeID_TextBox.Text = (StartNodeID_DropDownList.Text).Split(CChar("-"))(0)
        End If

    End Sub

    ''' <summary>
    ''' Clears the menu's selected item when the start date is typed, so no day preset still appears
    ''' chosen for a date the user entered.
    ''' </summary>
    Protected Sub StartDT_Text_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles StartDT_Text.TextChanged
        For Each item As MenuItem In Menu1.Items
            Try : item.Selected = False : Catch ex As NullReferenceException : End Try ' Mono's Menu throws once it has cleared the selected item
        Next
    End Sub

#End Region

    ''' <summary>
    ''' Runs early in the request, before postback values are parsed. It sets the culture from the
    ''' browser's first language, passed for both arguments. Later date parsing, short-date writing
    ''' and label formatting on this page use it. With no language sent, the default culture stays.
    ''' </summary>
    Protected Overrides Sub InitializeCulture()
        MyBase.InitializeCulture()
        Dim chartLang As String = If(Request.UserLanguages Is Nothing, "", Request.UserLanguages(0))
        If chartLang <> "" Then
            globalObject.SetCulture(chartLang, chartLang)
        End If
    End Sub

    ''' <summary>
    ''' Writes the picked day as a short date in the current culture, the form the date parsing on
    ''' this page reads. The calendar is then hidden again.
    ''' </summary>
    Protected Sub StartCalendar_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles StartCalendar.SelectionChanged
        StartDT_Text.Text = StartCalendar.SelectedDate.ToShortDateString()
        StartCalendar.Visible = False
    End Sub

    ''' <summary>
    ''' Toggles the start calendar. Picking a date hides it again through the selection handler.
    ''' </summary>
    Protected Sub StartCalendarImageBtn_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If StartCalendar.Visible = True Then
            StartCalendar.Visible = False
        Else
            StartCalendar.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Writes the picked day as a short date in the current culture and hides the calendar again,
    ''' like the start calendar.
    ''' </summary>
    Protected Sub EndCalendar_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles EndCalendar.SelectionChanged
        EndDT_Text.Text = EndCalendar.SelectedDate.ToShortDateString()
        EndCalendar.Visible = False
    End Sub

    ''' <summary>
    ''' Toggles the end calendar. It starts hidden on the first visit.
    ''' </summary>
    Protected Sub EndCalendarImageBtn_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If EndCalendar.Visible = True Then
            EndCalendar.Visible = False
        Else
            EndCalendar.Visible = True
        End If
    End Sub

End Class
