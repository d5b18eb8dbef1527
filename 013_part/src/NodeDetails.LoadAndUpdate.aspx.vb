' Fills the node detail page, mainly on the first request. Page_Load reads the DeviceDetail query
' value to decide which panels and tabs show, where they sit, and what the device drop-down
' offers. It then hands off to UpdateWSTMDevice for WSTM or to UpdateNode for everything else.
' UpdateNode works out a database node id from the NodeID or DeviceID query values, splitting
' slash-separated LoRa ids into their parts, and loads the record through DiscoverNodes and
' GetNodeConfigData. It then copies that record into the controls, converting limits by unit and
' unpacking values stored as text or packed integers. On every request, postbacks included,
' Page_Load clears the error label and may attach a delete confirmation to the alarm-profile
' button.
Imports System.Math

Partial Public Class NodeDetails
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Passed as the source name to globalObject.Log by the catch blocks of both Page_Load and
    ''' UpdateNode.
    ''' </summary>
    Private Const ModuleName As String = "NodeDetail.aspx.vb"

    ''' <summary>
    ''' Server control fields matched to page controls by ID; Page_Load and UpdateNode read their
    ''' state and set their text, visibility and enabled flags.
    ''' </summary>
    Protected WithEvents ErrorDisplay_Label As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Next_Button As Global.System.Web.UI.WebControls.Button
    Protected WithEvents LoRaCheckBox As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents LoRaMode_DropDown As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents LoRaHumidityCheckBox As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents NodeIDTextBox As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents DeviceID_TextBox As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents NameTextBox As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lbl_Channel As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Channel_TextBox As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lbl_Port As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Port_TextBox As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Unit_TextBox As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lbl_SubChannel As Global.System.Web.UI.WebControls.Label
    Protected WithEvents SubChannel_TextBox As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lbl_Group As Global.System.Web.UI.WebControls.Label
    Protected WithEvents GroupID_TextBox As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lbl_SubID As Global.System.Web.UI.WebControls.Label
    Protected WithEvents SubID_TextBox As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Unit1_RadioButton As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents BinaryUnit_DropDownList As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents NodeDelta_CheckBox As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents Node1_TextBox As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Logical_DropDownList As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents Node2_TextBox As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Precision_TextBox As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents ENG_CheckBox As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents UpdateRate_TextBox As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents GWIP_TextBox As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents DevEUI_TextBox As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents SMS_CheckBox As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents AlarmCtrlLimit_TextBox As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents AlarmCtrlLimit_Second_TextBox As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents LCL_TextBox As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents UCL_TextBox As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents LCL_Second_TextBox As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents WSTMAlarmProfile_DropDownList As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents WSTMAlarmProfileDelete_Button As Global.System.Web.UI.WebControls.Button
    Protected WithEvents WSTMExcursionLimit_DropDownList As Global.System.Web.UI.WebControls.DropDownList
    ''' <summary>
    ''' Hidden by Page_Load when a DeviceDetail other than WSTM is requested.
    ''' </summary>
    Protected WithEvents TabPanel_WSTM As Global.AjaxControlToolkit.TabPanel
    ''' <summary>
    ''' Its active tab is reset to the first one when no DeviceDetail is given.
    ''' </summary>
    Protected WithEvents Tabs As Global.AjaxControlToolkit.TabContainer


    ''' <summary>
    ''' Handles the Load event of the Page control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="System.EventArgs" /> instance containing the event data.</param>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Any exception raised here, including one from UpdateWSTMDevice, is logged and replaced
        ' on screen by the generic error message.
        Try
            ' DeviceDetail starts empty, so a request without the query value falls into the empty
            ' branch below and opens the first tab.
            Dim DeviceDetail As String
            Dim DeviceList As String = ""
            DeviceDetail = ""
            Dim i As Integer

            'for wstm excursion limit range setting
            If (Not Page.IsPostBack) Then
                For i = 0 To 100
                    ' The list gets the 101 values 0 through 100 on the first request only;
                    ' postbacks keep the items restored from view state.
                    WSTMExcursionLimit_DropDownList.Items.Add(CStr(i))
                Next
            End If

            ' All layout and data loading happens only on the first request; on postbacks the
            ' controls keep what ASP.NET restored from view state.
            If (Not Page.IsPostBack) Then
                'get the Device detail
                If (Not Request.QueryString("DeviceDetail") Is Nothing) Then
                    DeviceDetail = Request.QueryString("DeviceDetail")
                End If
                ' Only the listed DeviceDetail values change the layout; any other value leaves
                ' the panels as declared and only affects the tab visibility further down.
                If (DeviceDetail = "TALVITRA") Then
                    'hide the other tab
                    Panel5.Visible = False
                    Panel2.Visible = False
                    TabPanel_TALVITRA.HeaderText = "TALVITRA"
                ElseIf (DeviceDetail = "WTR") Then
                    ' Change the Panel2 postion
                    Panel2.Style.Item("top") = "304px"
                    ' The WTR layout keeps Panel2 alone and moves it up to 304px to take the space
                    ' of the hidden panels.
                    Panel4.Visible = False
                    Panel5.Visible = False
                    TabPanel_TALVITRA.HeaderText = "WTR"

                    ' The drop-down is reduced to the single WTR item, so the user cannot pick
                    ' another device detail for this page.
                    DeviceDetail_DropDownList.Items.Clear()
                    DeviceDetail_DropDownList.Items.Add("WTR")
                ElseIf (DeviceDetail = "TALVITRA/WTR") Then

                    ' Panel4 stays visible for TALVITRA/WTR, so Panel2 sits lower than in the WTR-only
                    ' layout.
                    Panel2.Style.Item("top") = "370px"
                    Panel5.Visible = False
                    TabPanel_TALVITRA.HeaderText = "TALVITRA/WTR"
                    DeviceDetail_DropDownList.Items.Clear()
                    DeviceDetail_DropDownList.Items.Add("WTR")
                    WTRType_DropDownList.Enabled = True
                ElseIf (DeviceDetail = "WFM") Then

                    ' WFM uses the same panel layout as WTR. It also pre-selects the WTR radio
                    ' button and enables the WTR fields before any node data is loaded.
                    Panel2.Style.Item("top") = "304px"
                    Panel4.Visible = False
                    Panel5.Visible = False
                    TabPanel_TALVITRA.HeaderText = "WFM"
                    DeviceDetail_DropDownList.Items.Clear()
                    DeviceDetail_DropDownList.Items.Add("WFM")
                    WTR_RadioButton.Checked = True
                    EnableWTR(True)

                ElseIf ((DeviceDetail = "UPS") Or (DeviceDetail = "WBC")) Then
                    Panel5.Style.Item("top") = "304px"
                    Panel4.Visible = False
                    Panel2.Visible = False
                    TabPanel_TALVITRA.HeaderText = "WBM"
                    UPS_RadioButton.Checked = True
                    TALVITRA_RadioButton.Checked = False
                    WTR_RadioButton.Checked = False
                    EnableUPS(True)

                End If
                'Update the display
                DeviceList = globalObject.GetDeviceList
                ' The WSTM tab is used only when the device list from globalObject contains WSTM
                ' and WSTM was requested. For example, DeviceDetail=WSTM with no WSTM in the list
                ' falls to the Else branch, where the inner test is false, so neither tab is
                ' hidden.
                If ((DeviceList.Contains("WSTM")) And (DeviceDetail = "WSTM")) Then
                    ' Show WSTM tab, hide other tabs
                    TabPanel_TALVITRA.Visible = False
                ElseIf (DeviceDetail = "") Then

                    Tabs.ActiveTabIndex = 0

                Else
                    If (DeviceDetail <> "WSTM") Then
                        ' Hide WSTM tab
                        TabPanel_WSTM.Visible = False
                    End If

                End If


                ' A NodeID of "0" stops the load here. Because Exit Sub skips the clearing of the
                ' label below, this message stays on screen. A missing NodeID compares unequal to
                ' "0" in VB and continues.
                If (Request.QueryString("NodeID") = "0") Then
                    ErrorDisplay_Label.Text = "Invalid NodeID - 0"
                    Exit Sub
                Else
                    ' Only WSTM takes the WSTM loader; every other value, including an empty one,
                    ' goes through UpdateNode.
                    If (DeviceDetail = "WSTM") Then
                        UpdateWSTMDevice()
                    Else
                        UpdateNode()
                    End If

                End If

            End If
            ' Runs on every request that gets this far, postbacks included.
            ErrorDisplay_Label.Text = ""

            'show delete confirm message if this profile is 
            'used by other device
            If (WSTMDeviceID_TextBox.Text <> "") Then
                Dim ProfileNO As Integer = CInt(WSTMAlarmProfile_DropDownList.SelectedValue)
                Dim DevID As Integer = CInt(WSTMDeviceID_TextBox.Text)
                Dim isUsed As Boolean = IsAlarmProfileUsedByDevice(ProfileNO, DevID)
                If (isUsed = True) Then
                    If (ProfileNO <> 1) Then
                        ' When the browser confirm returns false, the click is cancelled and no
                        ' postback reaches the delete handler.
                        WSTMAlarmProfileDelete_Button.Attributes.Add("onclick", "javascript:return confirm('This Alarm Profile is used by other devices, Are you sure, you want to delete the Profile?')")
                    End If
                End If
            End If


        Catch ex As Exception
            ' The exception text goes to the log, while the user sees only
            ' globalObject.Error_Message.
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try

    End Sub


    ''' <summary>
    ''' Updates the node.
    ''' </summary>
    Private Sub UpdateNode()
        ' IntNodeID stays 0 when no id can be resolved. The string parts stay empty, so fields
        ' that take them show blanks for ids that are not split.
        Dim IntNodeID As Integer = 0
        Dim NodeID As String = String.Empty
        Dim DeviceID As String = String.Empty
        Dim GroupID As String = String.Empty
        Dim ChannelID As String = String.Empty
        Dim Port As String = String.Empty
        Dim LoRaMode As String = String.Empty
        Dim SubChannel As String = String.Empty
        Dim SubID As String = String.Empty

        Try
            ' Check if NodeID needs to be updated
            If (Not (Request.QueryString("UPDATE") Is Nothing)) Then
                updateNodeID = CBool(Request.QueryString("UPDATE"))
            Else
                Next_Button.Visible = False
            End If

            ' Both the NodeID and the DeviceID parsing sit inside this test. DeviceID is consulted
            ' only when NodeID is present but has no slash.
            If (Not Request.QueryString("NodeID") Is Nothing) Then
                ' Get NodeID from QueryString parameter (from External Build or NodeConfig.aspx)
                NodeID = Request.QueryString("NodeID")

                ' Check if LoRaMote
                If (NodeID.Contains("/")) Then
                    ' Display LoRa mote
                    DeviceID_TextBox.Text = NodeID
                    LoRaCheckBox.Checked = True

                    ' Check LoRa mote type
                    Dim Delimiters() As Char = {"/"c}
                    ' A 4-part id is channel/port/group/node. For example, "3/10/2/45" gives
                    ' ChannelID 3, Port 10, GroupID 2 and NodeID 45. A 6-part id is
                    ' channel/port/node/mode/subchannel/subid, as in "3/10/45/1/7/2". Any other
                    ' part count leaves every part empty, and NodeID keeps the whole slash string.
                    Dim DeviceIDArray() As String = NodeID.Split(Delimiters)
                    If (DeviceIDArray.Length = 4) Then

                        ChannelID = DeviceIDArray(0)
                        Port = DeviceIDArray(1)
                        GroupID = DeviceIDArray(2)
                        NodeID = DeviceIDArray(3)

                    ElseIf (DeviceIDArray.Length = 6) Then

                        ChannelID = DeviceIDArray(0)
                        Port = DeviceIDArray(1)
                        NodeID = DeviceIDArray(2)
                        LoRaMode = DeviceIDArray(3)
                        SubChannel = DeviceIDArray(4)
                        SubID = DeviceIDArray(5)
                    End If

                ElseIf (Not (Request.QueryString("DeviceID") Is Nothing)) Then

                    ' Get DeviceID from QueryString parameter (from External Build)
                    DeviceID = Request.QueryString("DeviceID")
                    ' Same layout rules as the NodeID branch. In this case NodeID keeps the query
                    ' value unless the DeviceID split replaces it.
                    If (DeviceID.Contains("/")) Then
                        ' Display LoRa mote
                        DeviceID_TextBox.Text = DeviceID
                        LoRaCheckBox.Checked = True

                        ' Check LoRa mote type
                        Dim Delimiters() As Char = {"/"c}
                        Dim DeviceIDArray() As String = DeviceID.Split(Delimiters)
                        If (DeviceIDArray.Length = 4) Then

                            ChannelID = DeviceIDArray(0)
                            Port = DeviceIDArray(1)
                            GroupID = DeviceIDArray(2)
                            NodeID = DeviceIDArray(3)

                        ElseIf (DeviceIDArray.Length = 6) Then

                            ChannelID = DeviceIDArray(0)
                            Port = DeviceIDArray(1)
                            NodeID = DeviceIDArray(2)
                            LoRaMode = DeviceIDArray(3)
                            SubChannel = DeviceIDArray(4)
                            SubID = DeviceIDArray(5)

                        End If
                    End If
                End If

                ' Display LoRaMode in DropDown box
                If (LoRaMode = String.Empty) Then
                    LoRaMode_DropDown.SelectedIndex = 0
                ElseIf (LoRaMode = "0") Then
                    LoRaMode_DropDown.SelectedIndex = 1
                ElseIf (LoRaMode = "1") Then
                    LoRaMode_DropDown.SelectedIndex = 2
                End If
            End If


            ' The split parts are shown only when UPDATE is true and a slash id was found.
            ' Otherwise the Else branch shows the raw NodeID query value.
            If (updateNodeID AndAlso LoRaCheckBox.Checked) Then
                ' If LoRaCheckbox is clicked, then setup TextBoxes and disable DeviceID TextBox so it can't be modified
                NodeIDTextBox.Text = NodeID

                ' Display LoRaMode in DropDown box
                If (LoRaMode_DropDown.SelectedIndex = 0) Then       'ELEGANT
                    ' Index 0 shows only the group field. The sub-channel and sub-ID fields are
                    ' not touched in this case.
                    lbl_Group.Visible = True
                    GroupID_TextBox.Visible = True
                    GroupID_TextBox.Text = GroupID
                    LoRaHumidityCheckBox.Visible = False
                    ENG_CheckBox.Visible = False

                ElseIf (LoRaMode_DropDown.SelectedIndex = 1) Then   'ANT
                    lbl_Group.Visible = False
                    GroupID_TextBox.Visible = False
                    lbl_SubChannel.Visible = False
                    SubChannel_TextBox.Visible = False
                    lbl_SubID.Visible = False
                    SubID_TextBox.Visible = False
                    LoRaHumidityCheckBox.Visible = True
                    ENG_CheckBox.Visible = True

                ElseIf (LoRaMode_DropDown.SelectedIndex = 2) Then   'SOURCE
                    lbl_Group.Visible = False
                    GroupID_TextBox.Visible = False
                    lbl_SubChannel.Visible = True
                    SubChannel_TextBox.Visible = True
                    SubChannel_TextBox.Text = SubChannel
                    lbl_SubID.Visible = True
                    SubID_TextBox.Visible = True
                    SubID_TextBox.Text = SubID
                    LoRaHumidityCheckBox.Visible = False
                    ENG_CheckBox.Visible = False
                End If

                lbl_Port.Visible = True
                Port_TextBox.Visible = True
                Port_TextBox.Text = Port
                lbl_Channel.Visible = True
                Channel_TextBox.Visible = True
                Channel_TextBox.Text = ChannelID

                ' The DeviceID box is locked because the database node id below is derived from
                ' its slash text.
                DeviceID_TextBox.Enabled = False
                If (Not (DeviceID_TextBox.Text = String.Empty)) Then
                    If (LoRaMode_DropDown.SelectedIndex = 0) Then
                        ' Index 0 resolves the slash id with GetLoRaDBNodeID. Indexes 1 and 2 use
                        ' the NewScheme variant, which matches the two id layouts parsed above.
                        IntNodeID = globalObject.GetLoRaDBNodeID(DeviceID_TextBox.Text)

                    Else
                        IntNodeID = globalObject.GetLoRaDBNodeID_NewScheme(DeviceID_TextBox.Text)

                    End If
                End If

            Else
                ' Set NodeID textbox using NodeID
                NodeIDTextBox.Text = Request.QueryString("NodeID")
                ' CInt throws for non-numeric text, for example a slash id when UPDATE is false;
                ' the catch below handles that.
                If (NodeIDTextBox.Text <> String.Empty) Then
                    IntNodeID = CInt(NodeIDTextBox.Text)
                End If

            End If
            Response.Write("<script language='javascript'> {window.opener.document }</script>")
            ' With no node id there is nothing to load, and the fields keep their declared
            ' defaults.
            If (NodeIDTextBox.Text = "") Then
                Exit Sub
            End If


            'get all the information on the selected node
            Call DiscoverNodes()
            Dim nodeInfo As New CGlobal.NodeInfoAll

            ' The form is filled only when GetNodeConfigData returns True. Otherwise every field
            ' keeps the values set so far.
            If (GetNodeConfigData(IntNodeID, nodeInfo)) Then
                NameTextBox.Text = nodeInfo.Description

                'Setup DeviceID textbox value based on LoRaMode
                If (LoRaCheckBox.Checked) Then
                    If (LoRaMode_DropDown.SelectedIndex = 0) Then
                        ' The stored numeric DeviceID is turned back into slash form by the same
                        ' scheme choice used for the lookup, so the box round-trips to the id it
                        ' was resolved from.
                        DeviceID_TextBox.Text = globalObject.GetLoRaNodeID(CInt(nodeInfo.DeviceID))

                    Else
                        DeviceID_TextBox.Text = globalObject.GetLoRaNodeID_NewScheme(CInt(nodeInfo.DeviceID))

                    End If

                Else
                    DeviceID_TextBox.Text = nodeInfo.DeviceID.ToString
                End If

                Unit_TextBox.Text = nodeInfo.Units
                ' NodeDetail is a tag string tested by substring; "LoRa" together with "Humidity"
                ' marks a LoRa humidity and temperature node.
                If (nodeInfo.NodeDetail.Contains("LoRa") AndAlso nodeInfo.NodeDetail.Contains("Humidity")) Then
                    LoRaHumidityCheckBox.Checked = True
                    ChangeLoRaHTSettings(True)
                Else
                    LoRaHumidityCheckBox.Checked = False
                    ChangeLoRaHTSettings(False)
                End If
                If (nodeInfo.NodeDetail.Contains("LoRa") AndAlso nodeInfo.NodeDetail.Contains("ENG")) Then
                    ENG_CheckBox.Checked = True
                Else
                    ENG_CheckBox.Checked = False
                End If
                If (nodeInfo.NodeDetail.Contains("MODBUS")) Then
                    Modbus_Checkbox.Checked = True
                Else
                    Modbus_Checkbox.Checked = False
                End If
                ' The five BINARY tags map to drop-down values 0 to 4 in the order T/F, O/O, A/I,
                ' O/C, C/O. Any other BINARY text leaves the drop-down value as it was.
                If (nodeInfo.NodeDetail.Contains("BINARY")) Then
                    Unit1_RadioButton.Checked = True
                    BinaryUnit_DropDownList.Enabled = True
                    If (nodeInfo.NodeDetail = "BINARY-T/F") Then
                        BinaryUnit_DropDownList.Text = "0"
                    End If
                    If (nodeInfo.NodeDetail = "BINARY-O/O") Then
                        BinaryUnit_DropDownList.Text = "1"
                    End If
                    If (nodeInfo.NodeDetail = "BINARY-A/I") Then
                        BinaryUnit_DropDownList.Text = "2"
                    End If
                    If (nodeInfo.NodeDetail = "BINARY-O/C") Then
                        BinaryUnit_DropDownList.Text = "3"
                    End If
                    If (nodeInfo.NodeDetail = "BINARY-C/O") Then
                        BinaryUnit_DropDownList.Text = "4"
                    End If

                End If
                'LORA Temperature and Humidity
                If (nodeInfo.NodeDetail.Contains("LoRa") AndAlso nodeInfo.NodeDetail.Contains("Humidity")) Then
                    ' For humidity nodes each stored limit yields two values. Humidity comes from
                    ' GetLoRaHumidityValue into the first pair of boxes, and temperature from
                    ' GetLoRaTempLimit into the second pair, rounded to whole numbers. Celsius is
                    ' assumed when Units is "C" or "°C".
                    LCL_TextBox.Text = CStr(globalObject.GetLoRaHumidityValue(nodeInfo.LCL))
                    Dim CalcValue As Integer = globalObject.GetLoRaHumidityValue(nodeInfo.UCL)
                    ' An upper humidity limit that works out to 0 is shown as 100.
                    If (CalcValue = 0) Then
                        UCL_TextBox.Text = CStr(100)
                    Else
                        UCL_TextBox.Text = CStr(CalcValue)
                    End If


                    LCL_Second_TextBox.Text = CStr(Round(globalObject.GetLoRaTempLimit(nodeInfo.LCL, (nodeInfo.Units = "C" Or nodeInfo.Units = "°C")), 0))
                    Dim TempDec As Decimal = globalObject.GetLoRaTempLimit(nodeInfo.UCL, (nodeInfo.Units = "C" Or nodeInfo.Units = "°C"))

                    ' Likewise, an upper temperature limit of 0 is shown as 100.
                    If (TempDec = 0) Then
                        UCL_Second_TextBox.Text = CStr(100)
                    Else
                        UCL_Second_TextBox.Text = CStr(Round(TempDec, 0))
                    End If


                ElseIf (nodeInfo.Units = "F" Or nodeInfo.Units = "°F") Then
                    ' Fahrenheit nodes have their stored limits converted with x*1.8+32. For
                    ' example, 25 becomes 77, formatted to Precision decimals. A Precision of -1
                    ' makes FormatNumber use the regional default.
                    LCL_TextBox.Text = FormatNumber(Convert.ToDouble(nodeInfo.LCL) * 1.8 + 32, nodeInfo.Precision)
                    UCL_TextBox.Text = FormatNumber(Convert.ToDouble(nodeInfo.UCL) * 1.8 + 32, nodeInfo.Precision)
                Else
                    LCL_TextBox.Text = CStr(nodeInfo.LCL)
                    UCL_TextBox.Text = CStr(nodeInfo.UCL)
                End If

                ' LORA Excursion Limit and Control Limit. Excursion Limit Lower 16-bits contains flag of enable/disable. Higher 16-bits contains minutes and seconds
                If (nodeInfo.NodeDetail.Contains("LoRa") AndAlso nodeInfo.NodeDetail.Contains("Humidity")) Then
                    ' Example of the packed value: &H00030001 (196609) shows 1 in the first box
                    ' and 3 in the second. Other nodes show the whole integer unsplit.
                    AlarmCtrlLimit_TextBox.Text = CStr(nodeInfo.ExcursionLimit And &HFFFF)
                    AlarmCtrlLimit_Second_TextBox.Text = CStr((nodeInfo.ExcursionLimit >> 16) And &HFFFF)
                Else
                    AlarmCtrlLimit_TextBox.Text = CStr(nodeInfo.ExcursionLimit)
                End If

                ' SMS_CheckBox is only ever checked here, never cleared. A zero or negative
                ' SMSAlarm instead disables both alarm limit boxes.
                If (nodeInfo.SMSAlarm > 0) Then
                    SMS_CheckBox.Checked = True
                Else
                    AlarmCtrlLimit_TextBox.Enabled = False
                    AlarmCtrlLimit_Second_TextBox.Enabled = False
                End If

                ' A precision of -1 is stored in DB when none is set; it is displayed as blank
                If (nodeInfo.Precision = -1) Then
                    Precision_TextBox.Text = ""
                Else
                    Precision_TextBox.Text = CStr(nodeInfo.Precision)
                End If

                'If no info is given then don't show it
                If (nodeInfo.SampleRateSec <> "") Then
                    UpdateRate_TextBox.Text = nodeInfo.SampleRateSec

                End If

                If (nodeInfo.GW_IPAdress <> "") Then
                    GWIP_TextBox.Text = nodeInfo.GW_IPAdress
                End If

                If (nodeInfo.DEV_EUI <> "") Then
                    DevEUI_TextBox.Text = nodeInfo.DEV_EUI
                End If
                ' The Verify checkbox is only ever set here, never cleared.
                If (nodeInfo.NodeConfigDetail <> "" And nodeInfo.NodeConfigDetail.Contains("EnableVerify=True")) Then
                    Verify_CheckBox.Checked = True
                End If

                ' A DELTA tag has the form "...=node1,operator,node2". For example,
                ' "DELTA=12,>,15" fills Node1 with 12, the operator with ">" and Node2 with 15. A
                ' tag without "=" or with fewer than three comma parts throws into the catch.
                If (nodeInfo.NodeDetail.Contains("DELTA")) Then
                    NodeDelta_CheckBox.Checked = True
                    EnableNodeDelta(True)
                    Dim strArray() As String
                    strArray = nodeInfo.NodeDetail.Split("="c)
                    Dim strLoc() As String
                    strLoc = strArray(1).Split(","c)
                    Node1_TextBox.Text = strLoc(0)
                    Logical_DropDownList.Text = strLoc(1)
                    Node2_TextBox.Text = strLoc(2)
                End If


                ' Any type containing WTR, including WTR_Thermistor, takes this branch. Each of
                ' the three branches enables exactly one of the WTR, TALVITRA and UPS sections and
                ' checks the matching radio button.
                If (nodeInfo.DeviceType.Contains("WTR")) Then
                    WTR_RadioButton.Checked = True
                    TALVITRA_RadioButton.Checked = False
                    UPS_RadioButton.Checked = False

                    DeviceDetail_DropDownList.Text = nodeInfo.DeviceDetail

                    ' A WSTM detail forces type K and turns the responsivity option off before the
                    ' stored configuration is read.
                    If (DeviceDetail_DropDownList.Text = "WSTM") Then
                        WTRType_DropDownList.Text = "K"
                        WTRType_DropDownList.Enabled = False
                        Responsitivity_CheckBox.Checked = False
                        EnableResponsitivity(False)
                    End If

                    If (nodeInfo.NodeDetail = "WTR-LOG") Then
                        Log_CheckBox.Checked = True
                    End If

                    ' For WTR the configuration is eight comma-separated key=value pairs in a
                    ' fixed order: gain constant, P1, P2, V1, V2, P offset, V offset and type. For
                    ' example, "G=1.5,P1=2,P2=,V1=,V2=,PO=0.1,VO=,T=K". Fewer pairs, or a pair
                    ' without "=", throws into the catch.
                    If (nodeInfo.NodeConfigDetail <> "") Then
                        Dim strLoc() As String
                        Dim strP1() As String

                        strLoc = nodeInfo.NodeConfigDetail.Split(","c)
                        strP1 = strLoc(0).Split("="c)
                        ' The gain is parsed only when the first pair has a key. CDbl throws on a
                        ' non-numeric value.
                        If (strP1(0) <> "") Then
                            CurrentGainConstant = CDbl(strP1(1))
                        End If
                        P1_TextBox.Text = strLoc(1).Split("="c)(1)
                        P2_TextBox.Text = strLoc(2).Split("="c)(1)
                        V1_TextBox.Text = strLoc(3).Split("="c)(1)
                        V2_TextBox.Text = strLoc(4).Split("="c)(1)
                        POffset_TextBox.Text = strLoc(5).Split("="c)(1)
                        VOffset_TextBox.Text = strLoc(6).Split("="c)(1)
                        WTRType_DropDownList.Text = strLoc(7).Split("="c)(1)

                        ' Type K locks the responsivity checkbox and fields. Both branches enable
                        ' offset, and the tests below can then change that.
                        If (WTRType_DropDownList.Text = "K") Then
                            Responsitivity_CheckBox.Enabled = False
                            EnableResponsitivity(False)
                            Offset_CheckBox.Enabled = True
                            EnableOffset(True)
                        Else
                            Responsitivity_CheckBox.Enabled = True
                            EnableResponsitivity(True)
                            Offset_CheckBox.Enabled = True
                            EnableOffset(True)
                        End If

                        ' This runs after the type branch, so a K type with P1 or V1 stored ends
                        ' with the responsivity fields enabled while its checkbox stays disabled.
                        If (Not (P1_TextBox.Text = "") Or Not (V1_TextBox.Text = "")) Then
                            Responsitivity_CheckBox.Checked = True
                            EnableResponsitivity(True)
                        End If

                        ' The offset option follows the data: it is on only when either offset
                        ' value is present.
                        If (Not (POffset_TextBox.Text = "") Or Not (VOffset_TextBox.Text = "")) Then
                            Offset_CheckBox.Checked = True
                            EnableOffset(True)
                        Else
                            Offset_CheckBox.Checked = False
                            EnableOffset(False)
                        End If
                        WTRType_DropDownList.Text = strLoc(7).Split("="c)(1)
                    Else
                        Offset_CheckBox.Checked = False
                        EnableOffset(False)
                    End If

                    ' WTR_Thermistor overrides whatever type the configuration string held.
                    If (nodeInfo.DeviceType = "WTR_Thermistor") Then
                        WTRType_DropDownList.Text = "Thermistor"
                    End If

                    EnableWTR(True)
                    EnableTALVITRA(False)
                    EnableUPS(False)
                    ' Restores the sub-channel and sub-ID from a 6-part id when those boxes are
                    ' visible, as in the SOURCE mode above.
                    If (SubChannel_TextBox.Visible = True) Then
                        SubChannel_TextBox.Text = SubChannel
                    End If
                    If (SubID_TextBox.Visible = True) Then
                        SubID_TextBox.Text = SubID
                    End If
                ElseIf ((nodeInfo.DeviceType = "UPS")) Then
                    WTR_RadioButton.Checked = False
                    TALVITRA_RadioButton.Checked = False
                    UPS_RadioButton.Checked = True

                    ' UPS nodes reuse MinValue and MaxValue for their own limit boxes.
                    UPSMin_TextBox.Text = CStr(nodeInfo.MinValue)
                    UPSMax_TextBox.Text = CStr(nodeInfo.MaxValue)

                    ' The WBC checkbox reflects whether the stored device detail is WBC.
                    If (nodeInfo.DeviceDetail = "WBC") Then

                        WBC_CheckBox.Checked = True
                    Else
                        WBC_CheckBox.Checked = False
                    End If

                    EnableWTR(False)
                    EnableTALVITRA(False)
                    EnableUPS(True)

                    ' For UPS nodes, NodeDetail holds the gain and NodeConfigDetail holds the
                    ' offset. Either one being present turns the UPS offset option on.
                    If (nodeInfo.NodeDetail <> "") Then  'if Gain is null don't assign any value to textbox
                        UPSGain_TextBox.Text = nodeInfo.NodeDetail
                    End If

                    If (nodeInfo.NodeConfigDetail <> "") Then
                        UPSOffset_TextBox.Text = nodeInfo.NodeConfigDetail
                    End If

                    If (Not (nodeInfo.NodeDetail = "") Or Not (nodeInfo.NodeConfigDetail = "")) Then
                        UPSOffset_CheckBox.Checked = True
                    End If

                Else
                    WTR_RadioButton.Checked = False
                    TALVITRA_RadioButton.Checked = True
                    UPS_RadioButton.Checked = False
                    ' Any device type that is neither WTR nor UPS is shown as TALVITRA.
                    Min_TextBox.Text = CStr(nodeInfo.MinValue)
                    Max_TextBox.Text = CStr(nodeInfo.MaxValue)

                    EnableWTR(False)
                    EnableTALVITRA(True)
                    EnableUPS(False)
                End If
            End If
        Catch ex As Exception
            ' The exception text goes to the log, while the user sees only
            ' globalObject.Error_Message.
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try

    End Sub

End Class
