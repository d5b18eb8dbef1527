' Shows the latest battery readings of UPS nodes in a Syncfusion grouping grid, filtered by UPS,
' bank and battery lists built from node descriptions, and colours an alarm button from the
' excursion table. Page_Load loads the node list on every request and reads a sample-interval
' multiplier from the registry. On first load it fills the filter lists and binds the grid through
' Update. Update turns the current selections into quoted descriptions, maps them to node IDs and
' queries WTRUPSLastReadings. The cell style event then tags each reading with a status and
' formats it with a precision taken from the same node list.
Imports Syncfusion.Windows.Forms.Grid
Imports Syncfusion.Grid
Imports Syncfusion.GridExcelConverter
Imports Syncfusion.Drawing
Imports Syncfusion.Windows.Forms
Imports Syncfusion.Windows.Forms.Grid.Grouping

Imports System.Data.SqlClient
Imports System.Data
Imports System.Drawing
Imports System.Text
Imports System.Configuration
Imports System.Web.UI.WebControls
Imports Microsoft.Win32
Imports System.Math
Imports Syncfusion.Web
Imports Syncfusion.Web.UI.WebControls.Base
Imports Syncfusion.Web.UI.WebControls
Imports Syncfusion.Web.UI.WebControls.Data
Imports Syncfusion.Web.UI.WebControls.Grid
Imports Syncfusion.Web.UI.WebControls.Grid.Charts
Imports Syncfusion.Web.UI.WebControls.Grid.ExcelExport
Imports Syncfusion.Web.UI.WebControls.Grid.Events
Imports Syncfusion.Web.UI.WebControls.Grid.PDFExport
Imports Syncfusion.Web.UI.WebControls.Grid.Summaries
Imports Syncfusion.Web.UI.WebControls.Grid.Queries
Imports Syncfusion.Web.UI.WebControls.Grid.Grouping

Partial Public Class Default_UPS
    Inherits System.Web.UI.Page

    Structure NodeDetails
        Public NodeID As Integer

        Public DataCount As Integer
        Public Reading As Decimal
    End Structure
    Dim NodeDescList As New List(Of String)()
    Private globalObject As New CGlobal
    Dim myLabel As New Label()
    Private EnableVerify As Boolean = False
    Dim ModuleName As String = "Default_UPS.aspx.vb"
    ''' <summary>
    ''' Maps a NodeID to a count; IsDuplicate reports a node as needing verification only when its
    ''' entry exists and is below 2.
    ''' </summary>
    Private ServerNodeDetails As New SortedDictionary(Of Integer, Integer)()
    ''' <summary>
    ''' Reloaded in Page_Load on every request, postbacks included, because IsVerifyEnabled and
    ''' GetNodeIDInfo scan it while grid cells are styled.
    ''' </summary>
    Private NodeList() As CGlobal.NodeInfo
    Dim CurrentNodeInfo As CGlobal.NodeInfo
    Private ConnectionString As String = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString

    ''' <summary>
    ''' Staleness window in seconds, recomputed for each cell as the node's sample rate times
    ''' NodeSampleIntervalCount.
    ''' </summary>
    Dim POT As Integer = 0
    ''' <summary>
    ''' Multiplier on a node's sample rate; a reading older than that many sample periods counts as
    ''' inactive.
    ''' </summary>
    Dim NodeSampleIntervalCount As Integer = 4

#Region "Page Load"
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim RegValue As String
        Dim regkey As RegistryKey

        regkey = Registry.LocalMachine.OpenSubKey("Software\Cypress", False)

        ' Loaded before the postback check so cell styling on postbacks also has node precisions
        ' and config details.
        NodeList = globalObject.GetNodeInfoListFromDB("UPS", "")

        ' A missing key, or a missing or empty registry value, keeps the default of 4. A
        ' non-numeric value makes CInt throw.
        If regkey IsNot Nothing AndAlso regkey.GetValue("NodeSampleIntervalCount") <> "" Then
            NodeSampleIntervalCount = CInt(regkey.GetValue("NodeSampleIntervalCount"))
        End If
        ' The key is closed only after both registry reads, and skipped when the key was never
        ' found.
        If regkey IsNot Nothing Then regkey.Close()

        If Not Page.IsPostBack Then
            ' The filter lists must be filled before Update, because GetSelectedBatteryList builds
            ' the query from their selections.
            UpdateWBMNodeSelection(NodeList)
            HideColumns()

            ' The sort label is still empty on first load, so Update sorts by NodeID ascending.
            Update("", "")

            GridGroupingControl_WBM.TableDescriptor.Columns.GetColumnDescriptor("TimeStamp").Appearance.AnyCell.Format = "MM/dd/yyyy HH:mm:ss"

        End If

        ' Runs on every request, so the alarm button reflects the excursion table after each
        ' postback as well.
        UpdateAlarmStatus()

    End Sub
#End Region

#Region "functions"
    ''' <summary>
    ''' Hides the eight limit-flag columns from view only; they stay in the bound DataTable, so
    ''' QueryCellStyleInfo can still read them through record.GetValue.
    ''' </summary>
    Private Sub HideColumns()
        GridGroupingControl_WBM.TableDescriptor.VisibleColumns.Remove("Above_UCL1")
        GridGroupingControl_WBM.TableDescriptor.VisibleColumns.Remove("Below_LCL1")
        GridGroupingControl_WBM.TableDescriptor.VisibleColumns.Remove("Above_UCL2")
        GridGroupingControl_WBM.TableDescriptor.VisibleColumns.Remove("Below_LCL2")
        GridGroupingControl_WBM.TableDescriptor.VisibleColumns.Remove("Above_UCL3")
        GridGroupingControl_WBM.TableDescriptor.VisibleColumns.Remove("Below_LCL3")
        GridGroupingControl_WBM.TableDescriptor.VisibleColumns.Remove("Above_UCL4")
        GridGroupingControl_WBM.TableDescriptor.VisibleColumns.Remove("Below_LCL4")

    End Sub
    ''' <summary>
    ''' Rebuilds the three filter lists from node descriptions of the form UPS_Bank_Battery, each
    ''' starting with an "ALL" entry. For example, "U1_B2_C3" adds U1, B2 and C3 when they are not
    ''' already listed. Banks and batteries are gathered across all UPS units, not per unit.
    ''' </summary>
    Private Sub UpdateWBMNodeSelection(ByVal NodeList1() As CGlobal.NodeInfo)
        Dim NodeDesc As String, i As Integer
        Dim arr() As String
        Dim UPSITem As ListItem = New ListItem("ALL"), BankItem As ListItem = New ListItem("ALL"), BatteryItem As ListItem = New ListItem("ALL")

        UPS_DropDownList.Items.Clear()
        Bank_DropDownList.Items.Clear()
        Battery_ListBox.Items.Clear()
        UPS_DropDownList.Items.Add(UPSITem)
        Bank_DropDownList.Items.Add(BankItem)
        Battery_ListBox.Items.Add(BatteryItem)
        For i = 0 To NodeList1.Length - 1
            ' Only nodes with a description and units of exactly "mV" take part; other nodes of
            ' the list are skipped.
            If NodeList1(i).Description Is Nothing Or (NodeList1(i).Units <> "mV") Then
                Continue For
            End If

            NodeDesc = NodeList1(i).Description
            ' The description must split into at least three parts, or indexing arr(1) or arr(2)
            ' throws.
            arr = NodeDesc.Split("_"c)

            UPSITem = New ListItem(arr(0))
            BankItem = New ListItem(arr(1))
            BatteryItem = New ListItem(arr(2))

            ' The Contains checks keep each name once even when many nodes share it.
            If Not UPS_DropDownList.Items.Contains(UPSITem) Then
                UPS_DropDownList.Items.Add(UPSITem)
            End If
            If Not Bank_DropDownList.Items.Contains(BankItem) Then
                Bank_DropDownList.Items.Add(BankItem)
            End If
            If Not Battery_ListBox.Items.Contains(BatteryItem) Then
                Battery_ListBox.Items.Add(BatteryItem)
            End If

        Next

    End Sub

    ''' <summary>
    ''' Sets Button1 red if any monitored UPS node has an excursion row flagged "TRUE", and lime
    ''' otherwise, including when no such nodes exist. On an exception the error is logged and the
    ''' button keeps its colour from the markup or view state.
    ''' </summary>
    Private Sub UpdateAlarmStatus()

        Dim Sqlstr As String = ""
        Try
            Dim strList As String = GetUPSNodeList()
            If strList = "" Then
                Button1.BackColor = System.Drawing.Color.Lime
                Button1.Text = "Alarm Status"
                Exit Sub
            End If

            ' strList holds only numeric NodeIDs read from the database, joined by commas.
            Sqlstr = "SELECT * FROM WTRUPSExcursionDetect where NodeID in (" & strList & ")"

            Using conn As New SqlConnection(ConnectionString)
                conn.Open()
                Dim cmd As New SqlCommand(Sqlstr, conn)
                Dim dataReader As SqlDataReader = cmd.ExecuteReader()
                Dim NodeID As Integer = 0
                Dim Alarm As Boolean = False
                Dim isAlarm As Boolean = False
                Dim AlarmNodestr As String = ""


                While dataReader.Read()

                    NodeID = dataReader(0)
                    ' Column 1 must hold the exact text "TRUE"; any other value counts as no
                    ' alarm.
                    If dataReader(1) = "TRUE" Then
                        Alarm = True

                    Else
                        Alarm = False
                    End If
                    If Alarm Then
                        isAlarm = True
                        ' One alarmed node is enough to turn the button red, so reading stops at
                        ' the first one.
                        Exit While
                    End If

                End While
                If isAlarm Then
                    Button1.BackColor = System.Drawing.Color.Red
                    Button1.Text = "Alarm Status"
                Else
                    Button1.BackColor = System.Drawing.Color.Lime
                    Button1.Text = "Alarm Status"
                End If

                conn.Close()
            End Using
        Catch ex As Exception
            globalObject.Log("UpdateAlarmStatus() Error;" & ex.Message, "TALVITRAWebApp", ModuleName)

        End Try

    End Sub

    ''' <summary>
    ''' Returns the NodeIDs of UPS nodes measured in mV as a comma-separated list, for example "5,9"
    ''' for IDs 5 and 9. It returns an empty string when there are no rows or the query fails, which
    ''' UpdateAlarmStatus treats as nothing to monitor.
    ''' </summary>
    Private Function GetUPSNodeList() As String

        Dim UPSNodeStr As String = ""
        Dim Sqlstr As String = ""

        Try
            Sqlstr = "select NodeID from nodesettings where (DeviceType='UPS' and Units='mV')"


            Using conn As New SqlConnection(ConnectionString)
                conn.Open()
                Dim cmd As New SqlCommand(Sqlstr, conn)
                Dim dataReader As SqlDataReader = cmd.ExecuteReader()
                Dim NodeID As Integer = 0

                While dataReader.Read()

                    If UPSNodeStr <> "" Then
                        UPSNodeStr = UPSNodeStr & dataReader(0) & ","
                    Else
                        UPSNodeStr = dataReader(0) & ","

                    End If


                End While
                conn.Close()
            End Using
        Catch ex As Exception
            globalObject.Log("UpdateAlarmStatus() Error;" & ex.Message, "TALVITRAWebApp", ModuleName)

        End Try

        If UPSNodeStr <> "" Then
            ' Each ID is written with a trailing comma, so the last character is dropped: "5,9,"
            ' becomes "5,9".
            UPSNodeStr = UPSNodeStr.Remove(UPSNodeStr.Length - 1)

        End If
        Return UPSNodeStr

    End Function

#End Region

#Region "Sort"
    ''' <summary>
    ''' Binds the grid to the last readings of the selected batteries. Each call flips the sort
    ''' direction held in SortDirection_Label, so the passed Sorttype1 is always overwritten, and
    ''' repeated Filter clicks alternate between ascending and descending order.
    ''' </summary>
    Private Sub Update(ByVal Sortfield1 As String, ByVal Sorttype1 As String)

        Dim ConnectionString As String = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString

        Dim Sqlstr As String = ""
        Dim NodeListstr As String = ""
        Dim strList As String = ""
        If Sortfield1 = "" Then
            Sortfield1 = "NodeID"
        End If

        ' toggle sort direction
        ' if it's not there (i.e. this is 1st time through)
        ' go ascending

        If SortDirection_Label.Text = "ASC" Then
            Sorttype1 = "DESC"
        ElseIf SortDirection_Label.Text = "DESC" Then
            Sorttype1 = "ASC"
        Else
            Sorttype1 = "ASC"
        End If
        ' The label persists the direction across postbacks; the next call reads it to decide the
        ' flip.
        SortDirection_Label.Text = Sorttype1
        ' Prepare the SQL statement
        Dim strNodeList1 As String = ""

        Try
            strList = GetSelectedBatteryList()
            ' The sort field comes only from this method's callers, which here always pass an
            ' empty string, so the order is always by NodeID.
            Sqlstr = "SELECT [NodeID], [TimeStamp], [Reading1], [Reading2], [Reading3], [Reading4], [Description], [Above_UCL1], [Below_LCL1], [Above_UCL2], [Below_LCL2], [Above_UCL3], [Below_LCL3], [Above_UCL4], [Below_LCL4] FROM [WTRUPSLastReadings] where NodeID in (" & strList & ") order by " & Sortfield1 & " " & Sorttype1

            Using conn As New SqlConnection(ConnectionString)
                conn.Open()
                Dim cmd As New SqlCommand(Sqlstr, conn)
                Dim dataReader As SqlDataReader = cmd.ExecuteReader()
                Dim DT As New DataTable
                ' DataTable.Load consumes the whole reader, so it can be closed before the grid is
                ' bound.
                DT.Load(dataReader)
                Dim DTstr As String = DT.ToString
                dataReader.Close()
                GridGroupingControl_WBM.DataSource = DT
                GridGroupingControl_WBM.DataBind()
                conn.Close()

            End Using

        Catch ex As Exception
            globalObject.WriteToEventLog(ex.Message, EventLogEntryType.Error)
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try

    End Sub

    ''' <summary>
    ''' Builds quoted UPS_Bank_Battery descriptions from the current selections and returns the
    ''' matching node IDs for Update's IN list. With bank "ALL", every bank is crossed with every
    ''' battery, the "ALL" items included. With battery "ALL", the selected bank is paired with
    ''' every battery. Otherwise only the selected batteries are used.
    ''' </summary>
    Private Function GetSelectedBatteryList() As String
        Dim i As Integer
        Dim j As Integer
        Dim arr() As ListItem
        Dim strBuilder As New StringBuilder
        Dim NodeListstr As String
        Dim DescListstr As String

        Dim strList As String = "test,test,"
        Dim strList1 As String = strList.Remove(strList.Length - 1, 1)

        ' The outer loop runs once per bank item in every case. For bank B1, batteries {ALL, C1}
        ' and three bank items, 'U1_B1_ALL','U1_B1_C1' are appended three times each.
        For i = 0 To Bank_DropDownList.Items.Count - 1
            For j = 0 To Battery_ListBox.Items.Count - 1
                If Bank_DropDownList.SelectedValue = "ALL" Then
                    strBuilder.Append(QuoteLiteral(UPS_DropDownList.SelectedValue & "_" & Bank_DropDownList.Items(i).Text & "_" & Battery_ListBox.Items(j).Text))
                    strBuilder.Append(",")
                ElseIf Battery_ListBox.SelectedValue = "ALL" Then
                    strBuilder.Append(QuoteLiteral(UPS_DropDownList.SelectedValue & "_" & Bank_DropDownList.SelectedValue & "_" & Battery_ListBox.Items(j).Text))
                    strBuilder.Append(",")
                Else

                    If Battery_ListBox.Items(j).Selected Then
                        strBuilder.Append(QuoteLiteral(UPS_DropDownList.SelectedValue & "_" & Bank_DropDownList.SelectedValue & "_" & Battery_ListBox.Items(j).Text))
                        strBuilder.Append(",")
                    End If
                End If

            Next
        Next

        ' Drops the comma written after the last description.
        DescListstr = strBuilder.ToString.Remove(strBuilder.ToString.Length - 1, 1)
        If UPS_DropDownList.SelectedValue = "ALL" Then
            ' When the UPS filter is "ALL", the description list is not used and "ALL" is passed
            ' instead.
            NodeListstr = globalObject.GetNodeIDListFromDescription("ALL", Nothing, "").ToString.Remove(0, 1)
        Else
            ' The first character of the returned text is removed before it is used as the IN
            ' list.
            NodeListstr = globalObject.GetNodeIDListFromDescription(DescListstr, Nothing, "").ToString.Remove(0, 1)
        End If

        GetSelectedBatteryList = NodeListstr

    End Function

    ''' <summary>
    ''' Makes a SQL string literal: a null value becomes an empty literal and each single quote is
    ''' doubled, so A'B_1_2 becomes 'A''B_1_2'.
    ''' </summary>
    Private Shared Function QuoteLiteral(ByVal value As String) As String
        If value Is Nothing Then
            value = ""
        End If
        Return "'" & value.Replace("'", "''") & "'"
    End Function

    ''' <summary>
    ''' Returns True when the node's config detail contains "EnableVerify=True", matched
    ''' case-sensitively. A null detail makes Contains throw; that is logged and the method returns
    ''' False.
    ''' </summary>
    Private Function IsVerifyEnabled(ByVal NodeID As Integer) As Boolean

        Dim i As Integer

        Try


            i = 0
            For i = 0 To NodeList.Length - 1
                If NodeID = NodeList(i).NodeID Then

                    If (NodeList(i).NodeConfigDetail <> "") And (NodeList(i).NodeConfigDetail.Contains("EnableVerify=True")) Then

                        Return True

                    End If


                End If
            Next
        Catch ex As Exception
            globalObject.Log("IsVerifyEnabled() Error;" & ex.Message, "TALVITRAWebApp", ModuleName)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Returns True only when ServerNodeDetails has the NodeID with a value below 2. Every loop
    ''' pass repeats the same check, so the loop changes nothing, and an empty dictionary returns
    ''' False.
    ''' </summary>
    Private Function IsDuplicate(ByVal NodeID As Integer) As Boolean
        'Gets called for each cell
        Dim rowIndex As Integer = 0


        For rowIndex = 0 To Me.ServerNodeDetails.Count - 1
            If (Not Me.ServerNodeDetails.ContainsKey(NodeID)) Then
                Return False
            End If

            If (Me.ServerNodeDetails(NodeID) < 2) Then
                Return True
            End If

        Next

        Return False
    End Function
#End Region

    ''' <summary>
    ''' Re-queries with the current selections; Update also flips the sort direction on each click.
    ''' </summary>
    Protected Sub Filter_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Filter_Button.Click

        Update("", "")
    End Sub

    Protected Sub Export_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Export_Button.Click
        globalObject.Log("Enter Export_Button_Click()", "TALVITRAWebApp", ModuleName)

        Try

            ' Visible columns are reset and then hidden again, so the exported sheet shows the
            ' same columns as the screen.
            GridGroupingControl_WBM.TableDescriptor.VisibleColumns.Reset()
            HideColumns()
            Dim GridExcelExport1 As New GridExcelExport(Me.GridGroupingControl_WBM, "WBMReadings.xls")
            GridExcelExport1.ExportNestedTable = False
            GridExcelExport1.Export()  'This is the function which writes every thing in the Excel file.

            globalObject.Log("exit Export_Button_Click()", "TALVITRAWebApp", ModuleName)
        Catch ex As Exception
            globalObject.WriteToEventLog(ex.Message, EventLogEntryType.Error)
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
        globalObject.Log("Exit Export_Button_Click()", "TALVITRAWebApp", ModuleName)

    End Sub

    ''' <summary>
    ''' Runs for every cell. Record cells get a row-level status and background worked out from the
    ''' limit flags, staleness and a missing Reading3. Each reading column then shows its value
    ''' formatted with its node's precision, followed by "    -" and the status.
    ''' </summary>
    Protected Sub GridGroupingControl_WBM_QueryCellStyleInfo(ByVal sender As Object, ByVal e As Syncfusion.Web.UI.WebControls.Grid.Grouping.GridTableCellStyleInfoEventArgs) Handles GridGroupingControl_WBM.QueryCellStyleInfo
        'This Event is Fired For Each Cell.
        If (e.TableCellIdentity.TableCellType = Syncfusion.Web.UI.WebControls.Grid.Grouping.GridTableCellType.SummaryFieldCell) Then
            e.Style.HorizontalAlignment = GridHorizontalAlignment.Right
            e.Handled = True
        End If
        'Highlights the readings that are below or above their control limits
        Dim myTestStr As String = ""

        If (e.TableCellIdentity.TableCellType = Syncfusion.Web.UI.WebControls.Grid.Grouping.GridTableCellType.RecordFieldCell OrElse e.TableCellIdentity.TableCellType = Syncfusion.Web.UI.WebControls.Grid.Grouping.GridTableCellType.AlternateRecordFieldCell) Then
            Dim record As Syncfusion.Grouping.Record = e.TableCellIdentity.DisplayElement.ParentRecord

            Dim CurrNodeIDstr As String = record.GetValue("NodeID").ToString()

            Dim IsNodeStale As Boolean = False
            Dim SampleRate As Integer = 0

            ' SampleRate is filled by reference and stays 0 if nothing is set, which turns off the
            ' staleness test.
            globalObject.GetNodeSampleRate(CInt(CurrNodeIDstr), SampleRate)

            ' For example, a 60 s sample rate with the default count of 4 gives 240 s; a row 240 s
            ' old or older is inactive.
            POT = SampleRate * NodeSampleIntervalCount

            If POT <> 0 Then
                Dim prevTime As DateTime = Now
                prevTime = Now.AddSeconds(-POT)
                Dim TimeStamp As Date

                ' With no timestamp, TimeStamp keeps its default minimum date and counts as stale,
                ' but the "No Data" branch below takes precedence.
                If record.GetValue("TimeStamp").ToString() <> "" Then
                    TimeStamp = CDate(record.GetValue("TimeStamp").ToString())
                End If

                If TimeStamp <= prevTime Then
                    IsNodeStale = True
                End If

            End If


            Dim ReadingStatus1 As String = "OK"
            Dim ReadingStatus2 As String = "OK"
            Dim ReadingStatus3 As String = "OK"


            ' Priority is no data (gray), then inactive (light blue), then verify (yellow), then
            ' the reading-1 limits (peach), else white. The first match decides reading 1's
            ' status.
            If record.GetValue("TimeStamp").ToString() = "" Then
                e.Style.BackColor = Color.LightGray
                ReadingStatus1 = "No Data"
                ReadingStatus2 = "No Data"
                ReadingStatus3 = "No Data"
            ElseIf IsNodeStale = True Then
                e.Style.BackColor = Color.LightBlue
                ReadingStatus1 = "Inactive"
                ReadingStatus2 = "Inactive"
                ReadingStatus3 = "Inactive"

            ElseIf (EnableVerify And (IsDuplicate(CInt(CurrNodeIDstr)))) Then
                e.Style.BackColor = Color.LightYellow
                ReadingStatus1 = "Verify"

            ElseIf ((record.GetValue("Below_LCL1").ToString()) = "TRUE") Then
                e.Style.BackColor = Color.PeachPuff
                ReadingStatus1 = "Lower Ctl Limit"
            ElseIf ((record.GetValue("Above_UCL1").ToString()) = "TRUE") Then
                e.Style.BackColor = Color.PeachPuff
                ReadingStatus1 = "Upper Ctl Limit"
            Else
                e.Style.BackColor = Color.White

            End If

            If ((record.GetValue("Below_LCL1").ToString()) = "TRUE") And ReadingStatus1 = "OK" Then
                e.Style.BackColor = Color.PeachPuff
                ReadingStatus1 = "Lower Ctl Limit"
            ElseIf ((record.GetValue("Above_UCL1").ToString()) = "TRUE") And ReadingStatus1 = "OK" Then
                e.Style.BackColor = Color.PeachPuff
                ReadingStatus1 = "Upper Ctl Limit"
            End If

            ' Readings 2 and 3 take limit statuses only when they are still "OK", so "No Data" and
            ' "Inactive" are kept.
            If ((record.GetValue("Below_LCL2").ToString()) = "TRUE") And ReadingStatus2 = "OK" Then
                ' The background is set per row, not per column, so a limit on any reading colours
                ' every cell of the row.
                e.Style.BackColor = Color.PeachPuff
                ReadingStatus2 = "Lower Ctl Limit"
            ElseIf ((record.GetValue("Above_UCL2").ToString()) = "TRUE") And ReadingStatus2 = "OK" Then
                e.Style.BackColor = Color.PeachPuff
                ReadingStatus2 = "Upper Ctl Limit"
            End If

            If ((record.GetValue("Below_LCL3").ToString()) = "TRUE") And ReadingStatus3 = "OK" Then
                e.Style.BackColor = Color.PeachPuff
                ReadingStatus3 = "Lower Ctl Limit"
            ElseIf ((record.GetValue("Above_UCL3").ToString()) = "TRUE") And ReadingStatus3 = "OK" Then
                e.Style.BackColor = Color.PeachPuff
                ReadingStatus3 = "Upper Ctl Limit"
            End If

            ' A row with a timestamp but no Reading3 turns light green whichever colour was set
            ' before.
            If (record.GetValue("TimeStamp").ToString() <> "") And (record.GetValue("Reading3") Is DBNull.Value) Then
                e.Style.BackColor = Color.LightGreen
                ReadingStatus3 = "NOT TAKEN"
            End If

            Dim Precision1 As Integer = 0
            Dim Precision2 As Integer = 0
            Dim Precision3 As Integer = 0
            Dim NodeDetail1 As String = ""
            Dim NodeDetail2 As String = ""
            Dim NodeDetail3 As String = ""
            Dim NodeDesc1 As String = ""
            Dim i As Integer
            i = GetNodeIDInfo(CInt(CurrNodeIDstr), Precision1, NodeDetail1)
            ' The string plus number is added numerically, so readings 2 and 3 use the next two
            ' node IDs: node 12 reads precisions from nodes 13 and 14.
            i = GetNodeIDInfo(CInt(CurrNodeIDstr + 1), Precision2, NodeDetail2)
            i = GetNodeIDInfo(CInt(CurrNodeIDstr + 2), Precision3, NodeDetail3)
            ' A precision of -1 shows the raw value; a node missing from NodeList keeps precision
            ' 0, and the value is rounded to a whole number. For example, 3.14159 at precision 2
            ' shows "3.14    -OK".
            If Precision1 <> -1 And record.GetValue("Reading1") IsNot DBNull.Value Then   'Format Number
                myTestStr = FormatNumber(record.GetValue("Reading1"), CInt(Precision1)) & "    -" & ReadingStatus1
                ' The text is computed for every cell but written only into the matching reading
                ' column.
                If e.TableCellIdentity.Column.Name = "Reading1" Then
                    e.Style.CellValue = myTestStr
                End If
            ElseIf (Precision1 = -1) And (record.GetValue("Reading1") IsNot DBNull.Value) Then
                myTestStr = record.GetValue("Reading1") & "    -" & ReadingStatus1
                If e.TableCellIdentity.Column.Name = "Reading1" Then
                    e.Style.CellValue = myTestStr
                End If
            End If

            If Precision2 <> -1 And record.GetValue("Reading2") IsNot DBNull.Value Then
                myTestStr = FormatNumber(record.GetValue("Reading2"), CInt(Precision2)) & "    -" & ReadingStatus2
                If e.TableCellIdentity.Column.Name = "Reading2" Then
                    e.Style.CellValue = myTestStr
                End If
            ElseIf (Precision2 = -1) And (record.GetValue("Reading2") IsNot DBNull.Value) Then
                myTestStr = record.GetValue("Reading2") & "    -" & ReadingStatus2
                If e.TableCellIdentity.Column.Name = "Reading2" Then
                    e.Style.CellValue = myTestStr
                End If
            End If

            If Precision3 <> -1 And record.GetValue("Reading3") IsNot DBNull.Value Then
                myTestStr = FormatNumber(record.GetValue("Reading3"), CInt(Precision3)) & "    -" & ReadingStatus3
                If e.TableCellIdentity.Column.Name = "Reading3" Then
                    e.Style.CellValue = myTestStr
                End If
            ElseIf record.GetValue("Reading3") Is DBNull.Value Then
                myTestStr = ReadingStatus3
                If e.TableCellIdentity.Column.Name = "Reading3" Then
                    e.Style.CellValue = myTestStr
                End If
            End If
        End If
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Copies the precision and detail of the matching node from NodeList into the ByRef arguments.
    ''' The whole list is scanned, so the last match wins. With no match they keep their incoming
    ''' values. The return value is always 1.
    ''' </summary>
    Private Function GetNodeIDInfo(ByVal NodeID As Integer, ByRef Precision As Integer, ByRef NodeDetail As String) As Integer

        Try
            Dim i As Integer = 0

            For i = 0 To NodeList.Length - 1
                If NodeID = NodeList(i).NodeID Then

                    Precision = NodeList(i).Precision
                    NodeDetail = NodeList(i).NodeDetail
                End If


            Next
        Catch ex As Exception

            globalObject.Log("GetNodeIDDelta() Error;" & ex.Message, "TALVITRAWebApp", "Default_UPS.aspx.vb")
        End Try

        Return 1
    End Function

End Class
