Imports System.Data

Imports Syncfusion
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Globalization
Imports AjaxControlToolkit
Imports System.Text

Partial Public Class Graph
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    ''' <summary>
    ''' Passed as the third argument of every globalObject.Log call in this page, so each log entry
    ''' names the module it came from.
    ''' </summary>
    Private Const ModuleName As String = "Graph.aspx.vb"

    ''' <summary>
    ''' The configuration indexer returns Nothing when no entry has this name, so a missing entry
    ''' makes constructing the page fail with a NullReferenceException before any handler runs.
    ''' </summary>
    Private ConnectionString As String = System.Configuration.ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
    ''' <summary>
    ''' One CGlobal per page instance carries the logging, node-list parsing, date validation,
    ''' database queries and LoRa value conversions that every handler below relies on.
    ''' </summary>
    Private globalObject As New CGlobal
    ''' <summary>
    ''' The page instance is new on each request, so this starts True every time. Only
    ''' Menu1_MenuItemClick sets it False, and Page_Load tests it before calling AddNode. Handlers
    ''' that call Page_Load again reset it to True first, so their second pass always redraws.
    ''' </summary>
    Private UpdateGraph As Boolean = True

    Private zoomed_in As Boolean
    ''' <summary>
    ''' Forwarded unchanged to GetDBSelectResult and GetDataForGraph. It stays empty when the query
    ''' string has no DataType key.
    ''' </summary>
    Private DataType As String = ""
    ''' <summary>
    ''' ASP.NET raises Load before postback control events. Several handlers below call this method
    ''' again after changing the selection or options, so one request can rebuild the chart twice.
    ''' Each pass restyles the chart, removes every series and re-adds the nodes named in
    ''' SelectedNodeID_TextBox. For that reason every step here has to tolerate running repeatedly.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        zoomed_in = False
        globalObject.Log("Enter Page_Load()", "TALVITRAWebApp", ModuleName)
        globalObject.SetPageCache(Me)
        ErrorDisplay_Label.Text = ""
        ' When the key is absent the field keeps its initial empty string.
        If Not Request.QueryString("DataType") Is Nothing Then
            DataType = Request.QueryString("DataType")
        End If
        ' Defaults run on the first GET only. Posted values of the date boxes and hour lists are
        ' used after that. The window spans from two hours ago to one hour ahead, in whole hours.
        ' At 14:37 the start is today at "12:00" and the end today at "15:00". At 01:30 the start
        ' date becomes yesterday with "23:00".
        If Not Page.IsPostBack Then
            StartCalendar.Visible = False
            EndCalendar.Visible = False
            ' Hour & ":00" gives forms such as "9:00" with no leading zero. The list must hold
            ' values in exactly that form, because assigning a SelectedValue that matches no item
            ' throws.
            StartTime_DropDownList.SelectedValue = Now.AddHours(-2).Hour & ":00"
            StartDT_Text.Text = Now.AddHours(-2).Date

            EndTime_DropDownList.SelectedValue = Now.AddHours(1).Hour & ":00"
            EndDT_Text.Text = Now.AddHours(1).Date

            ' The node list is filled only here, so on postbacks the dropdown depends on the
            ' control keeping its items between requests.
            FillNodeList()

            Chart1.AutoTempFileCleanUp = True
            Chart1.OutputFormat = Syncfusion.Web.UI.ImageProviderOutputFormat.Svg

        End If

        ' Styling and the checkbox options are applied on every pass, before any series is added.
        ' AddNode later overrides the X range with the full start and end times, and sets the Y
        ' range once per series.
        InitializeControlSettings()
        ' Needed because Page_Load may already have run once in this request and left series
        ' behind.
        ClearAllGraph()
        Dim StartDate As String
        Dim EndDate As String
        ' Joins the date text and the hour value, giving a string such as "<date> 12:00". AddNode
        ' validates it and then parses it in the browser's culture.
        StartDate = StartDT_Text.Text & " " & StartTime_DropDownList.SelectedValue
        EndDate = EndDT_Text.Text & " " & EndTime_DropDownList.SelectedValue
        ' False only after a Days menu click that produced a start later than the end. In that
        ' case no series are drawn.
        If UpdateGraph = True Then
            AddNode(StartDate, EndDate)
        End If
        ' Runs after AddNode, so it hides the legend whenever no node produced a series. This
        ' overrides a ticked Legend_CheckBox.
        If Chart1.Series.Count = 0 Then
            Chart1.Legend.Text = ""
            Chart1.Legend.Visible = False
        End If
        ' These query values drive image creation. In Visual Basic a Nothing string compares equal
        ' to "", so the defaults below apply both when a key is missing and when it is empty.
        Dim SID As String = Context.Request.QueryString("SID")
        Dim NID As String = Context.Request.QueryString("NID")
        Dim FP As String = Context.Request.QueryString("FP")
        Dim SD As String = Context.Request.QueryString("SD")
        Dim ED As String = Context.Request.QueryString("ED")
        If NID = "" Then
            NID = "1-255"
        End If

        If SID = "" Then
            SID = "0"
        End If
        If SD = "" Then
            ' The defaults are yesterday's and today's dates, turned into text by Visual Basic's
            ' Date-to-String conversion in the current culture. FP has no default.
            SD = Now.AddDays(-1).Date
        End If
        If ED = "" Then
            ED = Now.Date
        End If
        Dim CR As String = Context.Request.QueryString("CR")
        ' Only CR exactly equal to "1" builds and saves the image. Any other value leaves the page
        ' to render normally.
        If CR = "1" Then

            CreateImage(SID, NID, FP, SD, ED)

        End If

    End Sub

    ''' <summary>
    ''' Applies fixed appearance settings, then the user's checkbox options through
    ''' UpdateChartUserSettings. The user options come last so they can override anything set here.
    ''' </summary>
    Private Sub InitializeControlSettings()

        Chart1.BackInterior = New Syncfusion.Drawing.BrushInfo(Syncfusion.Drawing.GradientStyle.BackwardDiagonal, System.Drawing.Color.White, System.Drawing.Color.White)
        Chart1.ChartArea.BackInterior = New Syncfusion.Drawing.BrushInfo(Syncfusion.Drawing.GradientStyle.BackwardDiagonal, System.Drawing.Color.Transparent, System.Drawing.Color.Transparent)
        Chart1.ChartInterior = New Syncfusion.Drawing.BrushInfo(Syncfusion.Drawing.GradientStyle.BackwardDiagonal, System.Drawing.Color.White, System.Drawing.Color.White)
        Chart1.LegendPosition = Syncfusion.Windows.Forms.Chart.ChartDock.Right

        ''Customize the brush colour for the series
        Chart1.CustomPalette = New System.Drawing.Color() {System.Drawing.Color.SandyBrown, System.Drawing.Color.Red, System.Drawing.Color.BlueViolet, System.Drawing.Color.Green, System.Drawing.Color.LightPink, System.Drawing.Color.MediumBlue, System.Drawing.Color.Black, System.Drawing.Color.Brown, System.Drawing.Color.BurlyWood, System.Drawing.Color.CadetBlue, System.Drawing.Color.Chocolate, System.Drawing.Color.Coral, System.Drawing.Color.MediumOrchid, System.Drawing.Color.Crimson, System.Drawing.Color.LightSlateGray, System.Drawing.Color.MediumOrchid, System.Drawing.Color.PeachPuff, System.Drawing.Color.LimeGreen, System.Drawing.Color.Moccasin, System.Drawing.Color.Orange, System.Drawing.Color.Chartreuse, System.Drawing.Color.YellowGreen, System.Drawing.Color.Turquoise}
        ' Switching to the Custom palette makes the chart use the array above. Colours are taken
        ' by series order, and that order comes from NodeOrderlist through AddNode.
        Chart1.Palette = Syncfusion.Windows.Forms.Chart.ChartColorPalette.Custom

        Chart1.BorderAppearance.SkinStyle = Syncfusion.Windows.Forms.Chart.ChartBorderSkinStyle.Emboss

        Chart1.PrimaryXAxis.GridLineType.ForeColor = Color.LightGray
        Chart1.PrimaryYAxis.GridLineType.ForeColor = Color.LightGray

        Chart1.PrimaryXAxis.TickColor = Color.OrangeRed
        Chart1.PrimaryXAxis.TickSize = New Size(3, 5)
        Chart1.PrimaryXAxis.SmallTickSize = New Size(2, 2)
        Chart1.PrimaryXAxis.LabelAlignment = StringAlignment.Near
        Chart1.PrimaryXAxis.LabelIntersectAction = Syncfusion.Windows.Forms.Chart.ChartLabelIntersectAction.None
        ' Rotating the labels to 270 degrees stands them upright. The labels are full timestamps
        ' from GetFormattedLabelText, which would overlap if laid horizontally.
        Chart1.PrimaryXAxis.LabelRotate = True
        Chart1.PrimaryXAxis.LabelRotateAngle = 270

        Chart1.PrimaryXAxis.Font = New System.Drawing.Font("Arial", 9, FontStyle.Bold)
        Chart1.PrimaryXAxis.DrawGrid = True
        Chart1.PrimaryXAxis.GridLineType.BackColor = Color.Transparent
        Chart1.PrimaryXAxis.GridLineType.ForeColor = Color.LightGray
        Chart1.PrimaryXAxis.GridLineType.Width = 1
        ' X zooming stays on. ResetGraph returns the zoom factors to 1 when the user resets.
        Chart1.EnableXZooming = True

        Chart1.PrimaryXAxis.HidePartialLabels = True

        ErrorDisplay_Label.Text = ""
        UpdateChartUserSettings()
    End Sub

    ''' <summary>
    ''' Reads the option checkboxes and sets a provisional X range from the date boxes alone,
    ''' without hours. If either box does not parse as a date, CType throws. The Catch then shows
    ''' the generic error, and the tooltip, log-axis and title settings later in the Try are skipped
    ''' for this pass.
    ''' </summary>
    Private Sub UpdateChartUserSettings()
        Try
            If YAXISZOOM_CheckBox.Checked = True Then
                Chart1.EnableYZooming = True
            Else
                Chart1.EnableYZooming = False
            End If
            If Legend_CheckBox.Checked = True Then

                Chart1.Legend.Visible = True
                Chart1.Legend.RepresentationType = Syncfusion.Windows.Forms.Chart.ChartLegendRepresentationType.SplineArea
                Chart1.Legend.ShowSymbol = True
            Else
                Chart1.Legend.Visible = False
            End If
            If Chart1.Series.Count = 0 Then
                Chart1.Legend.Text = ""
            End If
            Chart1.PrimaryXAxis.ValueType = Syncfusion.Windows.Forms.Chart.ChartValueType.DateTime
            Dim st As String = StartDT_Text.Text
            Dim ed As String = EndDT_Text.Text
            ' CType from String parses with the thread's current culture, which InitializeCulture
            ' may have set from the browser language.
            Dim StartDate As Date = CType(st, DateTime)
            Dim EndDate As Date = CType(ed, DateTime)
            ' OLE Automation dates are day counts held as doubles, so the whole axis range is
            ' measured in days.
            Dim minValue As Double = StartDate.AddSeconds(0).ToOADate()
            Dim maxValue As Double = EndDate.AddSeconds(0).ToOADate()
            ' The range is split into 15 ticks. A 3-day span gives 3 / 15 = 0.2 days, which is 4.8
            ' hours per tick.
            Dim interval As Double = (maxValue - minValue) / 15
            Chart1.PrimaryXAxis.Range = New Syncfusion.Windows.Forms.Chart.MinMaxInfo(minValue, maxValue, interval)
            If Tooltip_CheckBox.Checked = True Then
                Chart1.CalcRegions = True
                Chart1.ShowToolTips = True
            Else
                Chart1.CalcRegions = False
                Chart1.ShowToolTips = False
            End If
            ' GetData drops zero readings while this box is checked, so no zero value is handed to
            ' the logarithmic axis.
            If Log_CheckBox.Checked = True Then
                Chart1.PrimaryYAxis.ValueType = Syncfusion.Windows.Forms.Chart.ChartValueType.Logarithmic
            End If
            Chart1.Text = "TALVITRA Node Graph"
            Chart1.PrimaryXAxis.Title = "Timestamp"
            Chart1.PrimaryYAxis.Title = "Data"
        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the chart from the query-string values and writes it to a file in FilePath. The
    ''' node text must be placed in SelectedNodeID_TextBox before AddNode, because AddNode reads the
    ''' node list from that box rather than from a parameter.
    ''' </summary>
    Private Sub CreateImage(ByVal SiteID As String, ByVal NodeID As String, ByVal FilePath As String, ByVal StartDate As String, ByVal EndDate As String)
        ClearAllGraph()
        StartDT_Text.Text = StartDate
        EndDT_Text.Text = EndDate
        SelectedNodeID_TextBox.Text = NodeID
        AddNode(StartDate, EndDate)

        ' The site and node IDs are part of the file name, so they may not lead out of the folder.
        Dim file_name As String = "NodeReading_" & SiteID & "_" & NodeID & ".png"
        ' GetInvalidFileNameChars always includes '/', so a SiteID such as "a/b" puts the error
        ' text on the label and no file is written. With the defaults the name is
        ' "NodeReading_0_1-255.png".
        If file_name.IndexOfAny(IO.Path.GetInvalidFileNameChars()) >= 0 Then
            ErrorDisplay_Label.Text = globalObject.Error_Message
            Exit Sub
        End If
        ' The folder and the file name are joined with a backslash. An empty FP therefore yields
        ' "\NodeReading_..." .
        Dim image_name As String = (FilePath & "\" & file_name)
        Chart1.SaveImage(image_name)
    End Sub

    ''' <summary>
    ''' Builds one line series per selected node for the given window. It validates the dates,
    ''' clears the series inside a BeginUpdate/EndUpdate pair and parses both dates in the browser's
    ''' culture, then re-formats them as en-US strings for the queries. Next it orders the nodes,
    ''' fetches every node's rows in one call and splits them per node through a DataView filter.
    ''' GetData shapes each node's rows into an X/Y table, and each table becomes a series.
    ''' </summary>
    Private Sub AddNode(ByVal StartDate As String, ByVal EndDate As String)
        globalObject.Log("Enter AddNode()", "TALVITRAWebApp", ModuleName)

        ' With no node selected, the method leaves the existing series alone and reports no date
        ' error.
        If SelectedNodeID_TextBox.Text = "" Then
            Exit Sub
        End If
        Dim ErrorString As String = ""
        'Validate the DateTime
        If Not globalObject.ValidateDate(StartDate, EndDate, ErrorString) Then
            ErrorDisplay_Label.Text = ErrorString
            Exit Sub
        End If
        ' EndUpdate is called both after the loop and in the Catch. This pairing means a failure
        ' part-way through still closes the update block, keeping the series added so far.
        Chart1.Series.BeginUpdate()
        Chart1.Series.Clear()
        Dim st As Date
        Dim ed As Date
        Dim selectedCulture As String

        Try
            ' The first browser language tag decides the parse culture. With "de-DE", for example,
            ' a day.month.year text parses correctly.
            If Request.UserLanguages IsNot Nothing AndAlso Request.UserLanguages.Length > 0 Then
                selectedCulture = Request.UserLanguages(0)
            Else
                selectedCulture = ""
            End If

            ' Only tags that carry a region, marked by a hyphen, are turned into a CultureInfo. A
            ' bare tag such as "de", or no language at all, falls back to the thread culture.
            If selectedCulture.Contains("-") Then
                st = Date.Parse(StartDate, New CultureInfo(selectedCulture))
            Else
                st = Date.Parse(StartDate)
            End If
            ' Re-formatting in en-US gives the query layer month/day/year text with an AM/PM time,
            ' whatever culture the user typed in.
            Dim stUS As String = st.ToString(New CultureInfo("en-US"))

            If selectedCulture.Contains("-") Then
                ed = Date.Parse(EndDate, New CultureInfo(selectedCulture))
            Else
                ed = Date.Parse(EndDate)
            End If
            Dim edUS As String = ed.ToString(New CultureInfo("en-US"))

            Dim tempReading As String = ""
            Dim node As Integer = 0 'actual position of node in device
            Dim nodeList As List(Of Integer) 'List of nodes selected by user
            nodeList = globalObject.GetNodeList(SelectedNodeID_TextBox.Text)

            ' NodeOrderlist puts the nodes with the highest latest reading first. That order
            ' decides the palette colour and legend position of each series.
            Dim noOrderNodeList As List(Of Integer) = NodeOrderlist(nodeList, stUS, edUS)
            Dim nodeCount As Integer = 0 'number of records found for the node
            Dim index As Integer = 0
            Dim nodeID As Integer = 0 'ID of node
            Dim dictData As New Dictionary(Of DateTime, Double)
            Dim NodeList_string As String = ""
            Dim Str As New StringBuilder()
            Dim j As Integer
            Dim Node_DataTable As DataTable
            Dim SeriesName As String
            Dim Node_DataTablefromString As DataTable

            ' Produces a comma-separated ID string such as "5,3,9" for the single GetDataForGraph
            ' call.
            For j = 0 To noOrderNodeList.Count - 1

                If j <> 0 Then
                    Str.Append(",")
                    Str.Append(noOrderNodeList(j))
                Else
                    Str.Append(noOrderNodeList(j))
                End If

            Next
            Node_DataTablefromString = globalObject.GetDataForGraph(Str.ToString(), stUS, edUS, DataType)
            ' The loop walks the ordered IDs, so series are added in that order. Each iteration
            ' works only on rows whose NodeID column equals the current ID.
            For index = 0 To noOrderNodeList.Count - 1
                nodeID = noOrderNodeList(index)

                SeriesName = ""
                Dim CompressedDataCount As Integer = 0

                Dim dv As DataView = Node_DataTablefromString.DefaultView
                ' Re-setting RowFilter on the shared DefaultView replaces the previous node's
                ' filter. ToTable then copies the matching rows into a new table.
                dv.RowFilter = "NodeID=" & nodeID
                Node_DataTable = dv.ToTable
                nodeCount = Node_DataTable.Rows.Count

                ' Nodes with no rows in the window get no series and no legend entry.
                If nodeCount = 0 Then
                    Continue For
                End If

                Dim SeriesXXX As Syncfusion.Windows.Forms.Chart.ChartSeries
                Dim viewModel As ChartImportData.ChartOversizedDataBindModel
                ' GetData fills SeriesName and CompressedDataCount through ByRef parameters. It
                ' returns Nothing after an internal failure, and that node is then skipped.
                Dim NewNode_DataTable As DataTable = GetData(nodeID, StartDate, EndDate, SeriesName, CompressedDataCount, Node_DataTable)
                If NewNode_DataTable Is Nothing Then
                    Continue For
                End If
                ' Column 4 holds the node's detail text. If it contains "LoRa", the display ID
                ' comes from GetLoRaNodeID, or from GetLoRaNodeID_NewScheme when the text also
                ' contains "Mode". Other nodes show their numeric ID. Node 7 with column-2 text
                ' "Pump" becomes "7-Pump".
                If Node_DataTable.Rows.Count > 0 AndAlso Node_DataTable.Rows(0).Item(4).ToString().Contains("LoRa") Then
                    If Node_DataTable.Rows(0).Item(4).ToString().Contains("Mode") Then
                        SeriesName = globalObject.GetLoRaNodeID_NewScheme(nodeID) & "-" & SeriesName
                    Else
                        SeriesName = globalObject.GetLoRaNodeID(nodeID) & "-" & SeriesName
                    End If

                Else
                    SeriesName = nodeID & "-" & SeriesName
                End If
                ' Series names act as unique keys. A second node that yields the same name, for
                ' example because the same ID is listed twice or two rows share a latest timestamp
                ' in NodeOrderlist, adds no new series.
                If ContainsSeries(SeriesName) > -1 Then
                    Continue For
                End If

                SeriesXXX = New Syncfusion.Windows.Forms.Chart.ChartSeries(SeriesName, Syncfusion.Windows.Forms.Chart.ChartSeriesType.Line)
                ' The model binds to the "X" and "Y" column names that GetData creates, so those
                ' names must stay in step.
                viewModel = New ChartImportData.ChartOversizedDataBindModel(Chart1, NewNode_DataTable, "X", "Y")
                ' Called once per series, but it sets the same shared Y axis each time, so the
                ' last call decides the Y range.
                InitChartBasedOnModel(viewModel)
                SeriesXXX.SeriesModel = viewModel
                ' The handler builds each point's tooltip from this series' model and name.
                AddHandler SeriesXXX.PrepareStyle, AddressOf series_PrepareStyle
                Chart1.Series.Add(SeriesXXX)
                AddHandler Chart1.ChartFormatAxisLabel, AddressOf Chart1_ChartFormatAxisLabel
                ' CompressedDataCount stays 0 on the uncompressed path, so raw points get 3×3
                ' circles in the line's own colour. Compressed series are drawn as a bare line. A
                ' compressed result with no points also counts as 0.
                If CompressedDataCount = 0 Then
                    SeriesXXX.Style.Symbol.Size = New Size(3, 3)
                    SeriesXXX.Style.Symbol.Shape = Syncfusion.Windows.Forms.Chart.ChartSymbolShape.Circle
                    SeriesXXX.Style.Symbol.ResetColor()
                    SeriesXXX.Style.Symbol.Color = SeriesXXX.BackColor
                    SeriesXXX.Style.DisplayText = False
                    SeriesXXX.Style.Symbol.Border.Color = SeriesXXX.BackColor
                End If

            Next

            Chart1.Series.EndUpdate()
            globalObject.Log("Exit AddNode()", "TALVITRAWebApp", ModuleName)
        Catch ex As Exception
            Chart1.Series.EndUpdate()
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
            Exit Sub
        End Try

    End Sub


    ''' <summary>
    ''' Sets the Y-axis range mode. With AutoScale off, the range runs from Min to Max in ten steps,
    ''' so Min 0 and Max 50 give a step of 5. The textbox strings convert implicitly to Double. Text
    ''' that is not a number throws, and the Catch leaves the axis as it was and shows the error.
    ''' </summary>
    Private Sub InitChartBasedOnModel(ByVal model As ChartImportData.ChartOversizedDataBindModel)
        Try
            If AutoScale_CheckBox.Checked = True Then
                Chart1.PrimaryYAxis.RangeType = Syncfusion.Windows.Forms.Chart.ChartAxisRangeType.Auto
            Else
                Chart1.PrimaryYAxis.RangeType = Syncfusion.Windows.Forms.Chart.ChartAxisRangeType.Set
                Chart1.PrimaryYAxis.Range = New Syncfusion.Windows.Forms.Chart.MinMaxInfo(Min_TextBox.Text, _
                                                                                        Max_TextBox.Text, (CDbl(Max_TextBox.Text) - CDbl(Min_TextBox.Text)) / 10)
            End If

        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try

    End Sub


    ''' <summary>
    ''' Turns one node's rows into a two-column table for charting. As used here, column 0 is the
    ''' timestamp, 1 the raw reading, 2 the text used in the series name, 4 the node detail and 5
    ''' the unit. Below the compression limit every row becomes a point. At or above it the rows go
    ''' through GetCompressedData and the number of points is reported back. It also sets the X
    ''' range to the full start and end times.
    ''' </summary>
    Private Function GetData(ByVal NodeID As Integer, ByVal StartDate As String, ByVal EndDate As String, ByRef SeriesName As String, ByRef CompressedDataCount As Integer, ByVal Node_DataTable As DataTable) As DataTable
        Try

            ' These conversions fail on unparsable date strings. The failure sends control to the
            ' Catch, which returns Nothing, so the node is skipped.
            Dim StartDateTime As DateTime = CType(StartDate, DateTime)
            Dim EndDateTime As DateTime = CType(EndDate, DateTime)

            Dim tempTable As New DataTable()
            Dim X_column As New DataColumn("X", GetType(DateTime))
            tempTable.Columns.Add(X_column)
            ' No type is given, so this column takes the DataColumn default of String and holds
            ' the readings as text.
            tempTable.Columns.Add(New DataColumn("Y"))

            Dim tempReading As String = ""
            Dim dictData As New Dictionary(Of DateTime, Double)
            Dim NodeDataCount As Integer = Node_DataTable.Rows.Count
            Dim unit As String
            Dim Readvalue As Double = 0.0
            Dim i As Integer = 0
            Dim XTimestamp As DateTime


            'Displaying uncompressed data when data record less than datacount limit, otherwise 
            'Displaying Compressed data on the screen
            If NodeDataCount < globalObject.DataCountLimitForCompression Then


                For i = 0 To Node_DataTable.Rows.Count - 1
                    ' In log mode a raw zero is skipped before any humidity or temperature
                    ' conversion.
                    If Log_CheckBox.Checked AndAlso Node_DataTable.Rows(i).Item(1) = 0 Then
                        Continue For
                    End If
                    ' Overwritten on every row, so the caller ends up with the last row's column-2
                    ' value.
                    SeriesName = Node_DataTable.Rows(i).Item(2)
                    XTimestamp = Node_DataTable.Rows(i).Item(0)
                    'If node is a humidity type node
                    If Node_DataTable.Rows(i).Item(4).ToString().Contains("Humidity") Then
                        ' Index 0 of the dropdown plots humidity. Any other index plots
                        ' temperature from the same raw reading. A unit of "C" or "°C" sends True
                        ' as the second argument, and every other unit sends False.
                        If (DropDown_LoRaHT.SelectedIndex = 0) Then
                            'Returns Humidity value
                            Readvalue = globalObject.GetLoRaHumidityValue(Node_DataTable.Rows(i).Item(1))

                        Else
                            unit = Node_DataTable.Rows(i).Item(5)
                            'Returns Temperature value for considered unit
                            Readvalue = Convert.ToDouble(globalObject.GetLoRaTempValue(Node_DataTable.Rows(i).Item(1), unit = "C" Or unit = "°C"))
                        End If

                    Else
                        'Not a humidity type node
                        Readvalue = Node_DataTable.Rows(i).Item(1)
                    End If
                    'Populating tempTable with timestamp and corresponding readings value
                    Dim row As DataRow = tempTable.NewRow
                    row(0) = XTimestamp
                    row(1) = Readvalue
                    tempTable.Rows.Add(row)

                Next
            Else
                ' On this path, duplicate timestamps keep only the first row's value. Humidity
                ' nodes are always converted to humidity, whatever DropDown_LoRaHT shows. The
                ' log-mode zero filter is applied only to the compressed output.
                dictData.Clear()
                For i = 0 To Node_DataTable.Rows.Count - 1

                    SeriesName = Node_DataTable.Rows(i).Item(2)
                    If Not dictData.ContainsKey(Node_DataTable.Rows(i).Item(0)) Then
                        If Node_DataTable.Rows(i).Item(4).ToString().Contains("Humidity") Then
                            dictData.Add(Node_DataTable.Rows(i).Item(0), globalObject.GetLoRaHumidityValue(Node_DataTable.Rows(i).Item(1)))
                        Else
                            dictData.Add(Node_DataTable.Rows(i).Item(0), Node_DataTable.Rows(i).Item(1))
                        End If
                    End If
                Next

                ' The per-node value from GetNodeIDDelta is passed straight to GetCompressedData
                ' along with the timestamp-keyed readings.
                Dim DeltaTime As Integer = globalObject.GetNodeIDDelta(NodeID)
                'Calling function GetcompressedData returns Timestamp and corresponding Readings
                Dim dd As Dictionary(Of DateTime, Double)
                dd = globalObject.GetCompressedData(dictData, DeltaTime)
                For Each kvpair As KeyValuePair(Of DateTime, Double) In dd
                    If Log_CheckBox.Checked AndAlso kvpair.Value = 0 Then
                        Continue For

                    End If
                    XTimestamp = kvpair.Key
                    Readvalue = kvpair.Value

                    Dim row As DataRow = tempTable.NewRow
                    'Populating datatable tempTable with Compressed data
                    row(0) = XTimestamp
                    row(1) = Readvalue
                    tempTable.Rows.Add(row)

                Next

                ' A non-zero count tells AddNode to draw the series without point symbols.
                CompressedDataCount = dd.Count
                ' The counts are appended without a separator before them, so node 5 reducing
                ' 12000 rows to 300 logs "5 Data is compressed.
                ' PointsBeforeComp;PointsAfterComp12000;300".
                globalObject.Log(NodeID & " Data is compressed. PointsBeforeComp;PointsAfterComp" & NodeDataCount & ";" & dd.Count, "TALVITRAWebApp", ModuleName)

            End If

            ' This replaces the date-only range set by UpdateChartUserSettings with one that
            ' includes the hours. For 12:00 to 15:00 the span is 0.125 days and each of the 15
            ' ticks is about 0.0083 days, which is 12 minutes.
            Chart1.PrimaryXAxis.RangeType = Syncfusion.Windows.Forms.Chart.ChartAxisRangeType.Set
            Dim st As String = StartDate
            Dim ed As String = EndDate
            Dim StartDateT As Date = CType(st, DateTime)
            Dim EndDateT As Date = CType(ed, DateTime)
            Dim minValue As Double = StartDateT.AddSeconds(0).ToOADate()
            Dim maxValue As Double = EndDateT.AddSeconds(0).ToOADate()
            Dim interval As Double = (maxValue - minValue) / 15
            Chart1.PrimaryXAxis.Range = New Syncfusion.Windows.Forms.Chart.MinMaxInfo(minValue, maxValue, interval)
            Return tempTable

        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try

        ' Reached only after an exception. AddNode treats Nothing as "skip this node".
        Return Nothing
    End Function

    ''' <summary>
    ''' Writes a tooltip for each point from the text before the first hyphen of the series name,
    ''' the point's timestamp and its value. Values below 1, negatives included, get two decimals;
    ''' others get one. For series "7-Pump", 0.456 shows as "0.46" and 23.44 as "23.4". Setting
    ''' Handled marks the style as prepared by this handler.
    ''' </summary>
    Private Sub series_PrepareStyle(ByVal sender As Object, ByVal args As Syncfusion.Windows.Forms.Chart.ChartPrepareStyleInfoEventArgs)
        Dim model As ChartImportData.ChartOversizedDataBindModel
        Dim series As Syncfusion.Windows.Forms.Chart.ChartSeries
        Dim XLabel As DateTime
        Dim yaxisLabel As Double
        Dim YPoints() As Double


        Try
            series = TryCast(sender, Syncfusion.Windows.Forms.Chart.ChartSeries)
            model = DirectCast(series.SeriesModel, ChartImportData.ChartOversizedDataBindModel)
            series.PointsToolTipFormat = "{2}"
            If args IsNot Nothing Then
                ' The X value stored in the bound table is a DateTime, so the cast recovers the
                ' exact timestamp rather than an OLE Automation number.
                XLabel = CType(model.GetXData(args.Index), DateTime)
                YPoints = model.GetY(args.Index)
                yaxisLabel = YPoints(0)
                If yaxisLabel < 1 Then
                    args.Style.ToolTip = series.Text.Split("-"c)(0) + "<br/>" + GetFormattedLabelText(XLabel) + ";<br/>" + (yaxisLabel).ToString("F02")
                Else
                    args.Style.ToolTip = series.Text.Split("-"c)(0) + "<br/>" + GetFormattedLabelText(XLabel) + ";<br/>" + (yaxisLabel).ToString("F01")
                End If
            End If
            args.Handled = True
        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub

    ''' <summary>
    ''' DateTime.ToString() uses the current culture's general format. Axis labels and tooltips both
    ''' go through this method, so they follow the culture chosen in InitializeCulture.
    ''' </summary>
    Private Function GetFormattedLabelText(ByVal dtX As DateTime) As String
        Dim dtString As String = dtX.ToString
        Return dtString

    End Function

    ''' <summary>
    ''' Orders nodes by the value of each node's latest reading inside the window, highest first.
    ''' Lists of zero or one node are returned as given, without a query. Nodes with no reading in
    ''' the window drop out. For example, nodes 3, 5 and 9 with latest readings 10, 40 and none
    ''' return [5, 3]. If no node has data, the input list is returned unchanged.
    ''' </summary>
    Private Function NodeOrderlist(ByVal NodeIDListCol As List(Of Integer), ByVal stDatetime As String, ByVal edDatetime As String) As List(Of Integer)
        Dim j As Integer = 0
        Dim Str As New StringBuilder()
        For j = 0 To NodeIDListCol.Count - 1
            Str.Append(NodeIDListCol(j))
            If j < NodeIDListCol.Count - 1 Then
                Str.Append(",")
            End If
        Next

        Dim selectSql As String = ""
        Dim noOrderlist As New List(Of Integer)
        If NodeIDListCol.Count <= 1 Then
            noOrderlist = NodeIDListCol
            Return noOrderlist
        End If
        ' The inner query finds each node's latest timestamp between the two en-US bounds. Joining
        ' it back on node and timestamp fetches that reading, so a node with two rows at its
        ' latest timestamp appears twice.
        selectSql = "select" & vbTab & "re.nodeid, re.timestamp, re.Reading " _
                    & "from    dbo.Readings_Engvalue re " _
                    & "Join ( " _
                    & "SELECT" & vbTab & "NodeID, MAX([timestamp]) AS [timestamp] FROM dbo.Readings_Engvalue " _
                    & "where timestamp between '" & stDatetime & "' and '" & edDatetime & "' " _
                    & "Group BY NodeID " _
                    & ") reMax ON " _
                    & "re.NodeID = reMax.NodeID " _
                    & "AND re.timestamp = reMax.timestamp " _
                    & "where" & vbTab & "re.NodeID in (" + Str.ToString + ")  " _
                    & "order by re.Reading DESC "


        Try
            Dim ResultDataTable As DataTable
            ResultDataTable = globalObject.GetDBSelectResult(selectSql, DataType)
            Dim PointerIndex As Integer = 0
            For PointerIndex = 0 To ResultDataTable.Rows.Count - 1
                ' Column 0 of each result row is the node ID.
                noOrderlist.Add(ResultDataTable.Rows(PointerIndex)(0))
            Next PointerIndex
            ' An empty result falls back to the caller's list, so the later data query still runs
            ' for every selected node.
            If ResultDataTable.Rows.Count = 0 Then
                noOrderlist = NodeIDListCol
            End If


        Catch ex As Exception
            Dim gobj As New CGlobal
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)

        End Try

        Return noOrderlist
    End Function

    ''' <summary>
    ''' Linear search by series name. It returns the series index, or -1 when no series has that
    ''' name; AddNode tests only for greater than -1.
    ''' </summary>
    Private Function ContainsSeries(ByVal SeriesName As String) As Integer
        Dim i As Integer = 0
        For i = 0 To Chart1.Series.Count - 1
            If Chart1.Series(i).Name = SeriesName Then
                Return (i)
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Page_Load has already drawn the series for this request, so clearing them and the node box
    ''' here decides what this response renders. The legend is hidden because no series remain.
    ''' </summary>
    Protected Sub Remove_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Remove_Button.Click
        globalObject.Log("Enter Remove_Button_Click()", "TALVITRAWebApp", ModuleName)

        ResetGraph()
        Chart1.Series.Clear()
        SelectedNodeID_TextBox.Text = ""
        If Chart1.Series.Count = 0 Then
            Chart1.Legend.Text = ""
            Chart1.Legend.Visible = False

        End If
        globalObject.Log("Exit Remove_Button_Click()", "TALVITRAWebApp", ModuleName)

    End Sub

    ''' <summary>
    ''' The loop bound is read once, so RemoveAt(0) runs exactly as many times as there were series
    ''' at the start. Three series mean three removals from the front.
    ''' </summary>
    Private Sub ClearAllGraph()
        Dim i As Integer = 0
        For i = 0 To Chart1.Series.Count - 1
            Chart1.Series.RemoveAt(0)
        Next
    End Sub

    ''' <summary>
    ''' Enables the Min and Max boxes only when auto-scaling is off. It then rebuilds the chart, so
    ''' InitChartBasedOnModel applies the new Y-axis mode.
    ''' </summary>
    Protected Sub AutoScale_CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles AutoScale_CheckBox.CheckedChanged
        globalObject.Log("Enter AutoScale_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)

        If AutoScale_CheckBox.Checked Then
            Max_TextBox.Enabled = False
            Min_TextBox.Enabled = False
        Else
            Max_TextBox.Enabled = True
            Min_TextBox.Enabled = True

        End If
        UpdateGraph = True
        Page_Load(sender, e)
        globalObject.Log("Exit AutoScale_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)
    End Sub

    ''' <summary>
    ''' Zoom factors of 1 show each axis at its full range. UpdateGraph is set so the following
    ''' Page_Load redraws the series.
    ''' </summary>
    Private Sub ResetGraph()
        UpdateGraph = True
        Chart1.ZoomOutIncrement = 1
        Chart1.PrimaryXAxis.ZoomFactor = 1
        Chart1.PrimaryYAxis.ZoomFactor = 1
    End Sub


    ''' <summary>
    ''' Posted checkbox values are loaded before Load, so the Page_Load pass earlier in this request
    ''' has already applied this option.
    ''' </summary>
    Protected Sub Tooltip_CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Tooltip_CheckBox.CheckedChanged
        globalObject.Log("Enter Tooltip_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)

    End Sub


    Protected Sub YAXISZOOM_CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles YAXISZOOM_CheckBox.CheckedChanged
        globalObject.Log("Enter YAXISZOOM_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)

    End Sub

    ''' <summary>
    ''' Rewrites horizontal-axis labels as timestamps, using the bound model of the series with the
    ''' most points. The whole part of the axis value is tried as a point index. When it is at least
    ''' the model's point count, the value is read instead as an OLE Automation date. Axis values
    ''' here are day counts in the tens of thousands, so a 300-point series takes the date branch.
    ''' </summary>
    Protected Sub Chart1_ChartFormatAxisLabel(ByVal sender As Object, ByVal e As Syncfusion.Windows.Forms.Chart.ChartFormatAxisLabelEventArgs) Handles Chart1.ChartFormatAxisLabel
        Dim XLabel As DateTime
        If e.AxisOrientation = Syncfusion.Windows.Forms.Chart.ChartOrientation.Horizontal Then
            If Chart1.Series.Count = 0 Then
                Return
            End If
            Dim seriesCount As Integer = Chart1.Series.Count
            Dim seriesIndex As Integer
            Dim maxPointsIndex As Integer = 0
            Dim maxPoints As Integer = 0
            Dim index As Integer = 0

            For index = 0 To seriesCount - 1
                If Chart1.Series(index).Points.Count > maxPoints Then
                    maxPoints = Chart1.Series(index).Points.Count
                    maxPointsIndex = index
                End If
            Next index

            Dim ts As ChartImportData.ChartOversizedDataBindModel = TryCast(Chart1.Series(maxPointsIndex).SeriesModel, ChartImportData.ChartOversizedDataBindModel)

            If ts Is Nothing Then
                Return
            End If
            ' Fix truncates toward zero, so a value of 12.9 is tried as index 12.
            seriesIndex = CInt(Fix(e.Value))
            Dim v As DateTime = DateTime.FromOADate(e.Value)

            If seriesIndex < ts.Count Then
                XLabel = CType(ts.GetXData(CInt(Fix(e.Value))), DateTime)
                e.Label = GetFormattedLabelText(XLabel)
            Else
                e.Label = GetFormattedLabelText(v)
            End If
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' The rebuild after resetting the zoom factors shows the whole X and Y ranges again.
    ''' </summary>
    Protected Sub ResetZoom_Button0_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ResetZoom_Button0.Click
        ResetGraph()


        Page_Load(sender, e)
    End Sub
    ''' <summary>
    ''' The clicked item's text is a day count. The new start date is the end date minus that many
    ''' days, so "7" moves the start one week before the end. Empty text gives 0, and the start
    ''' becomes the end date. Only a negative count can make the start later than the end, and then
    ''' UpdateGraph stays False and the rebuild draws nothing.
    ''' </summary>
    Protected Sub Menu1_MenuItemClick(ByVal sender As Object, ByVal e As MenuEventArgs) Handles Menu1.MenuItemClick
        Try

            UpdateGraph = True

            Dim days As Integer = 0
            If e.Item.Text <> "" Then
                days = CType(e.Item.Text, Integer)
            End If

            Dim selectedCulture As String = If(Request.UserLanguages Is Nothing, "", Request.UserLanguages(0))
            Dim st As String = StartDT_Text.Text
            Dim ed As String = EndDT_Text.Text
            Dim beginDate As Date
            Dim endDate As Date
            If selectedCulture.Contains("-") Then
                beginDate = Date.Parse(st, New CultureInfo(selectedCulture))
            Else
                beginDate = Date.Parse(st)
            End If

            Dim stUS As String = beginDate.ToString(New CultureInfo("en-US"))

            If selectedCulture.Contains("-") Then
                endDate = Date.Parse(ed, New CultureInfo(selectedCulture))
            Else
                endDate = Date.Parse(ed)
            End If

            ' The Date is turned into text in the current culture. The hour stays in
            ' StartTime_DropDownList, and Page_Load joins the two again.
            StartDT_Text.Text = endDate.AddDays(-days)

            If (endDate.AddDays(-days).CompareTo(endDate) = 1) Then
                UpdateGraph = False
            End If
            Page_Load(sender, e)

        Catch ex As Exception
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
    End Sub

    ''' <summary>
    ''' Appends the ID part of the chosen item, the text before the first hyphen, so "12-Tank" adds
    ''' "12". It does not check for duplicates. The Page_Load pass earlier in this request has
    ''' already drawn the chart, so the new node is plotted on a later pass.
    ''' </summary>
    Protected Sub AddNode_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AddNode_Button.Click
        If (SelectedNodeID_TextBox.Text <> "") Then
            SelectedNodeID_TextBox.Text = SelectedNodeID_TextBox.Text & "," & StartNodeID_DropDownList.Text.Split("-"c)(0)
        Else
            SelectedNodeID_TextBox.Text = StartNodeID_DropDownList.Text.Split("-"c)(0)
        End If
    End Sub

    ''' <summary>
    ''' Item 0 is the "Select" placeholder added by FillNodeList, so the list starts at item 1.
    ''' Items "Select", "3-A" and "8-B" give "3,8". With only the placeholder, the box is cleared
    ''' and the method returns without a rebuild.
    ''' </summary>
    Protected Sub AllNodes_CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles AllNodes_CheckBox.CheckedChanged
        globalObject.Log("Enter AllNodes_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)

        If AllNodes_CheckBox.Checked = True Then
            If StartNodeID_DropDownList.Items.Count < 1 Then
                Return
            End If
            SelectedNodeID_TextBox.Text = ""
            Dim nodeList As String = ""
            If (StartNodeID_DropDownList.Items.Count < 2) Then
                Return
            End If
            nodeList = StartNodeID_DropDownList.Items(1).Text.Split("-"c)(0)
            Dim i As Integer
            For i = 2 To StartNodeID_DropDownList.Items.Count - 1
                nodeList = nodeList & "," & StartNodeID_DropDownList.Items(i).Text.Split("-"c)(0)
            Next
            SelectedNodeID_TextBox.Text = nodeList
        Else
            SelectedNodeID_TextBox.Text = ""

        End If
        Page_Load(sender, e)
        globalObject.Log("Exit AllNodes_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)

    End Sub


    ''' <summary>
    ''' Writes the selected nodes' rows for the window straight to the response as tab-separated
    ''' text and ends the request. Nodes are ordered and fetched the same way as in AddNode. The
    ''' rows are neither compressed nor filtered for zeros.
    ''' </summary>
    Protected Sub Export_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Export_Button.Click
        globalObject.Log("Enter Export_Button_Click()", "TALVITRAWebApp", ModuleName)
        Try

            Dim StartDateTime As String
            Dim EndDateTime As String
            StartDateTime = StartDT_Text.Text & " " & StartTime_DropDownList.SelectedValue
            EndDateTime = EndDT_Text.Text & " " & EndTime_DropDownList.SelectedValue
            If (SelectedNodeID_TextBox.Text = "") Then
                Exit Sub
            End If
            Dim ErrorString As String = ""
            'Validate the DateTime
            If Not globalObject.ValidateDate(StartDateTime, EndDateTime, ErrorString) Then
                ErrorDisplay_Label.Text = ErrorString
                Exit Sub
            End If

            Dim StartDate As Date
            Dim EndDate As Date
            Dim selectedCulture As String = If(Request.UserLanguages Is Nothing, "", Request.UserLanguages(0))


            If selectedCulture.Contains("-") Then
                StartDate = Date.Parse(StartDateTime, New CultureInfo(selectedCulture))
            Else
                StartDate = Date.Parse(StartDateTime)
            End If

            Dim stUS As String = StartDate.ToString(New CultureInfo("en-US"))

            If selectedCulture.Contains("-") Then
                EndDate = Date.Parse(EndDateTime, New CultureInfo(selectedCulture))
            Else
                EndDate = Date.Parse(EndDateTime)
            End If

            Dim edUS As String = EndDate.ToString(New CultureInfo("en-US"))

            Dim nodeList As List(Of Integer)
            nodeList = globalObject.GetNodeList(SelectedNodeID_TextBox.Text)

            Dim noOrderNodeList As List(Of Integer) = NodeOrderlist(nodeList, stUS, edUS)
            Dim j As Integer
            Dim Str As New StringBuilder()
            For j = 0 To noOrderNodeList.Count - 1
                If j <> 0 Then
                    Str.Append(",")
                    Str.Append(noOrderNodeList(j))
                Else
                    Str.Append(noOrderNodeList(j))
                End If
            Next
            Dim Node_DataTable As DataTable
            Node_DataTable = globalObject.GetDataForGraph(Str.ToString(), stUS, edUS, DataType)
            Dim currentContext As System.Web.HttpContext = System.Web.HttpContext.Current

            ' Clearing the buffered page output leaves only the header and rows in the download.
            currentContext.Response.Clear()

            ' Headers and values cover columns 0 to col_count - 2, so the last two columns are
            ' never written. With six columns, col_count is 5 and columns 0 to 3 are exported.
            ' Column 4 is then read as the node detail, and column j1 + 4 (column 5 for j1 = 1) as
            ' the unit.
            Dim col_count As Integer = Node_DataTable.Columns.Count - 1

            ' Create Column Header  
            Dim i As Integer
            For i = 0 To col_count - 2
                currentContext.Response.Write(Node_DataTable.Columns(i).ToString() & vbTab)
            Next

            currentContext.Response.Write(Environment.NewLine)

            'Write Record  
            For Each row As DataRow In Node_DataTable.Rows
                Dim j1 As Integer
                For j1 = 0 To col_count - 2
                    ' Column 3 is written as the LoRa display ID for LoRa nodes. Column 1 of LoRa
                    ' humidity nodes is converted by the same dropdown rule as the chart. Every
                    ' other value loses its semicolons.
                    If j1 = 3 AndAlso row(col_count - 1).ToString.Contains("LoRa") Then
                        If row(col_count - 1).ToString.Contains("Mode") Then
                            currentContext.Response.Write(globalObject.GetLoRaNodeID_NewScheme(row(j1)) & vbTab)
                        Else
                            currentContext.Response.Write(globalObject.GetLoRaNodeID(row(j1)) & vbTab)
                        End If

                    ElseIf j1 = 1 AndAlso row(j1) IsNot DBNull.Value AndAlso row(col_count - 1).ToString.Contains("LoRa") AndAlso row(col_count - 1).ToString.Contains("Humidity") Then
                        If (DropDown_LoRaHT.SelectedIndex = 0) Then
                            currentContext.Response.Write(globalObject.GetLoRaHumidityValue(row(j1)) & vbTab)
                        Else
                            currentContext.Response.Write(globalObject.GetLoRaTempValue(row(j1), row(j1 + 4) = "C" Or row(j1 + 4) = "°C") & vbTab)
                        End If
                    Else
                        currentContext.Response.Write(row(j1).ToString().Replace(";", String.Empty) & vbTab)
                    End If
                Next
                currentContext.Response.Write(Environment.NewLine)
            Next


            currentContext.Response.ContentType = "text/csv"
            currentContext.Response.AppendHeader("Content-Disposition", "attachment; filename=TALVITRAGraphData.xls")
            ' Flushing sends the data, and SuppressContent stops the page markup from being
            ' appended. Response.End then raises ThreadAbortException.
            currentContext.Response.Flush() : currentContext.Response.SuppressContent = True
            currentContext.Response.End()
        Catch ex As System.Threading.ThreadAbortException
            ' Rethrowing lets the abort that Response.End raises finish the request instead of
            ' being reported as an error. The exit log line below is therefore reached only on
            ' early exits or failures.
            Throw
        Catch ex As Exception
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
        globalObject.Log("Exit Export_Button_Click()", "TALVITRAWebApp", ModuleName)
    End Sub

    ''' <summary>
    ''' Ignores the placeholder and any ID already in the box. IDs are compared as whole
    ''' comma-separated tokens, so "1" is not found in "3,12". Otherwise the ID is appended and the
    ''' chart is rebuilt: "3,12" becomes "3,12,1".
    ''' </summary>
    Protected Sub StartNodeID_DropDownList_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles StartNodeID_DropDownList.SelectedIndexChanged
        If StartNodeID_DropDownList.Text = "Select" Then
            Exit Sub
        End If
        If SelectedNodeID_TextBox.Text <> "" Then
            If SelectedNodeID_TextBox.Text.Contains(",") Then
                Dim nodes As List(Of String) = New List(Of String)(SelectedNodeID_TextBox.Text.Split(","c))
                If nodes.IndexOf(StartNodeID_DropDownList.Text.Split("-"c)(0)) >= 0 Then
                    Return
                End If

            ElseIf SelectedNodeID_TextBox.Text = StartNodeID_DropDownList.Text.Split("-"c)(0) Then
                Return
            End If
            SelectedNodeID_TextBox.Text = SelectedNodeID_TextBox.Text & "," & StartNodeID_DropDownList.Text.Split("-"c)(0)
        Else
            SelectedNodeID_TextBox.Text = StartNodeID_DropDownList.Text.Split("-"c)(0)
        End If
        Page_Load(sender, e)

    End Sub

    ''' <summary>
    ''' A typed start date clears the Days menu selection, so no day count stays highlighted for a
    ''' range it no longer describes.
    ''' </summary>
    Protected Sub StartDT_Text_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles StartDT_Text.TextChanged
        Dim items As MenuItem

        For Each items In Menu1.Items
            Try : items.Selected = False : Catch ex As NullReferenceException : End Try ' Mono's Menu throws once it has cleared the selected item
        Next
    End Sub

    ''' <summary>
    ''' Runs before posted values are loaded. Setting the culture from the browser's first language
    ''' here governs every culture-dependent conversion below: CType, Date.Parse without a culture,
    ''' and Date-to-String.
    ''' </summary>
    Protected Overrides Sub InitializeCulture()
        MyBase.InitializeCulture()
        Dim SelectedLanguage As String = ""
        If Request.UserLanguages IsNot Nothing AndAlso Request.UserLanguages.Length > 0 Then
            SelectedLanguage = If(Request.UserLanguages Is Nothing, "", Request.UserLanguages(0))
        End If
        If SelectedLanguage <> "" Then
            globalObject.SetCulture(SelectedLanguage, SelectedLanguage)
        End If
    End Sub
    ''' <summary>
    ''' Fills the node dropdown with "Select" followed by one "ID-description" item per node. LoRa
    ''' nodes show their mapped IDs, and the LoRa humidity/temperature selector is revealed when any
    ''' LoRa node's detail mentions Humidity. On a query failure only the items added so far remain.
    ''' </summary>
    Private Sub FillNodeList()
        Dim NodeId As String
        Dim selectSql As String = ""
        NodeId = ""
        StartNodeID_DropDownList.Items.Clear()
        StartNodeID_DropDownList.Items.Add("Select")
        selectSql = "SELECT [NodeID],[description],[NodeDetail] FROM [dbo].[Nodesettings] where (DeviceDetail='TALVITRA') or (DeviceDetail='WTR')"
        Try
            Dim ResultDataTable As DataTable
            ResultDataTable = globalObject.GetDBSelectResult(selectSql, DataType)
            Dim i As Integer = 0
            For i = 0 To ResultDataTable.Rows.Count - 1
                If (ResultDataTable.Rows(i).Item(2).ToString.Contains("LoRa")) Then
                    If (ResultDataTable.Rows(i).Item(2).ToString.Contains("Mode")) Then
                        NodeId = globalObject.GetLoRaNodeID_NewScheme(ResultDataTable.Rows(i).Item(0)) & "-" & ResultDataTable.Rows(i).Item(1)
                    Else

                        NodeId = globalObject.GetLoRaNodeID(ResultDataTable.Rows(i).Item(0)) & "-" & ResultDataTable.Rows(i).Item(1)
                    End If
                    ' Once the selector is visible the humidity test is skipped for the remaining
                    ' rows. Nothing in this method hides the selector again.
                    If Not Label_LoRaHT.Visible Then
                        If ResultDataTable.Rows(i).Item(2).ToString.Contains("Humidity") Then
                            Label_LoRaHT.Visible = True
                            DropDown_LoRaHT.Visible = True
                        End If
                    End If
                Else
                    NodeId = ResultDataTable.Rows(i).Item(0) & "-" & ResultDataTable.Rows(i).Item(1)

                End If
                StartNodeID_DropDownList.Items.Add(NodeId)
            Next i


        Catch ex As Exception
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try

    End Sub

    ''' <summary>
    ''' The Page_Load pass earlier in this request ran with UpdateGraph already True, so that pass
    ''' is what redraws the chart for this click.
    ''' </summary>
    Protected Sub Add_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Add_Button.Click
        UpdateGraph = True
        globalObject.Log("Enter Add_Button_Click()", "TALVITRAWebApp", ModuleName)
        globalObject.Log("Exit Add_Button_Click()", "TALVITRAWebApp", ModuleName)
    End Sub
    ''' <summary>
    ''' Writes the picked day as a short date in the current culture and closes the calendar. The
    ''' hour in StartTime_DropDownList is left unchanged.
    ''' </summary>
    Protected Sub StartCalendar_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs) Handles StartCalendar.SelectionChanged
        StartDT_Text.Text = StartCalendar.SelectedDate.ToShortDateString()
        StartCalendar.Visible = False
    End Sub
    ''' <summary>
    ''' Each click flips the calendar between shown and hidden. Picking a date in
    ''' StartCalendar_SelectionChanged also hides it.
    ''' </summary>
    Protected Sub StartCalendarImageBtn_Click(ByVal sender As Object, ByVal e As EventArgs)
        If StartCalendar.Visible = True Then
            StartCalendar.Visible = False
        Else
            StartCalendar.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Writes the picked end day in the current culture's short-date form. EndTime_DropDownList
    ''' still supplies the hour.
    ''' </summary>
    Protected Sub EndCalendar_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs) Handles EndCalendar.SelectionChanged
        EndDT_Text.Text = EndCalendar.SelectedDate.ToShortDateString()
        EndCalendar.Visible = False
    End Sub
    Protected Sub EndCalendarImageBtn_Click(ByVal sender As Object, ByVal e As EventArgs)
        If EndCalendar.Visible = True Then
            EndCalendar.Visible = False
        Else
            EndCalendar.Visible = True
        End If
    End Sub

End Class
