' Shows stored sensor readings for a chosen set of nodes over a chosen time window in a grouping
' grid, and offers the same rows as a tab-separated download. On first load the page fills the
' node drop-down from Nodesettings and proposes a window from two hours ago to one hour ahead. The
' user builds a comma-separated list of node IDs through the drop-down, the Add button or the All
' checkbox; each load or update checks that list, and then Update parses the window in the
' browser's culture, writes it into a query on Readings_EngValue and binds the result. For LoRa
' nodes, QueryCellStyleInfo rewrites cells as they render, and Export repeats the same rewrites by
' column position. The sort keys live in Session, and the DataType query-string value goes to
' every database call.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Globalization
Imports ASP.global_asax
Imports System.Web

Imports Syncfusion.Grouping
Imports Syncfusion.Windows.Forms.Grid
Imports Syncfusion.Web.UI.WebControls.Grid.Grouping

Imports System.Configuration

Public Class Table
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Passed as the module argument of every Log call on this page.
    ''' </summary>
    Dim ModuleName As String = "Table.aspx.vb"
    Dim ConnectionString As String = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
    ''' <summary>
    ''' Created along with the page object, so each request works with its own instance; handlers
    ''' read its Error_Message after a failure.
    ''' </summary>
    Private globalObject As New CGlobal
    Private SortField As String
    Private SortType As String
    Private NodeList As CGlobal.NodeInfo()
    ''' <summary>
    ''' Stays empty unless the request carries a DataType query-string value; it is passed to every
    ''' GetDBSelectResult call.
    ''' </summary>
    Private DataType As String = ""

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ErrorDisplay_Label.Text = ""

        ' This runs before FillNodeList below, so the first node query already receives the
        ' query-string DataType.
        If Request.QueryString("DataType") IsNot Nothing Then
            DataType = Request.QueryString("DataType")
        End If

        ' Defaults are set only on the first request; on postbacks the view state keeps the user's
        ' own dates, times and node list.
        If Not Page.IsPostBack Then
            StartCalendar.Visible = False
            EndCalendar.Visible = False

            ' Values take the form "H:00" with no zero padding, e.g. at 09:40 the start becomes
            ' "7:00", so the list items must carry values of that exact form. At 23:30 the end
            ' becomes "0:00" and its date moves to the next day.
            StartTime_DropDownList.SelectedValue = Now.AddHours(-2).Hour & ":00"
            StartDT_Text.Text = Now.AddHours(-2).Date

            EndTime_DropDownList.SelectedValue = Now.AddHours(1).Hour & ":00"
            EndDT_Text.Text = Now.AddHours(1).Date

            ' Item 0 of the drop-down becomes the "Select" placeholder, which the node handlers
            ' rely on.
            Call FillNodeList()

            ' Stored once per session start; Page_Disposed resets these keys to empty at the end
            ' of a request.
            Session("SortField") = "NodeID"
            Session("SortType") = "ASC"

            GridGroupingControl_TALVITRATable.TableDescriptor.Columns.GetColumnDescriptor("Timestamp").Appearance.AnyCell.Format = "MM/dd/yyyy HH:mm:ss"
        End If

        ' A missing or unfinished node list clears the grid rather than running a query.
        If Not IsNodeIdListValid() Then
            GridGroupingControl_TALVITRATable.DataSource = Nothing
            GridGroupingControl_TALVITRATable.DataBind()
        Else
            Call Update(Session("SortField"), Session("SortType"))
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when the text is non-empty and does not end in a comma. "3,5" passes,
    ''' "3,5," splits into "3", "5" and "" and fails, and "3,,5" still passes because only the last
    ''' piece is checked.
    ''' </summary>
    Private Function IsNodeIdListValid() As Boolean
        If SelectedNodeID_TextBox.Text <> "" Then
            Dim values() As String = SelectedNodeID_TextBox.Text.Split(",")

            If values(values.Length - 1) = "" Then
                Return False
            End If

            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Joins the parsed node IDs, converts the start and end text into dates, queries
    ''' Readings_EngValue for that window and binds the table to the grid. An empty node list binds
    ''' Nothing instead.
    ''' </summary>
    Private Sub Update(ByVal Sortfield1 As String, ByVal Sorttype1 As String)
        Try
            If SelectedNodeID_TextBox.Text = "" Then
                GridGroupingControl_TALVITRATable.DataSource = Nothing
                GridGroupingControl_TALVITRATable.DataBind()
            Else
                Dim Sqlstring As String = ""
                Dim i As Integer = 0
                Dim ListResultTable As DataTable
                Dim NodeIDListString As String = ""

                If Sortfield1 = "" Then Sortfield1 = "NodeID"
                If SortType = "" Then SortType = "ASC"

                If SelectedNodeID_TextBox.Text = "" Then Exit Sub

                'Get SELECTED nodeid from user input
                Dim NodeID As List(Of Integer) = globalObject.GetNodeList(SelectedNodeID_TextBox.Text)

                ' Builds a plain comma list, e.g. IDs 3, 7 and 12 become "3,7,12", with no comma
                ' in front of the first one.
                NodeIDListString = ""
                For i = 0 To NodeID.Count - 1
                    If NodeIDListString <> "" Then
                        NodeIDListString = NodeIDListString & "," & NodeID(i)
                    Else
                        NodeIDListString = NodeID(i)
                    End If
                Next

                'Convert the datetime starting from user input to that of default system
                Dim stringDateTime As String = StartDT_Text.Text & " " & StartTime_DropDownList.SelectedValue
                Dim stringEndDateTime As String = EndDT_Text.Text & " " & EndTime_DropDownList.SelectedValue

                ' Takes the browser's first preferred language, or an empty string when the
                ' browser sends none.
                Dim useLanguage As String = If(Request.UserLanguages Is Nothing, "", Request.UserLanguages(0))
                Dim StartdateTime, EndDateTime As Date
                ' A tag that names a region, e.g. "de-DE", parses the text in that culture's day
                ' and month order. A tag without "-" falls back to the thread's current culture.
                If useLanguage.Contains("-") Then
                    StartdateTime = Date.Parse(stringDateTime, New CultureInfo(useLanguage))
                Else
                    StartdateTime = Date.Parse(stringDateTime)
                End If
                ' The parsed dates are written out in en-US form, month first, so the database
                ' receives one fixed order whatever the browser culture is.
                Dim sNow As String = (StartdateTime).ToString(New CultureInfo("en-US"))

                If useLanguage.Contains("-") Then
                    EndDateTime = Date.Parse(stringEndDateTime, New CultureInfo(useLanguage))
                Else
                    EndDateTime = Date.Parse(stringEndDateTime)
                End If

                Dim stoDay As String = (EndDateTime).ToString(New CultureInfo("en-US"))

                ' Rows come back sorted by node and then newest first. Column order matters,
                ' because Export reads cells by position and treats the last column, NodeDetail,
                ' as the type marker.
                Sqlstring = "Select [Timestamp], NodeID,  Reading,  Units, [Above UCL], [Below LCL], [Description], LCL, UCL, NodeDetail from dbo.Readings_EngValue where NodeID in (" _
                    & NodeIDListString & ") and Timestamp between '" & sNow & "' and '" & stoDay & "' ORDER by NodeID,[timestamp] DESC"

                ListResultTable = globalObject.GetDBSelectResult(Sqlstring, DataType)
                GridGroupingControl_TALVITRATable.DataSource = ListResultTable
                GridGroupingControl_TALVITRATable.DataBind()
            End If
        Catch ex As Exception
            ' Any failure in parsing, querying or binding leaves the grid as it was, shows the
            ' shared error text and logs the exception message.
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
    End Sub

    ''' <summary>
    ''' Runs as the page object is disposed at the end of a request and writes empty sort values
    ''' into Session.
    ''' </summary>
    Protected Sub Page_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        Session("SortField") = ""
        Session("SortType") = ""
    End Sub

    ' This control is inside a ASP.NET Web Form so 
    ' it needs the following method specified.
    Public Overrides Sub VerifyRenderingInServerForm(ByVal control As Control)
        ' Verifies rendering in server form.
    End Sub

    ''' <summary>
    ''' Runs for each grid cell while it renders. It centres caption cells and, for LoRa rows, swaps
    ''' the raw stored values for converted display values; other rows show their data unchanged.
    ''' </summary>
    Protected Sub GridGroupingControl_TALVITRATable_QueryCellStyleInfo(ByVal sender As Object, ByVal e As Syncfusion.Web.UI.WebControls.Grid.Grouping.GridTableCellStyleInfoEventArgs) Handles GridGroupingControl_TALVITRATable.QueryCellStyleInfo
        ' Caption cells only get centred; they are not record cells, so the block below skips
        ' them.
        If e.TableCellIdentity.TableCellType = Syncfusion.Web.UI.WebControls.Grid.Grouping.GridTableCellType.CaptionCell Then
            e.Style.HorizontalAlignment = Syncfusion.Windows.Forms.Grid.GridHorizontalAlignment.Center
            e.Handled = True
        End If

        If e.TableCellIdentity.TableCellType = Syncfusion.Web.UI.WebControls.Grid.Grouping.GridTableCellType.RecordFieldCell OrElse e.TableCellIdentity.TableCellType = Syncfusion.Web.UI.WebControls.Grid.Grouping.GridTableCellType.AlternateRecordFieldCell Then
            Dim aboveUCL, belowLCL As String
            Dim record As Syncfusion.Grouping.Record = e.TableCellIdentity.DisplayElement.ParentRecord

            ' NodeDetail picks the conversion: "LoRa" turns on the rewrites, "Mode" picks the
            ' newer node-ID scheme, and "Humidity" marks a combined humidity and temperature
            ' reading.
            Dim noteString As String = CType(record.GetValue("NodeDetail"), String)

            aboveUCL = String.Empty
            belowLCL = String.Empty

            If noteString.Contains("LoRa") Then
                Dim nodeID As Integer

                nodeID = CType(record.GetValue("NodeID"), Integer)

                ' The NodeID cell shows the converted ID, while the record keeps the stored
                ' integer.
                If e.TableCellIdentity.Column.Name = "NodeID" Then
                    If noteString.Contains("Mode") Then
                        e.Style.CellValue = globalObject.GetLoRaNodeID_NewScheme(nodeID)
                    Else
                        e.Style.CellValue = globalObject.GetLoRaNodeID(nodeID)
                    End If
                End If

                ' Other LoRa readings are shown with one decimal place, e.g. 21.456 displays as
                ' 21.5.
                If noteString.Contains("Humidity") = False Then
                    If e.TableCellIdentity.Column.Name = "Reading" Then
                        Dim readingValue As Decimal = CType(record.GetValue("Reading"), Decimal)
                        e.Style.CellValue = FormatNumber(readingValue, 1)
                    End If
                End If
                If noteString.Contains("Humidity") Then
                    If e.TableCellIdentity.Column.Name = "Reading" Then
                        ' The flag passed along is True when Units is "C" or "°C", so the helper
                        ' knows which temperature scale to produce.
                        e.Style.CellValue = globalObject.GetLoRaHumidityTempValue(CType(record.GetValue("Reading"), Decimal), CType(record.GetValue("Units") = "C" Or record.GetValue("Units") = "°C", Boolean))
                    End If
                    If e.TableCellIdentity.Column.Name = "LCL" Then
                        e.Style.CellValue = globalObject.GetLoRaHumidityTempLimit(CType(record.GetValue("LCL"), Decimal), CType(record.GetValue("Units") = "C" Or record.GetValue("Units") = "°C", Boolean))
                    End If
                    If e.TableCellIdentity.Column.Name = "UCL" Then
                        e.Style.CellValue = globalObject.GetLoRaHumidityTempLimit(CType(record.GetValue("UCL"), Decimal), CType(record.GetValue("Units") = "C" Or record.GetValue("Units") = "°C", Boolean))
                    End If
                    ' Shows two results as "humidity / temperature", e.g. "True / False" when
                    ' humidity is over its UCL and temperature is not. Each part compares values
                    ' passed through the same conversion, so stored values are never compared raw.
                    If e.TableCellIdentity.Column.Name = "Above UCL" Then
                        If (globalObject.GetLoRaHumidityValue(CType(record.GetValue("Reading"), Decimal)) > globalObject.GetLoRaHumidityValue(CType(record.GetValue("UCL"), Decimal))) Then
                            aboveUCL = "True"
                        Else
                            aboveUCL = "False"
                        End If
                        If globalObject.GetLoRaTempValue(CType(record.GetValue("Reading"), Decimal), CType(record.GetValue("Units") = "C" Or record.GetValue("Units") = "°C", Boolean)) > _
                                 globalObject.GetLoRaTempLimit(CType(record.GetValue("UCL"), Decimal), CType(record.GetValue("Units") = "C" Or record.GetValue("Units") = "°C", Boolean)) Then
                            aboveUCL &= " / True"
                        Else
                            aboveUCL &= " / False"
                        End If
                        e.Style.CellValue = aboveUCL
                    End If
                    If e.TableCellIdentity.Column.Name = "Below LCL" Then
                        If (globalObject.GetLoRaHumidityValue(CType(record.GetValue("Reading"), Decimal)) < globalObject.GetLoRaHumidityValue(CType(record.GetValue("LCL"), Decimal))) Then
                            belowLCL = "True"
                        Else
                            belowLCL = "False"
                        End If
                        If globalObject.GetLoRaTempValue(CType(record.GetValue("Reading"), Decimal), CType(record.GetValue("Units") = "C" Or record.GetValue("Units") = "°C", Boolean)) < _
                        globalObject.GetLoRaTempLimit(CType(record.GetValue("LCL"), Decimal), CType(record.GetValue("Units") = "C" Or record.GetValue("Units") = "°C", Boolean)) Then
                            belowLCL &= " / True"
                        Else
                            belowLCL &= " / False"
                        End If
                        e.Style.CellValue = belowLCL
                    End If
                End If
            End If
        End If
        ' Set for every cell, not only captions, so the grid uses the style built here.
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Each menu item's text is a number of days. The start date is reset to that many days before
    ''' the end date, and the grid is reloaded when the new start is not after the end.
    ''' </summary>
    Protected Sub Menu1_MenuItemClick(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.MenuEventArgs) Handles Menu1.MenuItemClick
        Try
            Dim useLanguage As String
            Dim currentDateTime, EndDateTime As Date
            Dim stringDateTime, stringEndDateTime As String
            Dim nDay As Integer = 0

            ' The text is converted to an integer implicitly, so non-numeric item text throws and
            ' ends in the Catch below.
            If e.Item.Text <> "" Then
                nDay = e.Item.Text
            End If

            'Convert the datetime starting from user input to that of default system
            useLanguage = If(Request.UserLanguages Is Nothing, "", Request.UserLanguages(0))
            stringDateTime = StartDT_Text.Text
            stringEndDateTime = EndDT_Text.Text

            If useLanguage.Contains("-") Then
                currentDateTime = Date.Parse(stringDateTime, New CultureInfo(useLanguage))
            Else
                currentDateTime = Date.Parse(stringDateTime)
            End If
            Dim sNow As String = (currentDateTime).ToString(New CultureInfo("en-US"))

            If useLanguage.Contains("-") Then
                EndDateTime = Date.Parse(stringEndDateTime, New CultureInfo(useLanguage))
            Else
                EndDateTime = Date.Parse(stringEndDateTime)
            End If
            ' For example, item "7" with an end date of the 20th gives a start on the 13th at
            ' midnight. The start box is rewritten even when the reload below is skipped, e.g. for
            ' a negative count.
            Dim newStartDateTime As Date = EndDateTime.AddDays(-nDay)
            StartDT_Text.Text = newStartDateTime

            ' CompareTo returns 1 when the new start is later than the end.
            ' Only otherwise is the grid reloaded with the new start.
            If newStartDateTime.CompareTo(EndDateTime) = 1 Then
            Else
                Page_Load(sender, e)
            End If
        Catch ex As Exception
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the node shown in the drop-down to the selection without reloading the grid; the new
    ''' list shows only on the next load or update.
    ''' </summary>
    Protected Sub AddNode_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AddNode_Button.Click
        If StartNodeID_DropDownList.Text = "Select" Then Exit Sub

        If SelectedNodeID_TextBox.Text <> "" Then
            ' The ID is the text before the first "-" of the item, so "12-Boiler room" adds "12",
            ' and "3,7" becomes "3,7,12". An ID already in the list leaves the text as it is.
            If New List(Of String)(SelectedNodeID_TextBox.Text.Split(",")).Contains(StartNodeID_DropDownList.Text.Split("-")(0)) Then Exit Sub
            SelectedNodeID_TextBox.Text = SelectedNodeID_TextBox.Text & "," & StartNodeID_DropDownList.Text.Split("-")(0)
        Else
            SelectedNodeID_TextBox.Text = StartNodeID_DropDownList.Text.Split("-")(0)
        End If
    End Sub

    ''' <summary>
    ''' Checking the box selects every listed node, unchecking it clears the selection, and then the
    ''' grid is reloaded through Page_Load.
    ''' </summary>
    Protected Sub AllNodes_CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles AllNodes_CheckBox.CheckedChanged
        Dim index As Integer

        If AllNodes_CheckBox.Checked Then
            ' With no items at all, the method returns before clearing the box and before
            ' reloading.
            If StartNodeID_DropDownList.Items.Count < 1 Then Exit Sub

            SelectedNodeID_TextBox.Text = ""

            Dim nodeIDList As String = ""

            ' With only the placeholder present, the box is left empty and the method returns
            ' without a reload.
            If StartNodeID_DropDownList.Items.Count < 2 Then Exit Sub

            ' Starts at item 1 because item 0 is the "Select" placeholder added by FillNodeList.
            nodeIDList = StartNodeID_DropDownList.Items(1).Text.Split("-")(0)

            For index = 2 To StartNodeID_DropDownList.Items.Count - 1
                If StartNodeID_DropDownList.Items(index).Text = "Select" Then Continue For

                nodeIDList = nodeIDList & "," & StartNodeID_DropDownList.Items(index).Text.Split("-")(0)
            Next

            SelectedNodeID_TextBox.Text = nodeIDList
        Else
            SelectedNodeID_TextBox.Text = ""
        End If

        Call Page_Load(sender, e)
    End Sub

    ''' <summary>
    ''' Re-runs Update to get fresh data, then writes the table as tab-separated text straight into
    ''' the response, applying the same LoRa conversions the grid shows.
    ''' </summary>
    Protected Sub Export_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Export_Button.Click
        globalObject.Log("Enter Export_Button_Click()", "TALVITRAWebApp", ModuleName)

        Try
            Call Update(Session("SortField"), Session("SortType"))
            ' The grid's data source is the table Update bound. When no nodes are selected Update
            ' binds Nothing, so the column count below throws and the Catch shows the error text.
            Dim dt As DataTable = CType(GridGroupingControl_TALVITRATable.DataSource, DataTable)
            Dim Context As HttpContext = System.Web.HttpContext.Current

            Context.Response.Clear()
            Dim colcount As Integer = dt.Columns.Count

            ' The last column, NodeDetail, is left out of the header and out of every row.
            For i As Integer = 0 To colcount - 2
                Context.Response.Write(dt.Columns(i).ToString() & vbTab)
            Next
            Context.Response.Write(Environment.NewLine)

            Dim offlinechar As String = String.Empty
            Dim offlinechar2 As String = String.Empty

            For Each row As DataRow In dt.Rows
                For i As Integer = 0 To colcount - 2
                    ' Positions follow the query: 0 Timestamp, 1 NodeID, 2 Reading, 3 Units, 4
                    ' Above UCL, 5 Below LCL, 6 Description, 7 LCL, 8 UCL, and the last column is
                    ' NodeDetail. Unlike the grid, LoRa readings without humidity are written
                    ' unrounded.
                    If i = 1 AndAlso row(colcount - 1).ToString().Contains("LoRa") Then
                        If row(colcount - 1).ToString().Contains("Mode") Then
                            Context.Response.Write((globalObject.GetLoRaNodeID_NewScheme(CType(row(i), Integer)) & vbTab))
                        Else
                            Context.Response.Write((globalObject.GetLoRaNodeID(CType(row(i), Integer)) & vbTab))
                        End If
                    ElseIf i = 2 AndAlso row(i) IsNot DBNull.Value AndAlso row(colcount - 1).ToString().Contains("LoRa") AndAlso row(colcount - 1).ToString().Contains("Humidity") Then
                        Context.Response.Write((globalObject.GetLoRaHumidityTempValue(CType(row(i), Decimal), (row(i + 1) = "C" Or row(i + 1) = "°C")) & vbTab))
                    ElseIf i = 7 AndAlso row(i) IsNot DBNull.Value AndAlso row(colcount - 1).ToString().Contains("LoRa") AndAlso row(colcount - 1).ToString().Contains("Humidity") Then
                        Context.Response.Write((globalObject.GetLoRaHumidityTempLimit(CType(row(i), Decimal), (row(3) = "C" Or row(3) = "°C")) & vbTab))
                    ElseIf i = 8 AndAlso row(i) IsNot DBNull.Value AndAlso row(colcount - 1).ToString().Contains("LoRa") AndAlso row(colcount - 1).ToString().Contains("Humidity") Then
                        Context.Response.Write((globalObject.GetLoRaHumidityTempLimit(CType(row(i), Decimal), (row(3) = "C" Or row(3) = "°C")) & vbTab))
                    ElseIf i = 4 AndAlso row(i) IsNot DBNull.Value AndAlso row(colcount - 1).ToString().Contains("LoRa") AndAlso row(colcount - 1).ToString().Contains("Humidity") Then
                        ' Above UCL compares Reading (2) with UCL (8) and Below LCL compares
                        ' Reading with LCL (7), matching the "humidity / temperature" text the
                        ' grid shows.
                        If (globalObject.GetLoRaHumidityValue(CType(row(2), Decimal)) > globalObject.GetLoRaHumidityValue(CType(row(8), Decimal))) Then
                            offlinechar = "True"
                        Else
                            offlinechar = "False"
                        End If
                        If globalObject.GetLoRaTempValue(CType(row(2), Decimal), (row(3) = "C" Or row(3) = "°C")) > _
                                 globalObject.GetLoRaTempLimit(CType(row(8), Decimal), (row(3) = "C" Or row(3) = "°C")) Then
                            offlinechar &= " / True"
                        Else
                            offlinechar &= " / False"
                        End If

                        Context.Response.Write((offlinechar & vbTab))
                    ElseIf i = 5 AndAlso row(i) IsNot DBNull.Value AndAlso row(colcount - 1).ToString().Contains("LoRa") AndAlso row(colcount - 1).ToString().Contains("Humidity") Then
                        If (globalObject.GetLoRaHumidityValue(CType(row(2), Decimal)) < globalObject.GetLoRaHumidityValue(CType(row(7), Decimal))) Then
                            offlinechar2 = "True"
                        Else
                            offlinechar2 = "False"
                        End If
                        If globalObject.GetLoRaTempValue(CType(row(2), Decimal), (row(3) = "C" Or row(3) = "°C")) < _
                        globalObject.GetLoRaTempLimit(CType(row(7), Decimal), (row(3) = "C" Or row(3) = "°C")) Then

                            offlinechar2 &= " / True"
                        Else
                            offlinechar2 &= " / False"
                        End If

                        Context.Response.Write((offlinechar2 & vbTab))
                    Else
                        ' Every other cell is written as text with semicolons removed.
                        Context.Response.Write((row(i).ToString().Replace(";", String.Empty) & vbTab))
                    End If
                Next
                Context.Response.Write(Environment.NewLine)
            Next

            ' The body is tab-separated text, sent as a download named with an .xls extension.
            Context.Response.ContentType = "text/csv"
            Context.Response.AppendHeader("Content-Disposition", "attachment; filename=TALVITRATableHistory.xls")
            ' Response.End stops the request by raising ThreadAbortException. The first Catch below
            ' raises it again, so the exit log line is not reached after a normal export.
            Context.Response.Flush() : Context.Response.SuppressContent = True
            Context.Response.End()
        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try

        globalObject.Log("Exit Export_Button_Click()", "TALVITRAWebApp", ModuleName)
    End Sub

    ''' <summary>
    ''' Does the same as AddNode_Button_Click and also reloads the grid. A single-ID list is
    ''' compared directly, and a longer list is split on commas.
    ''' </summary>
    Protected Sub StartNodeID_DropDownList_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles StartNodeID_DropDownList.SelectedIndexChanged
        If StartNodeID_DropDownList.Text = "Select" Then Exit Sub

        If SelectedNodeID_TextBox.Text <> "" Then
            Dim values As List(Of String)

            If SelectedNodeID_TextBox.Text.Contains(",") Then
                values = New List(Of String)(SelectedNodeID_TextBox.Text.Split(","))

                If values.IndexOf(StartNodeID_DropDownList.Text.Split("-")(0)) >= 0 Then Exit Sub
            Else
                If SelectedNodeID_TextBox.Text = StartNodeID_DropDownList.Text.Split("-")(0) Then Exit Sub
            End If

            SelectedNodeID_TextBox.Text = SelectedNodeID_TextBox.Text & "," & StartNodeID_DropDownList.Text.Split("-")(0)
        Else
            SelectedNodeID_TextBox.Text = StartNodeID_DropDownList.Text.Split("-")(0)
        End If

        ' Reloads through Page_Load so the grid shows the new node at once.
        Call Page_Load(sender, e)
    End Sub

    ''' <summary>
    ''' Clears the selection of every day-range item once the start date is edited by hand.
    ''' </summary>
    Protected Sub StartDT_Text_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles StartDT_Text.TextChanged
        For Each item As MenuItem In Menu1.Items
            Try : item.Selected = False : Catch ex As NullReferenceException : End Try ' Mono's Menu throws once it has cleared the selected item
        Next
    End Sub

    ''' <summary>
    ''' Runs before any control events, so culture-dependent parsing and formatting on this request
    ''' follow the browser's first language, which is passed as both arguments.
    ''' </summary>
    Protected Overrides Sub InitializeCulture()
        MyBase.InitializeCulture()

        Dim useLanguage As String
        useLanguage = ""
        If Request.UserLanguages IsNot Nothing AndAlso Request.UserLanguages.Length > 0 Then useLanguage = Request.UserLanguages(0)
        If (useLanguage <> "") Then
            globalObject.SetCulture(useLanguage, useLanguage)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the drop-down as "Select" followed by one "ID-description" entry per qualifying
    ''' node. If the query fails, the list keeps only the entries added so far.
    ''' </summary>
    Private Sub FillNodeList()
        Dim nodeText As String = ""
        Dim stringQuery As String = ""

        StartNodeID_DropDownList.Items.Clear()
        StartNodeID_DropDownList.Items.Add("Select")

        ' Only TALVITRA and WTR devices are offered. Columns come back as 0 NodeID, 1 description and 2
        ' NodeDetail.
        stringQuery = "SELECT [NodeID],[description],[NodeDetail] FROM [dbo].[Nodesettings] where (DeviceDetail='TALVITRA') or (DeviceDetail='WTR')"

        Try
            Dim ResultTable As DataTable = globalObject.GetDBSelectResult(stringQuery, DataType)
            Dim Count As Integer = 0
            For Count = 0 To ResultTable.Rows.Count - 1
                ' LoRa nodes show their converted ID in front of the "-", which the add handlers
                ' then take as the ID text.
                If ResultTable.Rows(Count)(2).ToString().Contains("LoRa") Then
                    If ResultTable.Rows(Count)(2).ToString().Contains("Mode") Then
                        nodeText = globalObject.GetLoRaNodeID_NewScheme(CType(ResultTable.Rows(Count)(0), Integer)) & "-" & ResultTable.Rows(Count)(1)
                    Else
                        nodeText = globalObject.GetLoRaNodeID(CType(ResultTable.Rows(Count)(0), Integer)) & "-" & ResultTable.Rows(Count)(1)
                    End If
                Else
                    nodeText = ResultTable.Rows(Count)(0) & "-" & ResultTable.Rows(Count)(1)
                End If
                StartNodeID_DropDownList.Items.Add(nodeText)
            Next

        Catch ex As Exception
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
        End Try

    End Sub

    ''' <summary>
    ''' Re-runs the query with the current dates and node list, or clears the grid when the list is
    ''' empty or ends in a comma.
    ''' </summary>
    Protected Sub Update_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Update_Button.Click
        globalObject.Log("Enter Update_Button_Click()", "TALVITRAWebApp", ModuleName)

        If Not IsNodeIdListValid() Then
            GridGroupingControl_TALVITRATable.DataSource = Nothing
            GridGroupingControl_TALVITRATable.DataBind()
        Else
            Call Update(Session("SortField"), Session("SortType"))

            ' The exit entry is logged only when a query was run.
            globalObject.Log("Exit Update_Button_Click()", "TALVITRAWebApp", ModuleName)
        End If
    End Sub

    Protected Sub StartCalendar_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs) Handles StartCalendar.SelectionChanged
        ' The picked date is written as a short date in the culture Update parses with, with no
        ' time part. The hour comes from the time list.
        StartDT_Text.Text = StartCalendar.SelectedDate.ToShortDateString()
        StartCalendar.Visible = False
    End Sub

    ''' <summary>
    ''' Shows or hides the start calendar on each click.
    ''' </summary>
    Protected Sub StartCalendarImageBtn_Click(ByVal sender As Object, ByVal e As EventArgs)
        If StartCalendar.Visible Then
            StartCalendar.Visible = False
        Else
            StartCalendar.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Works like the start calendar: it writes the short date into the end box and hides the
    ''' calendar.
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
