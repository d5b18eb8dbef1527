' Shows the latest node readings in a Syncfusion grouping grid, colours each row by status, drives
' an alarm button and exports the rows as tab-separated text. Page_Load first lets FindDeviceList
' send the user to another device page. It then loads NodeList and two registry settings, fills
' ServerNodeDetails through GetDuplicateData and colours the alarm button. Grid layout is set only
' on the first load. The grid calls QueryCellStyleInfo for each cell, and it uses NodeList
' (through GetNodeIDDelta), the registry settings and CGlobal helpers to choose each row's status,
' colour and display values. Export_Button_Click rebinds from wgrdata and writes the rows with the
' same LoRa conversions.
Option Explicit On

Imports System.Data.SqlClient
Imports System.Web
Imports System.DBNull
Imports Microsoft.Win32
Imports System.Text
Imports Syncfusion.Windows.Forms.Grid
Imports Syncfusion.Grouping
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class Default_TALVITRA
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Shared helper for logging, node and device lookups from the database, and LoRa ID and value
    ''' conversions; every method here calls it.
    ''' </summary>
    Dim globalObject As CGlobal = New CGlobal
    Dim myLabel As New Label
    Dim EnableVerify As Boolean = False
    ''' <summary>
    ''' Filled by GetDuplicateData and read by IsDuplicate: the key is a node ID; the value is 1
    ''' when the node returned one distinct non-zero reading row and 2 when it returned two.
    ''' </summary>
    Dim ServerNodeDetails As New SortedDictionary(Of Integer, Integer)
    ''' <summary>
    ''' Loaded from the database on every Page_Load. While it is Nothing, GetNodeIDDelta and
    ''' IsVerifyEnabled throw inside their Try, log, and return 0 or False.
    ''' </summary>
    Dim NodeList() As CGlobal.NodeInfo
    Const ModuleName As String = "Default_TALVITRA.aspx.vb"
    ''' <summary>
    ''' Recomputed for each record cell as sample rate times NodeSampleIntervalCount, in seconds; a
    ''' value of 0 turns off the Inactive test.
    ''' </summary>
    Dim POT As Integer = Nothing
    ''' <summary>
    ''' Number of sample periods a node may miss before it shows as Inactive; 4 unless the registry
    ''' value overrides it.
    ''' </summary>
    Dim NodeSampleIntervalCount As Integer = 4
    ''' <summary>
    ''' Stays 0 unless the registry sets it; a battery status at or below it counts as low, both in
    ''' the alarm query and in the grid rows.
    ''' </summary>
    Dim BatteryVoltageTripLimit As Integer = Nothing
    Dim ConnectionString As String = System.Configuration.ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString


    Public Structure NodeDetails
        Dim NodeID As Integer
        Dim DataCount As Integer 'number of samples read in past N intervals
        Dim Reading As Decimal
    End Structure


    ''' <summary>
    ''' Event executed after page loads.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim ConnString As String = ""
        Dim returnValue As Integer = 0
        globalObject.Log("Enter Page_Load()", "TALVITRAWebApp", ModuleName)
        ' Response.Redirect in FindDeviceList ends the response with a ThreadAbortException. Each
        ' Catch on the way logs it and the runtime rethrows it, so none of the remaining steps run
        ' after a redirect.
        Try
            'find current device view type
            FindDeviceList()
            ' NodeList must be set before the grid binds, because the cell style handler reads
            ' precision and device type from it.
            NodeList = globalObject.GetNodeInfoListFromDB()

            Dim UserRegKey As RegistryKey
            ' The key is opened read-only. If it is missing, OpenSubKey returns Nothing, the next
            ' GetValue throws, and the Catch skips the duplicate query, the alarm update and the
            ' first-load grid setup.
            UserRegKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Cypress", False)
            NodeList = globalObject.GetNodeInfoListFromDB()
            ' GetValue returns Nothing for a missing value, and VB compares Nothing as equal to
            ' "", so the default of 4 stays. A non-numeric value makes CInt throw into the Catch.
            If UserRegKey.GetValue("NodeSampleIntervalCount") <> "" Then
                NodeSampleIntervalCount = CInt(UserRegKey.GetValue("NodeSampleIntervalCount"))
            End If
            If (UserRegKey.GetValue("Low_Batt_Voltage_Trip_Limit") <> "") Then
                BatteryVoltageTripLimit = CInt(UserRegKey.GetValue("Low_Batt_Voltage_Trip_Limit"))
            End If
            UserRegKey.Close()

            ' ServerNodeDetails is built before anything reads it. The alarm button is refreshed
            ' on every request, postbacks included.
            GetDuplicateData()
            UpdateAlarmStatus()
            If (Page.IsPostBack = False) Then
                LoadDefault()
            End If
        Catch ex As Exception
            globalObject.Log("Page_Load() Error;" + ex.Message, "TALVITRAWebApp", ModuleName)

        End Try
    End Sub
    ''' <summary>
    ''' Colours Button1 red when any TALVITRA node's last battery status is at or below the trip
    ''' limit, or when ExcursionDetect yields "TRUE"; otherwise it is lime. Both queries run on one
    ''' connection that the Using block closes.
    ''' </summary>
    Private Sub UpdateAlarmStatus()
        Dim SqlSelect As String = ""
        Try
            Using conn As SqlConnection = New SqlConnection(ConnectionString)
                conn.Open()

                ' Only nodes whose Nodesettings DeviceDetail is 'TALVITRA' count. Example: with a
                ' limit of 20, battery values 35 and 18 give '' and 'TRUE', and the descending
                ' sort returns 'TRUE' first.
                SqlSelect = "SELECT   CASE WHEN (dbo.LastReadings.BatteryStatus <=@BatteryVoltageTripLimit) THEN 'TRUE' ELSE '' END AS BatteryExcursion from LastReadings where dbo.LastReadings.NodeID in (Select NodeID from Nodesettings where DeviceDetail='TALVITRA') ORDER BY BatteryExcursion DESC"
                Dim cmd0 As New SqlCommand(SqlSelect, conn)
                cmd0.Parameters.AddWithValue("@BatteryVoltageTripLimit", BatteryVoltageTripLimit)
                ' ExecuteScalar reads the first column of the first row only: the order puts a
                ' low battery of any node first. With no rows it returns Nothing, which falls to
                ' the Else branch.
                If cmd0.ExecuteScalar = "TRUE" Then
                    globalObject.Log("BatteryExcursionDetect = TRUE", "TALVITRAWebApp", ModuleName)
                    Button1.BackColor = Drawing.Color.Red
                    Button1.Text = "Alarm Status"
                    Button1.ToolTip = "Lower Battery"

                Else
                    globalObject.Log("BatteryExcursionDetect = FALSE", "TALVITRAWebApp", ModuleName)
                    Button1.BackColor = Drawing.Color.Lime
                    Button1.Text = "Alarm Status"
                End If

                ' Only the first column of the first row is compared with "TRUE". An empty table
                ' returns Nothing, which counts as no excursion.
                SqlSelect = "SELECT * FROM ExcursionDetect"
                Dim cmd As New SqlCommand(SqlSelect, conn)

                ' An excursion turns the button red too. Without one, a red set for a low
                ' battery above stays.
                If cmd.ExecuteScalar = "TRUE" OrElse Button1.BackColor = Drawing.Color.Red Then

                    Button1.BackColor = Drawing.Color.Red
                    Button1.Text = "Alarm Status"
                Else

                    Button1.BackColor = Drawing.Color.Lime
                    Button1.Text = "Alarm Status"
                End If
                conn.Close()
            End Using
        Catch ex As Exception
            globalObject.Log("Page_Load() Error;" + ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
    End Sub

    ''' <summary>
    ''' This handles the initial page data 
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub LoadDefault()

        ' Timestamp cells show two-digit month and day, a four-digit year and a 24-hour time with
        ' seconds.
        GridGroupingControl_TALVITRA.TableDescriptor.Columns.GetColumnDescriptor("Timestamp").Appearance.AnyCell.Format = "MM/dd/yyyy HH:mm:ss"
        GridGroupingControl_TALVITRA.Appearance.AnyCell.WrapText = False

        ' Disable Paging
        GridGroupingControl_TALVITRA.PageSize = -1
        ' Starts on the first page, which holds every row once PageSize is -1.
        GridGroupingControl_TALVITRA.CurrentPage = 0

        ' Turn on UI column resizing
        GridGroupingControl_TALVITRA.TableDescriptor.AllowColumnResize = True

    End Sub

    ''' <summary>
    ''' This updates the datagrid
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub Update()
        ' Fetches rows straight from the wgrdata data source so that Export_Button_Click can read
        ' them at once. The export expects a DataView; any other result leaves TryCast with
        ' Nothing and sends the export to its Catch.
        GridGroupingControl_TALVITRA.DataSource = wgrdata.Select(DataSourceSelectArguments.Empty)
        GridGroupingControl_TALVITRA.DataBind()
    End Sub

    ''' <summary>
    ''' Gets the int difference between the MaxValue And  MinValue
    ''' </summary>
    ''' <param name="NodeID"></param>
    ''' <param name="Precision"></param>
    ''' <param name="NodeDetail"></param>
    ''' <returns>
    ''' Returns the difference between the Max and Min Node value
    ''' </returns>
    ''' <remarks></remarks>
    Private Function GetNodeIDDelta(ByVal NodeID As Integer, ByRef Precision As Integer, ByRef NodeDetail As String) As Integer
        ' Searches NodeList in order. On the first ID match it fills Precision and NodeDetail
        ' ByRef and returns MaxValue minus MinValue through CInt, which rounds half to even (a
        ' range of 99.5 gives 100). With no match, the ByRef arguments keep the caller's values
        ' and 0 is returned.
        Try
            Dim Index As Integer = 0
            For Index = 0 To NodeList.Length - 1
                If NodeID = NodeList(Index).NodeID Then
                    Precision = NodeList(Index).Precision
                    NodeDetail = NodeList(Index).NodeDetail
                    Return CInt(NodeList(Index).MaxValue - NodeList(Index).MinValue)
                End If
            Next

        Catch ex As Exception
            globalObject.Log("GetNodeIDDelta() Error;" + ex.Message, "TALVITRAWebApp", ModuleName)

        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Check if node is VIP has EneableVerify=True
    ''' </summary>
    ''' <param name="NodeID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function IsVerifyEnabled(ByVal NodeID As Integer) As Boolean
        ' Returns True only when a node with this ID has NodeConfigDetail containing the exact,
        ' case-sensitive text "EnableVerify=True"; otherwise it returns False.
        Try
            Dim Index As Integer = 0
            For Index = 0 To NodeList.Length - 1
                If NodeID = NodeList(Index).NodeID AndAlso (NodeList(Index).NodeConfigDetail <> "" And NodeList(Index).NodeConfigDetail.Contains("EnableVerify=True")) Then
                    Return True
                End If
            Next
        Catch ex As Exception
            globalObject.Log("IsVerifyEnabled() Error;" + ex.Message, "TALVITRAWebApp", ModuleName)

        End Try
        Return False 'no record found
    End Function

    ''' <summary>
    ''' Check if node is VIP has a duplicate/stuck value
    ''' </summary>
    ''' <param name="NodeID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function IsDuplicate(ByVal NodeID As Integer) As Boolean
        ' The loop body returns on its first pass, so the result depends only on the key. Value 1
        ' (one distinct reading in the window) gives True; value 2 or no key gives False. An empty
        ' dictionary skips the loop and gives False.
        For Node As Integer = 0 To ServerNodeDetails.Count - 1 'count from the sort dictionary
            If Not ServerNodeDetails.ContainsKey(NodeID) Then 'if the NodeID key not found then no record, else check if it is less than 2
                Return False 'no record found
            Else
                If ServerNodeDetails.Item(NodeID) < 2 Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Executes the Select query for duplicate/stuck data detection
    ''' </summary>
    ''' <remarks></remarks>
    Private Function GetDuplicateData() As Boolean
        ' The window covers the 48 hours up to the request. Both bounds are kept as strings in the
        ' server culture's date format, so they reach SQL Server as text parameters that it
        ' converts for the BETWEEN test.
        Dim daysBackNow As String = Now.AddDays(-2)
        Dim todayNow As String = Now

        Try
            Dim NodeIDList As List(Of Integer) = globalObject.GetNodeIDListFromDB()
            Dim sbDuplicate As New StringBuilder()
            Dim cmd As SqlCommand
            Dim j As Integer = 0
            Dim conn As New SqlConnection(ConnectionString)
            For i = 0 To NodeIDList.Count - 1

                ' Each node gets its own SELECT with its own @nodeIDi parameter, joined by UNION
                ' ALL; three nodes give @nodeID0 to @nodeID2. Grouping by Reading with TOP(2)
                ' returns at most two distinct non-zero readings per node, which is enough to tell
                ' one value from several. An empty node list leaves empty command text, and
                ' ExecuteReader throws into the Catch.
                sbDuplicate.Append("select distinct TOP(2) count(*) datacount , nodeid, Reading from dbo.Readings_EngValue where  timestamp between @daysBackNow and @todayNow and nodeID=@nodeID" & i & " and Reading<>'0.0' group by Nodeid,Reading ")
                If (i < (NodeIDList.Count - 1)) Then
                    sbDuplicate.Append(" union all ")
                End If
            Next
            conn.Open()
            cmd = New SqlCommand(sbDuplicate.ToString, conn)
            cmd.Parameters.AddWithValue("@daysBackNow", daysBackNow)
            cmd.Parameters.AddWithValue("@todayNow", todayNow)
            For i = 0 To NodeIDList.Count - 1
                cmd.Parameters.AddWithValue("@nodeID" & i, NodeIDList(i))
            Next
            Dim rd As SqlDataReader = cmd.ExecuteReader
            j = 0
            While (rd.Read)
                ' Column 1 is nodeid. The first row for a node stores 1 and a second row sets it
                ' to 2; e.g. readings 21.5 and 21.7 give 2, while a constant 21.5 leaves 1.
                If (ServerNodeDetails.ContainsKey(CInt(rd(1)))) Then
                    ServerNodeDetails.Item(CInt(rd(1))) = 2
                Else
                    ServerNodeDetails.Add(CInt(rd(1)), 1)
                End If
            End While
            conn.Close()
        Catch ex As Exception
            globalObject.Log("GetDuplicateData() Error;" + ex.Message, "TALVITRAWebApp", ModuleName)
        End Try


    End Function
    ''' <summary>
    ''' Event executed when page is fully loaded
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Sub Page_LoadComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LoadComplete
        globalObject.Log("Enter Page_LoadComplete()", "TALVITRAWebApp", ModuleName)

    End Sub

    ''' <summary>
    ''' Writes the data rows as tab-separated text. The last column is left out of the output, but
    ''' its text decides which LoRa and humidity conversions apply to each row.
    ''' </summary>
    Protected Sub Export_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Export_Button.Click
        globalObject.Log("Enter Export_Button_Click()", "TALVITRAWebApp", ModuleName)
        Try
            ' Rebinds from the data source, so the file holds the rows as they are in the database
            ' when the button is clicked, not the rows rendered earlier.
            Update()
            Dim temp As DataView
            temp = TryCast(GridGroupingControl_TALVITRA.DataSource, DataView)
            Dim dt As DataTable
            dt = temp.ToTable()
            Dim context As HttpContext = HttpContext.Current
            ' Discards page output already buffered, so the download holds only the table.
            context.Response.Clear()
            Dim columnCount As Integer
            columnCount = dt.Columns.Count
            ' Header row: each column name except the last, followed by a tab, so every line ends
            ' with a trailing tab.
            For i As Integer = 0 To columnCount - 2 'Remove Status column
                context.Response.Write(dt.Columns(i).ToString & vbTab)
            Next

            context.Response.Write(Environment.NewLine)
            For Each row As DataRow In dt.Rows
                For c As Integer = 0 To columnCount - 2 'Remove Status column
                    ' The conversions rely on fixed positions: 1 is the node ID, 3 the reading, 4
                    ' the units, 8 the UCL, 9 the LCL and 12 a text that may read "Null
                    ' Timestamp". For c = 8 the unit is read from c - 4, and for c = 9 from c - 5,
                    ' both column 4.
                    If c = 1 AndAlso row(columnCount - 1).ToString.Contains("LoRa") Then 'Normalize nodeid for LoRa nodes
                        'End node ID with "-01" when enddevice has Mode set, but BMS has Mode not set
                        If row(columnCount - 1).ToString.Contains("Mode") Then
                            context.Response.Write(globalObject.GetLoRaNodeID_NewScheme(CInt(row(c))) & vbTab)
                        Else
                            context.Response.Write(globalObject.GetLoRaNodeID(CInt(row(c))) & vbTab)
                        End If
                    ElseIf c = 3 AndAlso row(c) IsNot DBNull.Value AndAlso row(columnCount - 1).ToString.Contains("LoRa") AndAlso row(columnCount - 1).ToString.Contains("Humidity") Then 'Normalize Readings for LoRa Humidity nodes
                        ' The second argument is True when column 4 holds "C" or "°C"; the helper
                        ' gets the raw decimal reading.
                        context.Response.Write(globalObject.GetLoRaHumidityTempValue(CDec(row(c)), (row(c + 1) = "C" Or row(c + 1) = "°C")) & vbTab)
                    ElseIf c = 8 AndAlso row(c) IsNot DBNull.Value AndAlso row(columnCount - 1).ToString.Contains("LoRa") AndAlso row(columnCount - 1).ToString.Contains("Humidity") Then 'Normalize UCL for LoRa Humidity nodes
                        context.Response.Write(globalObject.GetLoRaHumidityTempLimit(CDec(row(c)), (row(c - 4) = "C" Or row(c - 4) = "°C")) & vbTab)
                    ElseIf c = 9 AndAlso row(c) IsNot DBNull.Value AndAlso row(columnCount - 1).ToString.Contains("LoRa") AndAlso row(columnCount - 1).ToString.Contains("Humidity") Then 'Normalize LCL for LoRa Humidity nodes
                        context.Response.Write(globalObject.GetLoRaHumidityTempLimit(CDec(row(c)), (row(c - 5) = "C" Or row(c - 5) = "°C")) & vbTab)
                    ElseIf c = 12 AndAlso row(c) IsNot DBNull.Value AndAlso row(c).Contains("Null Timestamp") Then
                        context.Response.Write("No Data" & vbTab)
                    Else
                        ' All other values are written as text with semicolons removed; DBNull
                        ' becomes an empty field.
                        context.Response.Write(row(c).ToString().Replace(";", String.Empty) + vbTab)
                    End If
                Next
                context.Response.Write(Environment.NewLine)
            Next
            ' Headers are set after the body is written. This works because the response is still
            ' buffered; Flush comes only after them.
            context.Response.ContentType = "text/csv"
            context.Response.AppendHeader("Content-Disposition", "attachment; filename=TALVITRAReadings.xls")
            ' The request ends without Response.End: on Mono its ThreadAbortException, caught below,
            ' stayed pending and aborted a later request. The rest of the page is suppressed.
            context.Response.Flush() : context.Response.SuppressContent = True
            context.ApplicationInstance.CompleteRequest()
        Catch ex As Exception
            ' Export failures go to both the event log and the application log, and the page then
            ' renders normally.
            globalObject.WriteToEventLog(ex.Message, EventLogEntryType.Error)
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
        globalObject.Log("Exit Export_Button_Click()", "TALVITRAWebApp", ModuleName)
    End Sub

    ''' <summary>
    ''' Chooses the page for the configured device. An empty or Nothing device list goes to
    ''' Admin.aspx. A list of exactly two ';'-separated tokens whose second token is WSTM, WFM or
    ''' WBM goes to that device's page; e.g. "A;WFM" opens Default_Freezer.aspx. Any other list
    ''' stays on this page.
    ''' </summary>
    Private Sub FindDeviceList()

        globalObject.Log("enter GetDeviceList()", "TALVITRAWebApp", ModuleName)
        Dim deviceList As String = globalObject.GetDeviceList()
        If deviceList = "" Then
            Response.Redirect("Admin.aspx")
        End If

        Try
            Dim token() As String = deviceList.Split(Chr(Asc(";")))
            If token.Length = 0 Then
                Exit Sub
            End If
            If (token.Length = 2) Then
                If token(1) = "WSTM" Then
                    Response.Redirect("Default_ST.aspx")
                ElseIf token(1) = "WFM" Then
                    Response.Redirect("Default_Freezer.aspx")
                ElseIf token(1) = "WBM" Then
                    Response.Redirect("Default_UPS.aspx")
                End If
            End If
        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
        globalObject.Log("exit GetDeviceList()", "TALVITRAWebApp", ModuleName)
    End Sub

    ''' <summary>
    ''' Called by the grid for each cell it draws. Header cells are centred. For record cells the
    ''' whole row's status, colour and display values are worked out again from the record, so every
    ''' cell in a row gets the same background, while only the Status, NodeID, Reading, LCL and UCL
    ''' cells get new values.
    ''' </summary>
    Protected Sub GridGroupingControl_TALVITRA_QueryCellStyleInfo(ByVal sender As Object, ByVal e As Syncfusion.Web.UI.WebControls.Grid.Grouping.GridTableCellStyleInfoEventArgs) Handles GridGroupingControl_TALVITRA.QueryCellStyleInfo
        If e.TableCellIdentity.TableCellType = Syncfusion.Web.UI.WebControls.Grid.Grouping.GridTableCellType.ColumnHeaderCell Then
            ' Center align column headers
            e.Style.HorizontalAlignment = Syncfusion.Windows.Forms.Grid.GridHorizontalAlignment.Center
            ' The type test below excludes header cells, so they skip the record logic.
            e.Handled = True
        End If

        Dim nodeInaactive As Boolean = False
        Dim nodeSampleRate As Integer = 0
        Dim deviceStatus As String = ""
        If e.TableCellIdentity.TableCellType = Syncfusion.Web.UI.WebControls.Grid.Grouping.GridTableCellType.RecordFieldCell OrElse e.TableCellIdentity.TableCellType = Syncfusion.Web.UI.WebControls.Grid.Grouping.GridTableCellType.AlternateRecordFieldCell Then


            Dim rcd As Record = e.TableCellIdentity.DisplayElement.ParentRecord
            Dim nodeId As String = rcd.GetValue("NodeID").ToString()
            Dim detail As String = CStr(rcd.GetValue("NodeDetail"))
            Dim nodeLowMaxPressureAlarm As String = String.Empty
            Dim lowPressureAlarmLimit As String = String.Empty
            ' If nodeSampleRate stays 0, POT is 0 and the Inactive test below is skipped.
            globalObject.GetNodeSampleRate(CInt(nodeId), nodeSampleRate)
            ' -1 means no battery value. A blank BatteryStatus keeps it, and the low battery check
            ' is then skipped.
            Dim tempBatteryValue As Integer = -1


            If rcd.GetValue("BatteryStatus").ToString <> "" Then
                tempBatteryValue = CInt(rcd.GetValue("BatteryStatus"))
            End If


            ' Example: a sample rate of 300 and the default count of 4 give 1200 seconds, so a
            ' latest reading older than 20 minutes marks the node Inactive.
            POT = nodeSampleRate * NodeSampleIntervalCount 'seconds
            If POT <> 0 Then
                Dim dtValue As DateTime = DateTime.Now
                dtValue = DateTime.Now.AddSeconds(-POT)
                Dim dateValue As DateTime
                ' A blank timestamp leaves dateValue at DateTime.MinValue, which is earlier than
                ' the cutoff and so sets nodeInaactive. The No Data branch below is tested first,
                ' so such rows still show No Data.
                If (rcd.GetValue("Timestamp").ToString <> "") Then
                    dateValue = CDate(rcd.GetValue("Timestamp").ToString)
                End If
                ' A reading stamped exactly at the cutoff also counts as inactive.
                If DateTime.Compare(dateValue, dtValue) <= 0 Then
                    nodeInaactive = True
                End If
            End If

            Dim errorValue As String = ""
            If rcd.GetValue("Error_val").ToString <> "" Then
                errorValue = rcd.GetValue("Error_val").ToString
            End If

            ' The branches set precedence: No Data, Inactive, Error, below LCL, above UCL, LoRa
            ' humidity limits, low battery, then OK. Only the first match colours the row; a LoRa
            ' humidity node within its limits goes on to the low battery check.
            If rcd.GetValue("Timestamp").ToString = "" Then
                deviceStatus = "No Data" 'vip node with no data row present
                e.Style.BackColor = System.Drawing.Color.LightGray
                If e.TableCellIdentity.Column.Name = "Status" Then
                    e.Style.CellValue = deviceStatus
                End If
            ElseIf nodeInaactive = True Then
                deviceStatus = "Inactive" 'no reading within the node's sample intervals
                e.Style.BackColor = System.Drawing.Color.LightBlue
                If e.TableCellIdentity.Column.Name = "Status" Then
                    e.Style.CellValue = deviceStatus
                End If
            ElseIf rcd.GetValue("Errors").ToString = "ERROR" Then 'error check
                ' Example: Error_val "E5" gives "Error-E5"; an empty Error_val gives "Error-".
                deviceStatus = "Error" + "-" + errorValue
                e.Style.BackColor = System.Drawing.Color.LightPink
                If e.TableCellIdentity.Column.Name = "Status" Then
                    e.Style.CellValue = deviceStatus
                End If
            ElseIf rcd.GetValue("Below_LCL").ToString = "TRUE" Then 'below lower control limit check
                deviceStatus = "Lower Ctl Limit"
                e.Style.BackColor = System.Drawing.Color.PeachPuff
                If e.TableCellIdentity.Column.Name = "Status" Then
                    e.Style.CellValue = deviceStatus
                End If
            ElseIf rcd.GetValue("Above_UCL").ToString = "TRUE" Then 'above upper control limit check
                deviceStatus = "Upper Ctl Limit"
                e.Style.BackColor = System.Drawing.Color.PeachPuff
                If e.TableCellIdentity.Column.Name = "Status" Then
                    e.Style.CellValue = deviceStatus
                End If
            ElseIf detail.Contains("LoRa") AndAlso detail.Contains("Humidity") Then 'LoRa Humidity check
                ' Reading and UCL go through both the humidity and the temperature conversions;
                ' either converted reading above its converted limit gives Upper Ctl Limit. The
                ' lower test runs after this one, so when both hold, Lower Ctl Limit wins.
                If globalObject.GetLoRaHumidityValue(CDec(rcd.GetValue("Reading"))) > globalObject.GetLoRaHumidityValue(CDec(rcd.GetValue("UCL"))) OrElse _
                     globalObject.GetLoRaTempValue(CDec(rcd.GetValue("Reading")), rcd.GetValue("Units") = "C" Or rcd.GetValue("Units") = "°C") > globalObject.GetLoRaTempLimit(CDec(rcd.GetValue("UCL")), rcd.GetValue("Units") = "C" Or rcd.GetValue("Units") = "°C") Then
                    deviceStatus = "Upper Ctl Limit"
                    e.Style.BackColor = System.Drawing.Color.PeachPuff
                    If e.TableCellIdentity.Column.Name = "Status" Then
                        e.Style.CellValue = deviceStatus
                    End If
                End If
                If globalObject.GetLoRaHumidityValue(CDec(rcd.GetValue("Reading"))) < globalObject.GetLoRaHumidityValue(CDec(rcd.GetValue("LCL"))) OrElse _
                     globalObject.GetLoRaTempValue(CDec(rcd.GetValue("Reading")), rcd.GetValue("Units") = "C" Or rcd.GetValue("Units") = "°C") < globalObject.GetLoRaTempLimit(CDec(rcd.GetValue("LCL")), rcd.GetValue("Units") = "C" Or rcd.GetValue("Units") = "°C") Then
                    deviceStatus = "Lower Ctl Limit"
                    e.Style.BackColor = System.Drawing.Color.PeachPuff
                    If e.TableCellIdentity.Column.Name = "Status" Then
                        e.Style.CellValue = deviceStatus
                    End If
                End If
            End If
            ' The empty branch keeps any status already chosen. Example: with no other condition,
            ' a trip limit of 20 and a battery value of 15 give Low Battery on a yellow row.
            If deviceStatus <> "" Then
            ElseIf tempBatteryValue <> -1 And tempBatteryValue <= BatteryVoltageTripLimit Then 'low battery check
                deviceStatus = "Low Battery"
                e.Style.BackColor = System.Drawing.Color.Yellow
                If e.TableCellIdentity.Column.Name = "Status" Then
                    e.Style.CellValue = deviceStatus
                End If
            Else
                deviceStatus = "OK"
                e.Style.BackColor = System.Drawing.Color.White
                If e.TableCellIdentity.Column.Name = "Status" Then
                    e.Style.CellValue = deviceStatus
                End If
            End If

            ' An unknown node leaves these at 0 and "", and GetNodeIDDelta returns 0. The reading
            ' is then shown with no decimal places through the precision branch.
            Dim DisplayDecimalPlaceCount As Integer = 0
            Dim DeviceType As String = "" 'node type can be analog or ON/OFF, A/I etc..
            Dim Delta As Integer = GetNodeIDDelta(CInt(nodeId), DisplayDecimalPlaceCount, DeviceType)

            'replace node id with end device id for LoRa Hub nodes
            If DeviceType.Contains("LoRa") Then
                ' "Mode" in the node detail selects the newer ID scheme, the same choice the
                ' export makes.
                Dim nodeIDLora As Integer = CInt(rcd.GetValue("NodeID"))
                If e.TableCellIdentity.Column.Name = "NodeID" Then
                    If DeviceType.Contains("Mode") Then
                        e.Style.CellValue = globalObject.GetLoRaNodeID_NewScheme(nodeIDLora)
                    Else
                        e.Style.CellValue = globalObject.GetLoRaNodeID(nodeIDLora)
                    End If
                End If
            End If

            ' Rows without a reading keep their status and colour, but the Reading cell shows its
            ' raw value.
            If rcd.GetValue("Reading") Is DBNull.Value Then
                'if no reading value present for node then skip evaluating the node reading
                e.Handled = True
                Exit Sub
            Else
                Dim ReadingValue As Decimal = CDec(rcd.GetValue("Reading"))
                ' Binary types need an exact detail match. A positive reading gives the first
                ' label; zero or a negative reading gives the second. deviceStatus is reused here
                ' only as the display text, because the Status cell was already set.
                If DeviceType = "BINARY-T/F" Then
                    If ReadingValue > 0 Then
                        deviceStatus = "TRUE"
                    Else
                        deviceStatus = "FALSE"
                    End If
                    If e.TableCellIdentity.Column.Name = "Reading" Then
                        e.Style.CellValue = deviceStatus
                    End If
                ElseIf DeviceType = "BINARY-O/O" Then
                    If ReadingValue > 0 Then
                        deviceStatus = "ON"
                    Else
                        deviceStatus = "OFF"
                    End If
                    If e.TableCellIdentity.Column.Name = "Reading" Then
                        e.Style.CellValue = deviceStatus
                    End If
                ElseIf DeviceType = "BINARY-A/I" Then
                    If ReadingValue > 0 Then
                        deviceStatus = "ACTIVE"
                    Else
                        deviceStatus = "INACTIVE"
                    End If
                    If e.TableCellIdentity.Column.Name = "Reading" Then
                        e.Style.CellValue = deviceStatus
                    End If
                ElseIf DeviceType = "BINARY-O/C" Then
                    If ReadingValue > 0 Then
                        deviceStatus = "OPEN"
                    Else
                        deviceStatus = "CLOSE"
                    End If
                    If e.TableCellIdentity.Column.Name = "Reading" Then
                        e.Style.CellValue = deviceStatus
                    End If
                ElseIf DeviceType = "BINARY-C/O" Then
                    If ReadingValue > 0 Then
                        deviceStatus = "CLOSE"
                    Else
                        deviceStatus = "OPEN"
                    End If
                    If e.TableCellIdentity.Column.Name = "Reading" Then
                        e.Style.CellValue = deviceStatus
                    End If
                ElseIf DeviceType.Contains("LoRa") AndAlso DeviceType.Contains("Humidity") Then
                    If e.TableCellIdentity.Column.Name = "Reading" Then
                        ' Reading, LCL and UCL cells show the combined humidity and temperature
                        ' text, with the units flag taken from the Units column.
                        e.Style.CellValue = globalObject.GetLoRaHumidityTempValue(ReadingValue, rcd.GetValue("Units") = "C" Or rcd.GetValue("Units") = "°C")
                    End If
                    If e.TableCellIdentity.Column.Name = "LCL" Then
                        e.Style.CellValue = globalObject.GetLoRaHumidityTempLimit(CDec(rcd.GetValue("LCL")), rcd.GetValue("Units") = "C" Or rcd.GetValue("Units") = "°C")
                    End If
                    If e.TableCellIdentity.Column.Name = "UCL" Then
                        e.Style.CellValue = globalObject.GetLoRaHumidityTempLimit(CDec(rcd.GetValue("UCL")), rcd.GetValue("Units") = "C" Or rcd.GetValue("Units") = "°C")
                    End If
                ElseIf DisplayDecimalPlaceCount <> -1 Then
                    'show # of digits after decimal point specified for node
                    deviceStatus = FormatNumber(ReadingValue, DisplayDecimalPlaceCount)
                    If e.TableCellIdentity.Column.Name = "Reading" Then
                        e.Style.CellValue = deviceStatus
                    End If
                ElseIf Delta > 999 Then
                    ' These range branches are reached only when Precision is -1: above 999 a
                    ' whole number, above 99 one decimal, above 9 two, otherwise three. Example:
                    ' MinValue 0 and MaxValue 150 give Delta 150, so 72.456 shows as 72.5.
                    ' FormatNumber also adds digit grouping by culture.
                    deviceStatus = (Convert.ToInt32(ReadingValue)).ToString()
                    If e.TableCellIdentity.Column.Name = "Reading" Then
                        e.Style.CellValue = deviceStatus
                    End If
                ElseIf Delta > 99 Then
                    deviceStatus = FormatNumber(ReadingValue, 1)
                    If e.TableCellIdentity.Column.Name = "Reading" Then
                        e.Style.CellValue = deviceStatus
                    End If
                ElseIf Delta > 9 Then
                    deviceStatus = FormatNumber(ReadingValue, 2)
                    If e.TableCellIdentity.Column.Name = "Reading" Then
                        e.Style.CellValue = deviceStatus
                    End If
                Else
                    deviceStatus = FormatNumber(ReadingValue, 3)
                    If e.TableCellIdentity.Column.Name = "Reading" Then
                        e.Style.CellValue = deviceStatus
                    End If
                End If
            End If
        End If
        ' Marks the style as final for the grid.
        e.Handled = True
    End Sub
End Class
