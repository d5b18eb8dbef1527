Imports Syncfusion.Windows.Forms.Chart
Imports System.Drawing
Imports System.Configuration
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Security
Imports System.Timers


Partial Class Graph_BTRS_WBM
    Inherits System.Web.UI.Page

    Private globalObject As New CGlobal
    ''' <summary>
    ''' The page instance is new on every request, so this starts True each time. Only
    ''' Menu1_MenuItemClick sets it False.
    ''' </summary>
    Private UpdateGraph As Boolean = True

    Private Const ModuleName As String = "Graph_BTRS_WBM.aspx.vb"
    Dim ConnectionString As String = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString

    ''' <summary>
    ''' One secondary axis per request, shared by every RSSI series and by the range and zoom
    ''' settings.
    ''' </summary>
    Dim secYAxis As ChartAxis = New ChartAxis(ChartOrientation.Vertical)

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) _
            Handles Me.Load
        Response.Cache.SetCacheability(HttpCacheability.NoCache)
        ' Only an authenticated user named "master" continues; anyone else goes to the login page
        ' with this URL as the return target. Response.Redirect with one argument ends the
        ' response, so nothing below runs for them.
        If Not User.Identity.IsAuthenticated Or User.Identity.Name <> "master" Then
            Response.Redirect("login.aspx?ReturnUrl=" & Request.Url.ToString())
        End If

        globalObject.Log("Enter Page_Load()", "TALVITRAWebApp", ModuleName)

        globalObject.SetPageCache(Page)
        ' Cleared on each request, so a message shows only for the request that produced it.
        ErrorDisplay_Label.Text = ""

        If Not Page.IsPostBack Then
            ' On first load only, the window starts two hours back and ends one hour ahead, both
            ' on the hour. Example: at 14:37 the start is 12:00 and the end 15:00; at 00:30 the
            ' start is 22:00 on the previous date. Values take the form H:00 with no leading zero,
            ' so the time lists must hold items such as 9:00.
            StartTime_DropDownList.SelectedValue = Now.AddHours(-2).Hour & ":00"
            StartDT_TextBox.Value = Now.AddHours(-2).Date
            EndTime_DropDownList.SelectedValue = Now.AddHours(1).Hour & ":00"
            EndDT_TextBox.Value = Now.AddHours(1).Date
            FillNodeList()
            Chart1.AutoTempFileCleanUp = True
            Chart1.OutputFormat = Syncfusion.Web.UI.ImageProviderOutputFormat.JPEG
        End If
        ' This must come before AddNode: the secondary axis is configured and added to Chart1.Axes
        ' here, and the RSSI series built in AddNode attach to it.
        InitializeControlSettings()
        ClearAllGraph()
        ' The date text and time value are joined with a space, for example the calendar text
        ' followed by " 12:00". The series builders parse this with the browser culture.
        Dim STDatetime As String = StartDT_TextBox.Text & " " & StartTime_DropDownList.SelectedValue
        Dim EndDatetime As String = EndDT_TextBox.Text & " " & EndTime_DropDownList.SelectedValue
        ' Event handlers run after Load, so this first pass always sees UpdateGraph as True.
        ' Handlers that change it call Page_Load again, and that second pass uses their value.
        If UpdateGraph Then
            AddNode(STDatetime, EndDatetime)
        End If

        If Chart1.Series.Count = 0 Then
            Chart1.Legend.Text = ""
            Chart1.Legend.Visible = False
        End If

        ' These query string values are read on every request but used only when CR is 1.
        Dim SiteID As String = Me.Context.Request.QueryString("SID")
        Dim NodeID As String = Me.Context.Request.QueryString("NID")
        Dim FilePath As String = Me.Context.Request.QueryString("FP")
        Dim StartDate As String = Me.Context.Request.QueryString("SD")
        Dim EndDate As String = Me.Context.Request.QueryString("ED")

        ' Defaults when absent: node text "1-255", site "0", start yesterday and end today, both
        ' at midnight.
        If NodeID = "" Then
            NodeID = "1-255"
        End If
        If SiteID = "" Then
            SiteID = "0"
        End If
        If StartDate = "" Then
            ' CStr writes the date in the current culture's short date form; at midnight no time
            ' part is added.
            StartDate = CStr(Now.AddDays(-1).Date)
        End If
        If EndDate = "" Then
            EndDate = CStr(Now.Date)
        End If

        Dim CreateImageFlag As String = Me.Context.Request.QueryString("CR")

        ' create X-Y scatter graph
        If CreateImageFlag = "1" Then
            ' CreateImage replaces the series built above with ones for the query string nodes and
            ' dates.
            Call CreateImage(SiteID, NodeID, FilePath, StartDate, EndDate)
        End If
    End Sub

    ''' <summary>
    ''' Set Chart Intitial settings
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InitializeControlSettings()

        Chart1.BackInterior = New Syncfusion.Drawing.BrushInfo(Syncfusion.Drawing.GradientStyle.Vertical, Color.White, Color.White)
        Chart1.ChartArea.BackInterior = New Syncfusion.Drawing.BrushInfo(Syncfusion.Drawing.GradientStyle.Vertical, Color.Transparent, Color.Transparent)
        Chart1.ChartInterior = New Syncfusion.Drawing.BrushInfo(Syncfusion.Drawing.GradientStyle.Vertical, Color.White, Color.White)

        Chart1.LegendPosition = ChartDock.Bottom


        ' Customizing Palette Colors
        Chart1.CustomPalette = New System.Drawing.Color() {Color.SandyBrown, Color.Red, Color.BlueViolet, Color.Green, Color.LightPink, Color.MediumBlue, Color.Black, _
        Color.Brown, Color.BurlyWood, Color.CadetBlue, Color.Chocolate, Color.Coral, Color.MediumOrchid, Color.Crimson, _
        Color.LightSlateGray, Color.MediumOrchid, Color.PeachPuff, Color.LimeGreen, Color.Moccasin, _
        Color.Orange, Color.Chartreuse, Color.YellowGreen, Color.Turquoise}

        ' color palette
        Chart1.Palette = ChartColorPalette.CustomPalette

        ' set border 3D style
        Chart1.BorderAppearance.SkinStyle = ChartBorderSkinStyle.Emboss
        Chart1.PrimaryXAxis.GridLineType.ForeColor = Color.LightGray
        Chart1.PrimaryYAxis.GridLineType.ForeColor = Color.LightGray


        'Chart1 axis tick color: OrangeRed for X axis
        Chart1.PrimaryXAxis.TickColor = Color.OrangeRed
        Chart1.PrimaryXAxis.TickSize = New System.Drawing.Size(3, 5)
        Chart1.PrimaryXAxis.SmallTickSize = New System.Drawing.Size(2, 2)
        Chart1.PrimaryXAxis.LabelAlignment = StringAlignment.Near
        Chart1.PrimaryXAxis.LabelIntersectAction = ChartLabelIntersectAction.None

        Chart1.PrimaryXAxis.LabelRotate = True
        Chart1.PrimaryXAxis.LabelRotateAngle = 270

        Chart1.PrimaryXAxis.Font = New System.Drawing.Font("Arial", 9, FontStyle.Bold)

        Chart1.PrimaryXAxis.DrawGrid = True
        Chart1.PrimaryXAxis.GridLineType.BackColor = Color.Transparent
        Chart1.PrimaryXAxis.GridLineType.ForeColor = Color.LightGray
        Chart1.PrimaryXAxis.GridLineType.Width = 1

        Chart1.EnableXZooming = True
        Chart1.PrimaryXAxis.HidePartialLabels = True

        ErrorDisplay_Label.Text = ""

        ' Defines the part of code that is used to draw the secondary y-axis
        ' set DrawGrid
        secYAxis.DrawGrid = True

        ' The default secondary range runs from 0 to 120 with labels every 20. Once a series is
        ' bound, InitChartBasedOnModel switches it to auto or to the manual range.
        secYAxis.Range = New MinMaxInfo(0, 120, 20)

        secYAxis.HidePartialLabels = True

        ' set opposed
        secYAxis.OpposedPosition = False

        ' set interaction
        secYAxis.LabelIntersectAction = ChartLabelIntersectAction.Rotate270

        ' set the valuetype to double
        secYAxis.ValueType = ChartValueType.Double

        ' set orientation of secondary-Axis
        secYAxis.Orientation = ChartOrientation.Vertical

        'Set the Y-Axis Grid line color to Light Gray 
        secYAxis.GridLineType.ForeColor = Color.LightGray
        ' Add the secondary y-axis to the axes collection
        If RSSI_CheckBox.Checked = True AndAlso Not Chart1.Axes.Contains(secYAxis) Then
            ' The secondary axis joins the chart only under the check box that also makes AddNode
            ' build RSSI series, the only series bound to it here.
            Chart1.Axes.Add(secYAxis)
        End If

        ' set Dual yaxis mode
        Chart1.ChartArea.YAxesLayoutMode = ChartAxesLayoutMode.DualYAxes
        ' set secondary yaxis title
        secYAxis.Title = "RSSI"


        ' With Indexed off, points sit at their X value, here OA dates, rather than at their
        ' position in the series. The X ranges are given in OA dates to match.
        Chart1.Indexed = False

        ' User settings run last so they override the defaults set above.
        UpdateChartUserSettings()
    End Sub

    ''' <summary>
    ''' Update user settings of Chart
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UpdateChartUserSettings()

        Try
            ' enable yzooming in both the y axis of the graph either 
            If YAXISZOOM_CheckBox.Checked = True Then
                Chart1.EnableYZooming = True
            Else
                Chart1.EnableYZooming = False
            End If

            ' update chart legend properties based on user selection
            If Legend_CheckBox.Checked = True Then
                Chart1.Legend.Visible = True
                Chart1.Legend.RepresentationType = ChartLegendRepresentationType.Year
                Chart1.Legend.ShowSymbol = True

            Else
                Chart1.Legend.Visible = False
            End If

            If Chart1.Series.Count = 0 Then
                Chart1.Legend.Text = ""
            End If

            Chart1.PrimaryXAxis.ValueType = Syncfusion.Windows.Forms.Chart.ChartValueType.DateTime
            ' CDate parses with the current culture. Unparsable text throws into the catch below,
            ' and the tooltip, log and title settings after this point are then not applied.
            Dim StDate As DateTime = CDate(StartDT_TextBox.Text)
            Dim ENDDate As DateTime = CDate(EndDT_TextBox.Text)

            Dim RangeMin As Double = StDate.AddSeconds(0).ToOADate
            Dim RangeMax As Double = ENDDate.AddSeconds(0).ToOADate
            ' The major interval is a tenth of the span. Example: a one-day span is 1.0 OA days,
            ' so the step is 0.1 days, or 2.4 hours.
            Dim Dateint As Double = (RangeMax - RangeMin) / 10

            Chart1.PrimaryXAxis.Range = New MinMaxInfo(RangeMin, RangeMax, Dateint)


            If Tooltip_CheckBox.Checked Then
                ' Region calculation and tooltips are switched on and off together.
                Chart1.CalcRegions = True
                Chart1.ShowToolTips = True
            Else
                Chart1.CalcRegions = False
                Chart1.ShowToolTips = False
            End If


            ' implement logarithmic mode
            ' set the valuetype of the axes to logarithmic to achieve log mode                             
            If Log_CheckBox.Checked = True Then
                ' Log mode applies to both Y axes. GetData drops zero values while it is on.
                Chart1.PrimaryYAxis.ValueType = ChartValueType.Logarithmic
                secYAxis.ValueType = ChartValueType.Logarithmic
            End If


            ' display title for the chart
            Chart1.Text = "WBM Node Sequence/RSSI Status Graph"
            ' Display primary X and Y axis labels                    
            Chart1.PrimaryXAxis.Title = "Timestamp"
            Chart1.PrimaryYAxis.Title = "Sequence"


        Catch Ex As Exception
            globalObject.Log(Ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try

    End Sub

    ''' <summary>
    ''' Plots the requested nodes and builds the name of the image file; one graph per NodeID.
    ''' </summary>
    ''' <param name="SiteID">Identifies the site.</param>
    ''' <param name="NodeID">Identifies the network device.</param>
    ''' <param name="FilePath">Network-accessible path to store the file.</param>
    ''' <remarks></remarks>
    Private Sub CreateImage(ByVal SiteID As String, ByVal NodeID As String, ByVal FilePath As String, ByVal StartDate As String, ByVal EndDate As String)

        Dim D2File As String


        ClearAllGraph()

        ' The controls are filled before AddNode because the series builders read the node list
        ' and calendar text from them, not from arguments.
        StartDT_TextBox.Text = StartDate
        EndDT_TextBox.Text = EndDate
        SelectedNodeID_TextBox.Text = NodeID

        ' After plotting, the image name is built as FilePath\NodeReading_SiteID_NodeID.png.
        ' Example: FilePath C:\img, SiteID 4 and NodeID 7 give C:\img\NodeReading_4_7.png.
        AddNode(StartDate, EndDate)


        ' name of the image file
        D2File = FilePath & "\NodeReading_" & SiteID & "_" & NodeID & ".png"

    End Sub

    ''' <summary>
    ''' Add Selected Node to Chart and setting Series properties
    ''' </summary>
    ''' <param name="StartDate"></param>
    ''' <param name="EndDate"></param>
    ''' <remarks></remarks>
    Private Sub AddNode(ByVal StartDate As String, ByVal EndDate As String)
        Dim NodeList As List(Of Integer)
        Dim ChartData As DataTable

        Try
            ' Each call starts from an empty series list, so the chart shows only the current
            ' selection. Sequence series are added before RSSI series.
            Chart1.Series.Clear()
            If Sequence_CheckBox.Checked Then
                AddNode_Sequence(StartDate, EndDate)
            End If
            If RSSI_CheckBox.Checked Then
                AddNode_RSSI(StartDate, EndDate)
            End If
        Catch Ex As Exception
            globalObject.Log(Ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
            ' On failure, series added before the exception stay on the chart.
            Return
        End Try
    End Sub

    ''' <summary>
    ''' Adds a "Temperature" data series to the Chart; one graph per selected NodeID.
    ''' </summary>
    ''' <param name="StartDate">Date and time from which to plot the Chart.</param>
    ''' <param name="EndDate">Date and time to which to plot the Chart.</param>
    ''' <remarks></remarks>
    Private Sub AddNode_Temperature(ByVal StartDate As String, ByVal EndDate As String)
        Dim NodeList As List(Of Integer)

        ' This follows the same flow as AddNode_Sequence with the TEMPERATURE type. It passes the
        ' StartDate and EndDate arguments to GetData and puts its series on the secondary axis.
        If SelectedNodeID_TextBox.Text = "" Then
            Exit Sub
        End If

        Chart1.Series.BeginUpdate()

        Dim STDtTime As Date
        Dim EDDtTime As Date
        Dim STDatetime, EndDatetime As String
        Try
            'Set Local culture for web app
            Dim CultureLocal As String
            CultureLocal = If(Request.UserLanguages Is Nothing, "", Request.UserLanguages(0))
            If CultureLocal.Contains("-") Then
                STDtTime = DateTime.Parse(StartDate, New System.Globalization.CultureInfo(CultureLocal))
            Else
                STDtTime = DateTime.Parse(StartDate)
            End If
            STDatetime = STDtTime.ToString(New System.Globalization.CultureInfo("en-US"))
            If CultureLocal.Contains("-") Then
                EDDtTime = DateTime.Parse(EndDate, New System.Globalization.CultureInfo(CultureLocal))
            Else
                EDDtTime = DateTime.Parse(EndDate)
            End If
            EndDatetime = EDDtTime.ToString(New System.Globalization.CultureInfo("en-US"))

            ' Then Add them 
            Dim SeriesName As String = ""
            Dim PointCount As Integer = 0
            Dim NodeIDList As List(Of Integer)
            NodeIDList = globalObject.GetNodeList(SelectedNodeID_TextBox.Text) 'Add list of selected nodeid
            ''''Get order of Nodeid thru selected start timestamp and end timestamp 
            Dim NodeIDListCol As List(Of Integer)
            NodeIDListCol = NodeOrderlist(NodeIDList, STDatetime, EndDatetime)

            Dim TotalRowCount As Integer = 0
            Dim Node_Name_Count As Integer = 0
            Dim NodeID As Integer = 0
            Dim Node_Data_List As Dictionary(Of DateTime, Double) = New Dictionary(Of DateTime, Double)
            Dim Temp_Series As String = ""
            Dim NodeListStr As New System.Text.StringBuilder
            For i As Integer = 0 To NodeIDListCol.Count - 1
                If i <> 0 Then
                    NodeListStr.Append(",")
                    NodeListStr.Append(NodeIDListCol(i))
                Else
                    NodeListStr.Append(NodeIDListCol(i))
                End If
            Next
            Dim dtFiltered As DataTable = globalObject.GetDataForGraph_WBM_BTRS(NodeListStr.ToString(), STDatetime, EndDatetime)
            If (dtFiltered.Rows.Count = 0) Then
                Chart1.Series.EndUpdate()
                Exit Sub
            End If
            'Check nodeorderListCol items and get describe number thru selected nodeList
            '='Then as per selected node count get data from db
            For Node_Name_Count = 0 To NodeIDListCol.Count - 1
                NodeID = NodeIDListCol(Node_Name_Count)
                Dim ChartData As DataTable
                SeriesName = ""
                Dim Index As Integer = 0
                Dim dv As DataView = dtFiltered.DefaultView
                dv.RowFilter = "NodeID=" & NodeID
                ChartData = dv.ToTable()
                PointCount = ChartData.Rows.Count  'testing
                If PointCount = 0 Then Continue For
                Dim ChartDataModel As DataTable = GetData(NodeID, StartDate, EndDate, SeriesName, "TEMPERATURE", ChartData) 'Get data table by datatype
                SeriesName = NodeID & "-" & SeriesName & "_Temperature"
                If ContainsSeries(SeriesName) > -1 Then Continue For
                ' create new chart series                    
                ' add proprty to set series type .
                Dim series As ChartSeries = New ChartSeries(SeriesName, ChartSeriesType.Line)

                Dim model As ChartImportData.ChartOversizedDataBindModel = New ChartImportData.ChartOversizedDataBindModel(Chart1, ChartDataModel, "X", "Y")
                InitChartBasedOnModel(model)
                series.SeriesModel = model
                AddHandler series.PrepareStyle, AddressOf Me.series_PrepareStyle_Temperature

                Chart1.Series.Add(series)

                AddHandler Chart1.ChartFormatAxisLabel, AddressOf Chart1_ChartFormatAxisLabel_Temperature

                ' sets symbol-size (Set the size of symbol)
                series.Style.Symbol.Size = New System.Drawing.Size(3, 3)
                ' specify symbol shape
                series.Style.Symbol.Shape = ChartSymbolShape.Circle
                ' Reset and reinitialize color to the series color
                series.Style.Symbol.ResetColor()
                ' Reset and reinitialize symbol border color to background color                
                series.Style.Symbol.Color = series.BackColor
                series.Style.DisplayText = False
                ' Reset and reinitialize the symbol border to the 
                ' background color of the series.
                series.Style.Symbol.Border.Color = series.BackColor


                'Tooltip format before initialize tooltip format set to temperature.
                'Then CreateToolTip add temperature Format
                'Both checks for conflection
                If Tooltip_CheckBox.Checked Then
                    series.PointsToolTipFormat = "{1}{2}"
                End If
                ' secondary axis
                series.YAxis = secYAxis
            Next
            Chart1.Series.EndUpdate()
        Catch Ex As Exception
            Chart1.Series.EndUpdate()
            globalObject.Log(Ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try

    End Sub

    ''' <summary>
    ''' Adds a "Battery" data series to the Chart; one graph per selected NodeID.
    ''' </summary>
    ''' <param name="StartDate">Date and time from which to plot the Chart.</param>
    ''' <param name="EndDate">Date and time to which to plot the Chart.</param>
    ''' <remarks></remarks>
    Private Sub AddNode_Battery(ByVal StartDate As String, ByVal EndDate As String)

        Dim NodeList As List(Of Integer)

        ' This follows the same flow as AddNode_Sequence with the BATTERY type; its series stay on
        ' the primary axis.
        If SelectedNodeID_TextBox.Text = "" Then
            Exit Sub
        End If

        Chart1.Series.BeginUpdate()

        Dim STDtTime As Date
        Dim EDDtTime As Date
        Dim STDatetime, EndDatetime As String
        Try
            'Set Local culture for web app
            Dim CultureLocal As String
            CultureLocal = If(Request.UserLanguages Is Nothing, "", Request.UserLanguages(0))
            If CultureLocal.Contains("-") Then
                STDtTime = DateTime.Parse(StartDate, New System.Globalization.CultureInfo(CultureLocal))
            Else
                STDtTime = DateTime.Parse(StartDate)
            End If
            STDatetime = STDtTime.ToString(New System.Globalization.CultureInfo("en-US"))
            If CultureLocal.Contains("-") Then
                EDDtTime = DateTime.Parse(EndDate, New System.Globalization.CultureInfo(CultureLocal))
            Else
                EDDtTime = DateTime.Parse(EndDate)
            End If
            EndDatetime = EDDtTime.ToString(New System.Globalization.CultureInfo("en-US"))

            ' Then Add them 
            Dim SeriesName As String = ""
            Dim PointCount As Integer = 0
            Dim NodeIDList As List(Of Integer)
            NodeIDList = globalObject.GetNodeList(SelectedNodeID_TextBox.Text) 'Add list of selected nodeid

            ''''Get order of Nodeid thru selected start timestamp and end timestamp 
            Dim NodeIDListCol As List(Of Integer)
            NodeIDListCol = NodeOrderlist(NodeIDList, STDatetime, EndDatetime)

            Dim TotalRowCount As Integer = 0
            Dim Node_Name_Count As Integer = 0
            Dim NodeID As Integer = 0
            Dim Node_Data_List As Dictionary(Of DateTime, Double) = New Dictionary(Of DateTime, Double)
            Dim Temp_Series As String = ""

            Dim NodeListStr As New System.Text.StringBuilder
            For i As Integer = 0 To NodeIDListCol.Count - 1
                If i <> 0 Then
                    NodeListStr.Append(",")
                    NodeListStr.Append(NodeIDListCol(i))
                Else
                    NodeListStr.Append(NodeIDListCol(i))
                End If
            Next
            Dim dtFiltered As DataTable = globalObject.GetDataForGraph_WBM_BTRS(NodeListStr.ToString(), STDatetime, EndDatetime)
            If (dtFiltered.Rows.Count = 0) Then
                Chart1.Series.EndUpdate()
                Exit Sub
            End If
            'Check nodeorderListCol items and get describe number thru selected nodeList
            '='Then as per selected node count get data from db
            For Node_Name_Count = 0 To NodeIDListCol.Count - 1
                NodeID = NodeIDListCol(Node_Name_Count)
                Dim ChartData As DataTable
                SeriesName = ""
                Dim Index As Integer = 0
                Dim dv As DataView = dtFiltered.DefaultView
                dv.RowFilter = "NodeID=" & NodeID
                ChartData = dv.ToTable()
                PointCount = ChartData.Rows.Count  'testing
                If PointCount = 0 Then Continue For
                Dim ChartDataModel As DataTable = GetData(NodeID, StartDT_TextBox.Text, EndDT_TextBox.Text, SeriesName, "BATTERY", ChartData) 'Get data table by datatype
                SeriesName = NodeID & "-" & SeriesName & "_Battery"
                If ContainsSeries(SeriesName) > -1 Then Continue For
                ' create new chart series                    
                ' add proprty to set series type .
                Dim series As ChartSeries = New ChartSeries(SeriesName, ChartSeriesType.Line)

                Dim model As ChartImportData.ChartOversizedDataBindModel = New ChartImportData.ChartOversizedDataBindModel(Chart1, ChartDataModel, "X", "Y")

                InitChartBasedOnModel(model)
                series.SeriesModel = model
                AddHandler series.PrepareStyle, AddressOf Me.series_PrepareStyle_Battery
                Chart1.Series.Add(series)
                AddHandler Chart1.ChartFormatAxisLabel, AddressOf Chart1_ChartFormatAxisLabel_Battery

                ' sets symbol-size (Set the size of symbol)
                series.Style.Symbol.Size = New System.Drawing.Size(3, 3)
                ' specify symbol shape
                series.Style.Symbol.Shape = ChartSymbolShape.Circle
                ' Reset and reinitialize color to the series color
                series.Style.Symbol.ResetColor()
                ' Reset and reinitialize symbol border color to background color                
                series.Style.Symbol.Color = series.BackColor
                series.Style.DisplayText = False
                ' Reset and reinitialize the symbol border to the 
                ' background color of the series.
                series.Style.Symbol.Border.Color = series.BackColor

                If Tooltip_CheckBox.Checked Then
                    series.PointsToolTipFormat = "{1}{2}"
                End If

            Next


            Chart1.Series.EndUpdate()
        Catch Ex As Exception
            Chart1.Series.EndUpdate()
            globalObject.Log(Ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub
    ''' <summary>
    ''' Adds a "Sequence" data series to the Chart; one graph per selected NodeID.
    ''' </summary>
    ''' <param name="StartDate">Date and time from which to plot the Chart.</param>
    ''' <param name="EndDate">Date and time to which to plot the Chart.</param>
    ''' <remarks></remarks>
    Private Sub AddNode_Sequence(ByVal StartDate As String, ByVal EndDate As String)

        Dim NodeList As List(Of Integer)

        ' With no node text, nothing is plotted. The return comes before BeginUpdate, so no
        ' EndUpdate is owed.
        If SelectedNodeID_TextBox.Text = "" Then
            Exit Sub
        End If

        ' Every normal exit below pairs this with EndUpdate.
        Chart1.Series.BeginUpdate()

        Dim STDtTime As Date
        Dim EDDtTime As Date
        Dim STDatetime, EndDatetime As String
        Try
            'Set Local culture for web app
            Dim CultureLocal As String
            CultureLocal = If(Request.UserLanguages Is Nothing, "", Request.UserLanguages(0))
            ' A browser tag with a region, such as en-GB, parses with that culture. A neutral tag
            ' such as en uses the thread's current culture.
            If CultureLocal.Contains("-") Then
                STDtTime = DateTime.Parse(StartDate, New System.Globalization.CultureInfo(CultureLocal))
            Else
                STDtTime = DateTime.Parse(StartDate)
            End If
            ' The window is rewritten in en-US form, so the data layer and NodeOrderlist get one
            ' fixed format whatever the browser culture. Example: 03/04 entered under en-GB, day
            ' first, comes out month first as 4/3.
            STDatetime = STDtTime.ToString(New System.Globalization.CultureInfo("en-US"))
            If CultureLocal.Contains("-") Then
                EDDtTime = DateTime.Parse(EndDate, New System.Globalization.CultureInfo(CultureLocal))
            Else
                EDDtTime = DateTime.Parse(EndDate)
            End If
            EndDatetime = EDDtTime.ToString(New System.Globalization.CultureInfo("en-US"))

            ' Then Add them 
            Dim SeriesName As String = ""
            Dim PointCount As Integer = 0
            Dim NodeIDList As List(Of Integer)
            NodeIDList = globalObject.GetNodeList(SelectedNodeID_TextBox.Text) 'Add list of selected nodeid
            ''''Get order of Nodeid thru selected start timestamp and end timestamp 
            Dim NodeIDListCol As List(Of Integer)
            NodeIDListCol = NodeOrderlist(NodeIDList, STDatetime, EndDatetime)

            Dim TotalRowCount As Integer = 0
            Dim Node_Name_Count As Integer = 0
            Dim NodeID As Integer = 0
            Dim Node_Data_List As Dictionary(Of DateTime, Double) = New Dictionary(Of DateTime, Double)
            Dim Temp_Series As String = ""
            Dim NodeListStr As New System.Text.StringBuilder
            ' This builds a comma list in NodeOrderlist order, e.g. 12,7,3.
            For i As Integer = 0 To NodeIDListCol.Count - 1
                If i <> 0 Then
                    NodeListStr.Append(",")
                    NodeListStr.Append(NodeIDListCol(i))
                Else
                    NodeListStr.Append(NodeIDListCol(i))
                End If
            Next
            ' One query fetches rows for all nodes; they are split per node below instead of
            ' querying once per node.
            Dim dtFiltered As DataTable = globalObject.GetDataForGraph_WBM_BTRS(NodeListStr.ToString(), STDatetime, EndDatetime)
            ' With no rows for any node, the chart is left without series.
            If (dtFiltered.Rows.Count = 0) Then
                Chart1.Series.EndUpdate()
                Exit Sub
            End If
            'Check nodeorderListCol items and get describe number thru selected nodeList
            '='Then as per selected node count get data from db
            For Node_Name_Count = 0 To NodeIDListCol.Count - 1
                NodeID = NodeIDListCol(Node_Name_Count)
                Dim ChartData As DataTable
                SeriesName = ""
                Dim Index As Integer = 0
                ' The table's DefaultView is shared, so the filter is replaced on every pass. Node
                ' 7 gives the filter NodeID=7, and ToTable copies only those rows.
                Dim dv As DataView = dtFiltered.DefaultView
                dv.RowFilter = "NodeID=" & NodeID
                ChartData = dv.ToTable()
                PointCount = ChartData.Rows.Count  'testing
                ' Nodes without rows in the window get no series.
                If PointCount = 0 Then Continue For
                ' GetData gets the calendar text here, not StartDate and EndDate. The X range it
                ' sets therefore starts and ends on the calendar values, while the query window
                ' above also carries the hour from the time lists. In CreateImage both hold the
                ' same text.
                Dim ChartDataModel As DataTable = GetData(NodeID, StartDT_TextBox.Text, EndDT_TextBox.Text, SeriesName, "SEQUENCE", ChartData) 'Get data table by datatype
                ' Example: node 7 with label North becomes 7-North_Sequence. The tooltip handler
                ' cuts the series text at the first hyphen and shows just 7.
                SeriesName = NodeID & "-" & SeriesName & "_Sequence"
                ' A name already on the chart is skipped, so a node that comes back twice from
                ' NodeOrderlist gets one series. AddNode cleared the series list first, so only
                ' names made in this pass can match.
                If ContainsSeries(SeriesName) > -1 Then Continue For
                ' create new chart series                    
                ' add proprty to set series type .
                Dim series As ChartSeries = New ChartSeries(SeriesName, ChartSeriesType.Line)
                Dim model As ChartImportData.ChartOversizedDataBindModel = New ChartImportData.ChartOversizedDataBindModel(Chart1, ChartDataModel, "X", "Y")
                ' This is called once per series, and every call sets the same Y ranges, so the
                ' last call decides.
                InitChartBasedOnModel(model)
                series.SeriesModel = model
                ' PrepareStyle builds each point's tooltip from the bound model.
                AddHandler series.PrepareStyle, AddressOf Me.series_PrepareStyle_Sequence
                Chart1.Series.Add(series)

                AddHandler Chart1.ChartFormatAxisLabel, AddressOf Chart1_ChartFormatAxisLabel_Sequence

                ' sets symbol-size (Set the size of symbol)
                series.Style.Symbol.Size = New System.Drawing.Size(3, 3)
                ' specify symbol shape
                series.Style.Symbol.Shape = ChartSymbolShape.Circle
                ' Reset and reinitialize color to the series color
                series.Style.Symbol.ResetColor()
                ' Reset and reinitialize symbol border color to background color                
                series.Style.Symbol.Color = series.BackColor
                series.Style.DisplayText = False
                ' Reset and reinitialize the symbol border to the 
                ' background color of the series.
                series.Style.Symbol.Border.Color = series.BackColor


                'Tooltip format before initialize tooltip format set to temperature.
                'Then CreateToolTip add temperature Format
                'Both checks for conflection
                If Tooltip_CheckBox.Checked Then
                    ' The PrepareStyle handler replaces this format with {2} and writes the
                    ' per-point text itself.
                    series.PointsToolTipFormat = "{1}{2}"
                End If

            Next


            Chart1.Series.EndUpdate()
        Catch Ex As Exception
            Chart1.Series.EndUpdate()
            globalObject.Log(Ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub
    ''' <summary>
    ''' Adds a "RSSI" data series to the Chart; one graph per selected NodeID.
    ''' </summary>
    ''' <param name="StartDate">Date and time from which to plot the Chart.</param>
    ''' <param name="EndDate">Date and time to which to plot the Chart.</param>
    ''' <remarks></remarks>
    Private Sub AddNode_RSSI(ByVal StartDate As String, ByVal EndDate As String)
        Dim NodeList As List(Of Integer)

        ' This follows the same flow as AddNode_Sequence, but takes column 2 through GetData and
        ' binds each series to the secondary axis.
        If SelectedNodeID_TextBox.Text = "" Then
            Exit Sub
        End If
        Chart1.Series.BeginUpdate()

        Dim STDtTime As Date
        Dim EDDtTime As Date
        Dim STDatetime, EndDatetime As String
        Try
            'Set Local culture for web app
            Dim CultureLocal As String
            CultureLocal = If(Request.UserLanguages Is Nothing, "", Request.UserLanguages(0))
            If CultureLocal.Contains("-") Then
                STDtTime = DateTime.Parse(StartDate, New System.Globalization.CultureInfo(CultureLocal))
            Else
                STDtTime = DateTime.Parse(StartDate)
            End If
            STDatetime = STDtTime.ToString(New System.Globalization.CultureInfo("en-US"))
            If CultureLocal.Contains("-") Then
                EDDtTime = DateTime.Parse(EndDate, New System.Globalization.CultureInfo(CultureLocal))
            Else
                EDDtTime = DateTime.Parse(EndDate)
            End If
            EndDatetime = EDDtTime.ToString(New System.Globalization.CultureInfo("en-US"))

            ' Then Add them 
            Dim SeriesName As String = ""
            Dim PointCount As Integer = 0
            Dim NodeIDList As List(Of Integer)
            NodeIDList = globalObject.GetNodeList(SelectedNodeID_TextBox.Text) 'Add list of selected nodeid

            ''''Get order of Nodeid thru selected start timestamp and end timestamp 
            Dim NodeIDListCol As List(Of Integer)
            NodeIDListCol = NodeOrderlist(NodeIDList, STDatetime, EndDatetime)


            Dim TotalRowCount As Integer = 0
            Dim Node_Name_Count As Integer = 0
            Dim NodeID As Integer = 0
            Dim Node_Data_List As Dictionary(Of DateTime, Double) = New Dictionary(Of DateTime, Double)
            Dim Temp_Series As String = ""

            Dim NodeListStr As New System.Text.StringBuilder
            For i As Integer = 0 To NodeIDListCol.Count - 1
                If i <> 0 Then
                    NodeListStr.Append(",")
                    NodeListStr.Append(NodeIDListCol(i))
                Else
                    NodeListStr.Append(NodeIDListCol(i))
                End If
            Next
            Dim dtFiltered As DataTable = globalObject.GetDataForGraph_WBM_BTRS(NodeListStr.ToString(), STDatetime, EndDatetime)
            If (dtFiltered.Rows.Count = 0) Then
                Chart1.Series.EndUpdate()
                Exit Sub
            End If
            'Check nodeorderListCol items and get describe number thru selected nodeList
            '='Then as per selected node count get data from db
            For Node_Name_Count = 0 To NodeIDListCol.Count - 1
                NodeID = NodeIDListCol(Node_Name_Count)
                Dim ChartData As DataTable
                SeriesName = ""
                Dim Index As Integer = 0
                Dim dv As DataView = dtFiltered.DefaultView
                dv.RowFilter = "NodeID=" & NodeID
                ChartData = dv.ToTable()
                PointCount = ChartData.Rows.Count  'testing
                If PointCount = 0 Then Continue For
                Dim ChartDataModel As DataTable = GetData(NodeID, StartDT_TextBox.Text, EndDT_TextBox.Text, SeriesName, "RSSI", ChartData) 'Get data table by datatype
                SeriesName = NodeID & "-" & SeriesName & "_RSSI"
                If ContainsSeries(SeriesName) > -1 Then Continue For

                ' create new chart series                    
                ' add proprty to set series type .
                Dim series As ChartSeries = New ChartSeries(SeriesName, ChartSeriesType.Line)
                Dim model As ChartImportData.ChartOversizedDataBindModel = New ChartImportData.ChartOversizedDataBindModel(Chart1, ChartDataModel, "X", "Y")

                InitChartBasedOnModel(model)
                series.SeriesModel = model
                AddHandler series.PrepareStyle, AddressOf Me.series_PrepareStyle_RSSI
                Chart1.Series.Add(series)
                AddHandler Chart1.ChartFormatAxisLabel, AddressOf Chart1_ChartFormatAxisLabel_RSSI

                ' sets symbol-size (Set the size of symbol)
                series.Style.Symbol.Size = New System.Drawing.Size(3, 3)
                ' specify symbol shape
                series.Style.Symbol.Shape = ChartSymbolShape.Circle
                ' Reset and reinitialize color to the series color
                series.Style.Symbol.ResetColor()
                ' Reset and reinitialize symbol border color to background color                
                series.Style.Symbol.Color = series.BackColor
                series.Style.DisplayText = False
                ' Reset and reinitialize the symbol border to the 
                ' background color of the series.
                series.Style.Symbol.Border.Color = series.BackColor


                'Tooltip format before initialize tooltip format set to temperature.
                'Then CreateToolTip add temperature Format
                'Both checks for conflection
                If Tooltip_CheckBox.Checked Then
                    series.PointsToolTipFormat = "{1}{2}"
                End If

                ' RSSI is plotted against the secondary axis, which InitializeControlSettings
                ' added under the same check box that leads here.
                series.YAxis = secYAxis ' secondary axis
            Next
            Chart1.Series.EndUpdate()
        Catch Ex As Exception
            Chart1.Series.EndUpdate()
            globalObject.Log(Ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try

    End Sub

    ''' <summary>
    ''' Initialize Chart Model and update Chart X and Y axis limits
    ''' </summary>
    ''' <param name="model"></param>
    ''' <remarks></remarks>
    Private Sub InitChartBasedOnModel(ByVal model As ChartImportData.ChartOversizedDataBindModel)

        Try

            ' set axis as auto-scaled based on user selection
            If AutoScale_CheckBox.Checked Then
                ' Both Y axes share one scaling mode and one manual range.
                Chart1.PrimaryYAxis.RangeType = ChartAxisRangeType.Auto
                secYAxis.RangeType = ChartAxisRangeType.Auto
            Else
                ' Set the Min and Max values to the Y-Axis
                Chart1.PrimaryYAxis.RangeType = ChartAxisRangeType.Set
                secYAxis.RangeType = ChartAxisRangeType.Set

                ' The interval is (Max-Min)/10, so the range always has ten intervals. Example:
                ' Min 0 and Max 200 give steps of 20, and Min -100 and Max -20 give steps of 8.
                ' Non-numeric text makes CDbl throw; the error is logged and
                ' shown, and the range type is already Set while the ranges keep their earlier
                ' values.
                Chart1.PrimaryYAxis.Range = New MinMaxInfo(CDbl(Min_TextBox.Text), CDbl(Max_TextBox.Text), (CDbl(Max_TextBox.Text) - CDbl(Min_TextBox.Text)) / 10)

                secYAxis.Range = New MinMaxInfo(CDbl(Min_TextBox.Text), CDbl(Max_TextBox.Text), (CDbl(Max_TextBox.Text) - CDbl(Min_TextBox.Text)) / 10)

            End If
        Catch Ex As Exception
            globalObject.Log(Ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub

    ''' <summary>
    ''' Build the chart data table of a node
    ''' </summary>
    ''' <param name="NodeID"></param>
    ''' <param name="StartDate"></param>
    ''' <param name="EndDate"></param>
    ''' <param name="SeriesName"></param>
    ''' <param name="DataType"></param>
    ''' <param name="Node_DataTable"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetData(ByVal NodeID As Integer, ByVal StartDate As String, ByVal EndDate As String, ByRef SeriesName As String, ByVal DataType As String, ByVal Node_DataTable As DataTable) As DataTable
        Dim table As DataTable
        Dim start_dt As Date
        Dim previous_dt As Date
        Try
            Dim beg_dt As Date
            beg_dt = StartDate
            Dim end_dt As Date
            end_dt = EndDate

            table = New DataTable
            ' X is typed DateTime for the date axis. Y is given no type, so it is a String column
            ' and the Double written into it is stored as text.
            Dim Xvalue As DataColumn = New DataColumn("X", GetType(System.DateTime))
            table.Columns.Add(Xvalue)
            table.Columns.Add(New DataColumn("Y"))
            Dim prev_dt As Date
            Dim NodeTableData As DataRow
            Dim PointCount As Integer = 0
            Dim NodeDataListCount As Integer = 0
            Dim SelectedTime As Date
            Dim SelectedVoltage As Double = 0.0
            PointCount = Node_DataTable.Rows.Count
            ' Under 3000 rows every row becomes a point. At 3000 or more, the rows go through
            ' compression. Example: 2999 rows plot as they are; 3000 rows are compressed.
            If PointCount < 3000 Then
                For _point_index As Integer = 0 To Node_DataTable.Rows.Count - 1
                    ' Row columns are read by position: 0 timestamp, 1 sequence value, 2 RSSI, 3
                    ' series label. SeriesName is overwritten on every row, so the caller sees the
                    ' label of the last row.
                    SeriesName = Node_DataTable.Rows(_point_index).Item(3)
                    SelectedTime = Node_DataTable.Rows(_point_index).Item(0)
                    If DataType = "SEQUENCE" Then
                        If Node_DataTable.Rows(_point_index).Item(1) Is DBNull.Value Then Continue For
                        If Log_CheckBox.Checked Then
                            ' Zero is dropped in log mode because a logarithmic axis has no
                            ' position for zero.
                            If Node_DataTable.Rows(_point_index).Item(1) = 0 Then Continue For
                        End If
                        SelectedVoltage = Node_DataTable.Rows(_point_index).Item(1)
                    ElseIf DataType = "RSSI" Then
                        If Node_DataTable.Rows(_point_index).Item(2) Is DBNull.Value Then Continue For
                        If Log_CheckBox.Checked Then
                            If Node_DataTable.Rows(_point_index).Item(2) = 0 Then Continue For
                        End If
                        SelectedVoltage = Node_DataTable.Rows(_point_index).Item(2)
                    End If
                    NodeTableData = table.NewRow
                    NodeTableData.Item(0) = SelectedTime
                    NodeTableData.Item(1) = SelectedVoltage
                    table.Rows.Add(NodeTableData)
                Next _point_index
            Else 'Logic to compressed Data if Node table greter than 3000 for Exceled grid
                Dim NodeDataList As Dictionary(Of DateTime, Double) = New Dictionary(Of DateTime, Double)
                NodeDataList.Clear()
                For _point_index As Integer = 0 To Node_DataTable.Rows.Count - 1
                    SeriesName = Node_DataTable.Rows(_point_index).Item(3)
                    ' Only the first row at each timestamp is kept. Later rows with the same
                    ' timestamp are passed over, so the dictionary never meets a duplicate key.
                    If Not NodeDataList.ContainsKey(CDate(Node_DataTable.Rows(_point_index).Item(0))) Then
                        If DataType = "SEQUENCE" Then
                            If Node_DataTable.Rows(_point_index).Item(1) Is DBNull.Value Then Continue For
                            NodeDataList.Add(CDate(Node_DataTable.Rows(_point_index).Item(0)), CDbl(Node_DataTable.Rows(_point_index).Item(1)))
                        ElseIf DataType = "RSSI" Then
                            If Node_DataTable.Rows(_point_index).Item(2) Is DBNull.Value Then Continue For
                            NodeDataList.Add(CDate(Node_DataTable.Rows(_point_index).Item(0)), CDbl(Node_DataTable.Rows(_point_index).Item(2)))
                        End If

                    End If
                Next _point_index
                ' The per-node delta in seconds is handed to the compression step as it is.
                Dim deltaSeconds As Integer = globalObject.GetNodeIDDelta(NodeID)
                Dim CompressedNodeDataList As Dictionary(Of DateTime, Double) = New Dictionary(Of DateTime, Double)
                CompressedNodeDataList = globalObject.GetCompressedData(NodeDataList, deltaSeconds)
                For Each _element As KeyValuePair(Of DateTime, Double) In CompressedNodeDataList
                    SelectedTime = _element.Key
                    SelectedVoltage = _element.Value
                    ' In this path the log-mode zero check runs after compression, on the
                    ' compressed values.
                    If Log_CheckBox.Checked Then
                        If _element.Value = 0 Then Continue For
                    End If

                    NodeTableData = table.NewRow
                    NodeTableData.Item(0) = SelectedTime
                    NodeTableData.Item(1) = SelectedVoltage
                    table.Rows.Add(NodeTableData)
                Next
                ' Example entry: node 7 with 5000 rows compressed to 812 logs "7 Data is
                ' compressed. PointsBeforeComp;PointsAfterComp5000;812". The first count includes
                ' rows later skipped for nulls.
                globalObject.Log(NodeID & " Data is compressed. PointsBeforeComp;PointsAfterComp" & PointCount & ";" & CompressedNodeDataList.Count, "TALVITRAWebApp", ModuleName)
            End If
            ' Each series call resets the X range to the same StartDate to EndDate, replacing the
            ' range set in UpdateChartUserSettings. Example: a two-day span is 2.0 in OA days, so
            ' the step is 0.2 days, or 4.8 hours.
            Chart1.PrimaryXAxis.RangeType = ChartAxisRangeType.Set
            start_dt = CDate(StartDate)
            previous_dt = CDate(EndDate)

            Dim RangeMin As Double = start_dt.AddSeconds(0).ToOADate
            Dim RangeMax As Double = previous_dt.AddSeconds(0).ToOADate
            Dim Dateint As Double = (RangeMax - RangeMin) / 10

            ' set X axis range type as Date
            Chart1.PrimaryXAxis.Range = New MinMaxInfo(RangeMin, RangeMax, Dateint)

            Return table
        Catch Ex As Exception
            globalObject.Log(Ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
        ' Reached only after an exception, so callers receive Nothing.
        Return Nothing
    End Function

    ''' <summary>
    ''' Gets the total row count
    ''' </summary>
    ''' <param name="NodeID"></param>
    ''' <param name="STDatetime"></param>
    ''' <param name="EndDatetime"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetTotalRowCount(ByVal NodeID As Integer, ByVal STDatetime As String, ByVal EndDatetime As String) As Integer
        GetTotalRowCount = 0
        Dim RowCount As Integer = 0
        Dim Sbquery As New StringBuilder
        Dim NodeIDListCol As List(Of Integer)
        Dim query As String = ""

        NodeIDListCol = New List(Of Integer)
        query = "SELECT BatteryStatus " & _
            " FROM [dbo].[NodeStatus] " & _
            " where NodeID in(" + CType(NodeID, String) + ")" & _
            " and timestamp between @STDatetime and @EndDatetime"

        Try
            'Create connection object and pass the sql connection string to connect to db
            Using sqlconn As New SqlConnection(ConnectionString)
                sqlconn.Open()
                'Create command object and pass the sql command to get required data from database  
                Dim sqlcmd As New SqlCommand(query, sqlconn)
                sqlcmd.Parameters.AddWithValue("@STDatetime", STDatetime)
                sqlcmd.Parameters.AddWithValue("@EndDatetime", EndDatetime)
                'A row of data is read by using  SqlDataReader object
                Dim dr As SqlDataReader = sqlcmd.ExecuteReader()

                ' no data to fill
                If dr.HasRows = False Then
                    ' Returning inside Using still closes the connection.
                    Return 0

                End If
                RowCount = 0
                'Retriev and read all the rows of data
                While dr.Read() = True
                    ' Rows are counted by reading each one in turn.
                    RowCount = RowCount + 1
                End While

                'Close the SqlDatareader and connection after retrieving the row of data 
                sqlconn.Close()

            End Using

        Catch Ex As Exception
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(Ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
        Return RowCount
    End Function

    ''' <summary>
    ''' Set tooltip text for Temperature graph tooltip
    ''' Line breaks are represented by <br/> in ToolTip
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="args"></param>
    ''' <remarks></remarks>
    Private Sub series_PrepareStyle_Temperature(ByVal sender As Object, ByVal args As ChartPrepareStyleInfoEventArgs)

        Try
            Dim tempseries As ChartSeries
            tempseries = TryCast(sender, ChartSeries)
            Dim model As ChartImportData.ChartOversizedDataBindModel = CType(tempseries.SeriesModel, ChartImportData.ChartOversizedDataBindModel)
            tempseries.PointsToolTipFormat = "{2}"

            If args IsNot Nothing Then
                Dim dtX As Date = CDate(model.GetXData(args.Index))
                Dim yValues As Double() = model.GetY(args.Index)
                Dim dtY As Double = yValues(0)

                ' Example: series 7-North_Temperature at 23.6 shows its name, the timestamp and
                ' "Temperature= 24", since F0 rounds to a whole number.
                args.Style.ToolTip = tempseries.Text & "<br/> Timestamp= " & GetFormattedLabelText(dtX) & "; <br/> Temperature= " & dtY.ToString("F0")

            End If
            ' Handled makes the chart use the style set here.
            args.Handled = True
        Catch Ex As Exception
            globalObject.Log(Ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub

    ''' <summary>
    ''' Set tooltip text for Battery graph tooltip
    ''' Line breaks are represented by <br/> in ToolTip
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="args"></param>
    ''' <remarks></remarks>
    Private Sub series_PrepareStyle_Battery(ByVal sender As Object, ByVal args As ChartPrepareStyleInfoEventArgs)

        Try
            Dim tempseries As ChartSeries
            tempseries = TryCast(sender, ChartSeries)
            Dim model As ChartImportData.ChartOversizedDataBindModel = CType(tempseries.SeriesModel, ChartImportData.ChartOversizedDataBindModel)
            tempseries.PointsToolTipFormat = "{2}"

            If args IsNot Nothing Then
                Dim dtX As Date = CDate(model.GetXData(args.Index))
                Dim yValues As Double() = model.GetY(args.Index)
                Dim dtY As Double = yValues(0)

                args.Style.ToolTip = tempseries.Text & "<br/> Timestamp= " & GetFormattedLabelText(dtX) & "; <br/> Battery= " & dtY.ToString("F0")

            End If
            args.Handled = True
        Catch Ex As Exception
            globalObject.Log(Ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub
    ''' <summary>
    ''' Set tooltip text for Sequence graph tooltip
    ''' Line breaks are represented by <br/> in ToolTip
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="args"></param>
    ''' <remarks></remarks>
    Private Sub series_PrepareStyle_Sequence(ByVal sender As Object, ByVal args As ChartPrepareStyleInfoEventArgs)

        Try
            Dim tempseries As ChartSeries
            tempseries = TryCast(sender, ChartSeries)
            Dim model As ChartImportData.ChartOversizedDataBindModel = CType(tempseries.SeriesModel, ChartImportData.ChartOversizedDataBindModel)
            tempseries.PointsToolTipFormat = "{2}"

            If args IsNot Nothing Then
                Dim dtX As Date = CDate(model.GetXData(args.Index))
                Dim yValues As Double() = model.GetY(args.Index)
                Dim dtY As Double = yValues(0)

                ' Example: series 7-North_Sequence at 1234 shows 7, the timestamp and 1234, each
                ' on its own line.
                args.Style.ToolTip = tempseries.Text.Split("-"c)(0) & "<br/>" & GetFormattedLabelText(dtX) & ";<br/>" & dtY.ToString("F0")

            End If
            args.Handled = True
        Catch Ex As Exception
            globalObject.Log(Ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub

    ''' <summary>
    ''' Set tooltip text for RSSI graph tooltip
    ''' Line breaks are represented by <br/> in ToolTip
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="args"></param>
    ''' <remarks></remarks>
    Private Sub series_PrepareStyle_RSSI(ByVal sender As Object, ByVal args As ChartPrepareStyleInfoEventArgs)

        Try
            Dim tempseries As ChartSeries
            tempseries = TryCast(sender, ChartSeries)
            Dim model As ChartImportData.ChartOversizedDataBindModel = CType(tempseries.SeriesModel, ChartImportData.ChartOversizedDataBindModel)
            tempseries.PointsToolTipFormat = "{2}"

            If args IsNot Nothing Then
                Dim dtX As Date = CDate(model.GetXData(args.Index))
                Dim yValues As Double() = model.GetY(args.Index)
                Dim dtY As Double = yValues(0)

                ' Only the series text is split, so a value of -61.4 still shows with its sign as
                ' -61.
                args.Style.ToolTip = tempseries.Text.Split("-"c)(0) & "<br/>" & GetFormattedLabelText(dtX) & ";<br/>" & dtY.ToString("F0")

            End If
            args.Handled = True
        Catch Ex As Exception
            globalObject.Log(Ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub

    ''' <summary>
    ''' Set Tooltip Formatted text for X axis labels
    ''' </summary>
    ''' <param name="dtX"></param>
    ''' <returns>Tooltip text</returns>
    ''' <remarks></remarks>
    Private Function GetFormattedLabelText(ByVal dtX As DateTime) As String
        ' DateTime.ToString() uses the current culture's short date and long time patterns.
        GetFormattedLabelText = dtX.ToString()
    End Function

    ''' <summary>
    ''' Select Node order from db as per Network highest Rassi value timestamp of nodes selected by user
    ''' </summary>
    ''' <param name="NodeIDListCol"></param>
    ''' <param name="stDatetime"></param>
    ''' <param name="edDatetime"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function NodeOrderlist(ByVal NodeIDListCol As List(Of Integer), ByVal stDatetime As String, ByVal edDatetime As String) As List(Of Integer)
        'Get order of Nodeid of nested node thru selected start date time end date time Network 
        Dim connString As String
        Dim RowCount As Integer = 0
        Dim Sbquery As New System.Text.StringBuilder
        ' The IDs are joined with commas and no trailing comma, e.g. 3,7,12.
        For RowCount = 0 To NodeIDListCol.Count - 1
            Sbquery.Append(NodeIDListCol(RowCount))
            If RowCount < NodeIDListCol.Count - 1 Then
                Sbquery.Append(",")
            End If
        Next

        connString = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
        Dim query As String = ""
        Dim NodeIDCol As List(Of Integer)
        NodeIDCol = New List(Of Integer)
        ' For each node, this joins its latest Diagnostic row inside the window and sorts by that
        ' row's RSSI0, strongest first. Nodes with no Diagnostic row in the window drop out of the
        ' result and are not plotted. A node with two rows at its latest timestamp appears twice.
        query = "select" & vbTab & "re.nodeid, re.timestamp, re.RSSI0 " & _
                "from    dbo.Diagnostic re " & _
                "Join ( " & _
                "SELECT" & vbTab & "NodeID, MAX([timestamp]) AS [timestamp] " & _
                "FROM dbo.Diagnostic " & _
                "where timestamp between '" & stDatetime & "' and '" & edDatetime & "' " & _
                " Group BY NodeID ) reMax ON re.NodeID = reMax.NodeID AND re.timestamp = reMax.timestamp " & _
                "where" & vbTab & "re.NodeID in (" + Sbquery.ToString + ") " & _
                " order by re.RSSI0 DESC "

        Try
            Dim dt_Nodeid As DataTable = globalObject.GetDBSelectResult(query, "")
            Dim col As Integer = 0
            For col = 0 To dt_Nodeid.Rows.Count - 1
                NodeIDCol.Add(CInt(dt_Nodeid.Rows(col).Item(0)))
            Next col
            ' The caller's list comes back unchanged only when no selected node has any Diagnostic
            ' row in the window. Example: for selection 3,7,12 with rows only for 7 and 12, the
            ' result is just those two, ordered by RSSI0. With rows for none, the result is
            ' 3,7,12.
            If dt_Nodeid.Rows.Count = 0 Then
                NodeIDCol = NodeIDListCol
            End If
        Catch Ex As Exception
            globalObject.Log(Ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try

        ' If the query throws, the list holds whatever was added before the failure, often
        ' nothing, and the caller then plots no series.
        Return NodeIDCol
    End Function
    Private Sub FillNodeList()
        Dim ConnString As String
        ConnString = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
        Dim query As String = ""
        Dim gaList As String = ""
        StartNodeID_DropDownList.Items.Clear()
        ' Index 0 is the "Select" placeholder. AllNodes_CheckBox_CheckedChanged starts reading at
        ' index 1, and the selection handler ignores "Select".
        StartNodeID_DropDownList.Items.Add("Select")
        query = "SELECT [NodeID],[description]" & _
                " FROM [dbo].[Nodesettings]" & _
                " where (DeviceDetail='UPS') and (Units='mV') "
        Try
            'Create connection object and pass the sql connection string to connect to db
            Using sqlconn As New SqlConnection(ConnString)
                'Open the database connection
                sqlconn.Open()
                'Create command object and pass the sql command to get required data from database  
                Dim sqlcmd As New SqlCommand(query, sqlconn)
                'A row of data is read by using  SqlDataReader object
                Dim dr As SqlDataReader = sqlcmd.ExecuteReader()
                ' no data to fill
                If Not dr.HasRows Then
                    ' Leaving inside Using still closes the connection, and the list then holds
                    ' only the placeholder.
                    Exit Sub
                End If
                'Read the data 
                While (dr.Read())
                    'Loop the data from row
                    gaList = dr.Item(0) & "-" & dr.Item(1)
                    StartNodeID_DropDownList.Items.Add(gaList)
                End While
                sqlconn.Close()
            End Using
        Catch Ex As Exception
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(Ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
    End Sub

    ''' <summary>
    ''' Check whether a specified series exists in the chart
    ''' </summary>
    ''' <param name="SeriesName"></param>
    ''' <returns>
    ''' the index of the series if it exists 
    ''' -1 if it does not exist 
    ''' </returns>
    ''' <remarks></remarks>
    Private Function ContainsSeries(ByVal SeriesName As String) As Integer

        ' Iterates through all the series in the chart and return the index of the series with the specified name 
        Dim i As Integer = 0
        ' This is a linear search by series name; the first match wins.
        While i < Chart1.Series.Count
            If Chart1.Series(i).Name = SeriesName Then
                Return i

            End If
            i += 1
        End While
        Return -1

    End Function

    ''' <summary>
    ''' Event for clicking remove button to remove data series 
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Sub Remove_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Remove_Button.Click
        globalObject.Log("Enter Remove_Button_Click()", "TALVITRAWebApp", ModuleName)

        ResetZoom()
        ' Load already built the chart for this postback, and click handlers run after Load, so
        ' clearing here leaves this response's chart empty.
        Chart1.Series.Clear()

        If Chart1.Series.Count = 0 Then
            Chart1.Legend.Text = ""
            Chart1.Legend.Visible = False
        End If
        globalObject.Log("Exit Remove_Button_Click()", "TALVITRAWebApp", ModuleName)
    End Sub

    ''' <summary>
    ''' Event for revert zoom on 
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ResetZoom()
        ' revert zoom 
        Chart1.ZoomOutIncrement = 1
        ' A zoom factor of 1 shows the full range on each axis.
        Chart1.PrimaryXAxis.ZoomFactor = 1
        Chart1.PrimaryYAxis.ZoomFactor = 1
        secYAxis.ZoomFactor = 1
    End Sub

    Protected Sub Add_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Add_Button.Click
        ' Load has already run for this postback, and UpdateGraph starts True on every request.
        UpdateGraph = True
        globalObject.Log("Enter Add_Button_Click()", "TALVITRAWebApp", ModuleName)

    End Sub

    Private Sub ClearAllGraph()
        Dim Index As Integer
        For Index = 0 To Chart1.Series.Count - 1
            ' The For bound is fixed when the loop starts, so removing index 0 that many times
            ' empties the collection.
            Chart1.Series.RemoveAt(0)

        Next
    End Sub

    ''' <summary>
    ''' Event changed on clicking AutoScale_CheckBox
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Sub AutoScale_CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles AutoScale_CheckBox.CheckedChanged
        globalObject.Log("Enter AutoScale_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)


        If AutoScale_CheckBox.Checked = True Then
            Max_TextBox.Enabled = False
            Min_TextBox.Enabled = False
        Else
            'set manual range of Min_TextBox and Max_TextBox
            Max_TextBox.Enabled = True
            Min_TextBox.Enabled = True
        End If
        UpdateGraph = True
        ' Load already ran once for this postback with the posted values. This call rebuilds the
        ' chart a second time, repeating the login check and log entries as well.
        Page_Load(sender, e)

        globalObject.Log("Exit AutoScale_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)
    End Sub

    ''' <summary>
    ''' Event changed on clicking AllNodes_CheckBox
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Sub AllNodes_CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles AllNodes_CheckBox.CheckedChanged
        globalObject.Log("Enter AllNodes_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)
        Dim CountNodeList As Integer
        If AllNodes_CheckBox.Checked = True Then
            SelectedNodeID_TextBox.Text = ""
            Dim NodeListss As String = ""
            ' With only the placeholder there are no nodes, so the text stays empty and the chart
            ' is not rebuilt.
            If StartNodeID_DropDownList.Items.Count < 2 Then Exit Sub
            ' This joins the IDs of items 1 to the last. Example: Select, 7-North and 12-South
            ' give 7,12.
            NodeListss = StartNodeID_DropDownList.Items(1).Text.Split("-"c)(0)
            For CountNodeList = 2 To StartNodeID_DropDownList.Items.Count - 1
                NodeListss = NodeListss & "," & StartNodeID_DropDownList.Items(CountNodeList).Text.Split("-"c)(0)
            Next
            SelectedNodeID_TextBox.Text = NodeListss

        Else
            SelectedNodeID_TextBox.Text = ""
        End If
        Page_Load(sender, e)
        globalObject.Log("Exit AllNodes_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)
    End Sub

    Protected Sub ResetZoom_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ResetZoom_Button.Click
        UpdateGraph = True
        Chart1.ZoomOutIncrement = 1
        Chart1.PrimaryXAxis.ZoomFactor = 1
        Chart1.PrimaryYAxis.ZoomFactor = 1
        secYAxis.ZoomFactor = 1
        Page_Load(sender, e)
    End Sub
    Protected Sub AddNode_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AddNode_Button.Click
        ' The selected ID is appended without checking whether it is already listed. Repeated IDs
        ' end up as one series.
        If SelectedNodeID_TextBox.Text <> "" Then
            SelectedNodeID_TextBox.Text = SelectedNodeID_TextBox.Text & "," & StartNodeID_DropDownList.Text.Split("-"c)(0)
        Else
            SelectedNodeID_TextBox.Text = StartNodeID_DropDownList.Text.Split("-"c)(0)
        End If

    End Sub

    ''' <summary>
    ''' Tooltip selection change event
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Sub Tooltip_CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Tooltip_CheckBox.CheckedChanged
        globalObject.Log("Enter Tooltip_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)

    End Sub

    Protected Sub YAXISZOOM_CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles YAXISZOOM_CheckBox.CheckedChanged
        globalObject.Log("Enter YAXISZOOM_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)

    End Sub

    Protected Sub Page_LoadComplete(ByVal sender As Object, ByVal e As System.EventArgs) _
                        Handles Me.LoadComplete

        globalObject.Log("Enter Page_LoadComplete()", "TALVITRAWebApp", ModuleName)
    End Sub

    ''' <summary>
    ''' Click event Changed for Menu 1 Name daily weekly monthly 3months 6 months Yearly
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Sub Menu1_MenuItemClick(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.MenuEventArgs) Handles Menu1.MenuItemClick
        Try
            UpdateGraph = True
            Dim selectedPeriod As Integer = 0  'daily by default selected
            If e.Item.Text <> "" Then  'value assigned by e.Item.Text  set menu item text by set number as 1 week 30 days 90 days 180 days and Year
                ' The item text is the period in days. Empty text means 0, and non-numeric text
                ' throws and is reported by the catch.
                selectedPeriod = CType(e.Item.Text, Integer)
            End If
            'Fetch end date from the textbox
            Dim endDate As DateTime = Nothing
            'Fetch start date from the textbox
            Dim startDateSD As DateTime = Nothing  'at menu updating while need to update this start date and end date
            Dim Culture_local As String = If(Request.UserLanguages Is Nothing, "", Request.UserLanguages(0)) 'set Culture accroding local region
            Dim StartDate As String = StartDT_TextBox.Text  'assigning start datetimetextbox and endtimetextbox text.
            Dim EndDateText As String = EndDT_TextBox.Text
            'Check Culture value having '-' character indicated having timezone value so using Culture as System.Globalization
            If Culture_local.Contains("-") Then
                startDateSD = DateTime.Parse(StartDate, New System.Globalization.CultureInfo(Culture_local))
            Else
                startDateSD = DateTime.Parse(StartDate)
            End If

            Dim STInvarient As String = startDateSD.ToString(New System.Globalization.CultureInfo("en-US"))
            'Check Culture value
            If Culture_local.Contains("-") Then
                endDate = DateTime.Parse(EndDateText, New System.Globalization.CultureInfo(Culture_local))
            Else
                endDate = DateTime.Parse(EndDateText)
            End If

            ' The new start is the end date minus the period, so period 7 puts the start seven
            ' days before the end date. The Date is turned into text in the current culture.
            StartDT_TextBox.Text = endDate.AddDays(-selectedPeriod)
            StartDT_TextBox.Value = endDate.AddDays(-selectedPeriod)

            'end date less then or squale then start data update changed database
            If endDate.AddDays(-selectedPeriod).CompareTo(endDate) = 1 Then
                ' The comparison uses the new start date. UpdateGraph is False only when it is
                ' after the end, and the rebuild below then shows no series.
                UpdateGraph = False
            End If

            Page_Load(sender, e)
        Catch Ex As Exception
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(Ex.Message, "TALVITRAWebApp", ModuleName)
        End Try


    End Sub

    ''' <summary>
    ''' Format the labels of X axis.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Sub Chart1_ChartFormatAxisLabel_Temperature(ByVal sender As Object, ByVal e As ChartFormatAxisLabelEventArgs) Handles Chart1.ChartFormatAxisLabel

        'Pick the series of chart with the most points to be displayed in X-Axis
        If e.AxisOrientation = ChartOrientation.Horizontal Then
            ' With no series there is nothing to label, so the default label stands.
            If Chart1.Series.Count = 0 Then
                Exit Sub
            End If

            Dim len As Integer = Chart1.Series.Count
            Dim max As Integer = 0
            Dim mindex As Integer = 0
            ' The series with the most points supplies the labels. If every series is empty, index
            ' 0 is used.
            For i As Integer = 0 To len - 1
                If Chart1.Series(i).Points.Count > max Then
                    max = Chart1.Series(i).Points.Count
                    mindex = i
                End If
            Next
            Dim ser As ChartImportData.ChartOversizedDataBindModel

            ser = TryCast(Chart1.Series(mindex).SeriesModel, ChartImportData.ChartOversizedDataBindModel)
            If ser IsNot Nothing Then
                ' find the closest xvalue
                Dim indexval As Integer = CInt(Fix(e.Value))

                ' always return the index value double to integer because the xvalue values return the double value
                'The string of axis is re-assigned with date and time format        
                Dim date1 As Date = DateTime.FromOADate(e.Value)
                ' A value below the point count is read as a point index; any other value is read
                ' as an OA date. With Indexed off, axis values are OA dates in the tens of
                ' thousands. So the index branch applies only to a series holding more points than
                ' that.
                If indexval < ser.Count Then
                    e.Label = GetFormattedLabelText(CDate(ser.GetXData(CInt(Fix(e.Value)))))
                Else

                    e.Label = GetFormattedLabelText(date1)
                    'dont use e.value (double value) of x axis to make index value of GetXData 
                End If
                e.Handled = True
            End If
        End If
    End Sub


    Protected Sub Chart1_ChartFormatAxisLabel_Battery(ByVal sender As Object, ByVal e As ChartFormatAxisLabelEventArgs) Handles Chart1.ChartFormatAxisLabel

        'Pick the series of chart with the most points to be displayed in X-Axis
        If e.AxisOrientation = ChartOrientation.Horizontal Then
            If Chart1.Series.Count = 0 Then
                Exit Sub
            End If

            Dim len As Integer = Chart1.Series.Count
            Dim max As Integer = 0
            Dim mindex As Integer = 0
            For i As Integer = 0 To len - 1
                If Chart1.Series(i).Points.Count > max Then
                    max = Chart1.Series(i).Points.Count
                    mindex = i
                End If
            Next
            Dim ser As ChartImportData.ChartOversizedDataBindModel

            ser = TryCast(Chart1.Series(mindex).SeriesModel, ChartImportData.ChartOversizedDataBindModel)
            If ser IsNot Nothing Then
                'find the closest xvalue
                Dim indexval As Integer = CInt(Fix(e.Value))

                ' always return the index value double to integer because the xvalue values return the double value
                'The string of axis is re-assigned with date and time format        
                Dim date1 As Date = DateTime.FromOADate(e.Value)
                If indexval < ser.Count Then
                    e.Label = GetFormattedLabelText(CDate(ser.GetXData(CInt(Fix(e.Value)))))
                Else

                    e.Label = GetFormattedLabelText(date1)
                    'dont use e.value (double value) of x axis to make index value of GetXData 
                End If
                e.Handled = True
            End If
        End If
    End Sub

    Protected Sub Chart1_ChartFormatAxisLabel_Sequence(ByVal sender As Object, ByVal e As ChartFormatAxisLabelEventArgs) Handles Chart1.ChartFormatAxisLabel

        'Pick the series of chart with the most points to be displayed in X-Axis
        If e.AxisOrientation = ChartOrientation.Horizontal Then
            If Chart1.Series.Count = 0 Then
                Exit Sub
            End If

            Dim len As Integer = Chart1.Series.Count
            Dim max As Integer = 0
            Dim mindex As Integer = 0
            For i As Integer = 0 To len - 1
                If Chart1.Series(i).Points.Count > max Then
                    max = Chart1.Series(i).Points.Count
                    mindex = i
                End If
            Next
            Dim ser As ChartImportData.ChartOversizedDataBindModel

            ser = TryCast(Chart1.Series(mindex).SeriesModel, ChartImportData.ChartOversizedDataBindModel)
            If ser IsNot Nothing Then
                'find the closest xvalue
                Dim indexval As Integer = CInt(Fix(e.Value))

                ' always return the index value double to integer because the xvalue values return the double value
                'The string of axis is re-assigned with date and time format        
                Dim date1 As Date = DateTime.FromOADate(e.Value)
                If indexval < ser.Count Then
                    e.Label = GetFormattedLabelText(CDate(ser.GetXData(CInt(Fix(e.Value)))))
                Else

                    e.Label = GetFormattedLabelText(date1)
                    'dont use e.value (double value) of x axis to make index value of GetXData 
                End If
                e.Handled = True
            End If
        End If
    End Sub
    Protected Sub Chart1_ChartFormatAxisLabel_RSSI(ByVal sender As Object, ByVal e As ChartFormatAxisLabelEventArgs) Handles Chart1.ChartFormatAxisLabel

        'Pick the series of chart with the most points to be displayed in X-Axis
        If e.AxisOrientation = ChartOrientation.Horizontal Then
            If Chart1.Series.Count = 0 Then
                Exit Sub
            End If

            Dim len As Integer = Chart1.Series.Count
            Dim max As Integer = 0
            Dim mindex As Integer = 0
            For i As Integer = 0 To len - 1
                If Chart1.Series(i).Points.Count > max Then
                    max = Chart1.Series(i).Points.Count
                    mindex = i
                End If
            Next
            Dim ser As ChartImportData.ChartOversizedDataBindModel

            ser = TryCast(Chart1.Series(mindex).SeriesModel, ChartImportData.ChartOversizedDataBindModel)
            If ser IsNot Nothing Then
                'find the closest xvalue
                Dim indexval As Integer = CInt(Fix(e.Value))

                ' always return the index value double to integer because the xvalue values return the double value
                'The string of axis is re-assigned with date and time format        
                Dim date1 As Date = DateTime.FromOADate(e.Value)
                If indexval < ser.Count Then
                    e.Label = GetFormattedLabelText(CDate(ser.GetXData(CInt(Fix(e.Value)))))
                Else

                    e.Label = GetFormattedLabelText(date1)
                    'dont use e.value (double value) of x axis to make index value of GetXData 
                End If
                e.Handled = True
            End If
        End If
    End Sub

    Protected Sub StartNodeID_DropDownList_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles StartNodeID_DropDownList.SelectedIndexChanged
        ' Choosing the placeholder adds nothing.
        If StartNodeID_DropDownList.Text = "Select" Then Exit Sub
        If SelectedNodeID_TextBox.Text <> "" Then
            If Array.IndexOf(SelectedNodeID_TextBox.Text.Split(","c), StartNodeID_DropDownList.Text.Split("-"c)(0)) >= 0 Then Exit Sub
            SelectedNodeID_TextBox.Text = SelectedNodeID_TextBox.Text & "," & StartNodeID_DropDownList.Text.Split("-"c)(0)
        Else
            SelectedNodeID_TextBox.Text = StartNodeID_DropDownList.Text.Split("-"c)(0)
        End If

    End Sub


    Protected Sub StartDT_TextBox_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles StartDT_TextBox.TextChanged
        Dim menuitem As System.Web.UI.WebControls.MenuItem
        ' After a manual start date, no period item stays marked as selected.
        For Each menuitem In Menu1.Items
            Try : menuitem.Selected = False : Catch ex As NullReferenceException : End Try ' Mono's Menu throws once it has cleared the selected item
        Next

    End Sub

    Protected Overrides Sub InitializeCulture()
        MyBase.InitializeCulture()
        ' This runs before postback data is loaded, so the culture is set before any posted date
        ' is parsed. It uses the first Accept-Language entry; an empty entry leaves the culture as
        ' it is.
        Dim selectedLanguage As String = If(Request.UserLanguages Is Nothing, "", Request.UserLanguages(0))
        If selectedLanguage <> "" Then
            globalObject.SetCulture(selectedLanguage, _
            selectedLanguage)
        End If
    End Sub
End Class
