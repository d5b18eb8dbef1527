' Builds the site master page's header label and navigation menu from a single settings table.
' Page_Load sets the request thread's culture from the browser's first preferred language, reads
' the site name and a semicolon-separated list of installed device types, and then, on the first
' request only, calls UpdateMenu. UpdateMenu reads that list through the shared DeviceType field,
' so Page_Load must fill it before the call. For each known top-level menu item, UpdateMenu clears
' the children and either points the item straight at one device page or adds one child per
' installed type. Any exception in this sequence is logged, and the rest of the work on that
' request stops.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI.Page
Imports System.Configuration

Partial Public Class MasterPage
    Inherits System.Web.UI.MasterPage
    ''' <summary>
    ''' Used here only to log the exceptions caught in Page_Load.
    ''' </summary>
    Dim globalObject As New CGlobal
    ''' <summary>
    ''' Holds the device-type list from the second SiteSettings column. Page_Load fills it on every
    ''' request and UpdateMenu only reads it, so it must be set before UpdateMenu runs.
    ''' </summary>
    Dim DeviceType As String = ""


    ''' <summary>
    ''' Runs on every request, postbacks included. The label and DeviceType are refreshed each time,
    ''' but the menu is rebuilt only on the first request.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim Connstr As String = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
        ' Every row of SiteSettings is read, but each row overwrites the previous values, so with
        ' several rows the last one returned wins. With no rows, both values stay empty.
        Dim Sqlcmd As String = "SELECT Sitename,Modem_PhoneNum from SiteSettings"
        Try

            Dim tempCulture As String = ""
            ' Only the first language is used. When the browser sends none, the server's default
            ' culture is kept.
            If Request.UserLanguages IsNot Nothing AndAlso Request.UserLanguages.Length > 0 Then tempCulture = Request.UserLanguages(0)
            If tempCulture <> "" Then
                ' A language tag that CreateSpecificCulture cannot map throws here, before the
                ' database is read. The catch below then logs it, and neither the site name nor
                ' the menu is updated on that request.
                System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture(tempCulture)
            End If
            Using conn As New SqlConnection(Connstr)
                'NOTE: Opening Connection
                conn.Open()
                'Fetching data from DataBase
                Dim command As New System.Data.SqlClient.SqlCommand(Sqlcmd, conn)
                Dim DataReader As SqlDataReader = command.ExecuteReader
                Dim sitename As String = ""
                Do While DataReader.Read()
                    ' IIf evaluates both branches and returns Object, so the assignment to String
                    ' depends on implicit conversion. DBNull is mapped to an empty string first,
                    ' because converting DBNull itself to String would throw.
                    sitename = IIf(DataReader(0) Is DBNull.Value, "", DataReader(0))
                    ' The column named Modem_PhoneNum is what supplies the device-type list, for
                    ' example ";TALVITRA/WTR;WFM".
                    DeviceType = IIf(DataReader(1) Is DBNull.Value, "", DataReader(1))
                Loop
                ' An empty list falls back to TALVITRA/WTR alone, with the leading semicolon the split
                ' in UpdateMenu expects.
                If DeviceType = "" Then DeviceType = ";TALVITRA/WTR"
                ' An empty site name keeps whatever text the label's markup already holds.
                If sitename <> "" Then Label1.Text = sitename
                'NOTE: closing Connection
                conn.Close()
            End Using

            ' On postbacks the menu keeps whatever items the Menu control carries across, so a
            ' change to SiteSettings reaches the menu only on a fresh page load.
            If Not (IsPostBack) Then

                UpdateMenu()
            End If

        Catch ex As Exception
            ' Failures in culture setup, the query or the menu rebuild all end here. The page
            ' still renders with its markup defaults plus whatever was changed before the failure.
            globalObject.Log("Page_Load() Error;" + ex.Message, "TALVITRAWebApp", "Masterpage.master.vb")
        End Try
    End Sub

    ''' <summary>
    ''' Reshapes top-level menu items matched by their display text, not their position. With one
    ''' installed type, each known item links straight to that type's page. With several types, each
    ''' item gets one child per matching type and links to its first child. Items whose text matches
    ''' no branch are left as they are.
    ''' </summary>
    Sub UpdateMenu()
        Dim temp As String = DeviceType
        Dim a As Integer
        Dim strarray As String()
        ' DeviceType carries a leading semicolon, so the split gives one empty element plus one
        ' per device type: ";TALVITRA/WTR" gives 2 elements (UBound 1) and ";TALVITRA/WTR;WFM" gives 3
        ' (UBound 2). Throughout UpdateMenu, UBound(strarray) = 1 means exactly one installed
        ' type.
        strarray = temp.Split(New Char(0) {";"c})

        If strarray.Length = 0 Then Exit Sub
        ' Removes the fourth top-level item by position, before the loop, so the loop sees the
        ' shortened list. This depends on the menu markup keeping that item at index 3.
        If Not DeviceType.Contains("WSTM") Then Menu1.Items.RemoveAt(3)
        Dim AppName As String
        a = 0

        ' The upper bound is evaluated once at loop start. Nothing inside the loop removes
        ' top-level items, so every index stays valid.
        For a = 0 To Menu1.Items.Count - 1

            AppName = Menu1.Items(a).Text
            ' Checks run in a fixed order: TALVITRA/WTR, WFM, WSTM, WBM, WBC. That order sets the
            ' child order and therefore the parent's link. For ";WBM;WFM" the children are WFM
            ' then WBM, and Readings links to Default_Freezer.aspx.
            If AppName = "Readings" Then
                Dim Readings As MenuItem
                'Delete ChildItems to reestablish 
                Readings = Menu1.Items(a)
                ' Clearing first means the children reflect only the current DeviceType, whatever
                ' the markup put there.
                Readings.ChildItems.Clear()

                ' Matching is by substring over the whole list, not entry by entry. So any entry
                ' that contains one of these tokens satisfies that check.
                If DeviceType.Contains("TALVITRA/WTR") Then
                    ' In the single-type case, every check that matches overwrites the item's
                    ' link, so the last match in check order wins. For example, "WFM;WBM" without
                    ' a leading semicolon splits into two elements, so it counts as one type. Both
                    ' checks match, and the link ends as Default_UPS.aspx.
                    If UBound(strarray) = 1 Then
                        Menu1.Items(a).NavigateUrl = "~/Default_TALVITRA.aspx"

                    Else
                        Dim WGRR = New System.Web.UI.WebControls.MenuItem
                        WGRR.Text = "TALVITRA/WTR"
                        WGRR.NavigateUrl = "~/Default_TALVITRA.aspx"
                        Readings.ChildItems.Add(WGRR)

                    End If
                End If

                If DeviceType.Contains("WFM") Then
                    If UBound(strarray) = 1 Then
                        Menu1.Items(a).NavigateUrl = "~/Default_Freezer.aspx"

                    Else
                        Dim WFMR = New System.Web.UI.WebControls.MenuItem
                        WFMR.Text = "WFM"
                        WFMR.NavigateUrl = "~/Default_Freezer.aspx"
                        Readings.ChildItems.Add(WFMR)

                    End If
                End If
                If DeviceType.Contains("WSTM") Then
                    If UBound(strarray) = 1 Then
                        Menu1.Items(a).NavigateUrl = "~/Default_ST.aspx"

                    Else

                        Dim WSTMR = New System.Web.UI.WebControls.MenuItem
                        WSTMR.Text = "WSTM"
                        WSTMR.NavigateUrl = "~/Default_ST.aspx"
                        Readings.ChildItems.Add(WSTMR)

                    End If
                End If

                If DeviceType.Contains("WBM") Then
                    If UBound(strarray) = 1 Then
                        Menu1.Items(a).NavigateUrl = "~/Default_UPS.aspx"

                    Else
                        Dim WBMR = New System.Web.UI.WebControls.MenuItem
                        WBMR.Text = "WBM"
                        WBMR.NavigateUrl = "~/Default_UPS.aspx"
                        Readings.ChildItems.Add(WBMR)

                    End If
                End If


                If DeviceType.Contains("WBC") Then
                    If UBound(strarray) = 1 Then
                        Menu1.Items(a).NavigateUrl = "~/Default_UPS_Current.aspx"

                    Else
                        Dim WBCMR = New System.Web.UI.WebControls.MenuItem
                        ' The checked token is WBC, but the child is labelled WBCM.
                        WBCMR.Text = "WBCM"
                        WBCMR.NavigateUrl = "~/Default_UPS_Current.aspx"
                        Readings.ChildItems.Add(WBCMR)

                    End If
                End If
                ' With several types, the parent also links to its first child. If none of the
                ' types matched this item, ChildItems(0) throws, and Page_Load's catch logs it and
                ' leaves the remaining top-level items unprocessed. For ";WFM;WSTM" the first
                ' child is WFM, so the link becomes Default_Freezer.aspx.
                If UBound(strarray) > 1 Then
                    Menu1.Items(a).NavigateUrl = Menu1.Items(a).ChildItems(0).NavigateUrl
                End If

            ElseIf AppName = "Status" Then
                Dim NodeStatus As MenuItem
                'Delete ChildItems to reestablish 
                NodeStatus = Menu1.Items(a)
                NodeStatus.ChildItems.Clear()


                ' The three node types share one status page, so the Or adds a single child even
                ' when two or all three are installed. For ";TALVITRA/WTR;WFM;WBM" there are two
                ' children, Battery and Signal Strength then WBM, and Status links to
                ' NodeStatus.aspx.
                If DeviceType.Contains("TALVITRA/WTR") Or DeviceType.Contains("WFM") Or DeviceType.Contains("WSTM") Then

                    If UBound(strarray) = 1 Then
                        Menu1.Items(a).NavigateUrl = "~/NodeStatus.aspx"

                    Else
                        Dim BattSingalStrength = New System.Web.UI.WebControls.MenuItem
                        BattSingalStrength.Text = "Battery and Signal Strength"
                        BattSingalStrength.NavigateUrl = "~/NodeStatus.aspx"
                        NodeStatus.ChildItems.Add(BattSingalStrength)
                    End If
                End If

                If DeviceType.Contains("WBM") Then
                    If UBound(strarray) = 1 Then
                        Menu1.Items(a).NavigateUrl = "~/Graph_UPS_BatteryStatus.aspx"

                    Else
                        Dim WBMS = New System.Web.UI.WebControls.MenuItem
                        WBMS.Text = "WBM"
                        WBMS.NavigateUrl = "~/Graph_UPS_BatteryStatus.aspx"
                        NodeStatus.ChildItems.Add(WBMS)
                    End If
                End If
                ' Status has no WBC branch, and a trailing semicolon also counts as an element. So
                ' ";WBC;" splits into three elements and is treated as multi-type. No child is
                ' added here, and ChildItems(0) throws.
                If UBound(strarray) > 1 Then
                    Menu1.Items(a).NavigateUrl = Menu1.Items(a).ChildItems(0).NavigateUrl
                End If

            ElseIf AppName = "Graph" Then
                Dim Graph As MenuItem
                'Delete ChildItems to reestablish 
                Graph = Menu1.Items(a)
                Graph.ChildItems.Clear()

                If DeviceType.Contains("TALVITRA/WTR") Then
                    If UBound(strarray) = 1 Then
                        Menu1.Items(a).NavigateUrl = "~/Graph.aspx"

                    Else
                        Dim WGRG = New System.Web.UI.WebControls.MenuItem
                        WGRG.Text = "TALVITRA/WTR"
                        WGRG.ToolTip = "Display Node data on Chart graph"
                        WGRG.NavigateUrl = "~/Graph.aspx"
                        Graph.ChildItems.Add(WGRG)

                    End If
                End If

                If DeviceType.Contains("WFM") Then
                    If UBound(strarray) = 1 Then
                        Menu1.Items(a).NavigateUrl = "~/Graph_Freezer.aspx"

                    Else
                        Dim WFMG = New System.Web.UI.WebControls.MenuItem
                        WFMG.Text = "WFM"
                        WFMG.ToolTip = "Display Voltage, Temperature, Current,Door Switch on 4 chart graph"
                        WFMG.NavigateUrl = "~/Graph_Freezer.aspx"

                        Graph.ChildItems.Add(WFMG)

                    End If
                End If

                If DeviceType.Contains("WSTM") Then

                    If UBound(strarray) = 1 Then
                        Menu1.Items(a).NavigateUrl = "~/Graph_ST.aspx"

                    Else

                        Dim WSTMG = New System.Web.UI.WebControls.MenuItem
                        WSTMG.Text = "WSTM"
                        WSTMG.ToolTip = "Display Steam Trap Nodes on 2 graph, with axis aligned"
                        WSTMG.NavigateUrl = "~/Graph_ST.aspx"
                        Graph.ChildItems.Add(WSTMG)

                    End If
                End If

                If DeviceType.Contains("WBM") Then
                    If UBound(strarray) = 1 Then
                        Menu1.Items(a).NavigateUrl = "~/Graph_UPS.aspx"

                    Else
                        Dim WBMG = New System.Web.UI.WebControls.MenuItem
                        WBMG.Text = "WBM"
                        WBMG.ToolTip = "Display Voltage/Temperature/Resistance on Chart Graph"
                        WBMG.NavigateUrl = "~/Graph_UPS.aspx"
                        Graph.ChildItems.Add(WBMG)

                    End If
                End If

                If DeviceType.Contains("WBC") Then
                    If UBound(strarray) = 1 Then
                        Menu1.Items(a).NavigateUrl = "~/Graph_UPSCurrent.aspx"

                    Else
                        Dim WBCMG = New System.Web.UI.WebControls.MenuItem
                        WBCMG.Text = "WBCM"
                        WBCMG.ToolTip = "Display Battery Current on Chart Graph"
                        WBCMG.NavigateUrl = "~/Graph_UPSCurrent.aspx"
                        Graph.ChildItems.Add(WBCMG)

                    End If
                End If
                ' For ";WBM;WBC" the children are WBM then WBCM, so Graph links to Graph_UPS.aspx.
                If UBound(strarray) > 1 Then
                    Menu1.Items(a).NavigateUrl = Menu1.Items(a).ChildItems(0).NavigateUrl
                End If

            ElseIf AppName = "Table" Then

                Dim Table As MenuItem
                'Delete ChildItems to reestablish 
                Table = Menu1.Items(a)
                Table.ChildItems.Clear()

                If DeviceType.Contains("TALVITRA/WTR") Then
                    If UBound(strarray) = 1 Then
                        Menu1.Items(a).NavigateUrl = "~/Table.aspx"

                    Else
                        Dim WGRT = New System.Web.UI.WebControls.MenuItem
                        WGRT.Text = "TALVITRA/WTR"
                        WGRT.ToolTip = "Display TALVITRA/WTR Node data on Table"
                        WGRT.NavigateUrl = "~/Table.aspx"
                        Table.ChildItems.Add(WGRT)

                    End If
                End If

                If DeviceType.Contains("WFM") Then
                    If UBound(strarray) = 1 Then
                        Menu1.Items(a).NavigateUrl = "~/Table_Freezer.aspx"

                    Else
                        Dim WFMT = New System.Web.UI.WebControls.MenuItem
                        WFMT.Text = "WFM"
                        WFMT.ToolTip = "Display Freezer Voltage, Temperature, Current,Door Switch on Table"
                        WFMT.NavigateUrl = "~/Table_Freezer.aspx"

                        Table.ChildItems.Add(WFMT)

                    End If
                End If

                If DeviceType.Contains("WSTM") Then
                    If UBound(strarray) = 1 Then
                        Menu1.Items(a).NavigateUrl = "~/Table_ST.aspx"

                    Else
                        Dim WSTMT = New System.Web.UI.WebControls.MenuItem
                        WSTMT.Text = "WSTM"
                        WSTMT.ToolTip = "Display Steam Trap Nodes on Table"
                        WSTMT.NavigateUrl = "~/Table_ST.aspx"
                        Table.ChildItems.Add(WSTMT)

                    End If
                End If

                If DeviceType.Contains("WBM") Then
                    If UBound(strarray) = 1 Then
                        Menu1.Items(a).NavigateUrl = "~/Table_UPS.aspx"

                    Else
                        Dim WBMT = New System.Web.UI.WebControls.MenuItem
                        WBMT.Text = "WBM"
                        WBMT.ToolTip = "Display Battery Voltage/Temperature/Resistance on Table"
                        WBMT.NavigateUrl = "~/Table_UPS.aspx"
                        Table.ChildItems.Add(WBMT)

                    End If
                End If
                If DeviceType.Contains("WBC") Then
                    If UBound(strarray) = 1 Then
                        Menu1.Items(a).NavigateUrl = "~/Table_UPSCurrent.aspx"

                    Else
                        Dim WBCMT = New System.Web.UI.WebControls.MenuItem
                        WBCMT.Text = "WBCM"
                        WBCMT.ToolTip = "Display Battery Bank current in Table"
                        WBCMT.NavigateUrl = "~/Table_UPSCurrent.aspx"
                        Table.ChildItems.Add(WBCMT)

                    End If
                End If
                ' The same first-child rule applies. For ";WSTM;WBM" Table links to Table_ST.aspx.
                If UBound(strarray) > 1 Then
                    Menu1.Items(a).NavigateUrl = Menu1.Items(a).ChildItems(0).NavigateUrl
                End If

            ElseIf AppName = "Reports" Then
                Dim Reports As MenuItem
                'Delete ChildItems to reestablish 
                Reports = Menu1.Items(a)
                Reports.ChildItems.Clear()


                ' Only WSTM has a report page here. Unlike the other items, Reports never copies a
                ' child's link to itself. So with several types it keeps its markup link and shows
                ' the WSTM child only when WSTM is installed.
                If DeviceType.Contains("WSTM") Then
                    If UBound(strarray) = 1 Then
                        Menu1.Items(a).NavigateUrl = "~/ExeSummary_ST.aspx"

                    Else
                        Dim WSTMR = New System.Web.UI.WebControls.MenuItem
                        WSTMR.Text = "WSTM"
                        WSTMR.ToolTip = "Display Steam trap  Executive Summary Report"
                        WSTMR.NavigateUrl = "~/ExeSummary_ST.aspx"
                        Reports.ChildItems.Add(WSTMR)

                    End If
                End If

            ElseIf AppName = "Alarm History" Then
                Dim AlarmHistory As MenuItem
                'Delete ChildItems to reestablish 
                AlarmHistory = Menu1.Items(a)
                AlarmHistory.ChildItems.Clear()

                If DeviceType.Contains("TALVITRA/WTR") Then
                    If UBound(strarray) = 1 Then
                        Menu1.Items(a).NavigateUrl = "~/AlarmHistory.aspx"

                    Else
                        Dim WGRA = New System.Web.UI.WebControls.MenuItem
                        WGRA.Text = "TALVITRA/WTR"
                        WGRA.ToolTip = "Display TALVITRA Node Alarm History on Table"

                        WGRA.NavigateUrl = "~/AlarmHistory.aspx"
                        AlarmHistory.ChildItems.Add(WGRA)

                    End If
                End If

                If DeviceType.Contains("WFM") Then
                    If UBound(strarray) = 1 Then
                        Menu1.Items(a).NavigateUrl = "~/AlarmHistory_Freezer.aspx"

                    Else
                        Dim WFMA = New System.Web.UI.WebControls.MenuItem
                        WFMA.Text = "WFM"
                        WFMA.ToolTip = "Display Freezer nodes alarm history on Table"
                        WFMA.NavigateUrl = "~/AlarmHistory_Freezer.aspx"

                        AlarmHistory.ChildItems.Add(WFMA)

                    End If
                End If

                If DeviceType.Contains("WSTM") Then
                    If UBound(strarray) = 1 Then
                        Menu1.Items(a).NavigateUrl = "~/AlarmHistory_ST.aspx"

                    Else

                        Dim WSTMA = New System.Web.UI.WebControls.MenuItem
                        WSTMA.Text = "WSTM"
                        WSTMA.ToolTip = "Display Steam Trap Nodes Alarm history on Table"
                        WSTMA.NavigateUrl = "~/AlarmHistory_ST.aspx"
                        AlarmHistory.ChildItems.Add(WSTMA)

                    End If
                End If

                If DeviceType.Contains("WBM") Then
                    If UBound(strarray) = 1 Then
                        Menu1.Items(a).NavigateUrl = "~/AlarmHistory_UPS.aspx"

                    Else
                        Dim WBMA = New System.Web.UI.WebControls.MenuItem
                        WBMA.Text = "WBM"
                        WBMA.ToolTip = "Display Battery Alarm history on Table"
                        WBMA.NavigateUrl = "~/AlarmHistory_UPS.aspx"
                        AlarmHistory.ChildItems.Add(WBMA)

                    End If
                End If

                If DeviceType.Contains("WBC") Then
                    If UBound(strarray) = 1 Then
                        Menu1.Items(a).NavigateUrl = "~/AlarmHistory_UPSCurrent.aspx"

                    Else
                        Dim WBCMA = New System.Web.UI.WebControls.MenuItem
                        WBCMA.Text = "WBCM"
                        WBCMA.ToolTip = "Display Bank Current Alarm history on Table"
                        WBCMA.NavigateUrl = "~/AlarmHistory_UPSCurrent.aspx"

                        AlarmHistory.ChildItems.Add(WBCMA)

                    End If
                End If
                ' For ";TALVITRA/WTR;WBC" the children are TALVITRA/WTR then WBCM, so Alarm
                ' History links to AlarmHistory.aspx.
                If UBound(strarray) > 1 Then
                    Menu1.Items(a).NavigateUrl = Menu1.Items(a).ChildItems(0).NavigateUrl
                End If

            ElseIf AppName = "Configuration" Then
                Dim NodeConfig As MenuItem

                'Delete ChildItems to reestablish 
                NodeConfig = Menu1.Items(a)
                NodeConfig.ChildItems.Clear()


                ' All types share NodeConfig.aspx, and the DeviceDetail query value selects the
                ' type. The WBM entry passes UPS rather than its own token.
                If DeviceType.Contains("TALVITRA/WTR") Then
                    If UBound(strarray) = 1 Then
                        Menu1.Items(a).NavigateUrl = "~/NodeConfig.aspx?DeviceDetail=TALVITRA"

                    Else
                        Dim WGRC = New System.Web.UI.WebControls.MenuItem
                        WGRC.Text = "TALVITRA/WTR"
                        WGRC.ToolTip = "Display TALVITRA/WTR Node Configuration data"
                        WGRC.NavigateUrl = "~/NodeConfig.aspx?DeviceDetail=TALVITRA"
                        NodeConfig.ChildItems.Add(WGRC)

                    End If
                End If

                If DeviceType.Contains("WFM") Then
                    If UBound(strarray) = 1 Then
                        Menu1.Items(a).NavigateUrl = "~/NodeConfig.aspx?DeviceDetail=WFM"

                    Else
                        Dim WFMC = New System.Web.UI.WebControls.MenuItem
                        WFMC.Text = "WFM"
                        WFMC.ToolTip = "Display Freezer Voltage, Temperature, Current,Door Switch Configuration data"
                        WFMC.NavigateUrl = "~/NodeConfig.aspx?DeviceDetail=WFM"

                        NodeConfig.ChildItems.Add(WFMC)

                    End If
                End If

                If DeviceType.Contains("WSTM") Then
                    If UBound(strarray) = 1 Then
                        Menu1.Items(a).NavigateUrl = "~/NodeConfig.aspx?DeviceDetail=WSTM"

                    Else
                        Dim WSTMC = New System.Web.UI.WebControls.MenuItem
                        WSTMC.Text = "WSTM"
                        WSTMC.ToolTip = "Display Steam Trap Nodes Configuration data"
                        WSTMC.NavigateUrl = "~/NodeConfig.aspx?DeviceDetail=WSTM"
                        NodeConfig.ChildItems.Add(WSTMC)

                    End If
                End If

                If DeviceType.Contains("WBM") Then
                    If UBound(strarray) = 1 Then
                        Menu1.Items(a).NavigateUrl = "~/NodeConfig.aspx?DeviceDetail=UPS"

                    Else
                        Dim WBMC = New System.Web.UI.WebControls.MenuItem
                        WBMC.Text = "WBM"
                        WBMC.ToolTip = "Display Battery Voltage/Temperature/Resistance Configuration data"
                        WBMC.NavigateUrl = "~/NodeConfig.aspx?DeviceDetail=UPS"
                        NodeConfig.ChildItems.Add(WBMC)

                    End If
                End If
                If DeviceType.Contains("WBC") Then
                    If UBound(strarray) = 1 Then
                        Menu1.Items(a).NavigateUrl = "~/NodeConfig.aspx?DeviceDetail=WBC"

                    Else
                        Dim WBCMC = New System.Web.UI.WebControls.MenuItem
                        WBCMC.Text = "WBCM"
                        WBCMC.ToolTip = "Display Battery Bank current Configuration data"
                        WBCMC.NavigateUrl = "~/NodeConfig.aspx?DeviceDetail=WBC"
                        NodeConfig.ChildItems.Add(WBCMC)

                    End If

                End If
                ' For ";WSTM;WBM" Configuration links to NodeConfig.aspx?DeviceDetail=WSTM, its
                ' first child.
                If UBound(strarray) > 1 Then
                    Menu1.Items(a).NavigateUrl = Menu1.Items(a).ChildItems(0).NavigateUrl
                End If

            End If
        Next
    End Sub

End Class
