' Loads one node's stored settings into this details page and fills a drop-down with node IDs read
' from a text file. UpdateNodeForNext splits a slash-delimited LoRa identifier (from either
' argument) into channel, port, group or sub-channel parts. From that it picks a LoRa mode and
' resolves a numeric node ID. It then calls DiscoverNodes and GetNodeConfigData and copies the
' returned configuration into the controls, branching on keywords in NodeDetail and on DeviceType.
' GetCurrentGainConst reloads a node's configuration separately and returns the value of the first
' key=value pair of NodeConfigDetail. The routines share page fields such as updateNodeID,
' CurrentGainConstant and globalObject.
Imports System.Data.SqlClient
Imports System.Configuration    ' To access configuration file web.config.
Imports System.Web.UI.WebControls

Partial Class NodeDetails
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Read only by DiscoverNodes, which expects the file to hold node IDs separated by semicolons.
    ''' </summary>
    Private Const MISSING_FILELIST As String = "c:\\WGRlog\\MissingNodeList.txt"

    ''' <summary>
    ''' NodeIDStr is tested for "/" before DeviceIDStr, so when both contain a slash the device
    ''' string is ignored. Any exception is logged and the generic error text shown, and controls
    ''' already set before the failure keep their new values.
    ''' </summary>
    Private Sub UpdateNodeForNext(ByVal NodeIDStr As String, ByVal DeviceIDStr As String)
        Dim ChannelString As String = String.Empty
        Dim NodePortString As String = String.Empty
        Dim DeviceString As String = String.Empty
        Dim SubIDStringTemp As String = String.Empty
        Dim SubChannelNumString_Engineering As String = String.Empty
        Dim SubIDStringTemp_Engineering As String = String.Empty
        ' Filled by GetNodeConfigData and read only when that call returns True.
        Dim NodeConfig As CGlobal.NodeInfoAll
        Dim tempararyArr As String()
        Dim tempHumidityValue As Integer
        Dim tempHumidityValue_UCL As Decimal
        Dim TempArr As String()
        Dim ExtraValues As String()
        Dim ExtraValues1 As String()

        Dim resultnode As Integer = 0
        Try
            ' Nothing later in this method changes the flag, so the LoRa branch below depends only
            ' on LoRaCheckBox.Checked.
            updateNodeID = True

            ' LORA-TEMP-PORT2-0/ Group  TH1-SETUP
            ' LORA-TEMP-PORT2-0/ SUBCHANNEl 4 ,SUBID 4 ENG data 
            ' LORA-TEMP-PORT2-1 / SUBCHANNEl 4 ,SUBID 4 No ENG
            ' LORA-TEMP-PORT2-WGLD202-1 / SUBCHANNEl 4 ,SUBID 4 ENG  Humidity


            If NodeIDStr.Contains("/") = True Then ' NODEID
                DeviceID_TextBox.Text = NodeIDStr
                LoRaCheckBox.Checked = True
                ' Four parts map to channel, port, group and node ID, e.g. "A/B/C/17" gives group
                ' "C" and node "17". Any other part count leaves all parts empty and NodeIDStr
                ' still holding the whole slash string.
                TempArr = NodeIDStr.Split("/")
                ' LORA-TEMP-PORT2-WGLD202-1 / SUBCHANNEl 4 ,SUBID 4
                If TempArr.Length = 4 Then
                    ChannelString = TempArr(0)  ' Channel
                    NodePortString = TempArr(1) ' Port
                    DeviceString = TempArr(2) ' Device,
                    NodeIDStr = TempArr(3) ' NodeID
                ElseIf TempArr.Length = 6 Then ' New scheme Engineering format
                    ChannelString = TempArr(0)  ' Channel
                    NodePortString = TempArr(1) ' Port
                    NodeIDStr = TempArr(2) ' NodeID
                    SubChannelNumString_Engineering = TempArr(3)
                    SubIDStringTemp_Engineering = TempArr(4)
                    SubIDStringTemp = TempArr(5)  ' Current Gain Constant
                End If
            ElseIf DeviceIDStr.Contains("/") = True Then  'deviceid (WSTM)
                DeviceID_TextBox.Text = DeviceIDStr
                LoRaCheckBox.Checked = True
                ' Same part-count rules as the node-ID branch, applied to the device string.
                TempArr = DeviceIDStr.Split("/")
                If TempArr.Length = 4 Then
                    ChannelString = TempArr(0)  ' Channel
                    NodePortString = TempArr(1) ' Port
                    DeviceString = TempArr(2) ' Device,
                    NodeIDStr = TempArr(3) ' NodeID
                ElseIf TempArr.Length = 6 Then 'new scheme
                    ChannelString = TempArr(0)  ' Channel
                    NodePortString = TempArr(1) ' Port
                    NodeIDStr = TempArr(2) ' NodeID
                    SubChannelNumString_Engineering = TempArr(3)
                    SubIDStringTemp_Engineering = TempArr(4)
                    SubIDStringTemp = TempArr(5)  ' Current Gain Constant
                End If
            End If
            ' LORA mode
            If SubChannelNumString_Engineering = String.Empty Then
                ' An empty flag (four-part or unsplit input) selects the group scheme at index 0.
                ' "0" selects index 1 and "1" selects index 2; any other flag leaves the previous
                ' selection in place.
                LoRaMode_DropDown.SelectedIndex = 0
            ElseIf SubChannelNumString_Engineering = "0" Then
                LoRaMode_DropDown.SelectedIndex = 1
            ElseIf SubChannelNumString_Engineering = "1" Then
                LoRaMode_DropDown.SelectedIndex = 2
            End If
            ' Lora display of current scheme new Scheme from DEvicedetail Client
            If updateNodeID = True AndAlso LoRaCheckBox.Checked Then ' LCb
                ' This branch needs the checkbox, which is checked above only for slash input;
                ' without a slash it keeps whatever state it already had.
                NodeIDTextBox.Text = NodeIDStr
                ' Mode 0 shows the group box. Mode 1 hides the sub-channel and sub-ID boxes but
                ' still fills them, so their values survive. Mode 2 shows and fills them.
                If (LoRaMode_DropDown.SelectedIndex = 0) Then
                    lbl_Group.Visible = True
                    GroupID_TextBox.Visible = True
                    GroupID_TextBox.Text = DeviceString
                    LoRaHumidityCheckBox.Visible = False
                    ENG_CheckBox.Visible = False
                ElseIf (LoRaMode_DropDown.SelectedIndex = 1) Then
                    lbl_Group.Visible = False
                    GroupID_TextBox.Visible = False
                    lbl_SubChannel.Visible = False
                    SubChannel_TextBox.Visible = False
                    SubChannel_TextBox.Text = SubIDStringTemp_Engineering
                    lbl_SubID.Visible = False
                    SubID_TextBox.Visible = False
                    SubID_TextBox.Text = SubIDStringTemp
                    LoRaHumidityCheckBox.Visible = True
                    ENG_CheckBox.Visible = True
                ElseIf (LoRaMode_DropDown.SelectedIndex = 2) Then
                    lbl_Group.Visible = False
                    GroupID_TextBox.Visible = False
                    lbl_SubChannel.Visible = True
                    SubChannel_TextBox.Visible = True
                    SubChannel_TextBox.Text = SubIDStringTemp_Engineering
                    lbl_SubID.Visible = True
                    SubID_TextBox.Visible = True
                    SubID_TextBox.Text = SubIDStringTemp
                    LoRaHumidityCheckBox.Visible = False
                    ENG_CheckBox.Visible = False
                End If
                lbl_Port.Visible = True
                Port_TextBox.Visible = True
                Port_TextBox.Text = NodePortString
                lbl_Channel.Visible = True
                Channel_TextBox.Visible = True
                Channel_TextBox.Text = ChannelString

                ' The text box still holds the full slash string here, and the lookup method
                ' depends on the mode. If the box is empty, resultnode stays 0.
                DeviceID_TextBox.Enabled = False
                If DeviceID_TextBox.Text <> String.Empty Then
                    If LoRaMode_DropDown.SelectedIndex = 0 Then
                        resultnode = globalObject.GetLoRaDBNodeID(DeviceID_TextBox.Text)
                    Else
                        resultnode = globalObject.GetLoRaDBNodeID_NewScheme(DeviceID_TextBox.Text)
                    End If
                End If
            Else
                ' CInt raises an exception on empty or non-numeric text, which the Catch block
                ' logs.
                NodeIDTextBox.Text = NodeIDStr
                resultnode = CInt(NodeIDStr)
            End If

            Response.Write("<script language='javascript'> {window.opener.document }</script>")

            ' Configuration is loaded only when a node ID is present; otherwise only the LoRa
            ' fields above change.
            If NodeIDTextBox.Text <> "" Then
                DiscoverNodes() 'dont remove,for validation no need to populate anything
                NodeConfig = New CGlobal.NodeInfoAll() 'resultnode getting nodeid
                ' On a False result nothing below runs, so the remaining controls keep their
                ' earlier values.
                If GetNodeConfigData(resultnode, NodeConfig) = True Then ' adding node info
                    NameTextBox.Text = NodeConfig.Description
                    If LoRaCheckBox.Checked = True Then
                        ' FOR NEW SCHEME
                        If LoRaMode_DropDown.SelectedIndex = 0 Then
                            ' Replaces the slash string copied in above with the display form of
                            ' the stored DeviceID for the current mode.
                            DeviceID_TextBox.Text = globalObject.GetLoRaNodeID(NodeConfig.DeviceID)
                        Else
                            DeviceID_TextBox.Text = globalObject.GetLoRaNodeID_NewScheme(NodeConfig.DeviceID)
                        End If
                    Else
                        DeviceID_TextBox.Text = NodeConfig.DeviceID.ToString
                    End If
                    Unit_TextBox.Text = NodeConfig.Units
                    'LORA
                    If NodeConfig.NodeDetail.Contains("LoRa") = True AndAlso _
                                  NodeConfig.NodeDetail.Contains("Humidity") = True Then 'if it contains humidity then true 
                        ' String.Contains is case-sensitive, so both "LoRa" and "Humidity" must
                        ' appear with exactly this casing.
                        LoRaHumidityCheckBox.Checked = True
                        ChangeLoRaHTSettings(True)
                    Else
                        LoRaHumidityCheckBox.Checked = False
                        ChangeLoRaHTSettings(False)
                    End If
                    'LoRa_ENG Bits
                    If NodeConfig.NodeDetail.Contains("LoRa") = True AndAlso _
                                  NodeConfig.NodeDetail.Contains("ENG") = True Then
                        ' ENG follows the same rule as humidity and needs the "LoRa" keyword as
                        ' well.
                        ENG_CheckBox.Checked = True
                    Else
                        ENG_CheckBox.Checked = False
                    End If
                    ' MODBUS BITS 
                    If NodeConfig.NodeDetail.Contains("MODBUS") Then
                        ' Unlike the LoRa flags, MODBUS is recognised without any other keyword.
                        Modbus_Checkbox.Checked = True
                    Else
                        Modbus_Checkbox.Checked = False
                    End If

                    If NodeConfig.NodeDetail.Contains("BINARY") = True Then
                        ' Any NodeDetail containing "BINARY" checks the radio button, but the
                        ' drop-down is set only for these five exact strings. For example,
                        ' "BINARY-O/C" selects "3", and other BINARY forms keep the previous
                        ' selection.
                        Unit1_RadioButton.Checked = True
                        BinaryUnit_DropDownList.Enabled = True
                        If (NodeConfig.NodeDetail = "BINARY-T/F") Then
                            BinaryUnit_DropDownList.Text = "0"
                        End If
                        If (NodeConfig.NodeDetail = "BINARY-O/O") Then
                            BinaryUnit_DropDownList.Text = "1"
                        End If
                        If (NodeConfig.NodeDetail = "BINARY-A/I") Then
                            BinaryUnit_DropDownList.Text = "2"
                        End If
                        If (NodeConfig.NodeDetail = "BINARY-O/C") Then
                            BinaryUnit_DropDownList.Text = "3"
                        End If
                        If (NodeConfig.NodeDetail = "BINARY-C/O") Then
                            BinaryUnit_DropDownList.Text = "4"
                        End If
                    End If

                    ' LORA if it is LoRa Humidity then we need to display the same values like webapp .
                    If NodeConfig.NodeDetail.Contains("LoRa") = True AndAlso _
                                  NodeConfig.NodeDetail.Contains("Humidity") = True Then
                        ' Humidity limits and temperature limits are shown in two pairs. Upper
                        ' limits that come back as 0 are displayed as 100. The second pair passes
                        ' a Celsius flag that is True when Units is "C" or "°C", and is rounded to
                        ' whole numbers.
                        LCL_TextBox.Text = globalObject.GetLoRaHumidityValue(NodeConfig.LCL)
                        tempHumidityValue = globalObject.GetLoRaHumidityValue(NodeConfig.UCL)
                        ' in web app original values get
                        If tempHumidityValue = 0 Then
                            UCL_TextBox.Text = 100
                        Else
                            UCL_TextBox.Text = tempHumidityValue
                        End If
                        ' t_h value in webapp 
                        LCL_Second_TextBox.Text = Math.Round(globalObject.GetLoRaTempLimit(NodeConfig.LCL, NodeConfig.Units = "C" Or NodeConfig.Units = "°C"), 0)
                        tempHumidityValue_UCL = globalObject.GetLoRaTempLimit(NodeConfig.UCL, NodeConfig.Units = "C" Or NodeConfig.Units = "°C")
                        If tempHumidityValue_UCL = 0 Then
                            UCL_Second_TextBox.Text = 100
                        Else
                            UCL_Second_TextBox.Text = Math.Round(tempHumidityValue_UCL, 0)
                        End If
                    ElseIf (NodeConfig.Units = "F" Or NodeConfig.Units = "°F") Then
                        ' Stored limits are treated as Celsius and converted for display, e.g. 20
                        ' becomes 20*1.8+32 = 68. A Precision of -1 makes FormatNumber use the
                        ' regional default digit count.
                        LCL_TextBox.Text = FormatNumber((Convert.ToDouble(NodeConfig.LCL) * 1.8) + 32, NodeConfig.Precision, , , )
                        UCL_TextBox.Text = FormatNumber((Convert.ToDouble(NodeConfig.UCL) * 1.8) + 32, NodeConfig.Precision, , , )
                    Else
                        ' Units other than F or °F are shown exactly as stored.
                        LCL_TextBox.Text = NodeConfig.LCL
                        UCL_TextBox.Text = NodeConfig.UCL
                    End If

                    ' LORA
                    If (NodeConfig.NodeDetail.Contains("LoRa") = True AndAlso NodeConfig.NodeDetail.Contains("Humidity") = True) Then
                        ' For LoRa humidity nodes ExcursionLimit packs two 16-bit limits. For
                        ' example, &H5000A (327690) shows 10 in the first box and 5 in the second;
                        ' the mask after the shift strips any sign bits.
                        AlarmCtrlLimit_TextBox.Text = NodeConfig.ExcursionLimit And &HFFFF
                        AlarmCtrlLimit_Second_TextBox.Text = ((NodeConfig.ExcursionLimit >> 16) And &HFFFF) ' shift by 2byets t_h value to get
                    Else
                        AlarmCtrlLimit_TextBox.Text = NodeConfig.ExcursionLimit
                    End If

                    ' With no SMS alarm both limit boxes are disabled. Nothing in this method
                    ' re-enables them when SMS is on.
                    If NodeConfig.SMSAlarm > 0 Then
                        SMS_CheckBox.Checked = True
                    Else
                        AlarmCtrlLimit_TextBox.Enabled = False
                        AlarmCtrlLimit_Second_TextBox.Enabled = False
                    End If

                    ' -1 marks "no precision set" and is shown as a blank box.
                    If (NodeConfig.Precision = -1) Then
                        Precision_TextBox.Text = ""
                    Else
                        Precision_TextBox.Text = NodeConfig.Precision
                    End If

                    If (NodeConfig.SampleRateSec <> "") Then
                        UpdateRate_TextBox.Text = NodeConfig.SampleRateSec
                    End If
                    GWIP_TextBox.Text = NodeConfig.GW_IPAdress
                    DevEUI_TextBox.Text = NodeConfig.DEV_EUI
                    ' Verify is only ever checked here, never cleared, so a previous checked state
                    ' survives when the key is absent.
                    If (NodeConfig.NodeConfigDetail <> "") And (NodeConfig.NodeConfigDetail.Contains("EnableVerify=True") = True) Then
                        Verify_CheckBox.Checked = True
                    End If
                    If NodeConfig.NodeDetail.Contains("DELTA") = True Then
                        NodeDelta_CheckBox.Checked = True
                        EnableNodeDelta(True)
                        ' Takes the text after the first "=" and splits it on commas into node,
                        ' operator and node. For example, "DELTA=12,op,34" fills "12", "op" and
                        ' "34".
                        tempararyArr = NodeConfig.NodeDetail.Split("=")
                        '"DELTA,N1-N2"
                        ExtraValues1 = tempararyArr(1).Split(",")
                        '"N1-N2"
                        Node1_TextBox.Text = ExtraValues1(0)
                        Logical_DropDownList.Text = ExtraValues1(1)
                        Node2_TextBox.Text = ExtraValues1(2)
                    End If
                    ' Checked before UPS. Any DeviceType containing "WTR" lands here, and
                    ' everything that is neither WTR nor UPS falls through to TALVITRA.
                    If NodeConfig.DeviceType.Contains("WTR") Then
                        WTR_RadioButton.Checked = True
                        TALVITRA_RadioButton.Checked = False
                        UPS_RadioButton.Checked = False
                        DeviceDetail_DropDownList.Text = NodeConfig.DeviceDetail
                        ' A WSTM detail forces type K and turns responsivity off. NodeConfigDetail
                        ' below may still overwrite the type.
                        If DeviceDetail_DropDownList.Text = "WSTM" Then
                            WTRType_DropDownList.Text = "K"
                            WTRType_DropDownList.Enabled = False
                            Responsitivity_CheckBox.Checked = False
                            EnableResponsitivity(False)
                        End If
                        If (NodeConfig.NodeDetail = "WTR-LOG") Then
                            Log_CheckBox.Checked = True
                        End If
                        If NodeConfig.NodeConfigDetail <> "" Then
                            ' Expects at least eight comma-separated key=value entries in fixed
                            ' order: gain, P1, P2, V1, V2, P offset, V offset, type. Only the
                            ' first entry's key is tested before its value is read.
                            ExtraValues = NodeConfig.NodeConfigDetail.Split(",")

                            If ExtraValues(0).Split("=")(0) <> "" Then
                                ' Stores the same first value that GetCurrentGainConst returns, in
                                ' the page-level field.
                                CurrentGainConstant = ExtraValues(0).Split("=")(1)
                            End If
                            P1_TextBox.Text = ExtraValues(1).Split("=")(1) 'ptv_ext
                            P2_TextBox.Text = ExtraValues(2).Split("=")(1)
                            V1_TextBox.Text = ExtraValues(3).Split("=")(1)
                            V2_TextBox.Text = ExtraValues(4).Split("=")(1)
                            POffset_TextBox.Text = ExtraValues(5).Split("=")(1)
                            VOffset_TextBox.Text = ExtraValues(6).Split("=")(1)
                            WTRType_DropDownList.Text = ExtraValues(7).Split("=")(1)

                            ' Type K disables the responsivity checkbox itself, while every type
                            ' enables offsets here. The tests below then decide the checked
                            ' states.
                            If WTRType_DropDownList.Text = "K" Then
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
                            ' A value in P1 or V1 checks and enables responsivity even for type K,
                            ' whose checkbox stays disabled.
                            If P1_TextBox.Text <> "" Or V1_TextBox.Text <> "" Then
                                Responsitivity_CheckBox.Checked = True
                                EnableResponsitivity(True)
                            End If
                            ' Offsets are switched on only when at least one offset value is
                            ' stored.
                            If POffset_TextBox.Text <> "" Or VOffset_TextBox.Text <> "" Then
                                Offset_CheckBox.Checked = True
                                EnableOffset(True)
                            Else
                                Offset_CheckBox.Checked = False
                                EnableOffset(False)
                            End If
                            WTRType_DropDownList.Text = ExtraValues(7).Split("=")(1)
                        Else
                            ' With no configuration detail, offsets are turned off and
                            ' responsivity keeps its earlier state.
                            Offset_CheckBox.Checked = False
                            EnableOffset(False)
                        End If
                        Panel2.Visible = True
                        ' Panel2's vertical position depends on DeviceDetail. Values not listed
                        ' here keep the previous top.
                        If NodeConfig.DeviceDetail = "TALVITRA" Then
                            Panel2.Style.Item("top") = "274px"
                        ElseIf NodeConfig.DeviceDetail = "WTR" Then
                            Panel2.Style.Item("top") = "304px"

                        ElseIf NodeConfig.DeviceDetail = "TALVITRA/WTR" Then
                            Panel2.Style.Item("top") = "370px"
                        ElseIf NodeConfig.DeviceDetail = "WFM" Then
                            Panel2.Style.Item("top") = "304px"
                        End If
                        Panel4.Visible = False
                        Panel5.Visible = False
                        ' The detail drop-down is rebuilt with a single item, so every non-WFM
                        ' detail, WSTM included, is left showing only "WTR".
                        If (NodeConfig.DeviceDetail = "WFM") Then
                            TabPanel_TALVITRA.HeaderText = "WFM"
                            DeviceDetail_DropDownList.Items.Clear()
                            DeviceDetail_DropDownList.Items.Add("WFM")
                        Else
                            TabPanel_TALVITRA.HeaderText = "WTR"
                            DeviceDetail_DropDownList.Items.Clear()
                            DeviceDetail_DropDownList.Items.Add("WTR")
                        End If
                        EnableWTR(True)
                        EnableTALVITRA(False)
                        EnableUPS(False)
                        ' This exact DeviceType overrides the type read from NodeConfigDetail.
                        If (NodeConfig.DeviceType = "WTR_Thermistor") Then
                            WTRType_DropDownList.Text = "Thermistor"
                        End If

                        ' The boxes are visible only in LoRa mode 2, or if they were visible
                        ' before, and then get the parsed sub-channel values again.
                        If (SubChannel_TextBox.Visible = True) Then
                            SubChannel_TextBox.Text = SubIDStringTemp_Engineering
                        End If
                        If (SubID_TextBox.Visible = True) Then
                            SubID_TextBox.Text = SubIDStringTemp
                        End If

                    ElseIf NodeConfig.DeviceType = "UPS" Then
                        ' Only an exact "UPS" match lands here. A type that merely contains UPS
                        ' falls through to TALVITRA.
                        WTR_RadioButton.Checked = False
                        TALVITRA_RadioButton.Checked = False
                        UPS_RadioButton.Checked = True
                        UPSMin_TextBox.Text = NodeConfig.MinValue
                        UPSMax_TextBox.Text = NodeConfig.MaxValue
                        If NodeConfig.DeviceDetail = "WBC" Then
                            WBC_CheckBox.Checked = True
                        Else
                            WBC_CheckBox.Checked = False
                        End If
                        Panel5.Visible = True
                        Panel5.Style.Item("top") = "274px"
                        Panel4.Visible = False
                        Panel2.Visible = False
                        TabPanel_TALVITRA.HeaderText = "WBM"
                        UPS_RadioButton.Checked = True
                        TALVITRA_RadioButton.Checked = False
                        WTR_RadioButton.Checked = False
                        EnableWTR(False)
                        EnableTALVITRA(False)
                        EnableUPS(True)
                        If (NodeConfig.NodeDetail <> "") Then
                            ' For UPS nodes the NodeDetail and NodeConfigDetail fields are reused
                            ' as the gain and offset texts. Either one being non-empty checks the
                            ' offset box.
                            UPSGain_TextBox.Text = NodeConfig.NodeDetail
                        End If
                        If (NodeConfig.NodeConfigDetail <> "") Then
                            UPSOffset_TextBox.Text = NodeConfig.NodeConfigDetail
                        End If
                        If ((NodeConfig.NodeDetail <> "") Or (NodeConfig.NodeConfigDetail <> "")) Then
                            UPSOffset_CheckBox.Checked = True
                        End If
                        '*********** End Mod Pressure

                    Else '	TALVITRA
                        ' Default for every DeviceType that is neither a WTR match nor exactly
                        ' "UPS".
                        WTR_RadioButton.Checked = False
                        TALVITRA_RadioButton.Checked = True
                        UPS_RadioButton.Checked = False
                        ', DeviceDetail, NodeType MUST be checked before DeviceType or the node will default to TALVITRA
                        Min_TextBox.Text = NodeConfig.MinValue
                        Max_TextBox.Text = NodeConfig.MaxValue
                        Panel4.Visible = True
                        Panel5.Visible = False
                        Panel2.Visible = False
                        TabPanel_TALVITRA.HeaderText = "TALVITRA"
                        EnableWTR(False)
                        EnableTALVITRA(True)
                        EnableUPS(False)
                    End If
                End If
            End If
        Catch ex As Exception
            ' Only the exception message is logged; the user sees the shared generic error
            ' message.
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message

        End Try
    End Sub

    '********************************************
    '*** Feature Add Discover 
    ' Gets list of missing nodeID's from c:\WGRlog\MissingNodeList.txt 
    ' and display them in the droplist.
    Private Sub DiscoverNodes()
        ' A missing file leaves the drop-down exactly as it was, without clearing it.
        If System.IO.File.Exists(MISSING_FILELIST) = False Then
            Exit Sub
        End If

        'Read the file and display it line by line.
        Dim filestream As System.IO.StreamReader = New System.IO.StreamReader(MISSING_FILELIST)
        ' Split the values in file by ;
        Dim tempVariable = filestream.ReadToEnd
        ' For file text "12;15;" followed by a line break, the split gives "12", "15" and the line
        ' break. The last is dropped by the test below, but a line break stuck to an ID is kept as
        ' part of it.
        Dim tempArr As String() = tempVariable.Split(";")
        ' The reader is closed before the list is touched, so the file is released after a single
        ' read.
        filestream.Close()
        Dim iLoop As Integer
        iLoop = 0
        ' Cleared only once the file exists, so stale items are replaced by the current file's
        ' content.
        MissingNodes_DropDownList.Items.Clear()
        For iLoop = 0 To tempArr.Length - 1
            If tempArr(iLoop) <> "" And tempArr(iLoop) <> vbNewLine Then
                MissingNodes_DropDownList.Items.Add(tempArr(iLoop))
            End If
        Next iLoop
    End Sub

    ' Gets Nodeinfo for Current_Gain Constant Proportinality
    Private Function GetCurrentGainConst() As Double
        ' For a WSTM query-string detail the node comes from the WSTM device box, otherwise from
        ' the node ID box. The text is passed to GetNodeConfigData as the node ID, and its return
        ' value is not checked.
        Dim tmpNodeCnfig As New CGlobal.NodeInfoAll
        If Request.QueryString("DeviceDetail") = "WSTM" Then
            GetNodeConfigData(WSTMDeviceID_TextBox.Text, tmpNodeCnfig)
        Else
            GetNodeConfigData(NodeIDTextBox.Text, tmpNodeCnfig)
        End If
        ' Stays 1.0 unless the first entry of NodeConfigDetail has a non-empty key. For example,
        ' "G=2.5,..." returns 2.5 through implicit string-to-Double conversion.
        Dim current_Gain = 1.0
        If (tmpNodeCnfig.NodeConfigDetail <> "") Then
            Dim Extravalues As String() = tmpNodeCnfig.NodeConfigDetail.Split(",")
            If (Extravalues(0).Split("=")(0) <> "") Then
                current_Gain = Extravalues(0).Split("=")(1)
            End If
        End If

        ' Return the current_Gain Value
        Return current_Gain
    End Function

End Class
