#Region "Imports statements"

Imports System.Web
Imports System.Drawing
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.HttpServerUtility
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports Syncfusion.GridHelperClasses
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports Syncfusion.UI


#End Region

Imports System.Configuration
Imports Syncfusion.Drawing

''' <summary>
''' Code-behind for a chart page of wireless steam trap temperatures. Each request rebuilds the
''' Syncfusion chart from the selected node IDs, date range and option checkboxes. A query string
''' with CR=1 also saves the chart as a PNG image. The export button streams the raw readings as
''' tab-separated text.
''' </summary>
Public Class Graph_ST
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' These WithEvents fields are bound by name to the controls in the page markup, which lets the
    ''' Handles clauses below attach to their events.
    ''' </summary>
    Protected WithEvents WaitingPopup1 As Global.Syncfusion.Web.UI.WebControls.Shared.WaitingPopup
    Protected WithEvents AutoScale_CheckBox As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents Label6 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Min_TextBox As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label3 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Max_TextBox As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents YAXISZOOM_CheckBox As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents Tooltip_CheckBox As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents Log_CheckBox As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents Legend_CheckBox As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents ResetZoom_Button0 As Global.System.Web.UI.WebControls.Button
    Protected WithEvents Label4 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents StartDT_Text As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents StartCalendarImageBtn As Global.System.Web.UI.WebControls.ImageButton
    Protected WithEvents StartCalendar As Global.System.Web.UI.WebControls.Calendar
    Protected WithEvents StartTime_DropDownList As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents Label1 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents StartNodeID_DropDownList As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents Add_Button As Global.System.Web.UI.WebControls.Button
    Protected WithEvents Label5 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents EndDT_Text As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents EndCalendarImageBtn As Global.System.Web.UI.WebControls.ImageButton
    Protected WithEvents EndCalendar As Global.System.Web.UI.WebControls.Calendar
    Protected WithEvents EndTime_DropDownList As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents AllNodes_CheckBox As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents SelectedNodeID_TextBox As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents FilteredTextBoxExtender1 As Global.AjaxControlToolkit.FilteredTextBoxExtender
    Protected WithEvents AddNode_Button As Global.System.Web.UI.WebControls.Button
    Protected WithEvents Remove_Button As Global.System.Web.UI.WebControls.Button
    Protected WithEvents Label7 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Menu1 As Global.System.Web.UI.WebControls.Menu
    Protected WithEvents WSTMInput_CheckBoxList As Global.System.Web.UI.WebControls.CheckBoxList
    Protected WithEvents Export_Button As Global.System.Web.UI.WebControls.Button
    Protected WithEvents Panel1 As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents SqlDataSource1 As Global.System.Web.UI.WebControls.SqlDataSource
    Protected WithEvents Chart1 As Global.Syncfusion.Web.UI.WebControls.Chart.ChartWebControl
    Protected WithEvents ErrorDisplay_Label As Global.System.Web.UI.WebControls.Label
    Protected WithEvents UpdatePanel1 As Global.System.Web.UI.UpdatePanel

#Region "Members"
    ''' <summary>
    ''' A new page instance is built for every request, so every field in this region starts from
    ''' its initializer on each postback.
    ''' </summary>
    Dim globalObject As CGlobal = New CGlobal
    ''' <summary>
    ''' Defaults to True on every request. ASP.NET raises change and click events after Load, so a
    ''' handler that changes this flag only affects code that runs later in the same request, such
    ''' as its own AddNode call or an explicit Page_Load call.
    ''' </summary>
    Dim UpdateGraph As Boolean = True
    ''' <summary>
    ''' ConfigurationManager.ConnectionStrings returns Nothing for an unknown name, so a missing
    ''' entry makes page construction fail with a NullReferenceException.
    ''' </summary>
    Dim ConnectionString As String = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
    Const ModuleName As String = "Graph_ST.aspx.vb"
    Private zoomed_in As Boolean
    ''' <summary>
    ''' Nothing in this class adds entries, so its Count stays zero. AddNode therefore calls
    ''' FillNodeList on every plot.
    ''' </summary>
    Dim Device_NodeID As Dictionary(Of Integer, Integer) = New Dictionary(Of Integer, Integer)
    ''' <summary>
    ''' Maps each device ID to the first Name that FillNodeList reads for it. AddNode uses it to
    ''' build the series names.
    ''' </summary>
    Dim Device_Description As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)
    ''' <summary>
    ''' Row-count threshold for each node. Below it GetData plots every reading; at or above it the
    ''' readings are compressed.
    ''' </summary>
    Dim DataCountLimitForCompression_ST As Integer = 1000
    ''' <summary>
    ''' Comes from the DataType query parameter and is passed unchanged to every database call, so
    ''' one page can serve different data sets.
    ''' </summary>
    Dim DataType As String = ""

#End Region
    ''' <summary>
    ''' The chart is rebuilt from scratch on every request, postbacks included: cleared, restyled,
    ''' then refilled by AddNode from the current text box and dropdown values.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Request.QueryString("DataType") IsNot Nothing Then
            DataType = Request.QueryString("DataType")
        End If

        ' zoomed_in is not read anywhere in this class.
        zoomed_in = False
        globalObject.Log("Enter Page_Load()", "TALVITRAWebApp", ModuleName)

        globalObject.SetPageCache(Me)
        ErrorDisplay_Label.Text = ""

        If Not Page.IsPostBack Then

            StartCalendar.Visible = False

            EndCalendar.Visible = False

            ' Values take the form "H:00" with no leading zero, so the dropdown must contain
            ' entries such as "9:00" and "14:00". If no item matches, setting SelectedValue
            ' throws. At 14:30 the start becomes "12:00" and the end "15:00".
            StartTime_DropDownList.SelectedValue = Now.AddHours(-2).Hour & ":00"
            ' The date and the hour come from the same shifted time. At 01:15 the start is the
            ' previous date with "23:00", and the Date is converted to text in the request
            ' culture.
            StartDT_Text.Text = Now.AddHours(-2).Date
            EndTime_DropDownList.SelectedValue = Now.AddHours(1).Hour & ":00"
            EndDT_Text.Text = Now.AddHours(1).Date

            ' The node dropdown is only filled here on the first request. On postbacks it keeps
            ' its items through view state, and AddNode refills the description map.
            FillNodeList()

            Chart1.AutoTempFileCleanUp = True
            Chart1.OutputFormat = Syncfusion.Web.UI.ImageProviderOutputFormat.Png

        End If

        ' Styling runs before the series are added, because UpdateChartUserSettings sets the X
        ' range and the Y axis type that the new series use.
        Me.InitializeControlSettings()

        Me.ClearAllGraph()
        ' The date text and the hour value are joined with a space, for example "<date> 12:00".
        ' AddNode and GetData parse this combined string.
        Dim StartDate As String = StartDT_Text.Text & " " & StartTime_DropDownList.SelectedValue
        Dim EndDate As String = EndDT_Text.Text & " " & EndTime_DropDownList.SelectedValue
        If UpdateGraph = True Then
            Me.AddNode(StartDate, EndDate)
        End If

        ' If there are no more series, disable the legend
        If Chart1.Series.Count = 0 Then
            Chart1.Legend.Text = ""
            Chart1.Legend.Visible = False
        End If

        Dim siteID As String
        Dim nodeId As String
        Dim createImage As String
        Dim filepath As String
        Dim StartD As String
        Dim EndD As String

        siteID = Context.Request.QueryString("SID")
        nodeId = Context.Request.QueryString("NID")
        filepath = Context.Request.QueryString("FP")
        StartD = Context.Request.QueryString("SD")
        EndD = Context.Request.QueryString("ED")

        ' A missing query parameter comes back as Nothing, and VB's = treats Nothing as equal to
        ' "", so these defaults apply when a parameter is absent or empty.
        If nodeId = "" Then
            nodeId = "1-255"
        End If

        If siteID = "" Then
            siteID = "0"
        End If

        If StartD = "" Then
            ' Assigning a Date to a String converts it in the current culture. CreateImage later
            ' parses the text back, so it must stay in the same culture.
            StartD = Now.AddDays(-1).Date
        End If

        If EndD = "" Then
            EndD = Now.Date
        End If
        createImage = Context.Request.QueryString("CR")
        ' Only CR=1 triggers image creation. This runs after the normal plot, and CreateImage
        ' clears and replots with the query-string values.
        If createImage = "1" Then
            Me.CreateImage(siteID, nodeId, filepath, StartD, EndD)
        End If

    End Sub
    ''' <summary>
    ''' Sets the fixed chart styling on every request, then applies the user's checkbox options
    ''' through UpdateChartUserSettings.
    ''' </summary>
    Private Sub InitializeControlSettings()
        Chart1.BackInterior = New BrushInfo(GradientStyle.Horizontal, Color.White, Color.White)
        Chart1.ChartArea.BackInterior = New BrushInfo(GradientStyle.Horizontal, Color.Transparent, Color.Transparent)
        Chart1.ChartInterior = New BrushInfo(GradientStyle.Horizontal, Color.White, Color.White)
        Chart1.LegendPosition = Syncfusion.Windows.Forms.Chart.ChartDock.Bottom

        ' Defining custom palette for the nodes.
        Chart1.CustomPalette = New Color() {Color.SandyBrown, Color.Red, Color.BlueViolet, Color.Green, Color.LightPink, Color.MediumBlue, Color.Black, Color.Brown, Color.BurlyWood, Color.CadetBlue, Color.Chocolate, Color.Coral, Color.MediumOrchid, Color.Crimson, Color.LightSlateGray, Color.MediumOrchid, Color.PeachPuff, Color.LimeGreen, Color.Moccasin, Color.Orange, Color.Chartreuse, Color.YellowGreen, Color.Turquoise}

        Chart1.Palette = Syncfusion.Windows.Forms.Chart.ChartColorPalette.CustomPalette

        Chart1.BorderAppearance.SkinStyle = Syncfusion.Windows.Forms.Chart.ChartBorderSkinStyle.Rectangle

        Chart1.PrimaryXAxis.GridLineType.ForeColor = Color.LightGray
        Chart1.PrimaryYAxis.GridLineType.ForeColor = Color.LightGray
        Chart1.PrimaryXAxis.TickColor = Color.OrangeRed
        Chart1.PrimaryXAxis.TickSize = New Size(3, 5)
        Chart1.PrimaryXAxis.SmallTickSize = New Size(2, 2)
        Chart1.PrimaryXAxis.LabelAlignment = StringAlignment.Near
        Chart1.PrimaryXAxis.LabelIntersectAction = Syncfusion.Windows.Forms.Chart.ChartLabelIntersectAction.None
        Chart1.PrimaryXAxis.LabelRotate = True
        ' 270 degrees turns the X-axis labels vertical, so long date-time labels do not overlap
        ' when there are many ticks.
        Chart1.PrimaryXAxis.LabelRotateAngle = 270
        Chart1.PrimaryXAxis.Font = New System.Drawing.Font("Arial", 9, FontStyle.Bold)

        Chart1.PrimaryXAxis.DrawGrid = True
        Chart1.PrimaryXAxis.GridLineType.BackColor = Color.Transparent
        Chart1.PrimaryXAxis.GridLineType.ForeColor = Color.LightGray
        Chart1.PrimaryXAxis.GridLineType.Width = 1

        ' Only X zooming is always on. Y zooming follows YAXISZOOM_CheckBox in
        ' UpdateChartUserSettings.
        Chart1.EnableXZooming = True

        Chart1.PrimaryXAxis.HidePartialLabels = True

        ' Clear the error message.
        ErrorDisplay_Label.Text = ""

        Me.UpdateChartUserSettings()

    End Sub
    ''' <summary>
    ''' Applies the checkbox-driven chart options and a date-only X range. GetData later replaces
    ''' that range with one that includes the selected hours. Any parse error is logged and a
    ''' generic message is shown.
    ''' </summary>
    Private Sub UpdateChartUserSettings()
        Try
            ' Set Y Zooming property of the graph.
            If YAXISZOOM_CheckBox.Checked Then
                Chart1.EnableYZooming = True
            Else
                Chart1.EnableYZooming = False
            End If

            ' Set Legend visibility on the graph.
            If Legend_CheckBox.Checked Then
                Chart1.Legend.Visible = True
                Chart1.Legend.RepresentationType = Syncfusion.Windows.Forms.Chart.ChartLegendRepresentationType.SquareLine
                Chart1.Legend.ShowSymbol = True
            Else
                Chart1.Legend.Visible = False
            End If

            ' If there are no series added to the graph, clear the legend text.
            If Chart1.Series.Count = 0 Then
                Chart1.Legend.Text = ""
            End If

            Chart1.PrimaryXAxis.ValueType = Syncfusion.Windows.Forms.Chart.ChartValueType.DateTime

            Dim dtStartDate As DateTime
            Dim dtEndDate As DateTime
            Dim dtMin As Double
            Dim dtMax As Double
            Dim dtInterval As Double
            ' Only the date text is parsed here, so the range runs from midnight to midnight.
            ' CDate uses the culture set in InitializeCulture.
            dtStartDate = CDate(StartDT_Text.Text)
            dtEndDate = CDate(EndDT_Text.Text)
            dtMin = dtStartDate.AddSeconds(0).ToOADate()
            dtMax = dtEndDate.AddSeconds(0).ToOADate()
            ' Splits the range into 15 intervals. One day apart gives a span of 1.0 in OA-date
            ' units and an interval of 1/15 day, which is 96 minutes. Equal dates give an interval
            ' of 0.
            dtInterval = (dtMax - dtMin) / 15

            Chart1.PrimaryXAxis.Range = New Syncfusion.Windows.Forms.Chart.MinMaxInfo(dtMin, dtMax, dtInterval)


            If Tooltip_CheckBox.Checked Then
                ' CalcRegions has to be on for the chart to work out the point regions that
                ' tooltips use.
                Chart1.CalcRegions = True
                Chart1.ShowToolTips = True
            Else
                Chart1.CalcRegions = False
                Chart1.ShowToolTips = False
            End If

            ' Set Y Logarithmic property of the graph.
            If Log_CheckBox.Checked Then
                ' Display Y axis in log scale
                Chart1.PrimaryYAxis.ValueType = Syncfusion.Windows.Forms.Chart.ChartValueType.Logarithmic
            End If

            Chart1.Text = "Wireless Steam Trap Node Graph"
            Chart1.PrimaryXAxis.Title = "Timestamp"
            ' FillNodeList may already have set the title to "Data(<units>)". The plain "Data" is
            ' used only when nothing was set.
            If Chart1.PrimaryYAxis.Title = "" Then
                Chart1.PrimaryYAxis.Title = "Data"
            End If

        Catch ex As Exception

            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message

        End Try

    End Sub

#Region "CreateImage"
    ''' <summary>
    ''' Replots with the given node list and dates, then writes the chart to FilePath as
    ''' NodeReading_&lt;SiteID&gt;_&lt;NodeID&gt;.png. The text boxes are set first because AddNode
    ''' and ValidateData read the selection from them.
    ''' </summary>
    Private Sub CreateImage(ByVal SiteID As String, ByVal NodeID As String, ByVal FilePath As String, ByVal StartDate As String, ByVal EndDate As String)

        Try
            ClearAllGraph()
            StartDT_Text.Text = StartDate
            EndDT_Text.Text = EndDate
            SelectedNodeID_TextBox.Text = NodeID

            AddNode(StartDate, EndDate)
            Dim fileName As String = "NodeReading_" + SiteID + "_" + NodeID + ".png"
            ' The name is built from query-string values, so any character that is not allowed in
            ' a file name is rejected before saving. The default NodeID "1-255" passes this check.
            If fileName.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then
                Throw New ArgumentException("Invalid image file name: " & fileName)
            End If
            Dim file As String
            ' The folder and the name are joined with a backslash, so FilePath should not end with
            ' one.
            file = FilePath + "\" + fileName

            Chart1.SaveImage(file)

        Catch ex As Exception

            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message

        End Try

    End Sub
#End Region

#Region "ValidateData"
    ''' <summary>
    ''' Returns False without a message when no nodes are selected. It shows a message when the
    ''' start comes after the end or a date cannot be parsed. Equal start and end pass.
    ''' </summary>
    Private Function ValidateData(ByVal StartDate As String, ByVal EndDate As String) As Boolean
        Try
            ' If all the mandatory fields are not entered, just return.
            If SelectedNodeID_TextBox.Text = "" Then
                Return False
            End If

            ' Convert the end date to datetime format and compare both the dates.
            Dim EndDateTime As DateTime = CType(EndDate, DateTime)
            ' CompareTo returns 1 only when the start is strictly later. A start equal to the end
            ' is allowed.
            If CType(StartDate, DateTime).CompareTo(EndDateTime) = 1 Then
                ErrorDisplay_Label.Text = "Start Date must be before the End Date."
                Return False
            End If

            Return True

        Catch ex As Exception

            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
            Return False

        End Try
    End Function
#End Region

#Region "AddNode"
    ''' <summary>
    ''' Builds one line series per selected node and per checked channel (inlet, outlet, delta). It
    ''' makes one database query for all nodes, then filters the rows per node. The nodes are
    ''' ordered by their latest inlet temperature, so that order sets colours and legend order.
    ''' </summary>
    Private Sub AddNode(ByVal StartDate As String, ByVal EndDate As String)
        globalObject.Log("Enter AddNode()", "TALVITRAWebApp", ModuleName)

        ' Validation returns before BeginUpdate, so the early exit needs no matching EndUpdate.
        ' The Finally block covers every return after this point.
        If (ValidateData(StartDate, EndDate) = False) Then
            Return
        End If


        Chart1.Series.BeginUpdate()
        Chart1.Series.Clear()
        If Device_NodeID.Count = 0 Then
            FillNodeList()
        End If

        Try
            Dim TempStartDate As DateTime
            Dim TempEndDate As DateTime
            Dim CultureString As String
            ' The first browser language decides the parse culture. A specific culture such as
            ' "de-DE" is used directly, while a neutral one like "en" falls back to the thread
            ' culture.
            CultureString = If(Request.UserLanguages Is Nothing, "", Request.UserLanguages(0))
            If (CultureString.Contains("-")) Then
                TempStartDate = DateTime.Parse(StartDate, New CultureInfo(CultureString))
            Else
                TempStartDate = DateTime.Parse(StartDate)
            End If
            Dim NStartDate As String
            ' The parsed dates are turned into en-US text for the data queries, whatever culture
            ' the user typed them in.
            NStartDate = TempStartDate.ToString(New CultureInfo("en-US"))
            If (CultureString.Contains("-")) Then
                TempEndDate = DateTime.Parse(EndDate, New CultureInfo(CultureString))
            Else
                TempEndDate = DateTime.Parse(EndDate)
            End If
            Dim NEndDate As String
            NEndDate = TempEndDate.ToString(New CultureInfo("en-US"))
            Dim moveColumn As String
            Dim moveComma As Integer
            moveColumn = ""
            moveComma = 0
            Dim NodeIDNew As List(Of Integer)
            ' The comma-separated text in SelectedNodeID_TextBox is turned into the list of node
            ' IDs to plot.
            NodeIDNew = globalObject.GetNodeList(SelectedNodeID_TextBox.Text)
            Dim orderNodeList As List(Of Integer)
            ' With two or more nodes the list comes back sorted by latest inlet temperature. Nodes
            ' with no readings in the range can drop out of it.
            orderNodeList = NodeOrderlist(NodeIDNew, NStartDate, NEndDate)
            Dim OrdrLstNum As Integer = 0
            Dim FilteredRowCount As Integer = 0
            Dim NodeNo As Integer = 0
            Dim NodeID1 As Integer = 0
            Dim DeviceNodeBinding As Integer = 0

            Dim readingDict As New Dictionary(Of DateTime, Double)

            Dim seriesName = ""
            Dim NodeDescriptionString As String = ""

            Dim NIDstr As New StringBuilder

            ' Joins the ordered IDs with commas, so [7, 3, 12] becomes "7,3,12" for the single
            ' data query.
            For OrdrLstNum = 0 To orderNodeList.Count - 1
                If OrdrLstNum <> 0 Then
                    NIDstr.Append(",")
                    NIDstr.Append(orderNodeList(OrdrLstNum))
                Else
                    NIDstr.Append(orderNodeList(OrdrLstNum))
                End If

            Next
            Dim dt2 = globalObject.GetDataForGraph_WSTM(NIDstr.ToString, NStartDate, NEndDate, DataType)

            ' With no rows at all nothing is added. The Finally block still ends the series
            ' update.
            If dt2.Rows.Count = 0 Then
                Return
            End If

            For NodeNo = 0 To orderNodeList.Count - 1
                NodeID1 = orderNodeList(NodeNo)
                DeviceNodeBinding = 0


                ' The values 0, 1 and 2 stand for inlet, outlet and delta, and index the first
                ' three items of WSTMInput_CheckBoxList. That list must keep this order and have
                ' at least three items.
                For DeviceNodeBinding = 0 To 2


                    Dim ReadingString As String = ""

                    ' TryGetValue sets the out value to Nothing when the key is missing, so the
                    ' description is reset explicitly. This also restarts it for every channel, so
                    ' the suffixes do not pile up.
                    If Not Device_Description.TryGetValue(NodeID1, NodeDescriptionString) Then NodeDescriptionString = ""

                    If DeviceNodeBinding = 0 Then
                        ReadingString = "InletTemp"
                        NodeDescriptionString = NodeDescriptionString + "-Inlet Temp"
                        If WSTMInput_CheckBoxList.Items(DeviceNodeBinding).Selected = False Then
                            Continue For
                        End If
                    ElseIf DeviceNodeBinding = 1 Then
                        ReadingString = "OutletTemp"
                        NodeDescriptionString = NodeDescriptionString + "-Outlet Temp"
                        If WSTMInput_CheckBoxList.Items(DeviceNodeBinding).Selected = False Then
                            Continue For
                        End If
                    ElseIf DeviceNodeBinding = 2 Then
                        ReadingString = "DeltaTemp"
                        NodeDescriptionString = NodeDescriptionString + "-Delta Temp"
                        If WSTMInput_CheckBoxList.Items(DeviceNodeBinding).Selected = False Then
                            Continue For
                        End If
                    End If

                    seriesName = ""
                    Dim dt2Filtered As DataTable

                    Dim datacountLimit As Integer = 0

                    Dim dv As DataView = dt2.DefaultView
                    ' The filter is set on the table's shared DefaultView and copied out with
                    ' ToTable before the next node changes the filter.
                    dv.RowFilter = "DeviceID=" & NodeID1
                    ' dv stores the filtered rows
                    dt2Filtered = dv.ToTable
                    FilteredRowCount = dt2Filtered.Rows.Count

                    If FilteredRowCount = 0 Then
                        Continue For
                    End If

                    ' datacountLimit comes back as zero when the readings were plotted raw, and as
                    ' the compressed point count otherwise. Point markers are drawn only for raw
                    ' series.
                    Dim dtC = GetData(NodeID1, StartDate, EndDate, seriesName, datacountLimit, ReadingString, FilteredRowCount, dt2Filtered)


                    ' The series name has the form "<id>-<description>-Inlet Temp". The tooltip
                    ' handler takes the text before the first '-' as the node ID.
                    seriesName = NodeID1.ToString() + "-" + NodeDescriptionString

                    ' Check if the series is present on the graph. If it is, don't add it again.
                    Dim ExistingSeriesIndex As Integer = Me.ContainsSeries(seriesName)
                    ' Duplicate IDs in the selection, such as "7,7", produce the same series name,
                    ' so only the first one is plotted.
                    If (ExistingSeriesIndex > -1) Then
                        Continue For
                    Else

                        Dim series = New Syncfusion.Windows.Forms.Chart.ChartSeries(seriesName, Syncfusion.Windows.Forms.Chart.ChartSeriesType.Line)

                        ' Associate it to the data source
                        Dim model As New ChartImportData.ChartOversizedDataBindModel(Chart1, dtC, "X", "Y")
                        InitChartBasedOnModel(model)

                        series.SeriesModel = model

                        AddHandler series.PrepareStyle, AddressOf series_PrepareStyle

                        Chart1.Series.Add(series)
                        AddHandler Chart1.ChartFormatAxisLabel, AddressOf Chart1_ChartFormatAxisLabel

                        ' Markers are drawn only for uncompressed series, which have fewer than
                        ' DataCountLimitForCompression_ST rows. Each marker is a 3x3 ellipse in
                        ' the series colour.
                        If (datacountLimit = 0) Then
                            series.Style.Symbol.Size = New Size(3, 3)

                            series.Style.Symbol.Shape = Syncfusion.Windows.Forms.Chart.ChartSymbolShape.Ellipse
                            series.Style.Symbol.ResetColor()
                            series.Style.Symbol.Color = series.BackColor
                            series.Style.DisplayText = False
                            series.Style.Symbol.Border.Color = series.BackColor
                        End If
                    End If
                Next
            Next

            globalObject.Log("Exit AddNode()", "TALVITRAWebApp", ModuleName)

        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        Finally
            Chart1.Series.EndUpdate()
        End Try
    End Sub
#End Region

#Region "InitChartBasedOnModel"
    ''' <summary>
    ''' Sets the Y axis range. With AutoScale checked the chart sizes the axis itself; otherwise it
    ''' uses the Min and Max text boxes. Non-numeric text throws in CType; the error is logged and
    ''' the previous range stays.
    ''' </summary>
    Private Sub InitChartBasedOnModel(ByVal model As ChartImportData.ChartOversizedDataBindModel)
        Try
            If AutoScale_CheckBox.Checked Then
                Chart1.PrimaryYAxis.RangeType = Syncfusion.Windows.Forms.Chart.ChartAxisRangeType.Auto
            Else
                Chart1.PrimaryYAxis.RangeType = Syncfusion.Windows.Forms.Chart.ChartAxisRangeType.Set
                ' The tick interval is a tenth of Max. Min 0 and Max 200 give ticks every 20. Max
                ' 0 gives an interval of 0.
                Chart1.PrimaryYAxis.Range = New Syncfusion.Windows.Forms.Chart.MinMaxInfo(CType(Min_TextBox.Text, Double), CType(Max_TextBox.Text, Double), CType(Max_TextBox.Text, Double) / 10)
            End If
        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub
#End Region

#Region "GetData"
    ''' <summary>
    ''' Turns one node's rows into an X/Y table for the chosen channel. It expects the columns in
    ''' this order: timestamp, inlet, outlet, delta, series text. Below the threshold every reading
    ''' is kept; otherwise the readings are deduplicated by timestamp and compressed. It returns
    ''' Nothing on error.
    ''' </summary>
    Private Function GetData(ByVal DeviceID As Integer, ByVal StartDate As String, ByVal EndDate As String, ByRef SeriesName As String, ByRef CompressedDataCount As Integer, ByVal ChannelReading As String, ByVal TotalRowCount As Integer, ByVal Node_DataTable As DataTable) As DataTable
        Try
            Dim dt As New DataTable()
            Dim xcolumn As DataColumn = New DataColumn("X", GetType(DateTime))
            dt.Columns.Add(xcolumn)
            dt.Columns.Add(New DataColumn("Y"))

            Dim rowId As DateTime
            Dim SeriesNameText As String = ""

            Dim NewRow As DataRow

            Dim CompressedData As New Dictionary(Of DateTime, Double)
            Dim ReadingValue As Double = 0

            ' With the threshold at 1000, a node with 999 rows is plotted raw and one with 1000
            ' rows is compressed.
            If (TotalRowCount < DataCountLimitForCompression_ST) Then


                Dim rowIndex As Integer
                For rowIndex = 0 To Node_DataTable.Rows.Count - 1
                    If Log_CheckBox.Checked = True Then
                        If ChannelReading = "InletTemp" Then
                            ' OrElse stops before the comparison, so a DBNull value is never
                            ' compared with 0. Comparing DBNull with a number would throw.
                            If (Node_DataTable.Rows(rowIndex).Item(1) Is DBNull.Value) OrElse Node_DataTable.Rows(rowIndex).Item(1) = 0 Then
                                Continue For
                            End If
                        ElseIf ChannelReading = "OutletTemp" Then
                            If (Node_DataTable.Rows(rowIndex).Item(2) Is DBNull.Value) OrElse Node_DataTable.Rows(rowIndex).Item(2) = 0 Then
                                Continue For
                            End If
                        ElseIf ChannelReading = "DeltaTemp" Then
                            If (Node_DataTable.Rows(rowIndex).Item(3) Is DBNull.Value) OrElse Node_DataTable.Rows(rowIndex).Item(3) = 0 Then
                                Continue For
                            End If
                        End If
                    End If
                    ' SeriesName is overwritten by every row, so the caller gets the value from
                    ' the last row processed. AddNode then replaces it with its own name.
                    SeriesName = Node_DataTable.Rows(rowIndex).Item(4)
                    rowId = CDate(Node_DataTable.Rows(rowIndex).Item(0))

                    If ChannelReading = "InletTemp" Then
                        If Node_DataTable.Rows(rowIndex).Item(1) Is DBNull.Value Then
                            Continue For
                        End If
                        ReadingValue = Node_DataTable.Rows(rowIndex).Item(1)
                    ElseIf ChannelReading = "OutletTemp" Then
                        If Node_DataTable.Rows(rowIndex).Item(2) Is DBNull.Value Then
                            Continue For
                        End If
                        ReadingValue = Node_DataTable.Rows(rowIndex).Item(2)
                    ElseIf ChannelReading = "DeltaTemp" Then
                        If Node_DataTable.Rows(rowIndex).Item(3) Is DBNull.Value Then
                            Continue For
                        End If
                        ReadingValue = Node_DataTable.Rows(rowIndex).Item(3)
                    End If

                    NewRow = dt.NewRow
                    NewRow(0) = rowId
                    NewRow(1) = ReadingValue
                    dt.Rows.Add(NewRow)
                Next


            Else

                CompressedData.Clear()
                Dim rowIndex As Integer

                For rowIndex = 0 To Node_DataTable.Rows.Count - 1
                    SeriesName = Node_DataTable.Rows(rowIndex).Item(4)

                    ' A timestamp already in the dictionary is skipped, so the first non-null
                    ' reading for each time is kept. If that reading is null, a later row with the
                    ' same timestamp can still be added.
                    If CompressedData.ContainsKey(CDate(Node_DataTable.Rows(rowIndex).Item(0))) = False Then
                        If ChannelReading = "InletTemp" Then
                            If Node_DataTable.Rows(rowIndex).Item(1) Is DBNull.Value Then
                                Continue For
                            End If
                            CompressedData.Add(CDate(Node_DataTable.Rows(rowIndex).Item(0)), Node_DataTable.Rows(rowIndex).Item(1))
                        ElseIf ChannelReading = "OutletTemp" Then
                            If Node_DataTable.Rows(rowIndex).Item(2) Is DBNull.Value Then
                                Continue For
                            End If
                            CompressedData.Add(CDate(Node_DataTable.Rows(rowIndex).Item(0)), Node_DataTable.Rows(rowIndex).Item(2))
                        ElseIf ChannelReading = "DeltaTemp" Then
                            If Node_DataTable.Rows(rowIndex).Item(3) Is DBNull.Value Then
                                Continue For
                            End If
                            CompressedData.Add(CDate(Node_DataTable.Rows(rowIndex).Item(0)), Node_DataTable.Rows(rowIndex).Item(3))
                        End If
                    End If

                Next
                Dim tempcount As Integer = 100
                ' The deduplicated readings and a target of 100 go to
                ' globalObject.GetCompressedData. Its result is what gets plotted.
                Dim CompressedData_New As Dictionary(Of DateTime, Double) = globalObject.GetCompressedData(CompressedData, tempcount)
                For Each entry In CompressedData_New
                    ' Zero values are removed after compression, so the log-scale filter applies
                    ' to the compressed points rather than the raw ones.
                    If Log_CheckBox.Checked = True Then
                        If entry.Value = 0 Then
                            Continue For
                        End If
                    End If
                    rowId = entry.Key
                    ReadingValue = entry.Value
                    NewRow = dt.NewRow
                    NewRow(0) = rowId
                    NewRow(1) = ReadingValue
                    dt.Rows.Add(NewRow)
                Next

                ' Keep track of the number of entries for the node in the database which have been compressed for display.
                CompressedDataCount = CompressedData_New.Count
                globalObject.Log(DeviceID & " Data is compressed. PointsBeforeComp;PointsAfterComp" & TotalRowCount & ";" & CompressedData_New.Count, "TALVITRAWebApp", ModuleName)
            End If

            ' Display the x axis start and end dates as the range set by the user.
            Chart1.PrimaryXAxis.RangeType = Syncfusion.Windows.Forms.Chart.ChartAxisRangeType.Set

            Dim dtStartDate As DateTime
            Dim dtEndDate As DateTime
            Dim dtMin As Double
            Dim dtMax As Double
            Dim dtInterval As Double
            ' Unlike UpdateChartUserSettings, these strings include the hour. A start at 12:00 and
            ' an end at 13:00 on the same day give a span of 1/24 day and an interval of 4
            ' minutes.
            dtStartDate = CDate(StartDate)
            dtEndDate = CDate(EndDate)
            dtMin = dtStartDate.AddSeconds(0).ToOADate()
            dtMax = dtEndDate.AddSeconds(0).ToOADate()
            dtInterval = (dtMax - dtMin) / 15
            Chart1.PrimaryXAxis.Range = New Syncfusion.Windows.Forms.Chart.MinMaxInfo(dtMin, dtMax, dtInterval)

            GetData = dt

        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
            Return Nothing
        End Try

    End Function

#End Region

#Region "Tooltip"
    ' Set the tooltip format for each series.
    Private Sub series_PrepareStyle(ByVal sender As Object, ByVal args As Syncfusion.Windows.Forms.Chart.ChartPrepareStyleInfoEventArgs)


        Dim series As Syncfusion.Windows.Forms.Chart.ChartSeries
        Try

            ' Fills in the tooltip for each point from the series' data model. For example
            ' "7<br/><time>;<br/>123.4": the node ID, the culture-formatted timestamp and the
            ' value to one decimal.
            series = TryCast(sender, Syncfusion.Windows.Forms.Chart.ChartSeries)
            Dim model As ChartImportData.ChartOversizedDataBindModel = CType(series.SeriesModel, ChartImportData.ChartOversizedDataBindModel)
            ' {2} is a chart tooltip format placeholder. The custom tooltip built below replaces
            ' its text for each point.
            series.PointsToolTipFormat = "{2}"

            If Not args Is Nothing Then
                Dim xData As DateTime
                Dim yData As Double()

                xData = model.GetXData(args.Index)
                yData = model.GetY(args.Index)
                Dim yVal As Double = yData(0)

                args.Style.ToolTip = series.Text.Split("-"c)(0) + "<br/>" + GetFormattedLabelText(xData) + ";<br/>" + yVal.ToString("F01")

            End If

            ' Handled tells the chart the style for this point has been set here.
            args.Handled = True
        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try

    End Sub
    ''' <summary>
    ''' DateTime.ToString() with no format uses the current culture, which InitializeCulture takes
    ''' from the browser language. Tooltips and axis labels therefore follow the user's locale.
    ''' </summary>
    Private Function GetFormattedLabelText(ByVal dtX As DateTime) As String
        Dim localNow As String = dtX.ToString()
        Return localNow
    End Function

#End Region

    ''' <summary>
    ''' Orders the node IDs by the inlet temperature of each node's most recent reading in the
    ''' range, hottest first. A list of zero or one IDs is returned as is without a query. If the
    ''' query returns no rows, the input order is kept.
    ''' </summary>
    Private Function NodeOrderlist(ByVal NodeIDListCol As List(Of Integer), ByVal stDatetime As String, ByVal edDatetime As String) As List(Of Integer)
        Dim CountVolt As Integer = 0

        Dim sbNodeVolt As New StringBuilder
        For CountVolt = 0 To NodeIDListCol.Count - 1

            sbNodeVolt.Append(NodeIDListCol(CountVolt))
            If CountVolt < NodeIDListCol.Count - 1 Then
                sbNodeVolt.Append(",")
            End If
        Next

        Dim sqlNodeOrder As String = ""
        Dim newNodeIDListCol As New List(Of Integer)
        If NodeIDListCol.Count <= 1 Then
            newNodeIDListCol = NodeIDListCol
            Return newNodeIDListCol
        End If


        ' The inner query finds each device's latest timestamp between the two dates. The join
        ' pulls the matching row's InletTemp for the sort. Devices with no reading in the range
        ' are not in the result.
        sqlNodeOrder = "select" & vbTab & "re.DeviceID, re.timestamp, re.InletTemp" &
                        " from    dbo.WSTMReadings_EngValue re" &
                        " Join ( SELECT" & vbTab & "DeviceID, MAX([timestamp]) AS [timestamp]" &
                        " FROM dbo.WSTMReadings_EngValue" &
                        " where timestamp between '" & stDatetime & "' and '" & edDatetime & "'" &
                        " Group BY DeviceID ) reMax" &
                        " ON re.DeviceID = reMax.DeviceID AND re.timestamp = reMax.timestamp" &
                        " where" & vbTab & "re.DeviceID in (" & sbNodeVolt.ToString() & ")" &
                        "  order by re.InletTemp DESC "

        Try
            Dim NodeOrderTable = globalObject.GetDBSelectResult(sqlNodeOrder, DataType)
            Dim I As Integer = 0
            For I = 0 To NodeOrderTable.Rows.Count - 1
                ' Two rows sharing a device's latest timestamp would add that ID twice. AddNode
                ' then skips the repeated series by name.
                newNodeIDListCol.Add(NodeOrderTable.Rows(I).Item(0))
            Next

            If NodeOrderTable.Rows.Count = 0 Then
                newNodeIDListCol = NodeIDListCol
            End If

        Catch ex As Exception
            ' If the query fails, the IDs collected so far are returned, and that list may be
            ' empty.
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try

        Return newNodeIDListCol
    End Function

#Region "FillNodeList"
    ''' <summary>
    ''' Rebuilds the node dropdown as "ID-Name" items after a leading "Select" item, and fills
    ''' Device_Description. It sets the Y-axis title from the Units column and then tries to restore
    ''' the previous selection.
    ''' </summary>
    Private Sub FillNodeList()
        Dim DeviceID As Integer
        Dim Sqlstr As String
        Dim dt2 As DataTable
        Dim i As Integer = 0
        Dim DropDownSelected As String = ""
        Dim AppendingStr As String = ""
        Dim DeviceNodeBinding As String = ""

        Try
            DropDownSelected = StartNodeID_DropDownList.SelectedValue
            StartNodeID_DropDownList.Items.Clear()
            StartNodeID_DropDownList.Items.Add("Select")
            Sqlstr = ""
            AppendingStr = ""
            DeviceNodeBinding = ""
            Sqlstr = "SELECT DI.[DeviceID],DI.[Name], NS.Units" &
                        " FROM [dbo].[DeviceInfo] DI JOIN Nodesettings NS on NS.DeviceID=DI.DeviceID"
            ' Execute the query.
            dt2 = globalObject.GetDBSelectResult(Sqlstr, DataType)

            ' Get the device IDs and add them to the dropdown.
            For i = 0 To dt2.Rows.Count - 1
                DeviceID = CType(dt2.Rows(i).Item(0), Integer)
                AppendingStr = dt2.Rows(i).Item(0) & "-" & dt2.Rows(i).Item(1)

                Dim new_list_item As New ListItem(AppendingStr)
                ' ListItem equality compares both Text and Value, so the same ID and name pair is
                ' listed only once.
                If Not StartNodeID_DropDownList.Items.Contains(new_list_item) Then
                    StartNodeID_DropDownList.Items.Add(AppendingStr)
                End If
                If Not Device_Description.ContainsKey(CInt(dt2.Rows(i).Item(0))) Then
                    Device_Description.Add(CInt(dt2.Rows(i).Item(0)), dt2.Rows(i).Item(1))
                End If
                ' Only the last row's Units survive the loop, so the title shows one unit for all
                ' nodes. With no rows the title becomes "Data()".
                DeviceNodeBinding = dt2.Rows(i).Item(2)
            Next

            Chart1.PrimaryYAxis.Title = "Data(" & DeviceNodeBinding & ")"

            If DropDownSelected <> "" Then
                ' If the previous selection is no longer in the list, setting SelectedValue
                ' throws. The catch logs it and shows the generic error.
                StartNodeID_DropDownList.SelectedValue = DropDownSelected
            End If

        Catch ex As Exception
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try


    End Sub
#End Region

    ''' <summary>
    ''' Linear search by series name. It returns the index of the first match, or -1 when there is
    ''' none.
    ''' </summary>
    Private Function ContainsSeries(ByVal SeriesName As String) As Integer

        Dim counter As Integer = 0
        For counter = 0 To Chart1.Series.Count - 1
            If Chart1.Series(counter).Name = SeriesName Then
                Return counter
            End If
        Next
        Return -1

    End Function
    ''' <summary>
    ''' Resets the zoom and removes every series for this response. The automatic Load has already
    ''' plotted the selection, and the node text box is left as it was.
    ''' </summary>
    Protected Sub Remove_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Remove_Button.Click
        globalObject.Log("Enter Remove_Button_Click()", "TALVITRAWebApp", ModuleName)

        Me.ResetGraph()

        Chart1.Series.Clear()

        ' If there are no more series, disable the legend
        If Chart1.Series.Count = 0 Then
            Chart1.Legend.Text = ""
            Chart1.Legend.Visible = False
        End If

        globalObject.Log("Exit Remove_Button_Click()", "TALVITRAWebApp", ModuleName)

    End Sub

    Protected Sub Add_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Add_Button.Click
        ' Load has already run with UpdateGraph True by this point, so the chart for this postback
        ' was drawn before this handler.
        UpdateGraph = True
        globalObject.Log("Enter Add_Button_Click()", "TALVITRAWebApp", ModuleName)

        globalObject.Log("Exit Add_Button_Click()", "TALVITRAWebApp", ModuleName)
    End Sub

#Region "ClearAllGraph"
    ''' <summary>
    ''' VB evaluates the For bounds once, so the loop runs the original Count times. It always
    ''' removes index 0 while the collection shrinks.
    ''' </summary>
    Private Sub ClearAllGraph()
        Dim seriesCount As Integer
        For seriesCount = 0 To Chart1.Series.Count - 1
            Chart1.Series.RemoveAt(0)
        Next
    End Sub

#End Region

    Protected Sub AutoScale_CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles AutoScale_CheckBox.CheckedChanged
        globalObject.Log("Enter AutoScale_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)

        ' If autoscale checkbox is checked, don't allow manual entry of min and max.
        If AutoScale_CheckBox.Checked Then
            Max_TextBox.Enabled = False
            Min_TextBox.Enabled = False
        Else
            Max_TextBox.Enabled = True
            Min_TextBox.Enabled = True
        End If

        ' Nothing later in this handler reads UpdateGraph, and Load for this request has already
        ' finished.
        UpdateGraph = False

        globalObject.Log("Exit AutoScale_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)

    End Sub

    ''' <summary>
    ''' Checking the box puts every dropdown node into the selection, and unchecking empties it.
    ''' Page_Load is then called again so the chart is rebuilt with the new text, because the
    ''' automatic Load has already drawn the old selection.
    ''' </summary>
    Protected Sub AllNodes_CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles AllNodes_CheckBox.CheckedChanged
        globalObject.Log("Enter AllNodes_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)

        ' If all nodes checkbox is checked, clear the selected node textbox.
        If AllNodes_CheckBox.Checked Then
            SelectedNodeID_TextBox.Text = ""

            ' If all nodes is selected, copy all the nodes in the drop down into the selected list.
            Dim j As Integer
            Dim DeviceString = ""
            ' Item 0 is the "Select" placeholder. With no real nodes the handler leaves before
            ' redrawing, and the cleared selection stays.
            If StartNodeID_DropDownList.Items.Count < 2 Then
                Exit Sub
            End If
            ' Only the ID before the first '-' is kept, so items "3-A" and "7-B" become "3,7".
            DeviceString = StartNodeID_DropDownList.Items(1).Text.Split("-"c)(0)
            For j = 2 To StartNodeID_DropDownList.Items.Count - 1
                DeviceString = DeviceString & "," & StartNodeID_DropDownList.Items(j).Text.Split("-"c)(0)
            Next
            SelectedNodeID_TextBox.Text = DeviceString

        Else
            SelectedNodeID_TextBox.Text = ""

            ' The user wants to remove all nodes from the graph.
            ClearAllGraph()

            ' If there are no more series, disable the legend
            If Chart1.Series.Count = 0 Then
                Chart1.Legend.Text = ""
                Chart1.Legend.Visible = False
            End If

        End If

        Page_Load(sender, e)
        globalObject.Log("Exit AllNodes_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)

    End Sub
#Region "ResetGraph"
    ''' <summary>
    ''' Zoom factors of 1 show the full axis ranges again.
    ''' </summary>
    Private Sub ResetGraph()
        ' Reset the zoom values so that the graph is re-zoomed using the actual data.
        UpdateGraph = True
        Chart1.ZoomOutIncrement = 1
        Chart1.PrimaryXAxis.ZoomFactor = 1
        Chart1.PrimaryYAxis.ZoomFactor = 1

    End Sub
#End Region
    ''' <summary>
    ''' Appends the dropdown's ID without checking for a duplicate. AddNode plots a repeated ID only
    ''' once.
    ''' </summary>
    Protected Sub AddNode_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles AddNode_Button.Click
        If SelectedNodeID_TextBox.Text <> "" Then
            SelectedNodeID_TextBox.Text = SelectedNodeID_TextBox.Text & "," & StartNodeID_DropDownList.Text.Split("-"c)(0)
        Else
            SelectedNodeID_TextBox.Text = StartNodeID_DropDownList.Text.Split("-"c)(0)
        End If

    End Sub

    Protected Sub Tooltip_CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Tooltip_CheckBox.CheckedChanged
        globalObject.Log("Enter Tooltip_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)
    End Sub

    Protected Sub YAXISZOOM_CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles YAXISZOOM_CheckBox.CheckedChanged
        globalObject.Log("Enter YAXISZOOM_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)

    End Sub
    ''' <summary>
    ''' Menu item text is a number of days. The start date is set that many days before the end
    ''' date, and the chart is replotted. An empty item text means 0 days, so the start equals the
    ''' end date.
    ''' </summary>
    Protected Sub Menu1_MenuItemClick(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.MenuEventArgs) Handles Menu1.MenuItemClick

        Try
            UpdateGraph = True
            Dim Intselectdays As Integer = 0
            Dim StartD As String = CStr(StartDT_Text.Text)
            Dim EndD As String = CStr(EndDT_Text.Text)


            Dim TempStartDate As DateTime
            Dim TempEndDate As DateTime
            Dim CultureString As String
            If (e.Item.Text <> "") Then
                ' CInt throws on non-numeric text. The catch logs it and shows the generic error.
                Intselectdays = CInt(e.Item.Text)
            End If

            CultureString = If(Request.UserLanguages Is Nothing, "", Request.UserLanguages(0))
            If (CultureString.Contains("-")) Then
                TempStartDate = DateTime.Parse(StartD, New CultureInfo(CultureString))
            Else
                TempStartDate = DateTime.Parse(StartD)
            End If
            Dim NStartDate As String
            NStartDate = TempStartDate.ToString(New CultureInfo("en-US"))
            If (CultureString.Contains("-")) Then
                TempEndDate = DateTime.Parse(EndD, New CultureInfo(CultureString))
            Else
                TempEndDate = DateTime.Parse(EndD)
            End If

            ' The end text holds only a date, so the parsed time is midnight. VB's Date-to-String
            ' conversion then leaves out the time, and an end date with item "7" gives a start 7
            ' days earlier, date only.
            StartDT_Text.Text = TempEndDate.AddDays(0 - Intselectdays)


            ' to set update graph variable to false when TempStartdate greater than TempEndDate
            If (TempEndDate.AddDays(0 - Intselectdays).CompareTo(TempEndDate) = 1) Then
                UpdateGraph = False
            End If

            ' Load has already drawn the chart with the old dates, so it is cleared and rebuilt
            ' with the new start date.
            If UpdateGraph Then
                Me.ClearAllGraph()
                Me.UpdateChartUserSettings()
                Me.AddNode(StartDT_Text.Text & " " & StartTime_DropDownList.SelectedValue, EndDT_Text.Text & " " & EndTime_DropDownList.SelectedValue)
            End If

        Catch ex As Exception
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
    End Sub

    ''' <summary>
    ''' Labels the horizontal axis using the series with the most points. The first series with the
    ''' highest count wins.
    ''' </summary>
    Protected Sub Chart1_ChartFormatAxisLabel(ByVal sender As Object, ByVal e As Syncfusion.Windows.Forms.Chart.ChartFormatAxisLabelEventArgs) Handles Chart1.ChartFormatAxisLabel
        If (e.AxisOrientation = Syncfusion.Windows.Forms.Chart.ChartOrientation.Horizontal) Then
            If (Chart1.Series.Count = 0) Then
                Return
            End If
            Dim tmpSeries As Syncfusion.Windows.Forms.Chart.ChartSeries
            Dim seriesCount As Integer = Chart1.Series.Count
            Dim singlePoint As Integer

            Dim max As Integer = 0
            Dim index As Integer = 0
            For singlePoint = 0 To seriesCount - 1

                If (Chart1.Series(singlePoint).Points.Count > max) Then
                    max = Chart1.Series(singlePoint).Points.Count
                    index = singlePoint
                End If
            Next
            tmpSeries = Chart1.Series(index)


            Dim model As ChartImportData.ChartOversizedDataBindModel = TryCast(tmpSeries.SeriesModel, ChartImportData.ChartOversizedDataBindModel)

            If model Is Nothing Then
                Return
            End If

            ' On a DateTime axis e.Value is an OLE Automation date, whose whole part is a day
            ' count. The model's X value at that index is used only when the day count is below
            ' the model's point count. Otherwise the axis value itself is converted with
            ' FromOADate.
            Dim idx As Integer = CInt(Fix(e.Value))

            Dim dtX As DateTime = DateTime.FromOADate(e.Value)

            If idx < model.Count Then
                Dim oxValue As DateTime = CDate(model.GetXData(CInt(Fix(e.Value))))
                e.Label = GetFormattedLabelText(oxValue)
            Else
                e.Label = GetFormattedLabelText(dtX)
            End If

            ' Handled makes the chart use the label set here instead of its own.
            e.Handled = True
        End If
    End Sub

    Protected Sub ResetZoom_Button0_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ResetZoom_Button0.Click
        ResetGraph()
    End Sub
    ''' <summary>
    ''' Adds the chosen node's ID to the selection unless it is already there, then calls Page_Load
    ''' again to redraw. Picking "Select" or an ID already in the list changes nothing.
    ''' </summary>
    Protected Sub StartNodeID_DropDownList_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles StartNodeID_DropDownList.SelectedIndexChanged

        If StartNodeID_DropDownList.Text = "Select" Then
            Exit Sub
        End If

        If SelectedNodeID_TextBox.Text <> "" Then
            ' The selection is split on commas and compared as whole IDs. With "3,7" selected,
            ' picking "7-B" leaves and picking "12-C" gives "3,7,12".
            If Array.IndexOf(SelectedNodeID_TextBox.Text.Split(","c), StartNodeID_DropDownList.Text.Split("-"c)(0)) < 0 Then
                SelectedNodeID_TextBox.Text = SelectedNodeID_TextBox.Text & "," & StartNodeID_DropDownList.Text.Split("-"c)(0)
            Else
                Exit Sub
            End If
        Else
            SelectedNodeID_TextBox.Text = StartNodeID_DropDownList.Text.Split("-"c)(0)
        End If
        Page_Load(sender, e)

    End Sub
    ''' <summary>
    ''' Streams the selected nodes' readings as tab-separated text with a header row, instead of the
    ''' normal page output. This uses the selection text directly, without the temperature ordering
    ''' that AddNode applies.
    ''' </summary>
    Protected Sub Export_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Export_Button.Click
        globalObject.Log("Enter Export_Button_Click()", "TALVITRAWebApp", ModuleName)

        Dim ReturnString As String = ""
        Dim StartDate As String

        ' Add the time/date values which are embedded in the dropdown lists to the dates.
        StartDate = StartDT_Text.Text & " " & StartTime_DropDownList.SelectedValue
        Dim EndDate As String
        EndDate = EndDT_Text.Text & " " & EndTime_DropDownList.SelectedValue

        Try

            'Show the start date before the end date only.
            ' Start date cannot be greater than the end date.
            If (SelectedNodeID_TextBox.Text = "" Or (globalObject.ValidateDate(StartDate, EndDate, ReturnString) = False)) Then
                ErrorDisplay_Label.Text = ReturnString
                Exit Sub
            End If

            Dim TempStartDate As DateTime
            Dim TempEndDate As DateTime
            Dim CultureString As String
            CultureString = If(Request.UserLanguages Is Nothing, "", Request.UserLanguages(0))
            If (CultureString.Contains("-")) Then
                TempStartDate = DateTime.Parse(StartDate, New CultureInfo(CultureString))
            Else
                TempStartDate = DateTime.Parse(StartDate)
            End If
            Dim NStartDate As String
            NStartDate = TempStartDate.ToString(New CultureInfo("en-US"))
            If (CultureString.Contains("-")) Then
                TempEndDate = DateTime.Parse(EndDate, New CultureInfo(CultureString))
            Else
                TempEndDate = DateTime.Parse(EndDate)
            End If
            Dim NEndDate As String
            NEndDate = TempEndDate.ToString(New CultureInfo("en-US"))

            Dim dt2 As DataTable
            dt2 = globalObject.GetDataForGraph_WSTM(SelectedNodeID_TextBox.Text, NStartDate, NEndDate, DataType)
            If (dt2 Is Nothing) Then
                Return
            End If

            Dim PageContext As HttpContext = System.Web.HttpContext.Current

            ' Clear drops any page output already buffered, so the download holds only the rows
            ' written below.
            PageContext.Response.Clear()
            Dim numCols As Integer = dt2.Columns.Count
            Dim ResponseText As New StringBuilder
            Dim rowIndex As Integer

            For rowIndex = 0 To numCols - 1
                ResponseText.Append(dt2.Columns(rowIndex).ToString & vbTab)
            Next
            ' The header row is built first so these column names can be renamed in one pass
            ' before it is written.
            ResponseText.Replace("Reading3", "InletTemp")
            ResponseText.Replace("Reading4", "OutletTemp")
            ResponseText.Replace("Reading5", "DeltaTemp")
            PageContext.Response.Write(ResponseText.ToString)
            PageContext.Response.Write(System.Environment.NewLine)

            Dim row1 As DataRow
            Dim colIndex As Integer

            For Each row1 In dt2.Rows
                For colIndex = 0 To numCols - 1
                    ' Semicolons are removed from every value, and each value, including the last
                    ' in a row, is followed by a tab.
                    PageContext.Response.Write(row1(colIndex).ToString.Replace(";", String.Empty) & vbTab)

                Next
                PageContext.Response.Write(System.Environment.NewLine)
            Next

            PageContext.Response.ContentType = "text/csv"
            PageContext.Response.AppendHeader("Content-Disposition", "attachment; filename=WSTMGraphData.xls")

            ' SuppressContent stops the page markup from being rendered after the data.
            ' Response.End then ends the request by throwing ThreadAbortException.
            PageContext.Response.Flush() : PageContext.Response.SuppressContent = True
            PageContext.Response.End()

        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try

        globalObject.Log("Exit Export_Button_Click()", "TALVITRAWebApp", ModuleName)
    End Sub

    ''' <summary>
    ''' Runs before Load, so the culture taken from the browser's first language governs every
    ''' CDate, DateTime.Parse and ToString on the page.
    ''' </summary>
    Protected Overrides Sub InitializeCulture()
        MyBase.InitializeCulture()
        Dim CultureString As String = ""
        If Request.UserLanguages IsNot Nothing AndAlso Request.UserLanguages.Length > 0 Then CultureString = Request.UserLanguages(0)
        If CultureString <> "" Then
            globalObject.SetCulture(CultureString, CultureString)
        End If
    End Sub

    ''' <summary>
    ''' Typing a start date by hand clears the selected day-range menu item, because that item no
    ''' longer matches the dates.
    ''' </summary>
    Protected Sub StartDT_Text_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles StartDT_Text.TextChanged
        Dim item As MenuItem
        For Each item In Menu1.Items
            Try : item.Selected = False : Catch ex As NullReferenceException : End Try ' Mono's Menu throws once it has cleared the selected item
        Next
    End Sub

    Protected Sub StartCalendar_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles StartCalendar.SelectionChanged
        ' ToShortDateString uses the current culture, so the text parses back through CDate in the
        ' same culture.
        StartDT_Text.Text = StartCalendar.SelectedDate.ToShortDateString()
        StartCalendar.Visible = False
    End Sub

    ''' <summary>
    ''' Toggles the start calendar. Picking a date hides it again.
    ''' </summary>
    Protected Sub StartCalendarImageBtn_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If StartCalendar.Visible Then
            StartCalendar.Visible = False
        Else
            StartCalendar.Visible = True
        End If
    End Sub

    Protected Sub EndCalendar_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles EndCalendar.SelectionChanged
        EndDT_Text.Text = EndCalendar.SelectedDate.ToShortDateString()
        EndCalendar.Visible = False
    End Sub

    ''' <summary>
    ''' Toggles the end calendar. EndCalendar_SelectionChanged hides it again after a date is
    ''' picked.
    ''' </summary>
    Protected Sub EndCalendarImageBtn_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If EndCalendar.Visible Then
            EndCalendar.Visible = False
        Else
            EndCalendar.Visible = True
        End If
    End Sub
End Class
