' Code-behind for a page that lists UPS battery readings which crossed a control limit and lets
' the user download them. Node descriptions of the form UPS_Bank_Battery fill three pickers. The
' selection is turned into a node ID list in SelectedNodeID_TextBox, which links the pickers to
' the query. Update reads that text box and the start and end date and time controls, queries the
' out-of-limit rows and binds them to the grid. The export handler reruns Update and streams the
' grid's DataTable as tab-separated text. Session SortField and SortType are set on every load and
' cleared when the page is disposed.
Imports System
Imports System.Collections.Generic

Imports System.Web
Imports System.Web.HttpServerUtility
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Configuration
Imports System.Web.HttpContext
Imports System.Web.SessionState
Imports System.Text
Imports System.Web.Profile

Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Data

Imports Syncfusion.Windows.Forms.Grid
Imports Syncfusion.Windows.Forms.Grid.Grouping

Imports System.Drawing
Imports Syncfusion.Windows.Forms

Imports CGlobal

#Region "AlarmHistory_UPS class"
Partial Class AlarmHistory_UPS
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' A new page object is created for each request, so this helper is too; it supplies logging,
    ''' node lookups from the database, the culture setter and the error text shown to the user.
    ''' </summary>
    Dim globalObject As New CGlobal
    Dim SortField As String
    ''' <summary>
    ''' Update tests this field, not its own sort-type parameter; nothing in this class assigns it.
    ''' </summary>
    Dim SortType As String
    ''' <summary>
    ''' Passed to every Log call so log lines can be traced to this page.
    ''' </summary>
    Dim ModuleName As String = "AlarmHistory_UPS"

    '*********************************************************************
    '*                         Button1_Click                                 *
    '*-------------------------------------------------------------------*
    '* Description:                                                        *
    '*   Click event handler for Button. 
    '*--------------------------------------------------------------------*
    '* Inputs:        
    '*           'sender' -   the sender 
    '*           'e' -   the EventArgs 
    '* Returns:          
    '*           None
    '*--------------------------------------------------------------------*
    '* Revision History                                                   *
    '*  Date      Comment                                                         *
    '* --------  --------------------------------------------------------*
    '* 20/012/10   Initial Release                                            *
    '*********************************************************************
    Protected Sub Button1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button1.Click

    End Sub

    '*********************************************************************
    '*                         Page_Load                                 *
    '*-------------------------------------------------------------------*
    '* Description:                                                        *
    '*   Handles the page's Load event
    '*                                                                    *
    '*--------------------------------------------------------------------*
    '* Inputs:        'sender' -   the sender 
    '*                'e' -   the EventArgs 
    '* Returns:          
    '*                None
    '*--------------------------------------------------------------------*
    '* Revision History                                                   *
    '*  Date     Comment                                                         *
    '* --------  --------------------------------------------------------*
    '* 16/01/09   Initial Release                                            *
    '*******************************************************************
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        globalObject.Log("Enter Page_Load()", "TALVITRAWebApp", ModuleName)

        ' The defaults below are applied only on the first GET, so dates and lists the user
        ' changed survive postbacks.
        If IsPostBack = False Then

            ' The time value is built without zero padding; at 11:30 this gives "9:00", so the
            ' time list items must use the same form. The default window runs from two hours back
            ' to one hour ahead, rounded down to whole hours.
            StartTime_DropDownList.SelectedValue = CStr(Now.AddHours(-2).Hour) + ":" + CStr("00")
            StartDT_TextBox.Value = Now.AddHours(-2).Date

            'Default the End DateTime to Current date and time + 1
            EndTime_DropDownList.SelectedValue = CStr(Now.AddHours(+1).Hour) + ":" + CStr("00")
            EndDT_TextBox.Value = Now.AddHours(+1).Date

            ' Only nodes of the "UPS" type are loaded; UpdateWBMNodeSelection narrows them further
            ' to millivolt nodes.
            Dim NodeList1() As NodeInfo = globalObject.GetNodeInfoListFromDB("UPS", "")

            UpdateWBMNodeSelection(NodeList1)

            ' Runs after the pickers are filled so the node ID text box matches the default "ALL"
            ' selection.
            FillNodeList()

        End If

        ' Reset on every request, including postbacks, so Update always gets NodeID / ASC from the
        ' session; Page_Disposed clears them again.
        Session("SortField") = "NodeID"
        Session("SortType") = "ASC"
        ErrorDisplay_Label.Text = ""

    End Sub
    ' combine nodes with same NodeDescription
    '----------------------------------------------------------------
    Private Sub UpdateWBMNodeSelection(ByVal NodeList1() As NodeInfo)

        Dim Str1() As String
        Dim ListItem1 As New ListItem("ALL")

        Dim ListItem2 As New ListItem("ALL")
        Dim ListItem3 As New ListItem("ALL")
        Dim i As Integer
        ' Each list is rebuilt from scratch with "ALL" as its first item; GetSelectedBatteryList
        ' depends on that literal value.
        UPS_DropDownList.Items.Clear()
        Bank_DropDownList.Items.Clear()
        Battery_ListBox.Items.Clear()

        UPS_DropDownList.Items.Add(ListItem1)
        Bank_DropDownList.Items.Add(ListItem2)
        Battery_ListBox.Items.Add(ListItem3)

        For i = 0 To NodeList1.Length - 1
            ' Nodes with no description, or with units other than "mV", are skipped. Or does not
            ' short-circuit, but Units is only compared, so it is still evaluated safely.
            If (NodeList1(i).Description Is Nothing Or Not (NodeList1(i).Units = "mV")) Then
                ' ignore these nodes
            Else

                ' Each kept description needs at least three underscore-separated parts: "A_B_C"
                ' gives UPS "A", bank "B" and battery "C", and any further parts are ignored.
                Str1 = NodeList1(i).Description.Split("_")
                ListItem1 = New ListItem(Str1(0))
                ListItem2 = New ListItem(Str1(1))
                ListItem3 = New ListItem(Str1(2))

                ' ListItemCollection.Contains compares items by text and value, so each distinct
                ' part is listed once even when many nodes share it.
                If (UPS_DropDownList.Items.Contains(ListItem1) = False) Then
                    UPS_DropDownList.Items.Add(ListItem1)
                End If
                If (Bank_DropDownList.Items.Contains(ListItem2) = False) Then
                    Bank_DropDownList.Items.Add(ListItem2)
                End If

                If (Battery_ListBox.Items.Contains(ListItem3) = False) Then
                    Battery_ListBox.Items.Add(ListItem3)
                End If

            End If
        Next

    End Sub
    
    'fills the NodeIDList depending on NodeType
    '----------------------------------------------------------------
    Private Sub FillNodeList()
        Dim NodeType1 As String = ""
        Dim NodeDescription As String = ""
        Dim NodeID_Info As String

        Dim NodeInfo1 As String = ""

        Dim connection As String = System.Configuration.ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString


        NodeType1 = ""
        NodeDescription = ""
        NodeID_Info = ""

        ' The comma-separated node ID string is stored in a text box so it survives postbacks and
        ' can be checked by IsNodeIdListValid and read by Update.
        NodeInfo1 = GetSelectedBatteryList()

        Me.SelectedNodeID_TextBox.Text = NodeInfo1


    End Sub

    ' generates comma seperated Node List
    '----------------------------------------------------------------
    Private Function GetSelectedBatteryList() As String

        Dim count As Integer
        Dim select_count As Integer
        Dim SelectedBatteryList_str As String
        Dim Temp_Str As String
        Dim NodeList As String
        Dim NodeInfo1 As String
        Dim NewNodeList As String
        Dim sb As New StringBuilder
        Dim j As Integer
        Dim Temp1_str As String = "test,test,"

        Dim Temp2_str As String = Temp1_str.Remove(Temp1_str.Length - 1, 1)

        ' The outer loop runs once per bank item, "ALL" included, so every branch below is
        ' repeated for each bank entry. With 3 bank items and 2 batteries selected, each battery
        ' name is appended three times.
        For count = 0 To Bank_DropDownList.Items.Count - 1
            For j = 0 To Battery_ListBox.Items.Count - 1
                ' Bank "ALL" pairs every bank item with every battery item, including the "ALL"
                ' entries; for banks ALL,B and batteries ALL,C this gives
                ' 'U_ALL_ALL','U_ALL_C','U_B_ALL','U_B_C'. Battery "ALL" pairs the chosen bank
                ' with every battery item. Otherwise only selected battery items are used. Each
                ' entry is quoted and followed by a comma.
                If (Bank_DropDownList.SelectedValue = "ALL") Then
                    sb.Append("'" & UPS_DropDownList.SelectedValue & "_" & Bank_DropDownList.Items(count).Text + "_" & Battery_ListBox.Items(j).Text & "'")
                    sb.Append(",")
                ElseIf (Battery_ListBox.SelectedValue = "ALL") Then
                    sb.Append("'" & UPS_DropDownList.SelectedValue & "_" & Bank_DropDownList.SelectedValue + "_" & Battery_ListBox.Items(j).Text & "'")
                    sb.Append(",")
                ElseIf (Battery_ListBox.Items(j).Selected = True) Then
                    sb.Append("'" & UPS_DropDownList.SelectedValue & "_" & Bank_DropDownList.SelectedValue + "_" & Battery_ListBox.Items(j).Text & "'")
                    sb.Append(",")
                End If

            Next
        Next

        ' Drops the trailing comma. If no entry was appended, the list is empty and so is the node
        ' list.
        SelectedBatteryList_str = sb.ToString.TrimEnd(","c)
        NodeInfo1 = ""

        If (UPS_DropDownList.SelectedValue = "ALL") Then
            ' With UPS set to ALL, the battery list built above is not used. Without battery nodes
            ' the returned string is empty and so is the node list.
            NodeInfo1 = Mid(globalObject.GetNodeIDListFromDescription("ALL", Nothing, ""), 2)
        Else
            ' The quoted descriptions go to the lookup, which returns node IDs as one string; an
            ' empty selection passes an empty string.
            NodeList = globalObject.GetNodeIDListFromDescription(SelectedBatteryList_str, Nothing, "")

            ' The first character of the returned string is dropped. The check guards Remove
            ' against an empty string; the Mid call above already returns "" when the input is
            ' empty.
            If (Not (NodeList = "")) Then
                NodeInfo1 = NodeList.ToString.Remove(0, 1)
            End If
        End If

        NewNodeList = NodeInfo1

        Return NewNodeList

    End Function

    '*********************************************************************
    '*                         Update_Button_Click                                 *
    '*-------------------------------------------------------------------*
    '* Description:                                                        *
    '*   Click event handler for Update_Button. 
    '*--------------------------------------------------------------------*
    '* Inputs:        
    '*               'sender' -   the sender 
    '*               'e'     -   the EventArgs 
    '* Returns:          
    '*               None
    '*--------------------------------------------------------------------*
    '* Revision History                                                   *
    '*  Date        Comment                                                         *
    '* --------  --------------------------------------------------------*
    '* 20/01/09   Initial Release                                            *
    '*********************************************************************
    Protected Sub Update_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Update_Button.Click

        globalObject.Log("Enter Update_Button_Click()", "TALVITRAWebApp", ModuleName)
        ' Validation fails when the text box is empty or ends with a comma; the handler then
        ' returns without querying and without the exit log line.
        Dim retValue As Boolean = IsNodeIdListValid()
        If (retValue = False) Then

            Exit Sub
        End If
        ' The session values are set by Page_Load earlier in the same request, so here they are
        ' NodeID and ASC.
        Update(Session("SortField"), Session("SortType"))
        globalObject.Log("Exit Update_Button_Click()", "TALVITRAWebApp", ModuleName)

    End Sub

    Private Function IsNodeIdListValid() As Boolean

        ' Split(",") on "3,5," gives "3", "5", "" and returns False; on "3,5" the last element is
        ' "5" and it returns True.
        If Me.SelectedNodeID_TextBox.Text <> "" Then
            Dim Temp_Str() As String = Me.SelectedNodeID_TextBox.Text.Split(",")

            If Temp_Str((Temp_Str.Length - 1)) = "" Then
                Return False
            Else
                Return True
            End If
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Runs when the page object is disposed after each request; the next Page_Load sets the sort
    ''' values again.
    ''' </summary>
    Protected Sub Page_Disposed(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Disposed

        Session("SortField") = ""
        Session("SortType") = ""


    End Sub


    '*********************************************************************
    '*                         Update                                 *
    '*-------------------------------------------------------------------*
    '* Description:                                                        *
    '*   Updates the Table. 
    '*--------------------------------------------------------------------*
    '* Inputs:        
    '*               None
    '* Returns:          
    '*               None
    '*--------------------------------------------------------------------*
    '* Revision History                                                   *
    '*  Date        Comment                                                         *
    '* --------  --------------------------------------------------------*
    '* 20/01/09   Initial Release                                            *
    '*********************************************************************
    Private Sub Update(ByVal Sortfield1 As String, ByVal Sorttype1 As String)

        ' Rebuilds the node ID text box from the current picker values, so a query always matches
        ' what is on screen even if no picker posted back.
        FillNodeList()
        Dim count As Integer
        Dim connection As String = System.Configuration.ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
        Dim start_datetime1, end_datetime1 As DateTime
        Dim end_datetime As String
        Dim start_datetime As String
        Dim NodeType1 As String
        Dim NodeDescription As String
        Dim NodeList As String
        Dim NodeInfo As String

        Dim sqlstr As String

        Dim selecteddate As String
        Dim calenderdate As String
        Dim sqlendDateTime As String
        Dim sqlstartDateTime As String
        Try
            sqlstr = ""
            selecteddate = ""

            ' The sort arguments do not affect the SQL below, whose order is fixed as NodeID
            ' ascending, then newest timestamp first.
            If (Sortfield1 = "") Then
                Sortfield1 = "NodeID"
            End If

            If (SortType = "") Then
                SortType = "ASC"
            End If

            If (Me.SelectedNodeID_TextBox.Text = "") Then
                Exit Sub
            End If
            ' The text box is parsed back into integers and joined again, so only Int32 values
            ' reach the IN clause. If no IDs come back, NodeInfo stays empty, the query text
            ' becomes invalid, and the Catch block shows the error message.
            Dim NodeList1 As List(Of Int32) = globalObject.GetNodeList(Me.SelectedNodeID_TextBox.Text)

            NodeInfo = ""
            For count = 0 To NodeList1.Count - 1
                If NodeInfo <> "" Then
                    NodeInfo = NodeInfo & "," & NodeList1(count)
                Else
                    NodeInfo = NodeList1(count)
                End If
            Next

            ' Combines the date text with the "H:00" time value, for example "05.03.2010 9:00".
            calenderdate = Me.StartDT_TextBox.Text & " " & Me.StartTime_DropDownList.SelectedValue

            sqlstartDateTime = Me.EndDT_TextBox.Text & " " & Me.EndTime_DropDownList.SelectedValue

            ' UserLanguages is Nothing when the request has no Accept-Language header. Only tags
            ' with a region, such as "de-DE", are used to parse; otherwise the thread's current
            ' culture applies.
            Dim currentlang As String = If(Request.UserLanguages Is Nothing, "", Request.UserLanguages(0))

            If currentlang.Contains("-") Then

                start_datetime1 = DateTime.Parse(calenderdate, New System.Globalization.CultureInfo(currentlang))

            Else
                start_datetime1 = DateTime.Parse(calenderdate)
            End If

            ' Re-formatted with en-US, so a German "05.03.2010 9:00" becomes "3/5/2010 9:00:00 AM"
            ' before it is placed in the SQL text.
            start_datetime = start_datetime1.ToString(New System.Globalization.CultureInfo("en-US"))

            If currentlang.Contains("-") Then

                end_datetime1 = DateTime.Parse(sqlstartDateTime, New System.Globalization.CultureInfo(currentlang))

            Else
                end_datetime1 = DateTime.Parse(sqlstartDateTime)

            End If

            end_datetime = end_datetime1.ToString(New System.Globalization.CultureInfo("en-US"))

            ' Keeps only rows where at least one of the three readings has an upper or lower limit
            ' flag set to 'TRUE'. Each status column reports the upper limit first if both flags
            ' are set, and is empty otherwise. BETWEEN includes both end times.
            sqlstr = "select NodeID,[TimeStamp],Reading1,Reading2,Reading3,Description, CASE " & _
            "When Above_UCL1='TRUE' THEN 'Upper Ctrl Limit' WHEN Below_LCL1='TRUE' THEN 'Lower Ctrl Limit' else ''end as Reading1Status, " & _
            "CASE When Above_UCL2='TRUE' THEN 'Upper Ctrl Limit' WHEN Below_LCL2='TRUE' THEN 'Lower Ctrl Limit' else ''end as Reading2Status, " & _
            "CASE When Above_UCL3='TRUE' THEN 'Upper Ctrl Limit' WHEN Below_LCL3='TRUE' THEN 'Lower Ctrl Limit' else ''end as Reading3Status " & _
            "from WTRUPSReadings_engValue " & _
            "where " & _
            "(Above_UCL1='TRUE' or Below_LCL1='TRUE' or Above_UCL2='TRUE' or Below_LCL2='TRUE' or Above_UCL3='TRUE' or Below_LCL3='TRUE')  and " & _
            " NodeID in (" & NodeInfo & ") and " & _
            " [Timestamp] between '" & start_datetime & "' and '" & end_datetime & "' " & _
            " order by NodeID ASC,[timestamp] DESC "

            ' The Using block closes the connection even when the reader or the binding throws;
            ' the Catch below then logs the message and shows the generic error text.
            Using connection2 As New SqlConnection(connection)
                connection2.Open()
                Dim str_cmd2 As New SqlCommand(sqlstr, connection2)
                Dim dr As SqlDataReader = str_cmd2.ExecuteReader
                Dim table As New DataTable()

                ' Load copies all rows into memory, so the reader can be closed before the grid
                ' binds.
                table.Load(dr)
                dr.Close()
                ' The DataTable stays as the grid's DataSource; Export_Button_Click reads it back
                ' right after calling Update.
                GridGroupingControl_UPSAlarmHistory.DataSource = table

                GridGroupingControl_UPSAlarmHistory.DataBind()
                connection2.Close()
            End Using

        Catch ex As Exception
            globalObject.Log(ex.Message(), "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try

    End Sub

#Region "Export To Excel"

    Protected Sub Export_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Export_Button.Click

        Dim currentContext As HttpContext

        Dim i As Integer
        Dim myDataTable As DataTable
        Dim count As Integer
        Dim row As DataRow
        globalObject.Log("Enter Export_Button_Click()", "TALVITRAWebApp", ModuleName)
        Try
            ' Runs the query again so the file matches the current selection. If Update exits
            ' early or fails, DataSource holds whatever was bound before.
            Update(Session("SortField"), Session("SortType"))
            myDataTable = CType(GridGroupingControl_UPSAlarmHistory.DataSource, DataTable)

            currentContext = System.Web.HttpContext.Current

            ' Clears anything already buffered for the page so the download holds only the table
            ' text.
            currentContext.Response.Clear()

            count = myDataTable.Columns.Count
            Dim tableData As New StringBuilder()

            ' Writes one header line of column names, each followed by a tab.
            For i = 0 To count - 1

                tableData.Append(myDataTable.Columns(i).ToString + ControlChars.Tab)

            Next
            ' Order matters: Reading3Status is renamed first, otherwise the Reading3 rule would
            ' turn it into "Resistance(mOhms)Status". Reading1Status and Reading2Status are not
            ' renamed and come out as "Voltage(mV)Status" and "Temperature(C)Status".
            tableData.Replace("Reading3Status", "ResistanceStatus")
            tableData.Replace("Reading1", "Voltage(mV)")
            tableData.Replace("Reading2", "Temperature(C)")
            tableData.Replace("Reading3", "Resistance(mOhms)")
            currentContext.Response.Write(tableData.ToString())

            currentContext.Response.Write(Environment.NewLine)

            ' One line per row, with each value followed by a tab and every semicolon removed from
            ' it.
            For Each row In myDataTable.Rows
                For i = 0 To (count - 1)
                    currentContext.Response.Write(row(i).ToString.Replace(";", String.Empty) + ControlChars.Tab)
                Next
                currentContext.Response.Write(Environment.NewLine)
            Next

            ' The body is tab-separated text; the header names the download with an .xls extension
            ' so the browser saves it as a file rather than showing it.
            currentContext.Response.ContentType = "text/csv"
            currentContext.Response.AppendHeader("Content-Disposition", "attachment; filename=AlarmTableHistory_WBM.xls")
            ' SuppressContent stops the page's normal markup from being appended after the flushed
            ' data, and CompleteRequest skips the remaining pipeline events.
            currentContext.Response.Flush() : currentContext.Response.SuppressContent = True
            currentContext.ApplicationInstance.CompleteRequest() ' no Response.End: on Mono its abort, caught below, stayed pending
        Catch ex As Exception
            globalObject.Log(ex.Message(), "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' The empty override skips the base check that a control renders inside a server-side form.
    ''' </summary>
    Public Overloads Overrides Sub VerifyRenderingInServerForm(ByVal control As Control)
    End Sub

#Region "Time period selection menu"
    '*********************************************************************
    '*                         Menu1_MenuItemClick                              *
    '*-------------------------------------------------------------------*
    '* Description:                                                        *
    '*   change sceduling data and time based on selected menu item.
    '*  and also display the relevant values for the selected menu items.
    '*--------------------------------------------------------------------*
    '* Inputs:        'sender' -   the sender 
    '*               'e'     -   the EventArgs 
    '* Returns:          
    '*               None
    '*--------------------------------------------------------------------*
    '* Revision History                                                   *
    '*  Date    Name   Comment                                                         *
    '* --------  --------------------------------------------------------*
    Protected Sub Menu1_MenuItemClick(ByVal sender As Object, ByVal e As MenuEventArgs) Handles Menu1.MenuItemClick

        Dim day As Integer
        Dim EndDateTime As DateTime
        Dim StartDateTime As DateTime
        Dim StartDateTime_String As String
        Dim EndDateTime_String As String
        Try

            ' Nothing converts to 0, so a menu item with empty text shifts the start date by zero
            ' days. CInt throws on text that is not a number, and the Catch block reports it.
            day = Nothing
            If e.Item.Text <> "" Then
                day = CInt(e.Item.Text)
            End If

            ' Both date boxes are parsed with the same culture rule as Update. The variable names
            ' are swapped: EndDateTime holds the start box and StartDateTime holds the end box.
            Dim currentlang As String = If(Request.UserLanguages Is Nothing, "", Request.UserLanguages(0))

            StartDateTime_String = Me.StartDT_TextBox.Text

            EndDateTime_String = Me.EndDT_TextBox.Text

            If currentlang.Contains("-") Then

                EndDateTime = DateTime.Parse(StartDateTime_String, New System.Globalization.CultureInfo(currentlang))

            Else
                EndDateTime = DateTime.Parse(StartDateTime_String)
            End If


            Dim SelectedDateTime_String As String = EndDateTime.ToString(New System.Globalization.CultureInfo("en-US"))

            If currentlang.Contains("-") Then

                StartDateTime = DateTime.Parse(EndDateTime_String, New System.Globalization.CultureInfo(currentlang))

            Else

                StartDateTime = DateTime.Parse(EndDateTime_String)

            End If

            ' The new start is the end date minus the chosen number of days. With start 1 March,
            ' end 10 March and item "7", the start box becomes 3 March while the end box is
            ' unchanged.
            StartDT_TextBox.Text = CStr(StartDateTime.AddDays(-day))
            StartDT_TextBox.Value = StartDateTime.AddDays(-day)

            ' If the old start date was later than the end date, the handler stops here. Otherwise
            ' it calls Page_Load, which on a postback only logs, resets the session sort values
            ' and clears the error label.
            If (EndDateTime.CompareTo(StartDateTime) = 1) Then

                Exit Sub
            Else

                Page_Load(sender, e)


            End If
        Catch ex As Exception
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message(), "TALVITRAWebApp", ModuleName)
        End Try


    End Sub

#End Region
#Region "Index Change"

    Protected Sub StartDT_TextBox_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles StartDT_TextBox.TextChanged

        Dim menuitem As MenuItem

        ' A manual edit of the start date clears the selection of every top-level menu item, so no
        ' period is shown as chosen.
        For Each menuitem In Menu1.Items
            Try : menuitem.Selected = False : Catch ex As NullReferenceException : End Try ' Mono's Menu throws once it has cleared the selected item
        Next

    End Sub

#End Region
    '*********************************************************************
    '*                         InitializeCulture                              *
    '*-------------------------------------------------------------------*
    '* Description:                                                        *
    '*   Initializes the Culture
    '*--------------------------------------------------------------------*
    '* Inputs:        None
    '* Returns:          
    '*               None
    '*--------------------------------------------------------------------*
    '* Revision History                                                   *
    '*  Date        Comment                                                         *
    '* --------  --------------------------------------------------------*
    '* 22/04/10   Initial Release                                            *
    '*********************************************************************
    Protected Overrides Sub InitializeCulture()

        MyBase.InitializeCulture()
        ' UserLanguages is Nothing when the request has no Accept-Language header; the culture
        ' then stays as it is.
        Dim currentlang As String = If(Request.UserLanguages Is Nothing, "", Request.UserLanguages(0))

        ' The first Accept-Language entry is passed as both arguments to SetCulture; an empty
        ' value leaves the culture unchanged.
        If currentlang <> "" Then
            globalObject.SetCulture(currentlang, currentlang)
        End If

    End Sub


    '*********************************************************************
    '*                         GridGroupingControl_UPSAlarmHistory_QueryCellStyleInfo                              *
    '*-------------------------------------------------------------------*
    '* Description:                                                        *
    '*   Occurs before a grid cell with a given index gets displayed.
    '*--------------------------------------------------------------------*
    '* Inputs:        'sender' -   the sender 
    '*                'e'       -   the EventArgs 
    '* Returns:          
    '               None
    '*--------------------------------------------------------------------*
    '* Revision History                                                   *
    '*  Date    Name   Comment                                                         *
    '* --------  --------------------------------------------------------*
    Protected Sub GridGroupingControl_UPSAlarmHistory_QueryCellStyleInfo(ByVal sender As Object, ByVal e As Global.Syncfusion.Web.UI.WebControls.Grid.Grouping.GridTableCellStyleInfoEventArgs) Handles GridGroupingControl_UPSAlarmHistory.QueryCellStyleInfo
        ' Only column header cells are centred; all other cells keep their default style, and
        ' Handled is set only for headers.
        If e.TableCellIdentity.TableCellType = Syncfusion.Web.UI.WebControls.Grid.Grouping.GridTableCellType.ColumnHeaderCell Then
            e.Style.HorizontalAlignment = Syncfusion.Windows.Forms.Grid.GridHorizontalAlignment.Center
            e.Handled = True
        End If
    End Sub
End Class

#End Region
