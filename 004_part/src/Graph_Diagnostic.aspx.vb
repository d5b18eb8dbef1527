Imports System.Drawing
Imports System.Globalization
Imports System.Configuration
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Syncfusion.Drawing
Imports Syncfusion.Web.UI.WebControls.Chart
Imports Syncfusion.Windows.Forms.Chart
Imports ChartImportData

Public Class Graph_Diagnostic
    Inherits System.Web.UI.Page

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
    Protected WithEvents ResetZoom_Button As Global.System.Web.UI.WebControls.Button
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
    Protected WithEvents Button1 As Global.System.Web.UI.WebControls.Button
    Protected WithEvents Panel1 As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents SqlDataSource1 As Global.System.Web.UI.WebControls.SqlDataSource
    Protected WithEvents Chart1 As Global.Syncfusion.Web.UI.WebControls.Chart.ChartWebControl
    Protected WithEvents ErrorDisplay_Label As Global.System.Web.UI.WebControls.Label
    Protected WithEvents UpdatePanel1 As Global.System.Web.UI.UpdatePanel

    Dim globalObject As New CGlobal
    ''' <summary>
    ''' The page object is rebuilt on every request, so this is True again each time. Only
    ''' Menu1_MenuItemClick sets it to False, to stop a redraw when the start is after the end.
    ''' </summary>
    Dim UpdateGraph As Boolean = True
    Private Const ModuleName As String = "Graph_Diagnostic"
    Dim ConnectionString As String = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        globalObject.Log("Enter Page_Load()", "TALVITRAWebApp", ModuleName)
        ' Cleared first so that only errors from this request are shown.
        ErrorDisplay_Label.Text = ""
        If Not Page.IsPostBack Then
            StartCalendar.Visible = False
            EndCalendar.Visible = False
            ' The hour value must match one of the drop down values, for example "9:00" or
            ' "14:00", with no leading zero.
            StartTime_DropDownList.SelectedValue = Now.AddHours(-2).Hour & ":00"
            ' The date and the hour both come from the time shifted back two hours. At 01:30 the
            ' start becomes 23:00 on the previous day, not 23:00 today.
            StartDT_Text.Text = Now.AddHours(-2).Date
            EndTime_DropDownList.SelectedValue = Now.AddHours(1).Hour & ":00"
            EndDT_Text.Text = Now.AddHours(1).Date

            FillNodeList()
            Chart1.AutoTempFileCleanUp = True
            Chart1.OutputFormat = Syncfusion.Web.UI.ImageProviderOutputFormat.PNG
        End If

        InitializeControlSettings()

        ClearAllGraph()

        Dim NodeID As String
        Dim StartDT As String = StartDT_Text.Text & " " & StartTime_DropDownList.SelectedValue

        Dim EndDT As String = EndDT_Text.Text & " " & EndTime_DropDownList.SelectedValue

        ' Page load runs before click and change handlers, so the chart is drawn here with the
        ' values just posted. Handlers that change settings call Page_Load again. Both runs clear
        ' the series first, so the second run does not add the series twice.
        If UpdateGraph Then
            AddNode(StartDT, EndDT)
        End If

        ' With no series the legend is hidden, even when the legend checkbox is checked.
        If Chart1.Series.Count = 0 Then ' in case there are no graphs available
            Chart1.Legend.Text = ""
            Chart1.Legend.Visible = False ' remove the legend if all topics are removed
        End If
        Dim SiteID As String
        SiteID = Context.Request.QueryString("SID") ' Get the siteID from URL Query String
        NodeID = Context.Request.QueryString("NID")
        Dim FilePath As String = Context.Request.QueryString("FP") 'Get the FilePath from URL Query string
        Dim StartDate As String = Context.Request.QueryString("SD") ' Get the start date 
        Dim EndDate As String = Context.Request.QueryString("ED") ' Get the end date
        'Check if the Query string params are empty.
        If NodeID = "" Then
            NodeID = "1-255"
        End If
        If SiteID = "" Then
            SiteID = "0"
        End If
        If StartDate = "" Then
            StartDate = Now.AddDays(-1).Date
        End If
        If EndDate = "" Then
            EndDate = Now.Date
        End If


        Dim Create As String = Context.Request.QueryString("CR")
        '----------- Loading Graphs and create an Image automatically--------------
        If Create = "1" Then
            CreateImage(SiteID, NodeID, FilePath, StartDate, EndDate)
        End If


    End Sub

    Private Sub InitializeControlSettings()
        Chart1.BackInterior = New BrushInfo(GradientStyle.Vertical, Color.White, Color.White)
        Chart1.ChartArea.BackInterior = New BrushInfo(GradientStyle.Vertical, Color.Transparent, Color.Transparent)
        Chart1.ChartInterior = New BrushInfo(GradientStyle.Vertical, Color.White, Color.White)
        Chart1.LegendPosition = ChartDock.Bottom
        Chart1.CustomPalette = New Color() {Color.SandyBrown, Color.Red, Color.BlueViolet, Color.Green, Color.LightPink _
                                             , Color.MediumBlue, Color.Black, Color.Brown, Color.BurlyWood, Color.CadetBlue _
                                             , Color.Chocolate, Color.Coral, Color.MediumOrchid, Color.Crimson, Color.LightSlateGray _
                                             , Color.MediumOrchid, Color.PeachPuff, Color.LimeGreen, Color.Moccasin, Color.Orange _
                                             , Color.Chartreuse, Color.YellowGreen, Color.Turquoise}
        Chart1.Palette = ChartColorPalette.Custom 'Assigning colors defined above
        Chart1.BorderAppearance.SkinStyle = ChartBorderSkinStyle.Raised
        Chart1.PrimaryXAxis.GridLineType.ForeColor = System.Drawing.Color.LightGray ' X-axis gridlines 
        Chart1.PrimaryYAxis.GridLineType.ForeColor = System.Drawing.Color.LightGray ' Y-axis gridlines
        Chart1.PrimaryXAxis.TickColor = Color.OrangeRed ' Set color of X axis tick colors
        Chart1.PrimaryXAxis.TickSize = New Size(3, 5) ' Specifies the size, in pixels, of the X axis Ticks 
        Chart1.PrimaryXAxis.SmallTickSize = New Size(2, 2) 'Specifies the size, in pixels, of the X axis small Tick.
        Chart1.PrimaryXAxis.LabelAlignment = StringAlignment.Near ' Alignment of X axis Labels
        Chart1.PrimaryXAxis.LabelIntersectAction = ChartLabelIntersectAction.None ' Setting LabelIntersectAction for X axis
        Chart1.PrimaryXAxis.LabelRotate = True ' Rotate the X axis labels
        Chart1.PrimaryXAxis.LabelRotateAngle = 270 ' Setting the angle of x axis labels
        Chart1.PrimaryXAxis.Font = New Font("Arial", 9, FontStyle.Bold) ' Setting the font of the X axis Labels
        Chart1.PrimaryXAxis.DrawGrid = True ' Drawing of gridlines
        Chart1.PrimaryXAxis.GridLineType.BackColor = Color.Transparent ' Set background color of X axis gridlines
        Chart1.PrimaryXAxis.GridLineType.ForeColor = Color.LightGray ' Set forecolor of X axis gridlines
        Chart1.PrimaryXAxis.GridLineType.Width = 1 ' Set the width of X axis gridlines
        Chart1.EnableXZooming = True ' Enable zooming of X axis 
        Chart1.PrimaryXAxis.HidePartialLabels = True  'Hide partially displayed X axis labels
        ErrorDisplay_Label.Text = ""
        UpdateChartUserSettings()
    End Sub

    ' Set the graph with the user selected options
    Private Sub UpdateChartUserSettings()
        Try
            If YAXISZOOM_CheckBox.Checked Then ' Enable or disable zooming of Y axis 
                Chart1.EnableYZooming = True
            Else
                Chart1.EnableYZooming = False
            End If
            If Legend_CheckBox.Checked Then ' Display or disable the graph legends with respect to checkbox
                Chart1.Legend.Visible = True 'Legend Visibility
                Chart1.Legend.RepresentationType = ChartLegendRepresentationType.Side_by_Side 'Legend representation 
                Chart1.Legend.ShowSymbol = True 'Show symbol 
            Else
                Chart1.Legend.Visible = False
            End If
            If Chart1.Series.Count = 0 Then ' in case there are no graphs available
                Chart1.Legend.Text = ""
            End If
            Dim minDT As DateTime
            Dim maxDT As DateTime
            Chart1.PrimaryXAxis.ValueType = ChartValueType.DateTime ' Change the primary x axis to date

            ' The date boxes and the hour lists are used together, so the axis runs from the
            ' start hour to the end hour.
            minDT = CDate(StartDT_Text.Text & " " & StartTime_DropDownList.SelectedValue)
            maxDT = CDate(EndDT_Text.Text & " " & EndTime_DropDownList.SelectedValue)

            Dim min As Double = minDT.AddSeconds(0).ToOADate 'We can change values accordingly
            Dim max As Double = maxDT.AddSeconds(0).ToOADate

            ' Axis values are OLE Automation dates counted in days, so the step is one tenth of
            ' the range. A one day range gives 0.1 day, which is 2.4 hours between labels.
            Dim current As Double = (max - min) / 10
            Chart1.PrimaryXAxis.Range = New MinMaxInfo(min, max, current)

            If Tooltip_CheckBox.Checked Then ' Enable or disable tooltips for graph points
                ' Tooltips need the point regions that CalcRegions works out.
                Chart1.CalcRegions = True
                Chart1.ShowToolTips = True
            Else
                Chart1.CalcRegions = False
                Chart1.ShowToolTips = False
            End If
            If Log_CheckBox.Checked Then ' If the log checkbox is checked then disply log values for graph point
                Chart1.PrimaryYAxis.ValueType = ChartValueType.Logarithmic
            End If
            Chart1.Text = "TALVITRA Node Packet Graph" ' Set the title of graph 
            Chart1.PrimaryXAxis.Title = "Timestamp"
            Chart1.PrimaryYAxis.Title = "TALVITRA NodeID"
        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub

    Private Sub CreateImage(ByVal SiteID As String, ByVal NodeID As String, ByVal FilePath As String, ByVal StartDate As String, ByVal EndDate As String)
        ClearAllGraph()
        StartDT_Text.Text = StartDate
        EndDT_Text.Text = EndDate
        SelectedNodeID_TextBox.Text = NodeID
        AddNode(StartDate, EndDate)
        'Defining path for Import/Export files.
        Dim ImageFileName As String
        ImageFileName = FilePath & "\NodeReading_" & SiteID & "_" & NodeID & ".png"
    End Sub

    'Function to draw the graph from start time to end time
    Private Sub AddNode(ByVal StartDate As String, ByVal EndDate As String)

        ' With no nodes selected, nothing is queried and the chart keeps no series.
        If SelectedNodeID_TextBox.Text = "" Then
            Exit Sub
        End If

        Dim ErrorMsg As String = ""
        If Not globalObject.ValidateDate(StartDate, EndDate, ErrorMsg) Then
            ErrorDisplay_Label.Text = ErrorMsg
            Exit Sub
        End If

        ' BeginUpdate holds off redrawing while series are added, and EndUpdate below releases it.
        Chart1.Series.BeginUpdate()
        Chart1.Series.Clear()
        Try
            Dim Datalang As String = If(Request.UserLanguages Is Nothing, "", Request.UserLanguages(0))
            Dim EnDateTime As DateTime
            ' A language tag with a region, such as "de-DE", is used to read the typed date. A tag
            ' without one falls back to the current culture. The result is then rewritten in en-US
            ' form, month first, for the query.
            If (Datalang.Contains("-")) Then
                EnDateTime = DateTime.Parse(StartDate, New CultureInfo(Datalang))
            Else
                EnDateTime = DateTime.Parse(StartDate)
            End If
            ' These en-US strings are what go to the database. The date boxes keep the browser's
            ' own format.
            Dim StDatetime As String = EnDateTime.ToString(New CultureInfo("en-US"))

            Dim EdDatetime As DateTime
            If (Datalang.Contains("-")) Then
                EdDatetime = DateTime.Parse(EndDate, New CultureInfo(Datalang))
            Else
                EdDatetime = DateTime.Parse(EndDate)
            End If

            Dim EdDatetimeStr As String = EdDatetime.ToString(New CultureInfo("en-US"))
            Dim query As String = ""
            Dim commandparam = ""
            Dim rowcnt As Integer = 0
            Dim nodecnt As Integer = 0
            Dim NodeIDList As List(Of Integer) = globalObject.GetNodeList(SelectedNodeID_TextBox.Text)
            ' The nodes come back sorted, so series are added, coloured from the palette and
            ' listed in the legend in that order.
            Dim lstNodes As List(Of Integer) = NodeOrderlist(NodeIDList, StDatetime, EdDatetimeStr)
            Dim lstCount As Integer = 0
            Dim i As Integer = 0
            Dim NodeID As Integer = 0
            Dim dictionary As New Dictionary(Of DateTime, Double)
            Dim SeriesName As String = ""
            Dim strCombinedNodeIDs As New System.Text.StringBuilder
            For i = 0 To lstNodes.Count - 1
                If i <> 0 Then
                    strCombinedNodeIDs.Append(",")
                    strCombinedNodeIDs.Append(lstNodes(i))
                Else
                    strCombinedNodeIDs.Append(lstNodes(i))
                End If
            Next

            ' One query fetches every selected node, and the loop below splits the result by node.
            ' If it returns no rows, the chart is left with no series.
            Dim dtResult = globalObject.GetDataForGraph(strCombinedNodeIDs.ToString, StDatetime, EdDatetimeStr, "")
            If dtResult.Rows.Count = 0 Then
                Chart1.Series.EndUpdate()
                Exit Sub
            End If

            For lstCount = 0 To lstNodes.Count - 1 ' Loop for all the nodes
                NodeID = lstNodes(lstCount)
                SeriesName = ""
                Dim dt As DataTable
                Dim tempRowCount As Integer = 0
                Dim dvResult As DataView = dtResult.DefaultView
                ' NodeID is an Integer, so the filter compares numbers, for example "NodeID=12".
                dvResult.RowFilter = "NodeID=" & NodeID
                dt = dvResult.ToTable
                ' Get the total count of entries from the database.
                rowcnt = dt.Rows.Count
                If rowcnt = 0 Then
                    Continue For
                End If
                Dim DataTable As DataTable = GetData(NodeID, StartDate, EndDate, SeriesName, dt)

                If dt.Rows.Count > 0 Then
                    ' Column 4 holds the node detail. "LoRa" picks a LoRa label for the node, and
                    ' "Mode" picks the other LoRa function. The same rule is used in FillNodeList,
                    ' so the series label matches the label shown in the drop down list.
                    If dt.Rows(0)(4).ToString.Contains("LoRa") Then
                        If dt.Rows(0)(4).ToString.Contains("Mode") Then
                            SeriesName = globalObject.GetLoRaNodeID_NewScheme(NodeID) & "-" & SeriesName
                        Else
                            SeriesName = globalObject.GetLoRaNodeID(NodeID) & "-" & SeriesName
                        End If
                    Else
                        ' The series name is the node label, a "-", then the name taken from
                        ' column 2 of the node's rows, for example "12-Temp". The tooltip and the
                        ' node lists read the label back as the text before the first "-".
                        SeriesName = NodeID & "-" & SeriesName
                    End If
                Else
                    SeriesName = NodeID & "-" & SeriesName
                End If

                ' Skip drawing the series if it's already drawn.
                If ContainsSeries(SeriesName) > -1 Then
                    Continue For
                End If

                Dim series As New ChartSeries(SeriesName, ChartSeriesType.Line)
                Dim model As ChartOversizedDataBindModel
                model = New ChartImportData.ChartOversizedDataBindModel(Chart1, DataTable, "X", "Y")
                InitChartBasedOnModel(model)
                series.SeriesModel = CType(model, IChartSeriesModel)

                ' Add style processing to show/hide data labels and tooltips
                ' we don't want to show data labels, except visible elements 
                ' and we want to add more info to tooltips
                AddHandler series.PrepareStyle, AddressOf series_PrepareStyle
                Chart1.Series.Add(series)
                AddHandler Chart1.ChartFormatAxisLabel, AddressOf Chart1_ChartFormatAxisLabel
                series.Style.Symbol.Size = New Size(3, 3)
                series.Style.Symbol.Shape = ChartSymbolShape.Circle
                series.Style.Symbol.ResetColor()
                series.Style.Symbol.Color = series.BackColor
                series.Style.DisplayText = False
                series.Style.Symbol.Border.Color = series.BackColor
                If Tooltip_CheckBox.Checked Then ' Show tooltip for data point
                    series.PointsToolTipFormat = "{1}{2}"
                End If
            Next lstCount

            Chart1.Series.EndUpdate()
        Catch ex As Exception
            Chart1.Series.EndUpdate()
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub

    Private Sub InitChartBasedOnModel(ByVal model As ChartOversizedDataBindModel)
        Try
            If AutoScale_CheckBox.Checked Then
                Chart1.PrimaryYAxis.RangeType = ChartAxisRangeType.Auto
            Else
                Chart1.PrimaryYAxis.RangeType = ChartAxisRangeType.Set
                ' The interval is one tenth of the span. Min 100 and Max 500 give a step of 40,
                ' which is 10 steps. Text that is not a number throws in CDbl and is
                ' shown through the error label, with the range type already set to Set.
                Chart1.PrimaryYAxis.Range = New MinMaxInfo(CDbl(Min_TextBox.Text), CDbl(Max_TextBox.Text), (CDbl(Max_TextBox.Text) - CDbl(Min_TextBox.Text)) / 10)
            End If

        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub

    ' Selects the datafor Node ID between the start and End date
    Private Function GetData(ByVal NodeID As Integer, ByVal StartDate As String, ByVal EndDate As String, ByRef SeriesName As String, ByVal Node_DataTable As DataTable) As DataTable
        Try
            Dim minDT As DateTime
            Dim maxDT As DateTime

            minDT = CDate(StartDate)
            maxDT = CDate(EndDate)
            Dim dataTable As New DataTable()
            Dim dataColX As New DataColumn("X", GetType(DateTime))
            dataTable.Columns.Add(dataColX)
            dataTable.Columns.Add(New DataColumn("Y"))
            Dim dictionary As New Dictionary(Of DateTime, Double)
            Dim Datacnt As Integer = Node_DataTable.Rows.Count()
            Dim msgTime As DateTime
            Dim msgData As Double = 0
            Dim rowIndex As Integer
            For rowIndex = 0 To (Node_DataTable.Rows.Count - 1) ' Loop to get all the data for the node ID
                If Log_CheckBox.Checked Then
                    ' A reading of 0 cannot be placed on a log axis, so those rows are skipped
                    ' while log scale is on.
                    If Node_DataTable.Rows(rowIndex)(3) = 0 Then
                        'if the log is enabled, 0 data can not be plotted 
                        Continue For
                    End If
                End If
                'Assign the Series name 
                SeriesName = Node_DataTable.Rows(rowIndex)(2)
                'Fetching the timestamp and data values based on the nodeID.
                msgTime = Node_DataTable.Rows(rowIndex)(0)
                msgData = CDbl(Node_DataTable.Rows(rowIndex)(3))
                Dim row As DataRow = dataTable.NewRow()
                row(0) = msgTime
                row(1) = msgData
                dataTable.Rows.Add(row)
            Next rowIndex

            ' The X axis is fixed to the chosen dates even when the data covers less. This is the
            ' same range that UpdateChartUserSettings sets.
            Chart1.PrimaryXAxis.RangeType = ChartAxisRangeType.Set
            'Adding the range to the chart1 to display the minimum and maximum dates.

            Dim MinDate As DateTime = CDate(StartDate)
            Dim MaxDate As DateTime = CDate(EndDate)

            Dim minRange As Double = MinDate.AddSeconds(0).ToOADate 'We can change values accordingly
            Dim maxRange As Double = MaxDate.AddSeconds(0).ToOADate

            Dim current As Double = (maxRange - minRange) / 10
            Chart1.PrimaryXAxis.Range = New MinMaxInfo(minRange, maxRange, current)
            Return dataTable
        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
        Return Nothing
    End Function


    'Function to show the draw tooltip and show data labels for Graph Points.
    Private Sub series_PrepareStyle(ByVal sender As Object, ByVal args As ChartPrepareStyleInfoEventArgs)
        Try
            Dim series As ChartSeries = TryCast(sender, ChartSeries)
            'Assign ChartSeries type to sender and ChartOversizedDataBindModel to model.
            Dim model As ChartOversizedDataBindModel = CType(series.SeriesModel, ChartOversizedDataBindModel)

            ' Displays the X,Y values on tooltips.
            series.PointsToolTipFormat = "{2}"

            If args IsNot Nothing Then

                ' Get X and Y values.
                Dim x As Date = CDate(model.GetXData(args.Index))
                Dim y() As Double = model.GetY(args.Index)
                Dim low As Double = y(0)

                ' Show the node, the date and the value in the tooltip
                args.Style.ToolTip = series.Text.Split("-"c)(0) & "<br/>" & GetFormattedLabelText(x) & ";<br/>" & low.ToString("F0")

            End If

            ' Handled stops the chart from applying its own tooltip format over the one set above.
            args.Handled = True
        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub

    'Function to representing the values for X Axis Labels.
    Private Function GetFormattedLabelText(ByVal dtX As Date) As String
        'Returns DateTime values for X Axis Labels.
        Dim txt As String = dtX.ToString()
        Return txt
    End Function

    'Function to order the given list of nodes based on the latest timestamp value.
    Private Function NodeOrderlist(ByVal NodeIDListCol As List(Of Integer), ByVal stDatetime As String, ByVal edDatetime As String) As List(Of Integer)

        Dim i As Integer = 0
        Dim strCombinedNodeIDs As New System.Text.StringBuilder
        For i = 0 To NodeIDListCol.Count - 1
            strCombinedNodeIDs.Append(NodeIDListCol(i))
            If (i < NodeIDListCol.Count - 1) Then
                strCombinedNodeIDs.Append(",")
            End If

        Next

        Dim ConnectionString As String = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
        Dim query As String = ""
        Dim nodeList As New List(Of Integer)

        ' For each node, this takes the row at its latest timestamp in the range and sorts those
        ' rows by their reading, highest first. The sort is by the reading, not by the time. Nodes
        ' with no reading in the range are left out of the result.
        query = "select wgrdata.dbo.Readings_Engvalue.nodeid, tmptable49.timestamp, wgrdata.dbo.Readings_Engvalue.Reading " &
            "from (SELECT NodeID, MAX([timestamp]) AS [timestamp] FROM wgrdata.dbo.Readings_Engvalue where timestamp between @StDatetime and " &
        "@EdDatetime Group BY NodeID) tmptable49 INNER join wgrdata.dbo.Readings_Engvalue ON wgrdata.dbo.Readings_Engvalue.nodeID = tmptable49.nodeid And " &
        "wgrdata.dbo.Readings_Engvalue.timestamp=tmptable49.timestamp where Readings_Engvalue.NodeID in (" & strCombinedNodeIDs.ToString & ") " &
        " order by Readings_Engvalue.Reading DESC "
        Try
            Using conn As New SqlClient.SqlConnection(ConnectionString)
                conn.Open()
                Dim cmd As New SqlClient.SqlCommand(query, conn)
                cmd.Parameters.AddWithValue("@StDatetime", stDatetime)
                cmd.Parameters.AddWithValue("@EdDatetime", edDatetime)
                Dim reader As SqlClient.SqlDataReader = cmd.ExecuteReader()
                'Check if there are any rows present and add the nodes to the list.
                If reader.HasRows Then
                    While (reader.Read)
                        ' Two rows sharing a node's latest timestamp add that node twice. AddNode
                        ' skips the repeat because its series name is already on the chart.
                        nodeList.Add(CType(reader.Item(0), Integer))
                    End While
                Else
                    ' When no node has data in the range, the input list is returned unchanged and
                    ' in its original order.
                    Return NodeIDListCol 'In case of no data nodes.
                End If
                conn.Close()
            End Using
        Catch ex As Exception
            Dim gObj As New CGlobal
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
        Return nodeList
    End Function

    ' Get total count of the table 
    Private Function GetTotalRowCount(ByVal NodeID As Integer, ByVal STDatetime As String, ByVal EndDatetime As String) As Integer
        Dim rowcnt As Integer = 0
        Dim strCombinedNodeIDs As New System.Text.StringBuilder
        Dim ConnectionString As String = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
        Dim query As String = ""
        Dim NodeIDList As New List(Of Integer)
        query = "SELECT [Data]  FROM [dbo].[Readings]  where NodeID in(" & NodeID & ") and timestamp between @STDatetime and @EndDatetime"
        Try
            Using conn As New SqlClient.SqlConnection(ConnectionString)
                conn.Open()
                Dim cmd As New SqlClient.SqlCommand(query, conn)
                cmd.Parameters.AddWithValue("@STDatetime", STDatetime)
                cmd.Parameters.AddWithValue("@EndDatetime", EndDatetime)
                Dim reader As SqlClient.SqlDataReader = cmd.ExecuteReader()
                'Check if there are any rows present and add the nodes to the list.
                If reader.HasRows Then
                    rowcnt = 0
                    While (reader.Read)
                        rowcnt = rowcnt + 1
                    End While
                Else
                    ' With no rows, the count is 0. After an error, the count reached so far is
                    ' returned.
                    Return 0
                End If
                conn.Close()
            End Using
        Catch ex As Exception
            Dim gObj As New CGlobal
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "TALVITRAWebApp", "Graph1.aspx.vb")
        End Try

        Return rowcnt
    End Function

    ' Function to fill the drop down list with the Node ID's and corresponding descriptions.
    Private Sub FillNodeList()
        Dim selectQuery As String = "" 'Database Call to get all the wgrs nodes available
        Dim NodeName As String = ""
        StartNodeID_DropDownList.Items.Clear()
        ' Other code relies on "Select" being at index 0 and on every entry having the form
        ' label-description.
        StartNodeID_DropDownList.Items.Add("Select") ' Select item will be the first item on on the drop down list.

        selectQuery = "SELECT [NodeID],[description],[NodeDetail] FROM [dbo].[Nodesettings] where (DeviceDetail='TALVITRA') or (DeviceDetail='WTR')"
        Try
            Dim Result = globalObject.GetDBSelectResult(selectQuery, "")
            Dim rowCount As Integer = 0
            'Loop to add the nodes to drop down list
            For rowCount = 0 To Result.Rows.Count - 1
                If Result.Rows(rowCount)(2).ToString.Contains("LoRa") Then
                    If Result.Rows(rowCount)(2).ToString.Contains("Mode") Then
                        NodeName = globalObject.GetLoRaNodeID_NewScheme(Result.Rows(rowCount)(0)) & "-" & Result.Rows(rowCount)(1)
                    Else
                        NodeName = globalObject.GetLoRaNodeID(Result.Rows(rowCount)(0)) & "-" & Result.Rows(rowCount)(1)
                    End If
                Else
                    NodeName = Result.Rows(rowCount)(0) & "-" & Result.Rows(rowCount)(1)
                End If
                StartNodeID_DropDownList.Items.Add(NodeName)
            Next


        Catch ex As Exception
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
    End Sub
    'Checks if the graph is already drawn on the chart
    Private Function ContainsSeries(ByVal SeriesName As String) As Integer
        Dim lstCount As Integer = 0
        For lstCount = 0 To Chart1.Series.Count - 1
            If Chart1.Series.Item(lstCount).Name = SeriesName Then
                'Series has already been added; we will skip it.
                Return lstCount
            End If
        Next
        Return -1
    End Function
    'Function to remove the graphs selected to previous version of chart
    Protected Sub Remove_Button_Click(sender As Object, e As EventArgs) Handles Remove_Button.Click
        globalObject.Log("Enter Remove_Button_Click()", "TALVITRAWebApp", ModuleName)

        ResetGraph()
        ' The series were already rebuilt during page load, so clearing them here sends an empty
        ' chart. The selected nodes stay in the text box and are drawn again on the next postback.
        Chart1.Series.Clear()
        If Chart1.Series.Count = 0 Then ' in case there are no graphs available
            Chart1.Legend.Text = ""
            Chart1.Legend.Visible = False ' remove the legend if all topics are removed
        End If
        globalObject.Log("Exit Remove_Button_Click()", "TALVITRAWebApp", ModuleName)
    End Sub

    Protected Sub Add_Button_Click(sender As Object, e As EventArgs) Handles Add_Button.Click
        UpdateGraph = True
        globalObject.Log("Enter Add_Button_Click()", "TALVITRAWebApp", ModuleName)
        globalObject.Log("Exit Add_Button_Click()", "TALVITRAWebApp", ModuleName)
    End Sub

    Private Sub ClearAllGraph()
        Dim i As Integer
        For i = 0 To Chart1.Series.Count - 1 ' Clear all the Graph Series
            ' The For bound is taken once at the start, so removing index 0 Count times empties
            ' the collection.
            Chart1.Series.RemoveAt(0)
        Next
    End Sub

    Protected Sub AutoScale_CheckBox_CheckedChanged(sender As Object, e As EventArgs) Handles AutoScale_CheckBox.CheckedChanged
        globalObject.Log("Enter AutoScale_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)
        If AutoScale_CheckBox.Checked Then
            Max_TextBox.Enabled = False
            Min_TextBox.Enabled = False
        Else
            Max_TextBox.Enabled = True
            Min_TextBox.Enabled = True
        End If
        ' Page_Load has already run with the new Checked value. The second run re-queries the data
        ' and redraws the series.
        UpdateGraph = True
        Page_Load(sender, e)
        globalObject.Log("Exit AutoScale_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)
    End Sub
    'Checkbox to check or clear all the nodes present in the Node drop down list
    Protected Sub AllNodes_CheckBox_CheckedChanged(sender As Object, e As EventArgs) Handles AllNodes_CheckBox.CheckedChanged
        globalObject.Log("Enter AllNodes_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)
        If AllNodes_CheckBox.Checked Then
            SelectedNodeID_TextBox.Text = ""
            Dim strAllNodeNames As String = ""
            ' Index 0 is the "Select" entry, so node entries start at 1. With no nodes loaded,
            ' the list stays empty.
            If StartNodeID_DropDownList.Items.Count > 1 Then strAllNodeNames = StartNodeID_DropDownList.Items(1).Text.Split("-"c)(0)
            Dim index As Integer = 2
            For index = 2 To StartNodeID_DropDownList.Items.Count - 1
                ' Only the label before the first "-" of each entry is kept, giving a comma list
                ' such as "1,2,7".
                strAllNodeNames = strAllNodeNames & "," & StartNodeID_DropDownList.Items(index).Text.Split("-"c)(0)
            Next
            SelectedNodeID_TextBox.Text = strAllNodeNames
        Else
            SelectedNodeID_TextBox.Text = ""
        End If
        globalObject.Log("Exit AllNodes_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)
    End Sub

    Protected Sub ResetZoom_Button_Click(sender As Object, e As EventArgs) Handles ResetZoom_Button.Click
        UpdateGraph = True
        ' A zoom factor of 1 shows the whole axis range again.
        Chart1.ZoomOutIncrement = 1
        Chart1.PrimaryXAxis.ZoomFactor = 1
        Chart1.PrimaryYAxis.ZoomFactor = 1
        Page_Load(sender, e)
    End Sub

    Private Sub ResetGraph()
        UpdateGraph = True
        Chart1.ZoomOutIncrement = 1
        Chart1.PrimaryXAxis.ZoomFactor = 1
        Chart1.PrimaryYAxis.ZoomFactor = 1
    End Sub

    Protected Sub AddNode_Button_Click(sender As Object, e As EventArgs) Handles AddNode_Button.Click
        If SelectedNodeID_TextBox.Text <> "" Then
            ' This path appends without checking for a repeat. A repeated node is skipped when the
            ' series are drawn.
            SelectedNodeID_TextBox.Text = SelectedNodeID_TextBox.Text & "," & StartNodeID_DropDownList.Text.Split("-"c)(0)
        Else
            SelectedNodeID_TextBox.Text = StartNodeID_DropDownList.Text.Split("-"c)(0)
        End If
    End Sub
    'Show tooltip checkbox
    Protected Sub Tooltip_CheckBox_CheckedChanged(sender As Object, e As EventArgs) Handles Tooltip_CheckBox.CheckedChanged
        globalObject.Log("Enter Tooltip_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)
        globalObject.Log("Exit Tooltip_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)
    End Sub

    Protected Sub YAXISZOOM_CheckBox_CheckedChanged(sender As Object, e As EventArgs) Handles YAXISZOOM_CheckBox.CheckedChanged
        globalObject.Log("Enter YAXISZOOM_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)
        globalObject.Log("Exit YAXISZOOM_CheckBox_CheckedChanged()", "TALVITRAWebApp", ModuleName)
    End Sub

    Protected Sub Page_LoadComplete(sender As Object, e As EventArgs) Handles Me.LoadComplete
        globalObject.Log("Enter Page_LoadComplete()", "TALVITRAWebApp", ModuleName)
    End Sub


    'Logic for the time selection buttons 
    Protected Sub Menu1_MenuItemClick(ByVal sender As Object, ByVal e As MenuEventArgs) Handles Menu1.MenuItemClick
        Try
            UpdateGraph = True

            Dim minDT As DateTime
            Dim maxDT As DateTime
            Dim etime As String
            Dim Datalang As String
            Dim timeDuration As Integer = 0
            If e.Item.Text <> "" Then
                ' The menu item text is the number of days, and an empty text counts as 0.
                timeDuration = CInt(e.Item.Text)
            End If
            Datalang = If(Request.UserLanguages Is Nothing, "", Request.UserLanguages(0))
            Dim start As String = StartDT_Text.Text
            etime = EndDT_Text.Text
            If Datalang.Contains("-") Then
                minDT = DateTime.Parse(start, New CultureInfo(Datalang))
            Else
                minDT = DateTime.Parse(start)
            End If
            Dim StartDate As String = minDT.ToString(New CultureInfo("en-US"))
            If Datalang.Contains("-") Then
                maxDT = DateTime.Parse(etime, New CultureInfo(Datalang))
            Else
                maxDT = DateTime.Parse(etime)
            End If

            ' CDate of a midnight value turns back into a date with no time part, written in the
            ' current culture. A menu value of 7 sets the start 7 days before the end date.
            StartDT_Text.Text = CDate(maxDT.AddDays(-timeDuration))

            ' The check uses the start just written by the line above.
            If maxDT.AddDays(-timeDuration).CompareTo(maxDT) = 1 Then
                UpdateGraph = False
            End If

            Page_Load(sender, e)

        Catch ex As Exception
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try


    End Sub

    Protected Sub Chart1_ChartFormatAxisLabel(sender As Object, e As ChartFormatAxisLabelEventArgs) Handles Chart1.ChartFormatAxisLabel
        ' Custom format for the X axis labeles
        If e.AxisOrientation = ChartOrientation.Horizontal Then
            ' With no series there is no model to read, so the chart keeps its default label.
            If Chart1.Series.Count = 0 Then
                Exit Sub
            End If
            Dim TotalGraphs As Integer = Chart1.Series.Count
            Dim lstCount As Integer
            Dim indx As Integer
            Dim maxRow As Integer = 0
            Dim maxGraphIndex As Integer = 0
            For lstCount = 0 To TotalGraphs - 1 ' Loop to Get the maximum number of graph points.
                If Chart1.Series(lstCount).Points.Count > maxRow Then
                    maxRow = Chart1.Series(lstCount).Points.Count
                    maxGraphIndex = lstCount
                End If
            Next
            Dim model As ChartOversizedDataBindModel = TryCast(Chart1.Series(maxGraphIndex).SeriesModel, ChartOversizedDataBindModel)
            If model Is Nothing Then
                Exit Sub
            End If

            ' Get formatted date from ChartOversizedDataBindModel model 
            indx = CInt(Fix(e.Value))

            Dim dtFromValue As Date = Date.FromOADate(e.Value)

            ' A value below the point count of the longest series is read as a point index. Any
            ' other value is read as an OLE Automation date, where the fraction is the time of day
            ' and .5 is noon.
            If indx < model.Count Then
                ' Set formatted value for label
                Dim dtX As Date = CDate(model.GetXData(CInt(Fix(e.Value))))
                e.Label = GetFormattedLabelText(dtX)
            Else
                ' In general case set value from axis
                e.Label = GetFormattedLabelText(dtFromValue)
            End If

            e.Handled = True
        End If
    End Sub

    Protected Sub StartNodeID_DropDownList_SelectedIndexChanged(sender As Object, e As EventArgs) Handles StartNodeID_DropDownList.SelectedIndexChanged
        ' "Select" is the placeholder entry and adds nothing.
        If StartNodeID_DropDownList.Text = "Select" Then
            Exit Sub
        End If
        If SelectedNodeID_TextBox.Text <> "" Then
            Dim NodeIDList As List(Of String)

            If SelectedNodeID_TextBox.Text.Contains(",") Then
                NodeIDList = New List(Of String)(SelectedNodeID_TextBox.Text.Split(","c))
                ' The new label is added only if it is not already an exact entry in the comma
                ' list.
                If (NodeIDList.IndexOf(StartNodeID_DropDownList.Text.Split("-"c)(0)) < 0) Then
                    SelectedNodeID_TextBox.Text = SelectedNodeID_TextBox.Text & "," & StartNodeID_DropDownList.Text.Split("-"c)(0)
                End If
            Else
                If SelectedNodeID_TextBox.Text <> StartNodeID_DropDownList.Text.Split("-"c)(0) Then
                    SelectedNodeID_TextBox.Text = SelectedNodeID_TextBox.Text & "," & StartNodeID_DropDownList.Text.Split("-"c)(0)
                End If
            End If
        Else
            SelectedNodeID_TextBox.Text = StartNodeID_DropDownList.Text.Split("-"c)(0)
        End If
    End Sub

    Protected Sub StartDT_Text_TextChanged(sender As Object, e As EventArgs) Handles StartDT_Text.TextChanged
        For Each childMenu As MenuItem In Menu1.Items
            Try : childMenu.Selected = False : Catch ex As NullReferenceException : End Try  ' Deselect the time selection menu items (Mono's Menu throws once it has cleared the selected item)
        Next
    End Sub

    'Set the globalization culture according to the browser language
    Protected Overrides Sub InitializeCulture()
        MyBase.InitializeCulture()
        'Fetching browser language from user profile.
        Dim Datalang As String = If(Request.UserLanguages Is Nothing, "", Request.UserLanguages(0))
        If Datalang <> "" Then
            globalObject.SetCulture(Datalang, Datalang)
        End If
    End Sub

    Protected Sub StartCalendar_SelectionChanged(sender As Object, e As EventArgs) Handles StartCalendar.SelectionChanged
        ' The date is written in the short date form of the current culture, set from the browser.
        StartDT_Text.Text = StartCalendar.SelectedDate.ToShortDateString()
        StartCalendar.Visible = False
    End Sub

    Protected Sub StartCalendarImageBtn_Click(sender As Object, e As EventArgs)
        If StartCalendar.Visible Then
            StartCalendar.Visible = False
        Else
            StartCalendar.Visible = True
        End If
    End Sub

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
