Imports System.Data
Imports System
Imports System.IO
Imports System.Text

Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Configuration
Imports System.Drawing

Imports System.Web
Imports System.Web.Configuration
Imports System.Web.SiteMap
Imports System.Web.UI
Imports System.Web.UI.WebControls

''Syncfusion Controls
Imports Syncfusion.Web.UI.WebControls
Imports Syncfusion.Web.UI.WebControls.Chart
Imports Syncfusion.Windows.Forms.Chart

''' <summary>
''' Description : Graphing for WFM
''' </summary>
Partial Class Graph_Diagnostic_WFM
    Inherits System.Web.UI.Page
    Dim globalObject As CGlobal = New CGlobal()
    Dim UpdateGraph As Boolean = True
    Const ModuleName As String = "Graph_Diagnostic_WFM.aspx.vb"

    Private ConnectionString As String = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
    Private secYAxis As ChartAxis = New ChartAxis(ChartOrientation.Vertical)
    Private terYAxis As ChartAxis = New ChartAxis(ChartOrientation.Vertical)
    Private fourthYAxis As ChartAxis = New ChartAxis(ChartOrientation.Vertical)

    ''' Holds the list of Devices and its Corresponding Node ID
    Private Device_NodeID As Dictionary(Of Integer, Integer) = New Dictionary(Of Integer, Integer)

    ''' Holds the Device description
    Private Device_Description As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)

    ''if the data count is greater than the DataCountLimitForCompression then  perform compression.
    ''Add data to Graph without compression would peridocally chart data and causes memory issues e.g. 6million data events that need compression
    Private DataCountLimitForCompression_WFM As Integer = 100000

    ''' <summary>
    '''  Page Load
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Response.Cache.SetCacheability(HttpCacheability.NoCache)
        'Create a log entry that infomrs you that you have entered this method
        globalObject.Log("Enter Page_Load()", "TALVITRAWebApp", ModuleName) 'Creates a log entry

        'Use the global object to set your culture (language)
        globalObject.SetPageCache(Me)

        'Clear the label that displays error informaiton
        ErrorDisplay_Label.Text = ""

        If Not Page.IsPostBack Then
            StartCalendar.Visible = False
            EndCalendar.Visible = False

            'Initial Start date value
            StartTime_DropDownList.SelectedValue = Now.AddHours(-2).Hour & ":00"
            StartDT_Text.Text = Now.AddHours(-2).Date

            'Initial End Date value
            EndTime_DropDownList.SelectedValue = Now.AddHours(+1).Hour & ":00"
            EndDT_Text.Text = Now.AddHours(+1).Date

            FillNodeList()

            'setting the value to true, to avoid loading the file from temp folder
            'setting the value to false, when user user is switching the graph between different app(WFM vs R900)
            'This will ensure only the valid graph given as input for generating PDF.
            Chart1.AutoTempFileCleanUp = True

            'Setting the output format of the chart as ImageProviderOutputFormat.Png 
            'as the compatibility issue with safari web browser
            Chart1.OutputFormat = Syncfusion.Web.UI.ImageProviderOutputFormat.Png
        End If
        'Initialize Control Setting onece
        InitializeControlSettings()

        'Clear all values from the graph
        ClearAllGraph()

        'Generate Start date
        Dim StartDate_pf As String = StartDT_Text.Text & " " & StartTime_DropDownList.SelectedValue

        'Generate End date
        Dim EndDate_pf As String = EndDT_Text.Text & " " & EndTime_DropDownList.SelectedValue

        If (UpdateGraph = True) Then
            AddNode(StartDate_pf, EndDate_pf)
        End If

        If (Chart1.Series.Count = 0) Then
            'Hide the legend if there is no node data to display
            Chart1.Legend.Text = ""
            Chart1.Legend.Visible = False
        End If

        'Read the values from the query String
        Dim Siteid As String = Context.Request.QueryString.Get("SID")
        Dim Nodeid As String = Context.Request.QueryString.Get("NID")
        Dim filepath As String = Context.Request.QueryString.Get("FP")
        Dim StartDate As String = Context.Request.QueryString.Get("SD")
        Dim endDate As String = Context.Request.QueryString.Get("ED")

        If (Nodeid = "") Then
            Nodeid = "1-255"
        End If

        If (Siteid = "") Then
            Siteid = "0"
        End If

        If (StartDate = "") Then
            StartDate = Now.AddDays(-1).Date
        End If

        If (endDate = "") Then
            endDate = Now.Date
        End If

        Dim CreateFlag As String = Context.Request.QueryString.Get("CR")
        If (CreateFlag = "1") Then
            CreateImage(Siteid, Nodeid, filepath, StartDate, endDate)
        End If
    End Sub

    ''' <summary>
    ''' Initialize Chart control Settings(once)
    ''' </summary>
    Private Sub InitializeControlSettings()
        'Background Color 
        Chart1.BackInterior = New Syncfusion.Drawing.BrushInfo(Syncfusion.Drawing.GradientStyle.ForwardDiagonal, System.Drawing.Color.White, System.Drawing.Color.White)
        Chart1.ChartArea.BackInterior = New Syncfusion.Drawing.BrushInfo(Syncfusion.Drawing.GradientStyle.ForwardDiagonal, System.Drawing.Color.Transparent, System.Drawing.Color.Transparent)
        Chart1.ChartInterior = New Syncfusion.Drawing.BrushInfo(Syncfusion.Drawing.GradientStyle.ForwardDiagonal, System.Drawing.Color.White, System.Drawing.Color.White)

        'Legend settings
        Chart1.LegendPosition = ChartDock.Right

        'Custom Palette for axis color
        Chart1.CustomPalette = New Color() {Color.SandyBrown, Color.Red, Color.BlueViolet, Color.Green, _
                                               Color.LightPink, Color.MediumBlue, Color.Black, Color.Brown, Color.BurlyWood _
                                               , Color.CadetBlue, Color.Chocolate, Color.Coral, _
                                               Color.MediumOrchid, Color.Crimson, _
                                               Color.LightSlateGray, Color.MediumOrchid, _
                                               Color.PeachPuff, Color.LimeGreen, Color.Moccasin, Color.Orange, _
                                               Color.Chartreuse, Color.YellowGreen, Color.Turquoise}

        'Palette auto
        Chart1.Palette = ChartColorPalette.Custom
        Chart1.BorderAppearance.SkinStyle = ChartBorderSkinStyle.Frame

        'X Axis grid line
        Chart1.PrimaryXAxis.GridLineType.ForeColor = Color.LightGray

        'Y Axis grid line
        Chart1.PrimaryYAxis.GridLineType.ForeColor = Color.LightGray

        'X Axis tick color and size
        Chart1.PrimaryXAxis.TickColor = Color.OrangeRed
        Chart1.PrimaryXAxis.TickSize = New Size(3, 5)
        Chart1.PrimaryXAxis.SmallTickSize = New Size(2, 2)

        'X Axis label alignment, intersect action and rotation
        Chart1.PrimaryXAxis.LabelAlignment = StringAlignment.Near
        Chart1.PrimaryXAxis.LabelIntersectAction = ChartLabelIntersectAction.None
        Chart1.PrimaryXAxis.LabelRotate = True
        Chart1.PrimaryXAxis.LabelRotateAngle = 270

        'X Axis font
        Chart1.PrimaryXAxis.Font = New System.Drawing.Font("Arial", 9, System.Drawing.FontStyle.Bold)

        '' Showing grid lines 
        Chart1.PrimaryXAxis.DrawGrid = True
        Chart1.PrimaryXAxis.GridLineType.BackColor = System.Drawing.Color.Transparent
        Chart1.PrimaryXAxis.GridLineType.ForeColor = System.Drawing.Color.LightGray
        Chart1.PrimaryXAxis.GridLineType.Width = 1

        'Date time attached zooming allowed
        Chart1.EnableXZooming = True
        Chart1.PrimaryXAxis.HidePartialLabels = True

        'Label when error or success
        ErrorDisplay_Label.Text = ""

        'Title and Axis labels
        Chart1.Text = "WFM Node Packet Graph"
        Chart1.PrimaryXAxis.Title = "Timestamp"
        Chart1.PrimaryYAxis.Title = "WFM NodeID"

        ' Updates Chart Auto Scale Settings
        UpdateChartUserSettings()
    End Sub

    ''' <summary>
    ''' Updatae Chart Auto Scale Settings
    ''' </summary>
    Private Sub UpdateChartUserSettings()
        Try
            If (YAXISZOOM_CheckBox.Checked = True) Then
                Chart1.EnableYZooming = True
            Else
                Chart1.EnableYZooming = False
            End If

            'Display/ hide legend
            If (Legend_CheckBox.Checked = True) Then
                Chart1.Legend.Visible = True
                Chart1.Legend.RepresentationType = ChartLegendRepresentationType.Marker
                Chart1.Legend.ShowSymbol = True
            Else
                Chart1.Legend.Visible = False
            End If

            'Hide the legend if there is no node data to display
            If (Chart1.Series.Count = 0) Then
                Chart1.Legend.Text = ""
            End If

            'HH:MM:SS label format
            Chart1.PrimaryXAxis.ValueType = ChartValueType.DateTime

            'Selected Start Date
            Dim startDate As DateTime

            'Selected End Date
            Dim endDate As DateTime

            If (StartDT_Text.Text <> "") Then
                startDate = CType(StartDT_Text.Text, DateTime)
            End If

            If (EndDT_Text.Text <> "") Then
                endDate = CType(EndDT_Text.Text, DateTime)
            End If

            Dim startTime As Double = startDate.AddSeconds(0).ToOADate()
            Dim endTime As Double = endDate.AddSeconds(0).ToOADate()
            Dim val As Double = (endTime - startTime) / 10

            'Set the Range value in primary axis.
            Chart1.PrimaryXAxis.Range = New MinMaxInfo(startTime, endTime, val)

            ' zoom tool tip
            If (Tooltip_CheckBox.Checked = True) Then
                Chart1.CalcRegions = True
                Chart1.ShowToolTips = True
            Else
                Chart1.CalcRegions = False
                Chart1.ShowToolTips = False
            End If

            'Log scale
            If (Log_CheckBox.Checked = True) Then
                Chart1.PrimaryYAxis.ValueType = ChartValueType.Logarithmic

                'Display the values in logarithmic scale for secondary Y Axis
                secYAxis.ValueType = ChartValueType.Logarithmic
            End If

        Catch ex As Exception
            'Log fatal error at the global level
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub

    ''' <summary>
    ''' Create Graph image and save it to specified folder
    ''' </summary>
    Private Sub CreateImage(ByVal SiteID As String, ByVal NodeID As String, ByVal FilePath As String, ByVal StartDate As String, ByVal EndDate As String)
        Try

            'Clear all values from the graph
            ClearAllGraph()

            StartDT_Text.Text = StartDate
            EndDT_Text.Text = EndDate
            SelectedNodeID_TextBox.Text = NodeID

            AddNode(StartDate, EndDate)

            Dim filename As String = FilePath & "\NodeReading_" & SiteID & "_" & NodeID & ".png"

        Catch ex As Exception
            'Log fatal error at the global level
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try

    End Sub

    ''' <summary>
    ''' Add Node to the Graph
    ''' </summary>
    Private Sub AddNode(ByVal StartDate As String, ByVal EndDate As String)
        Try
            'Clear all values from the graph
            Chart1.Series.Clear()

            'Fill in Node List
            If (Device_NodeID.Count = 0) Then
                FillNodeList()
            End If

            Dim DevicesCount As Integer = 0

            If (DevicesCount >= 2) Then
                DataCountLimitForCompression_WFM = 500
            End If

            AddNode_PrimYAxis(StartDate, EndDate)

        Catch ex As Exception
            'Log fatal error at the global level
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub

    ''' <summary>
    ''' Add Node to the Graph on primary Y axis Node ID
    ''' </summary>
    Private Sub AddNode_PrimYAxis(ByVal StartDate As String, ByVal EndDate As String)
        If SelectedNodeID_TextBox.Text = "" Then
            Exit Sub
        End If

        Chart1.Series.BeginUpdate()

        Try
            Dim STTime As DateTime
            Dim EndTime As DateTime
            Dim CultureInfo As String = If(Request.UserLanguages IsNot Nothing, Request.UserLanguages(0), "")

            If (CultureInfo.Contains("-") = True) Then
                STTime = DateTime.Parse(StartDate, New CultureInfo(CultureInfo))
            Else
                STTime = DateTime.Parse(StartDate)
            End If

            Dim STTime_Str As String = STTime.ToString(New CultureInfo("en-US"))

            If (CultureInfo.Contains("-") = True) Then
                EndTime = DateTime.Parse(EndDate, New CultureInfo(CultureInfo))
            Else
                EndTime = DateTime.Parse(EndDate)
            End If

            Dim ETTime_Str As String = EndTime.ToString(New CultureInfo("en-US"))

            Dim SeriesName As String = ""
            Dim SiteID As Integer = 0

            Dim Node_List As List(Of Integer)
            Dim Node_List_Col As List(Of Integer)

            Node_List_Col = globalObject.GetNodeList(SelectedNodeID_TextBox.Text)

            Node_List = WTRNodeOrderlist(Node_List_Col, STTime_Str, ETTime_Str, "Reading5")

            Dim RowCount As Integer = 0
            Dim SQLNodeCounter As Integer = 0
            Dim NodeID As Integer = 0
            Dim CompressedData As Dictionary(Of DateTime, Double) = New Dictionary(Of DateTime, Double)
            Dim NodeIDs As String = ""
            Dim NodeIDsCvtString As StringBuilder = New StringBuilder

            For cnt As Integer = 0 To (Node_List.Count - 1)
                If cnt <> 0 Then
                    NodeIDsCvtString.Append(",")
                    NodeIDsCvtString.Append(Node_List.Item(cnt))
                Else
                    NodeIDsCvtString.Append(Node_List.Item(cnt))
                End If
            Next

            Dim dt1 As DataTable = globalObject.GetDataForGraph_WFM(NodeIDsCvtString.ToString, STTime_Str, ETTime_Str, "")

            For NodeCounter As Integer = 0 To (Node_List.Count - 1)
                NodeID = Node_List.Item(NodeCounter)

                Dim Units As String = globalObject.GetNodeIDUnits(NodeID)

                SiteID = Device_NodeID(NodeID)
                NodeID = SiteID

                SeriesName = ""
                RowCount = 0

                Dim view As DataView = dt1.DefaultView
                view.RowFilter = "NodeID=" & NodeID.ToString

                ''Get the new Datatable filtered
                Dim dt As DataTable = view.ToTable()

                SQLNodeCounter = dt.Rows.Count
                If SQLNodeCounter = 0 Then
                    ''No data avaliable, do not add this series
                    Continue For
                End If

                Dim MainDataTable As DataTable = GetData(NodeID, StartDate, EndDate, SeriesName, "NODEID", RowCount, dt)
                If MainDataTable Is Nothing Then
                    Continue For
                End If

                SeriesName = NodeID.ToString & "-" & SeriesName

                'if the series with same Node ID and same experiment is getting added to chart, skip that.
                If ContainsSeries(SeriesName) > -1 Then
                    Continue For
                End If

                'Get the datatable
                Dim LineSeries As ChartSeries = New Syncfusion.Windows.Forms.Chart.ChartSeries(SeriesName, ChartSeriesType.Line)
                Dim ChartOversizedModel = New ChartImportData.ChartOversizedDataBindModel(Chart1, MainDataTable, "X", "Y")
                InitChartBasedOnModel(ChartOversizedModel)
                LineSeries.SeriesModel = ChartOversizedModel

                AddHandler LineSeries.PrepareStyle, AddressOf series_PrepareStyle_PrimYAxis
                Chart1.Series.Add(LineSeries)

                'Format the Axis label
                AddHandler Chart1.ChartFormatAxisLabel, AddressOf Chart1_ChartFormatAxisLabel

                'Retain the line for compressed data but remove symbols
                'To show the symbols when "Show symbols" checkbox is checked.
                If (RowCount = 0) Then
                    LineSeries.Style.Symbol.Size = New System.Drawing.Size(3, 3)
                    LineSeries.Style.Symbol.Shape = Syncfusion.Windows.Forms.Chart.ChartSymbolShape.Circle
                    LineSeries.Style.Symbol.ResetColor()
                    LineSeries.Style.Symbol.Color = LineSeries.BackColor
                    LineSeries.Style.DisplayText = False
                    LineSeries.Style.Symbol.Border.Color = LineSeries.BackColor
                End If
            Next

            Chart1.Series.EndUpdate()

        Catch ex As Exception
            Chart1.Series.EndUpdate()
            'Log fatal error at the global level
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try

    End Sub

    ''' <summary>
    ''' Add Node to the Graph on Y axis Door Switch
    ''' </summary>
    Private Sub AddNode_SecYAxis(ByVal StartDate As String, ByVal EndDate As String)
        If SelectedNodeID_TextBox.Text = "" Then
            Exit Sub
        End If

        Chart1.Series.BeginUpdate()

        Try
            Dim SeriesName As String = ""
            Dim SiteID As Integer = 0

            Dim Node_List As List(Of Integer)
            Dim Node_List_Col As List(Of Integer)

            Node_List_Col = globalObject.GetNodeList(SelectedNodeID_TextBox.Text)

            Node_List = WTRNodeOrderlist(Node_List_Col, StartDate, EndDate, "Reading4")

            Dim RowCount As Integer = 0
            Dim SQLNodeCounter As Integer = 0
            Dim NodeID As Integer = 0
            Dim CompressedData As Dictionary(Of DateTime, Double) = New Dictionary(Of DateTime, Double)
            Dim NodeIDs As String = ""
            Dim NodeIDsCvtString As StringBuilder = New StringBuilder

            For cnt As Integer = 0 To (Node_List.Count - 1)
                If cnt <> 0 Then
                    NodeIDsCvtString.Append(",")
                    NodeIDsCvtString.Append(Node_List.Item(cnt))
                Else
                    NodeIDsCvtString.Append(Node_List.Item(cnt))
                End If
            Next

            Dim dt1 As DataTable = globalObject.GetDataForGraph_WFM(NodeIDsCvtString.ToString, StartDate, EndDate, "")

            For NodeCounter As Integer = 0 To (Node_List.Count - 1)
                NodeID = Node_List.Item(NodeCounter)

                Dim Units As String = globalObject.GetNodeIDUnits(NodeID)

                SiteID = Device_NodeID(NodeID)
                NodeID = SiteID

                SeriesName = ""
                RowCount = 0

                Dim view As DataView = dt1.DefaultView
                view.RowFilter = "NodeID=" & NodeID.ToString

                ''Get the new Datatable filtered
                Dim dt As DataTable = view.ToTable()

                SQLNodeCounter = dt.Rows.Count
                If SQLNodeCounter = 0 Then
                    ''No data avaliable, do not add this series
                    Continue For
                End If

                Dim MainDataTable As DataTable = GetData(NodeID, StartDate, EndDate, SeriesName, "DOORSWITCH", RowCount, dt)

                If MainDataTable Is Nothing Then
                    Continue For
                End If
                SeriesName = NodeID.ToString & "-" & SeriesName & "_DoorSwitch"

                'if the series with same Node ID and same experiment is getting added to chart, skip that.
                If ContainsSeries(SeriesName) > -1 Then
                    Continue For
                End If

                'Get the datatable
                Dim LineSeries As ChartSeries = New Syncfusion.Windows.Forms.Chart.ChartSeries(SeriesName, ChartSeriesType.Line)
                Dim ChartOversizedModel = New ChartImportData.ChartOversizedDataBindModel(Chart1, MainDataTable, "X", "Y")
                InitChartBasedOnModel(ChartOversizedModel)
                LineSeries.SeriesModel = ChartOversizedModel

                AddHandler LineSeries.PrepareStyle, AddressOf series_PrepareStyle_SecYAxis
                Chart1.Series.Add(LineSeries)

                'Format the Axis label
                AddHandler Chart1.ChartFormatAxisLabel, AddressOf Chart1_ChartFormatAxisLabel_SecYAxis

                'Retain the line for compressed data but remove symbols
                'To show the symbols when "Show symbols" checkbox is checked.
                If (RowCount = 0) Then
                    LineSeries.Style.Symbol.Size = New System.Drawing.Size(3, 3)
                    LineSeries.Style.Symbol.Shape = Syncfusion.Windows.Forms.Chart.ChartSymbolShape.Circle
                    LineSeries.Style.Symbol.ResetColor()
                    LineSeries.Style.Symbol.Color = LineSeries.BackColor
                    LineSeries.Style.DisplayText = False
                    LineSeries.Style.Symbol.Border.Color = LineSeries.BackColor
                End If

                ''Add the secondary YAxis
                LineSeries.YAxis = secYAxis
            Next

            Chart1.Series.EndUpdate()

        Catch ex As Exception
            Chart1.Series.EndUpdate()
            'Log fatal error at the global level
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try

    End Sub

    ''' <summary>
    ''' Add Node to the Graph on Y axis Lowstage Current
    ''' </summary>
    Private Sub AddNode_TerYAxis(ByVal StartDate As String, ByVal EndDate As String)
        If SelectedNodeID_TextBox.Text = "" Then
            Exit Sub
        End If

        Chart1.Series.BeginUpdate()

        Try
            Dim SeriesName As String = ""
            Dim SiteID As Integer = 0

            Dim Node_List As List(Of Integer)
            Dim Node_List_Col As List(Of Integer)

            Node_List_Col = globalObject.GetNodeList(SelectedNodeID_TextBox.Text)

            Node_List = WTRNodeOrderlist(Node_List_Col, StartDate, EndDate, "Reading1")

            Dim RowCount As Integer = 0
            Dim SQLNodeCounter As Integer = 0
            Dim NodeID As Integer = 0
            Dim CompressedData As Dictionary(Of DateTime, Double) = New Dictionary(Of DateTime, Double)
            Dim NodeIDs As String = ""
            Dim NodeIDsCvtString As StringBuilder = New StringBuilder

            For cnt As Integer = 0 To (Node_List.Count - 1)
                If cnt <> 0 Then
                    NodeIDsCvtString.Append(",")
                    NodeIDsCvtString.Append(Node_List.Item(cnt))
                Else
                    NodeIDsCvtString.Append(Node_List.Item(cnt))
                End If
            Next

            Dim dt1 As DataTable = globalObject.GetDataForGraph_WFM(NodeIDsCvtString.ToString, StartDate, EndDate, "")

            For NodeCounter As Integer = 0 To (Node_List.Count - 1)
                NodeID = Node_List.Item(NodeCounter)

                Dim Units As String = globalObject.GetNodeIDUnits(NodeID)

                SiteID = Device_NodeID(NodeID)
                NodeID = SiteID

                SeriesName = ""
                RowCount = 0

                Dim view As DataView = dt1.DefaultView
                view.RowFilter = "NodeID=" & NodeID.ToString

                ''Get the new Datatable filtered
                Dim dt As DataTable = view.ToTable()

                SQLNodeCounter = dt.Rows.Count
                If SQLNodeCounter = 0 Then
                    ''No data avaliable, do not add this series
                    Continue For
                End If

                Dim MainDataTable As DataTable = GetData(NodeID, StartDate, EndDate, SeriesName, "LSC", RowCount, dt)

                If MainDataTable Is Nothing Then
                    Continue For
                End If
                SeriesName = NodeID.ToString & "-" & SeriesName & "_Lowstage Current"

                'if the series with same Node ID and same experiment is getting added to chart, skip that.
                If ContainsSeries(SeriesName) > -1 Then
                    Continue For
                End If

                'Get the datatable
                Dim LineSeries As ChartSeries = New Syncfusion.Windows.Forms.Chart.ChartSeries(SeriesName, ChartSeriesType.Line)
                Dim ChartOversizedModel = New ChartImportData.ChartOversizedDataBindModel(Chart1, MainDataTable, "X", "Y")
                InitChartBasedOnModel(ChartOversizedModel)
                LineSeries.SeriesModel = ChartOversizedModel

                AddHandler LineSeries.PrepareStyle, AddressOf series_PrepareStyle_TerYAxis
                Chart1.Series.Add(LineSeries)

                'Format the Axis label
                AddHandler Chart1.ChartFormatAxisLabel, AddressOf Chart1_ChartFormatAxisLabel

                'Retain the line for compressed data but remove symbols
                'To show the symbols when "Show symbols" checkbox is checked.
                If (RowCount = 0) Then
                    LineSeries.Style.Symbol.Size = New System.Drawing.Size(3, 3)
                    LineSeries.Style.Symbol.Shape = Syncfusion.Windows.Forms.Chart.ChartSymbolShape.Circle
                    LineSeries.Style.Symbol.ResetColor()
                    LineSeries.Style.Symbol.Color = LineSeries.BackColor
                    LineSeries.Style.DisplayText = False
                    LineSeries.Style.Symbol.Border.Color = LineSeries.BackColor
                End If

                ''Add the third YAxis
                LineSeries.YAxis = terYAxis
            Next

            Chart1.Series.EndUpdate()

        Catch ex As Exception
            Chart1.Series.EndUpdate()
            'Log fatal error at the global level
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try

    End Sub

    ''' <summary>
    ''' Add Node to the Graph on fourth Y axis Highstage Current
    ''' </summary>
    Private Sub AddNode_ForYAxis(ByVal StartDate As String, ByVal EndDate As String)
        If SelectedNodeID_TextBox.Text = "" Then
            Exit Sub
        End If

        Chart1.Series.BeginUpdate()

        Try
            Dim SeriesName As String = ""
            Dim SiteID As Integer = 0

            Dim Node_List As List(Of Integer)
            Dim Node_List_Col As List(Of Integer)

            Node_List_Col = globalObject.GetNodeList(SelectedNodeID_TextBox.Text)

            Node_List = WTRNodeOrderlist(Node_List_Col, StartDate, EndDate, "Reading2")

            Dim RowCount As Integer = 0
            Dim SQLNodeCounter As Integer = 0
            Dim NodeID As Integer = 0
            Dim CompressedData As Dictionary(Of DateTime, Double) = New Dictionary(Of DateTime, Double)
            Dim NodeIDs As String = ""
            Dim NodeIDsCvtString As StringBuilder = New StringBuilder

            For cnt As Integer = 0 To (Node_List.Count - 1)
                If cnt <> 0 Then
                    NodeIDsCvtString.Append(",")
                    NodeIDsCvtString.Append(Node_List.Item(cnt))
                Else
                    NodeIDsCvtString.Append(Node_List.Item(cnt))
                End If
            Next

            Dim dt1 As DataTable = globalObject.GetDataForGraph_WFM(NodeIDsCvtString.ToString, StartDate, EndDate, "")

            For NodeCounter As Integer = 0 To (Node_List.Count - 1)
                NodeID = Node_List.Item(NodeCounter)

                Dim Units As String = globalObject.GetNodeIDUnits(NodeID)

                SiteID = Device_NodeID(NodeID)
                NodeID = SiteID

                SeriesName = ""
                RowCount = 0

                Dim view As DataView = dt1.DefaultView
                view.RowFilter = "NodeID=" & NodeID.ToString

                ''Get the new Datatable filtered
                Dim dt As DataTable = view.ToTable()

                SQLNodeCounter = dt.Rows.Count
                If SQLNodeCounter = 0 Then
                    ''No data avaliable, do not add this series
                    Continue For
                End If

                Dim MainDataTable As DataTable = GetData(NodeID, StartDate, EndDate, SeriesName, "HSC", RowCount, dt)

                SeriesName = NodeID.ToString & "-" & SeriesName & "_Highstage Current"

                'if the series with same Node ID and same experiment is getting added to chart, skip that.
                If ContainsSeries(SeriesName) > -1 Then
                    Continue For
                End If

                'Get the datatable
                Dim LineSeries As ChartSeries = New Syncfusion.Windows.Forms.Chart.ChartSeries(SeriesName, ChartSeriesType.Line)
                Dim ChartOversizedModel = New ChartImportData.ChartOversizedDataBindModel(Chart1, MainDataTable, "X", "Y")
                InitChartBasedOnModel(ChartOversizedModel)
                LineSeries.SeriesModel = ChartOversizedModel

                AddHandler LineSeries.PrepareStyle, AddressOf series_PrepareStyle_ForYAxis
                Chart1.Series.Add(LineSeries)

                'Format the Axis label
                AddHandler Chart1.ChartFormatAxisLabel, AddressOf Chart1_ChartFormatAxisLabel

                'Retain the line for compressed data but remove symbols
                'To show the symbols when "Show symbols" checkbox is checked.
                If (RowCount = 0) Then
                    LineSeries.Style.Symbol.Size = New System.Drawing.Size(3, 3)
                    LineSeries.Style.Symbol.Shape = Syncfusion.Windows.Forms.Chart.ChartSymbolShape.Circle
                    LineSeries.Style.Symbol.ResetColor()
                    LineSeries.Style.Symbol.Color = LineSeries.BackColor
                    LineSeries.Style.DisplayText = False
                    LineSeries.Style.Symbol.Border.Color = LineSeries.BackColor
                End If

                ''Add fourth YAxis
                LineSeries.YAxis = fourthYAxis
            Next

            Chart1.Series.EndUpdate()

        Catch ex As Exception
            Chart1.Series.EndUpdate()
            'Log fatal error at the global level
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try

    End Sub

    ''' <summary>
    ''' Init chart on model
    ''' </summary>
    Private Sub InitChartBasedOnModel(ByVal model As ChartImportData.ChartOversizedDataBindModel)
        Try
            ' If auto scale, then set the Y-Axis range types as auto
            If AutoScale_CheckBox.Checked = True Then
                Chart1.PrimaryYAxis.RangeType = ChartAxisRangeType.Auto
                terYAxis.RangeType = ChartAxisRangeType.Auto
                fourthYAxis.RangeType = ChartAxisRangeType.Auto
            Else
                'Set seconday Y Axis Range type
                Chart1.PrimaryYAxis.RangeType = ChartAxisRangeType.Set
                secYAxis.RangeType = ChartAxisRangeType.Set
                terYAxis.RangeType = ChartAxisRangeType.Set
                fourthYAxis.RangeType = ChartAxisRangeType.Set

                'Selected Y Axis range for Primary Y and secondary Y
                Chart1.PrimaryYAxis.Range = New MinMaxInfo(CType(Min_TextBox.Text, Double), CType(Max_TextBox.Text, Double), CType(Max_TextBox.Text, Double) / 10)
                secYAxis.Range = New MinMaxInfo(CType(Min_TextBox.Text, Double), CType(Max_TextBox.Text, Double), CType(Max_TextBox.Text, Double) / 10)
                terYAxis.Range = New MinMaxInfo(CType(Min_TextBox.Text, Double), CType(Max_TextBox.Text, Double), CType(Max_TextBox.Text, Double) / 10)
                fourthYAxis.Range = New MinMaxInfo(CType(Min_TextBox.Text, Double), CType(Max_TextBox.Text, Double), CType(Max_TextBox.Text, Double) / 10)
            End If
        Catch ex As Exception
            'Log information
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub

    ''' <summary>
    ''' Get Data for the Node ID. If number of rows reaches DataCountLimitForCompression_WFM then get Compressed data
    ''' </summary>
    Private Function GetData(ByVal NodeID As Integer, ByVal StartDate As String, ByVal EndDate As String, ByRef SeriesName As String, ByVal DataType As String, ByRef CompressedDataCount As Integer, ByVal Node_DataTable As DataTable) As DataTable

        Try
            Dim startDt As DateTime = CType(StartDate, DateTime)
            Dim endDt As DateTime = CType(EndDate, DateTime)

            'These are the dataset that will be returned to caller as Datatable
            Dim GraphDT As DataTable = New DataTable()
            Dim Xval As DataColumn = New DataColumn("X", GetType(DateTime))
            GraphDT.Columns.Add(Xval)
            GraphDT.Columns.Add(New DataColumn("Y"))
            Dim columname As String = ""

            ''Data already exists or add the datapoint into OneSecondDeltaData Dictionary
            Dim FilteredDataFrom_SQO As Dictionary(Of DateTime, Double) = New Dictionary(Of DateTime, Double)

            Dim nodeDataCount As Integer = Node_DataTable.Rows.Count

            Dim dblValue As Double = 0
            Dim DateStamp As Date
            Dim DataRow As DataRow

            ''if the data is less than DataCountLimitForCompression, add data to Graph.
            If (nodeDataCount < DataCountLimitForCompression_WFM) Then

                For cnt As Integer = 0 To (Node_DataTable.Rows.Count - 1)
                    SeriesName = Node_DataTable.Rows(cnt)(5)

                    DateStamp = Node_DataTable.Rows(cnt)(0)

                    If (DataType = "LSC") Then
                        If (Log_CheckBox.Checked = True) Then
                            If (Node_DataTable.Rows(cnt)(1) Is DBNull.Value) OrElse (Node_DataTable.Rows(cnt)(1) = 0) Then
                                Continue For
                            End If
                        End If
                        If (Node_DataTable.Rows(cnt)(1) Is DBNull.Value) Then
                            Continue For
                        End If
                        dblValue = Node_DataTable.Rows(cnt)(1)
                    ElseIf (DataType = "HSC") Then
                        If (Log_CheckBox.Checked = True) Then
                            If (Node_DataTable.Rows(cnt)(2) Is DBNull.Value) OrElse (Node_DataTable.Rows(cnt)(2) = 0) Then
                                Continue For
                            End If
                        End If
                        If (Node_DataTable.Rows(cnt)(2) Is DBNull.Value) Then
                            Continue For
                        End If
                        dblValue = Node_DataTable.Rows(cnt)(2)
                    ElseIf (DataType = "DOORSWITCH") Then
                        If (Log_CheckBox.Checked = True) Then
                            If (Node_DataTable.Rows(cnt)(3) Is DBNull.Value) OrElse (Node_DataTable.Rows(cnt)(3) = 0) Then
                                Continue For
                            End If
                        End If
                        If (Node_DataTable.Rows(cnt)(3) Is DBNull.Value) Then
                            Continue For
                        End If
                        dblValue = Node_DataTable.Rows(cnt)(3)
                    ElseIf (DataType = "TEMPERATURE") Then
                        If (Log_CheckBox.Checked = True) Then
                            If (Node_DataTable.Rows(cnt)(4) Is DBNull.Value) OrElse (Node_DataTable.Rows(cnt)(4) = 0) Then
                                Continue For
                            End If
                        End If
                        If (Node_DataTable.Rows(cnt)(4) Is DBNull.Value) Then
                            Continue For
                        End If
                        dblValue = Node_DataTable.Rows(cnt)(4)
                    ElseIf (DataType = "NODEID") Then
                        If (Log_CheckBox.Checked = True) Then
                            If (Node_DataTable.Rows(cnt)(6) Is DBNull.Value) OrElse (Node_DataTable.Rows(cnt)(6) = 0) Then
                                Continue For
                            End If
                        End If
                        If (Node_DataTable.Rows(cnt)(6) Is DBNull.Value) Then
                            Continue For
                        End If
                        dblValue = Node_DataTable.Rows(cnt)(6)
                    End If
                    'add data into datatable
                    DataRow = GraphDT.NewRow()
                    DataRow(0) = DateStamp
                    DataRow(1) = dblValue
                    GraphDT.Rows.Add(DataRow)
                Next

            Else

                FilteredDataFrom_SQO.Clear()

                For iCtr As Integer = 0 To (Node_DataTable.Rows.Count - 1)
                    SeriesName = Node_DataTable.Rows(iCtr)(5)
                    If (FilteredDataFrom_SQO.ContainsKey(Node_DataTable.Rows(iCtr)(0))) = True Then
                        Continue For
                    End If

                    If (DataType = "LSC") Then
                        If (Node_DataTable.Rows(iCtr)(1) Is DBNull.Value) Then
                            Continue For
                        End If
                        FilteredDataFrom_SQO.Add(Node_DataTable.Rows(iCtr)(0), Node_DataTable.Rows(iCtr)(1))
                    ElseIf (DataType = "HSC") Then
                        If (Node_DataTable.Rows(iCtr)(2) Is DBNull.Value) Then
                            Continue For
                        End If
                        FilteredDataFrom_SQO.Add(Node_DataTable.Rows(iCtr)(0), Node_DataTable.Rows(iCtr)(2))
                    ElseIf (DataType = "DOORSWITCH") Then
                        If (Node_DataTable.Rows(iCtr)(3) Is DBNull.Value) Then
                            Continue For
                        End If
                        FilteredDataFrom_SQO.Add(Node_DataTable.Rows(iCtr)(0), Node_DataTable.Rows(iCtr)(3))
                    ElseIf (DataType = "TEMPERATURE") Then
                        If (Node_DataTable.Rows(iCtr)(4) Is DBNull.Value) Then
                            Continue For
                        End If
                        FilteredDataFrom_SQO.Add(Node_DataTable.Rows(iCtr)(0), Node_DataTable.Rows(iCtr)(4))
                    ElseIf (DataType = "NODEID") Then
                        If (Node_DataTable.Rows(iCtr)(6) Is DBNull.Value) Then
                            Continue For
                        End If
                        FilteredDataFrom_SQO.Add(Node_DataTable.Rows(iCtr)(0), Node_DataTable.Rows(iCtr)(6))
                    End If
                Next

                Dim Delta As Integer = globalObject.GetNodeIDDelta(NodeID)

                ''Call the globalobject to get the compressed data
                Dim CompressedData As Dictionary(Of DateTime, Double)
                CompressedData = globalObject.GetCompressedData(FilteredDataFrom_SQO, Delta)

                For Each recordedEvent As KeyValuePair(Of DateTime, Double) In CompressedData
                    ''Remove the zero values for compressed data.
                    If (Log_CheckBox.Checked = True) Then
                        If (recordedEvent.Value = 0) Then
                            Continue For
                        End If
                    End If

                    DateStamp = recordedEvent.Key
                    dblValue = recordedEvent.Value

                    Dim DataRow1 As DataRow = GraphDT.NewRow()
                    DataRow1(0) = DateStamp
                    DataRow1(1) = dblValue
                    GraphDT.Rows.Add(DataRow1)

                Next

                ''Count of compressed data
                CompressedDataCount = CompressedData.Count
                globalObject.Log(NodeID & " Data is compressed. PointsBeforeComp;PointsAfterComp" & nodeDataCount & ";" & CompressedData.Count, "TALVITRAWebApp", ModuleName)

            End If

            ''setting X-Axis range
            Chart1.PrimaryXAxis.RangeType = ChartAxisRangeType.Set
            Dim startDatetime As DateTime = CType(StartDate, DateTime)
            Dim EndDatetime As DateTime = CType(EndDate, DateTime)

            Dim startTime As Double = startDatetime.AddSeconds(0).ToOADate
            Dim endTime As Double = EndDatetime.AddSeconds(0).ToOADate
            Dim val As Double = (endTime - startTime) / 10

            ''Set the Range value in primary axis.
            Chart1.PrimaryXAxis.Range = New MinMaxInfo(startTime, endTime, val)

            Return GraphDT

        Catch ex As Exception
            'Log fatal error at the global level
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' In GetTotalRowCount function, given a starttime and endtime, returns the number of records
    ''' associated with the node which lies between the start and endtime
    ''' </summary>
    Private Function GetTotalRowCount(ByVal NodeID As Integer, ByVal STDatetime As String, ByVal EndDatetime As String) As Integer

        Dim result As Integer = 0

        Dim NodeIDs_Str As StringBuilder = New StringBuilder

        Dim ReadingQuery As String = ""

        Dim NodeIDListCol As List(Of Integer) = New List(Of Integer)

        ReadingQuery = "SELECT Count(*) as [RowCount]  FROM [dbo].[WTRReadings]  where NodeID in(" & NodeID & ") and timestamp between @StartDatetime and @EndDatetime"

        Try
            Using connection As New SqlConnection(ConnectionString)

                connection.Open()

                Dim cmd As New SqlCommand(ReadingQuery, connection)
                cmd.Parameters.AddWithValue("@StartDatetime", If(STDatetime, ""))
                cmd.Parameters.AddWithValue("@EndDatetime", If(EndDatetime, ""))

                Dim dr As SqlDataReader = cmd.ExecuteReader()

                If Not dr.HasRows Then Return 0

                result = 0

                While dr.Read()

                    result = dr.Item(0)

                End While

                connection.Close()
            End Using


        Catch ex As Exception
            Dim obj As New CGlobal
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName) 'Creates a log entry
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Format PrimaryYAxis, For all "Select Data" series after getting the data check if the it is gola data or not and applying style changes 
    ''' based on the result
    ''' </summary>
    Private Sub series_PrepareStyle_PrimYAxis(ByVal sender As Object, ByVal args As Syncfusion.Windows.Forms.Chart.ChartPrepareStyleInfoEventArgs)
        Try
            'Given a set of x,y co-ordinates, display a tooltip which is associated with that (x,y) co-ordinate
            Dim LineSeries As ChartSeries = TryCast(sender, ChartSeries)
            Dim Linmodel As ChartImportData.ChartOversizedDataBindModel = CType(LineSeries.SeriesModel, ChartImportData.ChartOversizedDataBindModel)
            LineSeries.PointsToolTipFormat = "{2}"
            If args IsNot Nothing Then

                Dim dtXRawValue As DateTime = CType(Linmodel.GetXData(args.Index), DateTime)
                ''Timestamp conversion
                Dim yData() As Double = Linmodel.GetY(args.Index)

                Dim dblY As Double = CType(yData(0), Double)
                args.Style.ToolTip = LineSeries.Text.Split("-"c)(0) & "<br/>" & GetFormattedLabelText(dtXRawValue) & ";<br/>" & dblY.ToString("F0")

            End If
            args.Handled = True
        Catch ex As Exception
            'Log information
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub

    ''' <summary>
    ''' Format SecondaryYAxis, For all "Select Data" series after getting the data check if the it is gola data or not and applying style changes 
    ''' based on the result
    ''' </summary>
    Private Sub series_PrepareStyle_SecYAxis(ByVal sender As Object, ByVal args As Syncfusion.Windows.Forms.Chart.ChartPrepareStyleInfoEventArgs)
        Try
            'Given a set of x,y co-ordinates, display a tooltip which is associated with that (x,y) co-ordinate
            Dim LineSeries As ChartSeries = TryCast(sender, ChartSeries)
            Dim Linmodel As ChartImportData.ChartOversizedDataBindModel = CType(LineSeries.SeriesModel, ChartImportData.ChartOversizedDataBindModel)
            LineSeries.PointsToolTipFormat = "{2}"
            If args IsNot Nothing Then

                Dim dtXRawValue As DateTime = CType(Linmodel.GetXData(args.Index), DateTime)
                ''Timestamp conversion
                Dim yData() As Double = Linmodel.GetY(args.Index)

                Dim dblY As Double = CType(yData(0), Double)
                args.Style.ToolTip = LineSeries.Text & "<br/> Timestamp= " & GetFormattedLabelText(dtXRawValue) & "; <br/> Doorswitch= " & dblY.ToString("F0")

            End If
            args.Handled = True
        Catch ex As Exception
            'Log information
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub

    Private Sub series_PrepareStyle_TerYAxis(ByVal sender As Object, ByVal args As Syncfusion.Windows.Forms.Chart.ChartPrepareStyleInfoEventArgs)
        Try
            'Given a set of x,y co-ordinates, display a tooltip which is associated with that (x,y) co-ordinate
            Dim LineSeries As ChartSeries = TryCast(sender, ChartSeries)
            Dim Linmodel As ChartImportData.ChartOversizedDataBindModel = CType(LineSeries.SeriesModel, ChartImportData.ChartOversizedDataBindModel)
            LineSeries.PointsToolTipFormat = "{2}"
            If args IsNot Nothing Then

                Dim dtXRawValue As DateTime = CType(Linmodel.GetXData(args.Index), DateTime)
                ''Timestamp conversion
                Dim yData() As Double = Linmodel.GetY(args.Index)

                Dim dblY As Double = CType(yData(0), Double)
                If (dblY < 1) Then
                    args.Style.ToolTip = LineSeries.Text & "<br/> Timestamp= " & GetFormattedLabelText(dtXRawValue) & "; <br/> Lowstage Current= " & dblY.ToString("F2")
                Else
                    args.Style.ToolTip = LineSeries.Text & "<br/> Timestamp= " & GetFormattedLabelText(dtXRawValue) & "; <br/> Lowstage Current= " & dblY.ToString("F1")
                End If


            End If
            args.Handled = True
        Catch ex As Exception
            'Log information
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub

    Private Sub series_PrepareStyle_ForYAxis(ByVal sender As Object, ByVal args As Syncfusion.Windows.Forms.Chart.ChartPrepareStyleInfoEventArgs)
        Try
            'Given a set of x,y co-ordinates, display a tooltip which is associated with that (x,y) co-ordinate
            Dim LineSeries As ChartSeries = TryCast(sender, ChartSeries)
            Dim Linmodel As ChartImportData.ChartOversizedDataBindModel = CType(LineSeries.SeriesModel, ChartImportData.ChartOversizedDataBindModel)
            LineSeries.PointsToolTipFormat = "{2}"
            If args IsNot Nothing Then

                Dim dtXRawValue As DateTime = CType(Linmodel.GetXData(args.Index), DateTime)
                ''Timestamp conversion
                Dim yData() As Double = Linmodel.GetY(args.Index)

                Dim dblY As Double = CType(yData(0), Double)
                If (dblY < 1) Then
                    args.Style.ToolTip = LineSeries.Text & "<br/> Timestamp= " & GetFormattedLabelText(dtXRawValue) & "; <br/> Highstage Current= " & dblY.ToString("F2")
                Else
                    args.Style.ToolTip = LineSeries.Text & "<br/> Timestamp= " & GetFormattedLabelText(dtXRawValue) & "; <br/> Highstage Current= " & dblY.ToString("F1")
                End If


            End If
            args.Handled = True
        Catch ex As Exception
            'Log information
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub


    ''' <summary>
    ''' Providing chart axis values
    ''' return the string
    ''' </summary>
    ''' <param name="dtX"></param>
    Private Function GetFormattedLabelText(ByVal dtX As DateTime) As String

        Dim formattedLabel As String = dtX.ToString()
        Return formattedLabel
    End Function

    Private Function WTRNodeOrderlist(ByVal NodeIDListCol As List(Of Integer), ByVal stDatetime As String, ByVal edDatetime As String, ByVal Reading As String) As List(Of Integer)

        Dim ConnectionString As String = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString

        Dim ReadingQuery As String

        Dim NodeIDs_Str As StringBuilder = New StringBuilder

        Dim NodeIDListOrderCol As List(Of Integer)

        For i As Integer = 0 To NodeIDListCol.Count - 1
            NodeIDs_Str.Append(NodeIDListCol.Item(i))
            If (i < NodeIDListCol.Count - 1) Then
                NodeIDs_Str.Append(",")
            End If
        Next

        ReadingQuery = ""

        NodeIDListOrderCol = New List(Of Integer)

        If (NodeIDListCol.Count <= 1) Then
            NodeIDListOrderCol = NodeIDListCol
            Return NodeIDListOrderCol
        End If

        ReadingQuery = "select" & vbTab & "re.nodeid, re.timestamp, re." & Reading &
                        " from    dbo.WTRReadings_EngValue re " &
                        "Join ( SELECT" & vbTab & "NodeID, " &
                        "MAX([timestamp]) AS [timestamp] " &
                        "FROM dbo.WTRReadings_EngValue where timestamp between @StartDatetime and @EndDatetime " &
                        "Group BY NodeID ) reMax ON re.NodeID = reMax.NodeID AND re.timestamp = reMax.timestamp " &
                        "where" & vbTab & "re.NodeID in (" & NodeIDs_Str.ToString & ") " &
                        " order by re." & Reading & " DESC "

        Try
            Using connection As New SqlConnection(ConnectionString)

                connection.Open()

                Dim cmd As New SqlCommand(ReadingQuery, connection)
                cmd.Parameters.AddWithValue("@StartDatetime", If(stDatetime, ""))
                cmd.Parameters.AddWithValue("@EndDatetime", If(edDatetime, ""))

                Dim dr As SqlDataReader = cmd.ExecuteReader()

                If Not dr.HasRows Then Return NodeIDListCol

                While dr.Read()

                    NodeIDListOrderCol.Add(dr.Item(0))

                End While

                connection.Close()
            End Using


        Catch ex As Exception
            Dim obj As New CGlobal
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName) 'Creates a log entry
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try

        Return NodeIDListOrderCol

    End Function

    ''' <summary>
    ''' Fill the Nodes Dropdownlist and the generates Device_NodeID dictionary
    ''' </summary>
    Private Sub FillNodeList()
        Dim SelectedNodeID As String = StartNodeID_DropDownList.SelectedValue
        Dim ReadingQuery As String = ""
        Dim Disp_Str As String = ""

        StartNodeID_DropDownList.Items.Clear()
        StartNodeID_DropDownList.Items.Add("Select")

        ReadingQuery = "SELECT [DeviceID],[description],[NodeID] FROM [dbo].[Nodesettings] where DeviceDetail='WFM'"

        Try
            Using connection As New SqlConnection(ConnectionString)
                connection.Open()

                Dim cmd As New SqlCommand(ReadingQuery, connection)

                Dim dr As SqlDataReader = cmd.ExecuteReader()

                If Not dr.HasRows Then Return

                While dr.Read()

                    If (dr(0) = dr(2)) Then
                        Disp_Str = dr(0) & "-" & dr(1)
                        StartNodeID_DropDownList.Items.Add(Disp_Str)
                        Device_Description.Add(dr(0), dr(1))
                    End If

                    Device_NodeID.Add(dr(2), dr(0))
                End While

                connection.Close()

                If (SelectedNodeID <> "") Then
                    StartNodeID_DropDownList.SelectedValue = SelectedNodeID
                End If

            End Using
        Catch ex As Exception
            'Fatal error - just log it
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
    End Sub

    ''' <summary>
    ''' Check whether ChartSeries Collection contains the specific Series Name
    ''' </summary>
    Private Function ContainsSeries(ByVal SeriesName As String) As Integer
        For j = 0 To Chart1.Series.Count - 1
            If Chart1.Series(j).Name = SeriesName Then
                Return j
            End If
        Next
        Return -1
    End Function


    ''' <summary>
    ''' handles the remove button click
    ''' </summary>
    Protected Sub Remove_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Remove_Button.Click
        'Create a log entry that indicates you have entered this event handler
        globalObject.Log("Enter Remove_Button_Click()", "TALVITRAWebApp", "Graph.aspx.vb")

        ResetGraph()

        'Clear all values from the graph
        Chart1.Series.Clear()

        If Chart1.Series.Count = 0 Then
            'Hide the legend if there is no node data to display
            Chart1.Legend.Text = ""
            Chart1.Legend.Visible = False
        End If

        globalObject.Log("Exit Remove_Button_Click()", "TALVITRAWebApp", "Graph.aspx.vb")
    End Sub

    ''' <summary>
    ''' handles the add button click
    ''' </summary>
    Protected Sub Add_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Add_Button.Click
        UpdateGraph = True
        'Create a log entry that indicates you have entered this event handler
        globalObject.Log("Enter Add_Button_Click()", "TALVITRAWebApp", "Graph.aspx.vb")
    End Sub

    ''' <summary>
    ''' Clear All Graphs
    ''' </summary>
    Private Sub ClearAllGraph()

        For i As Integer = 0 To (Chart1.Series.Count - 1)
            'Clears data from Chart
            Chart1.Series.RemoveAt(0)
        Next
    End Sub

    ''' <summary>
    ''' handles the auto scale checking
    ''' </summary>
    Protected Sub AutoScale_CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles AutoScale_CheckBox.CheckedChanged
        'Create a log entry that indicates you have entered this event handler
        globalObject.Log("Enter AutoScale_CheckBox_CheckedChanged()", "TALVITRAWebApp", "Graph.aspx.vb")

        If AutoScale_CheckBox.Checked = True Then
            Max_TextBox.Enabled = False
            Min_TextBox.Enabled = False
        Else
            Max_TextBox.Enabled = True
            Min_TextBox.Enabled = True
        End If
        UpdateGraph = True

        Page_Load(sender, e)

        'Create a log entry that indicates you are exiting this event handler
        globalObject.Log("Exit AutoScale_CheckBox_CheckedChanged()", "TALVITRAWebApp", "Graph.aspx.vb")
    End Sub

    ''' <summary>
    ''' handles the addall checking
    ''' </summary>
    Protected Sub AllNodes_CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles AllNodes_CheckBox.CheckedChanged
        'Create a log entry that indicates you have entered this event handler
        globalObject.Log("Enter AllNodes_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)

        If AllNodes_CheckBox.Checked = True Then
            SelectedNodeID_TextBox.Text = ""
            Dim NodesString As String = ""

            '' Process all ID's in NodeID Dropdown list
            If StartNodeID_DropDownList.Items.Count < 2 Then
                Exit Sub
            End If

            NodesString = StartNodeID_DropDownList.Items(1).Text.Split("-")(0)

            For j As Integer = 2 To StartNodeID_DropDownList.Items.Count - 1
                NodesString = NodesString & "," & StartNodeID_DropDownList.Items(j).Text.Split("-")(0)
            Next

            SelectedNodeID_TextBox.Text = NodesString
        Else
            SelectedNodeID_TextBox.Text = ""
        End If
        'Create a log entry that indicates you are exiting this event handler
        globalObject.Log("Exit AllNodes_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)
    End Sub

    ''' <summary>
    ''' Node ID populated based on the device ID selected from the dropdown list
    ''' </summary>
    Protected Sub AddNode_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AddNode_Button.Click
        If (SelectedNodeID_TextBox.Text <> "") Then
            SelectedNodeID_TextBox.Text = SelectedNodeID_TextBox.Text & "," & StartNodeID_DropDownList.Text.Split("-")(0)
        Else
            SelectedNodeID_TextBox.Text = StartNodeID_DropDownList.Text.Split("-")(0)
        End If
    End Sub

    ''' <summary>
    ''' handles the zoomtooltip checked changed
    ''' </summary>
    Protected Sub Tooltip_CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Tooltip_CheckBox.CheckedChanged
        'Create a log entry that indicates you have entered this event handler
        globalObject.Log("Enter Tooltip_CheckBox_CheckedChanged()", "TALVITRAWebApp", "Graph.aspx.vb")

    End Sub

    ''' <summary>
    ''' handles the yaxis zoom checked changed
    ''' </summary>
    Protected Sub YAXISZOOM_CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles YAXISZOOM_CheckBox.CheckedChanged
        'Create a log entry that indicates you have entered this event handler
        globalObject.Log("Enter YAXISZOOM_CheckBox_CheckedChanged()", "TALVITRAWebApp", "Graph.aspx.vb")
    End Sub


    ''' <summary>
    ''' handles the page load complete
    ''' </summary>
    Protected Sub Page_LoadComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LoadComplete
        'Create a log entry that indicates you have entered this event handler
        globalObject.Log("Enter Page_LoadComplete()", "TALVITRAWebApp", "Graph.aspx.vb")
    End Sub

    ''' <summary>
    ''' handles the menu item click
    ''' </summary>
    Protected Sub Menu1_MenuItemClick(ByVal sender As Object, ByVal e As MenuEventArgs) Handles Menu1.MenuItemClick

        Try

            UpdateGraph = True

            Dim SelectedValue As Integer = 0

            If e.Item.Text <> "" Then
                SelectedValue = e.Item.Text
            End If

            Dim CultureInfo As String = If(Request.UserLanguages IsNot Nothing, Request.UserLanguages(0), "")
            Dim startDT As String = StartDT_Text.Text
            Dim endDt As String = EndDT_Text.Text

            Dim STTime As DateTime
            Dim EndTime As DateTime

            If (CultureInfo.Contains("-") = True) Then
                STTime = DateTime.Parse(startDT, New CultureInfo(CultureInfo))
            Else
                STTime = DateTime.Parse(startDT)
            End If

            Dim STTime_Str As String = STTime.ToString(New CultureInfo("en-US"))

            If (CultureInfo.Contains("-") = True) Then
                EndTime = DateTime.Parse(endDt, New CultureInfo(CultureInfo))
            Else
                EndTime = DateTime.Parse(endDt)
            End If

            STTime = EndTime.AddDays(0 - SelectedValue)
            StartDT_Text.Text = STTime

            If STTime.CompareTo(EndTime) = 1 Then
                UpdateGraph = False
            End If

            Page_Load(sender, e)

        Catch ex As Exception
            'Log fatal error at the global level
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
    End Sub

    ''' <summary>
    ''' This event is raised whenever the axis label text is changing.
    ''' </summary>
    Protected Sub Chart1_ChartFormatAxisLabel(ByVal sender As Object, ByVal e As ChartFormatAxisLabelEventArgs) Handles Chart1.ChartFormatAxisLabel
        If (e.AxisOrientation = ChartOrientation.Horizontal) Then
            ''code added to avoid exception on tr placement
            If Chart1.Series.Count = 0 Then
                Return
            End If

            Dim Series_Count As Integer = Chart1.Series.Count
            Dim MaxPointIndex As Integer = 0
            Dim SeriesIndex As Integer = 0

            For i As Integer = 0 To Series_Count - 1
                If Chart1.Series(i).Points.Count > MaxPointIndex Then
                    MaxPointIndex = Chart1.Series(i).Points.Count
                    SeriesIndex = i
                End If
            Next

            Dim model As ChartImportData.ChartOversizedDataBindModel = TryCast(Chart1.Series(SeriesIndex).SeriesModel, ChartImportData.ChartOversizedDataBindModel)
            If model Is Nothing Then
                Return
            End If
            Dim index As Integer = CInt(Fix(e.Value))
            Dim val As DateTime = DateTime.FromOADate(e.Value)

            If index < model.Count Then
                Dim xRawValue As DateTime = CDate(model.GetXData(CInt(Fix(e.Value))))
                e.Label = GetFormattedLabelText(xRawValue)
                e.Handled = True
            Else
                e.Label = GetFormattedLabelText(val)
                e.Handled = True
            End If

        End If
    End Sub

    ''' <summary>
    ''' This event is raised whenever the axis label text is changing.
    ''' </summary>
    Protected Sub Chart1_ChartFormatAxisLabel_SecYAxis(ByVal sender As Object, ByVal e As ChartFormatAxisLabelEventArgs) Handles Chart1.ChartFormatAxisLabel
        If (e.AxisOrientation = ChartOrientation.Horizontal) Then
            ''code added to avoid exception on tr placement
            If Chart1.Series.Count = 0 Then
                Return
            End If

            Dim Series_Count As Integer = Chart1.Series.Count
            Dim MaxPointIndex As Integer = 0
            Dim SeriesIndex As Integer = 0

            For i As Integer = 0 To Series_Count - 1
                If Chart1.Series(i).Points.Count > MaxPointIndex Then
                    MaxPointIndex = Chart1.Series(i).Points.Count
                    SeriesIndex = i
                End If
            Next

            Dim model As ChartImportData.ChartOversizedDataBindModel = TryCast(Chart1.Series(SeriesIndex).SeriesModel, ChartImportData.ChartOversizedDataBindModel)
            If model Is Nothing Then
                Return
            End If
            Dim index As Integer = CInt(Fix(e.Value))
            Dim val As DateTime = DateTime.FromOADate(e.Value)

            If index < model.Count Then
                Dim xRawValue As DateTime = CDate(model.GetXData(CInt(Fix(e.Value))))
                e.Label = GetFormattedLabelText(xRawValue)
                e.Handled = True
            Else
                e.Label = GetFormattedLabelText(val)
                e.Handled = True
            End If

        End If
    End Sub

    Protected Sub Chart1_ChartFormatAxisLabel_TerYAxis(ByVal sender As Object, ByVal e As ChartFormatAxisLabelEventArgs) Handles Chart1.ChartFormatAxisLabel
        If (e.AxisOrientation = ChartOrientation.Horizontal) Then
            ''code added to avoid exception on tr placement
            If Chart1.Series.Count = 0 Then
                Return
            End If

            Dim Series_Count As Integer = Chart1.Series.Count
            Dim MaxPointIndex As Integer = 0
            Dim SeriesIndex As Integer = 0

            For i As Integer = 0 To Series_Count - 1
                If Chart1.Series(i).Points.Count > MaxPointIndex Then
                    MaxPointIndex = Chart1.Series(i).Points.Count
                    SeriesIndex = i
                End If
            Next

            Dim model As ChartImportData.ChartOversizedDataBindModel = TryCast(Chart1.Series(SeriesIndex).SeriesModel, ChartImportData.ChartOversizedDataBindModel)
            If model Is Nothing Then
                Return
            End If
            Dim index As Integer = CInt(Fix(e.Value))
            Dim val As DateTime = DateTime.FromOADate(e.Value)

            If index < model.Count Then
                Dim xRawValue As DateTime = CDate(model.GetXData(CInt(Fix(e.Value))))
                e.Label = GetFormattedLabelText(xRawValue)
                e.Handled = True
            Else
                e.Label = GetFormattedLabelText(val)
                e.Handled = True
            End If

        End If
    End Sub

    Protected Sub Chart1_ChartFormatAxisLabel_ForYAxis(ByVal sender As Object, ByVal e As ChartFormatAxisLabelEventArgs) Handles Chart1.ChartFormatAxisLabel
        If (e.AxisOrientation = ChartOrientation.Horizontal) Then
            ''code added to avoid exception on tr placement
            If Chart1.Series.Count = 0 Then
                Return
            End If

            Dim Series_Count As Integer = Chart1.Series.Count
            Dim MaxPointIndex As Integer = 0
            Dim SeriesIndex As Integer = 0

            For i As Integer = 0 To Series_Count - 1
                If Chart1.Series(i).Points.Count > MaxPointIndex Then
                    MaxPointIndex = Chart1.Series(i).Points.Count
                    SeriesIndex = i
                End If
            Next

            Dim model As ChartImportData.ChartOversizedDataBindModel = TryCast(Chart1.Series(SeriesIndex).SeriesModel, ChartImportData.ChartOversizedDataBindModel)
            If model Is Nothing Then
                Return
            End If
            Dim index As Integer = CInt(Fix(e.Value))
            Dim val As DateTime = DateTime.FromOADate(e.Value)

            If index < model.Count Then
                Dim xRawValue As DateTime = CDate(model.GetXData(CInt(Fix(e.Value))))
                e.Label = GetFormattedLabelText(xRawValue)
                e.Handled = True
            Else
                e.Label = GetFormattedLabelText(val)
                e.Handled = True
            End If

        End If
    End Sub

    ''' <summary>
    ''' handles the reset zoom button click
    ''' </summary>
    Protected Sub ResetZoom_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ResetZoom_Button.Click
        UpdateGraph = True
        Chart1.ZoomOutIncrement = 1
        Chart1.PrimaryXAxis.ZoomFactor = 1
        Chart1.PrimaryYAxis.ZoomFactor = 1
        secYAxis.ZoomFactor = 1

        Page_Load(sender, e)
    End Sub
    ''' <summary>
    ''' reset the zoom 
    ''' </summary>
    Private Sub ResetGraph()
        Chart1.ZoomOutIncrement = 1
        Chart1.PrimaryXAxis.ZoomFactor = 1
        Chart1.PrimaryYAxis.ZoomFactor = 1
        secYAxis.ZoomFactor = 1

    End Sub

    ''' <summary>
    ''' Start Node dropdown list contents when it is changed
    ''' </summary>
    Protected Sub StartNodeID_DropDownList_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles StartNodeID_DropDownList.SelectedIndexChanged

        If StartNodeID_DropDownList.Text = "Select" Then
            Exit Sub
        End If

        If SelectedNodeID_TextBox.Text <> "" Then
            If Array.IndexOf(SelectedNodeID_TextBox.Text.Split(","c), StartNodeID_DropDownList.Text.Split("-")(0)) >= 0 Then
                Exit Sub
            End If
            SelectedNodeID_TextBox.Text = SelectedNodeID_TextBox.Text & "," & StartNodeID_DropDownList.Text.Split("-")(0)
        Else
            SelectedNodeID_TextBox.Text = StartNodeID_DropDownList.Text.Split("-")(0)
        End If
    End Sub

    ''' <summary>
    ''' reset the menu item in the start date
    ''' </summary>
    Protected Sub StartDT_Text_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles StartDT_Text.TextChanged
        'Reset all menu items
        For Each menuitem As MenuItem In Menu1.Items
            Try : menuitem.Selected = False : Catch ex As NullReferenceException : End Try ' Mono's Menu throws once it has cleared the selected item
        Next
    End Sub
    ''' <summary>
    ''' set the language specified for the nodes
    ''' </summary>
    Protected Overrides Sub InitializeCulture()
        MyBase.InitializeCulture()
        'Setup the cultural attribute to the correct culture specified for the node.
        Dim UserLanguageFromBrowser As String = If(Request.UserLanguages IsNot Nothing, Request.UserLanguages(0), "")
        If UserLanguageFromBrowser <> "" Then
            globalObject.SetCulture(UserLanguageFromBrowser, UserLanguageFromBrowser)
        End If
    End Sub

    ''' <summary>
    ''' close the calender after selecting start date
    ''' </summary>
    Protected Sub StartCalendar_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs) Handles StartCalendar.SelectionChanged
        StartDT_Text.Text = StartCalendar.SelectedDate.ToShortDateString()
        StartCalendar.Visible = False
    End Sub

    ''' <summary>
    ''' close the start calender
    ''' </summary>
    Protected Sub StartCalendarImageBtn_Click(ByVal sender As Object, ByVal e As EventArgs)

        If StartCalendar.Visible = True Then
            StartCalendar.Visible = False
        Else
            StartCalendar.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' close the end calender
    ''' </summary>
    Protected Sub EndCalendar_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs) Handles EndCalendar.SelectionChanged
        EndDT_Text.Text = EndCalendar.SelectedDate.ToShortDateString()
        EndCalendar.Visible = False
    End Sub

    ''' <summary>
    ''' close the end calender1
    ''' </summary>
    Protected Sub EndCalendarImageBtn_Click(ByVal sender As Object, ByVal e As EventArgs)

        If EndCalendar.Visible = True Then
            EndCalendar.Visible = False
        Else
            EndCalendar.Visible = True
        End If
    End Sub
End Class
