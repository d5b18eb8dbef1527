' Saves the node settings entered on this page into the NodeSettings table, once for each node ID
' in a list. AddNodes first reads the form controls into local values. From them it derives the
' range, the alarm limits, a comma-separated detail tag and a key=value config string, following
' whichever device radio button is checked. Only then does it open one connection and, for each
' ID, update an existing row or insert a new one. After the loop it refreshes the OPC tags and
' flags the shared tag and node data as dirty; any exception closes the connection, logs the
' message and shows the page's error text.
Imports System.Data.SqlClient
Imports System.Text
Imports System.Math
Imports System.Configuration

Partial Public Class NodeDetails
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' NodeIDList is read at index 0 before the loop when WTR_RadioButton is checked, or when
    ''' LoRaCheckBox is checked with an empty DeviceID box, so those cases need at least one ID. The
    ''' list object passed in can also be cleared here.
    ''' </summary>
    Private Sub AddNodes(ByVal NodeIDList As List(Of Integer))
        Dim Conn As SqlConnection = Nothing
        ' The connection is opened only after all form parsing, so the early Return for a missing
        ' unit choice leaves the database untouched.
        Dim str_Connection As String = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
        Dim Query As String = ""
        Dim I As Integer
        Dim DeviceID As String
        Dim str_ID As String
        Dim MinValue As Double
        Dim MinValueTemp As String
        Dim MaxValue As Double
        Dim Precision As Integer
        Dim NodeDescription As String
        Dim Units As String
        Dim UpdateRate As Integer
        Dim AlarmCtrlLimit As Integer
        Dim LCL As String
        Dim UCL As String
        Dim SMSAlarm As Integer

        Dim UPSOffset As Double
        Dim UPSGain As Double
        Dim NDP As String

        Dim NodeConfigDetail As String
        Dim ConfigDetail As StringBuilder
        ' P1/P2 and V1/V2 are the two calibration points (value, voltage) used to work out Slope
        ' and Constant; GainConstant and ColdJunction are only filled for the K type.
        Dim P1, P2, V1, V2, VOffset, POffset, Slope, Constant, WTRLocalConstant, GainConstant, ColdJunction As Double
        Dim ListOfNodeID As List(Of Integer)
        Dim DeviceDetail As String
        Dim IPAddress As String
        Dim DevEUI As String

        Try
            NodeDescription = NameTextBox.Text
            Units = Unit_TextBox.Text.ToUpper
            MinValue = 0
            MaxValue = 0
            LCL = LCL_TextBox.Text
            UCL = UCL_TextBox.Text
            NDP = ""
            MinValueTemp = ""
            Slope = 0
            Constant = 0
            ConfigDetail = New StringBuilder
            SMSAlarm = 0
            ' When their boxes are empty, Precision stays -1 and the sample rate stays 600
            ' seconds. NodeConfigDetail is written to the DeviceType column, while the
            ' ConfigDetail builder goes to the NodeConfigDetail column.
            Precision = -1
            AlarmCtrlLimit = 0
            UpdateRate = 600
            NodeConfigDetail = "TALVITRA"
            UPSGain = 1.0
            UPSOffset = 0.0
            DeviceDetail = ""
            IPAddress = ""
            DevEUI = ""
            If (Min_TextBox.Text <> "") Then
                ' Assigning text to a Double converts it implicitly; non-numeric text throws, and
                ' the outer Catch reports it.
                MinValue = Min_TextBox.Text
            End If

            If (Max_TextBox.Text <> "") Then
                MaxValue = Max_TextBox.Text
            Else
                MaxValue = 100.0
            End If

            ' The WTR branch starts from default points 0..100 over 0..5.16 V, then lets the type
            ' dropdown set the full-scale voltage V2 and the device type string.
            If WTR_RadioButton.Checked Then

                P1 = 0
                P2 = 100
                V1 = 0
                V2 = 5.16
                VOffset = 0
                POffset = 0
                WTRLocalConstant = 1.0
                If WTRType_DropDownList.Text = "5" Then

                    V1 = 0
                    V2 = 5.16
                    NodeConfigDetail = "WTR_5V"

                ElseIf WTRType_DropDownList.Text = "10" Then

                    V1 = 0
                    V2 = 10.32
                    NodeConfigDetail = "WTR_10V"

                ElseIf WTRType_DropDownList.Text = "20" Then

                    V1 = 0
                    V2 = 20.64
                    NodeConfigDetail = "WTR_20mA"

                ElseIf WTRType_DropDownList.Text = "4" Then

                    V1 = 0
                    V2 = 4.16
                    NodeConfigDetail = "WTR_OPT1-2"

                ElseIf WTRType_DropDownList.Text = "K" Then

                    V1 = 0
                    V2 = 0
                    NodeConfigDetail = "WTR_K"

                    ' For the K type, the VOffset and POffset boxes carry a calibration factor and
                    ' a gain constant rather than offsets. The gain constant is computed and
                    ' rounded to 4 decimals, or read from GetCurrentGainConst when the POffset box
                    ' is empty.
                    If (Offset_CheckBox.Enabled And Offset_CheckBox.Checked) Then

                        Dim CalFactor As Double
                        If (VOffset_TextBox.Text <> "") Then
                            CalFactor = VOffset_TextBox.Text
                        End If

                        If (POffset_TextBox.Text <> "") Then
                            GainConstant = POffset_TextBox.Text
                        End If
                        ColdJunction = 0
                        If (ColdJunction_TextBox.Text <> "") Then
                            ColdJunction = ColdJunction_TextBox.Text
                        End If

                        If (POffset_TextBox.Text <> "") Then
                            WTRLocalConstant = FormatNumber(CalculateGainConstant(CalFactor, GainConstant, ColdJunction), 4)
                        Else
                            WTRLocalConstant = GetCurrentGainConst()
                        End If
                    Else
                        ' When the offset option is off, these boxes are cleared so the PO= and
                        ' VO= entries below are written empty.
                        WTRLocalConstant = 1.0
                        POffset_TextBox.Text = ""
                        VOffset_TextBox.Text = ""
                        ColdJunction_TextBox.Text = ""
                    End If


                    ' Clearing the point boxes makes the responsivity step below keep zeros and
                    ' makes every P/V entry in ConfigDetail come out blank, e.g. "P1=,".
                    P1_TextBox.Text = ""
                    P2_TextBox.Text = ""
                    V1_TextBox.Text = ""
                    V2_TextBox.Text = ""

                    P1 = 0
                    P2 = 0
                    V1 = 0
                    V2 = 0

                ElseIf WTRType_DropDownList.Text = "Thermistor" Then
                    ' This range is overwritten by the slope step below and set again in the final
                    ' WTR scaling block unless the delta option is checked.
                    MaxValue = 11648.3
                    MinValue = -148
                    NodeConfigDetail = "WTR_Thermistor"
                End If

                ' Only non-empty boxes replace the type's default points, so a partly filled form
                ' mixes typed and default values.
                If (Responsitivity_CheckBox.Checked = True) Then
                    If (P1_TextBox.Text <> "") Then
                        P1 = P1_TextBox.Text
                    End If

                    If (P2_TextBox.Text <> "") Then
                        P2 = P2_TextBox.Text
                    End If

                    If (V1_TextBox.Text <> "") Then
                        V1 = V1_TextBox.Text
                    End If

                    If (V2_TextBox.Text <> "") Then
                        V2 = V2_TextBox.Text
                    End If


                End If

                If (Offset_CheckBox.Checked = True) Then
                    If (VOffset_TextBox.Text <> "") Then
                        VOffset = VOffset_TextBox.Text
                    End If

                    If (POffset_TextBox.Text <> "") Then
                        POffset = POffset_TextBox.Text
                    End If
                End If

                ' Maps voltage to value with a straight line, or a log10 line when Log_CheckBox is
                ' on, and stores Slope in MaxValue and Constant in MinValue. For example, the 5 V
                ' type with default points and no offsets gives Slope = 100/5.16 ≈ 19.38 and
                ' Constant = 0. Log mode needs P1 above zero and above POffset; otherwise Log10
                ' returns -Infinity or NaN. Equal V1 and V2 divide by zero and give Infinity or
                ' NaN without throwing.
                If ((WTRType_DropDownList.Text <> "K") And (Responsitivity_CheckBox.Checked = True)) Then

                    If (Log_CheckBox.Checked = True) Then
                        Slope = (Log10(P2) - Log10(P1)) / (V2 - V1)
                        Constant = Log10(P1 - POffset) - Slope * (V1 - VOffset)
                    Else
                        Slope = (P2 - P1) / (V2 - V1)
                        Constant = P1 - POffset - Slope * (V1 - VOffset)
                    End If

                    MaxValue = Slope
                    MinValue = Constant
                Else
                    ' Without responsivity, and always for K, the node gets unit gain: 1 here,
                    ' multiplied by the type's full-scale voltage in the final WTR scaling block.
                    MaxValue = 1
                    MinValue = 0
                End If

                ' Each entry ends with a comma. Whether a P/V entry is written depends on the box
                ' text, not on the value used, so a default point shows as blank.
                ConfigDetail.Append("GC=" & WTRLocalConstant & ",")

                If (P1_TextBox.Text <> "") Then
                    ConfigDetail.Append("P1=" & P1 & ",")
                Else
                    ConfigDetail.Append("P1=,")
                End If

                If (P2_TextBox.Text <> "") Then
                    ConfigDetail.Append("P2=" & P2 & ",")
                Else
                    ConfigDetail.Append("P2=,")
                End If

                If (V1_TextBox.Text <> "") Then
                    ConfigDetail.Append("V1=" & V1 & ",")
                Else
                    ConfigDetail.Append("V1=,")
                End If

                If (V2_TextBox.Text <> "") Then
                    ConfigDetail.Append("V2=" & V2 & ",")
                Else
                    ConfigDetail.Append("V2=,")
                End If

                ' PO and VO copy the raw box text, unparsed.
                ConfigDetail.Append("PO=" + POffset_TextBox.Text + ",")
                ConfigDetail.Append("VO=" + VOffset_TextBox.Text + ",")
                ConfigDetail.Append("WTRTYPE=" + WTRType_DropDownList.Text + ",")
                DeviceDetail = DeviceDetail_DropDownList.Text
            ElseIf TALVITRA_RadioButton.Checked Then

                If MinValue = 0 Then
                    MinValue = 0.0
                End If
                ' The default device sets the device type and device detail to the same string and
                ' keeps the range from the generic Min/Max boxes.
                NodeConfigDetail = "TALVITRA"
                DeviceDetail = "TALVITRA"
            ElseIf UPS_RadioButton.Checked Then

                ' WBC_CheckBox only changes DeviceDetail. The range comes from the UPS boxes,
                ' defaulting to 0 and 100.
                NodeConfigDetail = "UPS"
                If (WBC_CheckBox.Checked) Then
                    DeviceDetail = "WBC"
                Else
                    DeviceDetail = "UPS"
                End If

                If UPSMin_TextBox.Text <> "" Then
                    MinValue = UPSMin_TextBox.Text
                Else
                    MinValue = 0.0
                End If
                If UPSMax_TextBox.Text <> "" Then
                    MaxValue = UPSMax_TextBox.Text
                Else
                    MaxValue = 100.0
                End If
                If UPSOffset_CheckBox.Checked Then

                    If UPSGain_TextBox.Text <> "" Then
                        UPSGain = UPSGain_TextBox.Text
                    End If

                    If UPSOffset_TextBox.Text <> "" Then
                        UPSOffset = UPSOffset_TextBox.Text
                    End If

                    ' NDP now holds the gain as text and ConfigDetail holds the bare offset.
                    ' Because NDP is no longer empty, choosing Unit1_RadioButton afterwards lands
                    ' in the error branch below.
                    NDP = UPSGain
                    ConfigDetail.Append(UPSOffset)

                End If
            End If

            If (Units <> "F") Or (Units <> "°F") Then
                ' Empty limits become 10 and 90 before the Fahrenheit step below, so for °F units
                ' an empty LCL ends up as (10-32)/1.8 = -12.22.
                If (LCL = "") Then
                    LCL = "10"
                End If

                If (UCL = "") Then
                    UCL = "90"
                End If
            End If
            ' Converts the limits from Fahrenheit to Celsius as 2-decimal strings, e.g. 90 becomes
            ' 32.22. Val reads only the leading number, so text like "abc" gives 0.
            If Units = "F" Or Units = "°F" Then
                If LCL <> "" Then
                    LCL = FormatNumber(((Val(LCL) - 32) / 1.8), 2)
                End If

                If UCL <> "" Then
                    UCL = FormatNumber(((Val(UCL) - 32) / 1.8), 2)
                End If
            End If

            ' The optional fields below keep their defaults when empty, and non-numeric text
            ' throws into the Catch.
            If SMS_CheckBox.Checked Then
                SMSAlarm = 1
            End If
            If Precision_TextBox.Text <> "" Then
                Precision = Precision_TextBox.Text
            End If
            If UpdateRate_TextBox.Text <> "" Then
                UpdateRate = UpdateRate_TextBox.Text
            End If

            If (GWIP_TextBox.Text <> "") Then
                IPAddress = GWIP_TextBox.Text
            End If

            If (DevEUI_TextBox.Text <> "") Then
                DevEUI = DevEUI_TextBox.Text
            End If

            If (AlarmCtrlLimit_TextBox.Text <> "") Then
                AlarmCtrlLimit = AlarmCtrlLimit_TextBox.Text
            End If

            ' For the Thermistor type this flag is dropped again when ConfigDetail is cleared in
            ' the final WTR scaling block.
            If (Verify_CheckBox.Checked = True) Then
                ConfigDetail.Append("EnableVerify=True,")
            End If

            If (Unit_RadioButton.Checked) Then
                ' Empty units become PSI unless ENG_CheckBox is checked. The else branch re-reads
                ' the box without the upper-casing applied at the start.
                If (Units = "") AndAlso (Not ENG_CheckBox.Checked) Then
                    Units = "PSI"
                Else
                    Units = Unit_TextBox.Text
                End If
            ElseIf (Unit1_RadioButton.Checked And NDP = "") Then
                ' Dropdown values "0" to "4" pick a binary label; any other value leaves NDP
                ' empty. Binary nodes always get range 0..1, limits 0/1 and a single-space unit.
                If BinaryUnit_DropDownList.Text = "0" Then
                    NDP = "BINARY-T/F"
                End If
                If BinaryUnit_DropDownList.Text = "1" Then
                    NDP = "BINARY-O/O"
                End If
                If BinaryUnit_DropDownList.Text = "2" Then
                    NDP = "BINARY-A/I"
                End If
                If BinaryUnit_DropDownList.Text = "3" Then
                    NDP = "BINARY-O/C"
                End If
                If BinaryUnit_DropDownList.Text = "4" Then
                    NDP = "BINARY-C/O"
                End If

                MinValue = 0
                MaxValue = 1
                LCL = "0"
                UCL = "1"
                Units = " "
            Else
                ' With neither unit option usable, the method stops here, so no row is written and
                ' no OPC refresh happens.
                ErrorDisplay_Label.Text = globalObject.Error_Message
                Return
            End If

            If (NodeDelta_CheckBox.Checked = True) Then
                ' A delta node stores "DELTA=first,operator,second" and takes the width of the
                ' first node's range as its maximum. For example, a first node with range -10..40
                ' gives MinValue 0 and MaxValue 50. CInt throws on empty or non-numeric text.
                NDP = "DELTA=" & Node1_TextBox.Text & "," & Logical_DropDownList.Text & "," & Node2_TextBox.Text
                Dim NodeInfo As New CGlobal.NodeInfoAll
                GetNodeConfigData(CInt(Node1_TextBox.Text), NodeInfo)
                MinValue = 0
                MaxValue = Convert.ToDouble(NodeInfo.MaxValue - NodeInfo.MinValue)
            End If

            If (WTR_RadioButton.Checked = True) Then
                ' Log mode always sets WTR-LOG, replacing any delta or binary tag; linear mode
                ' sets WTR only when no tag exists yet.
                If Log_CheckBox.Checked = True Then
                    NDP = "WTR-LOG"
                ElseIf ((Log_CheckBox.Checked = False) And (NDP = "")) Then
                    NDP = "WTR"
                End If
                If (NodeDelta_CheckBox.Checked <> True) Then

                    ' Multiplies the slope by the full-scale voltage, giving the top of the value
                    ' range. Continuing the 5 V example, 19.38 × 5.16 ≈ 100.
                    If WTRType_DropDownList.Text = "10" Then
                        MaxValue = MaxValue * 10.35
                    ElseIf WTRType_DropDownList.Text = "5" Then
                        MaxValue = MaxValue * 5.16
                    ElseIf WTRType_DropDownList.Text = "20" Then
                        MaxValue = MaxValue * 20.64
                    ElseIf WTRType_DropDownList.Text = "4" Then
                        MaxValue = MaxValue
                    ElseIf (WTRType_DropDownList.Text = "K") Then
                        MaxValue = 0
                        MinValue = 0
                    ElseIf (WTRType_DropDownList.Text = "Thermistor") Then
                        MaxValue = 11648.3
                        MinValue = -148
                        ' A thermistor node keeps a fixed range and stores no config string. Its
                        ' detail tag is empty unless LoRa flags are appended next.
                        ConfigDetail.Remove(0, ConfigDetail.Length)
                        NDP = ""
                    End If
                End If
            End If
            ' Flags are appended comma-separated, e.g. a linear WTR node with mode index 0 and ENG
            ' gives "WTR, LoRa, Valve, ENG".
            If LoRaCheckBox.Checked Then

                If (NDP <> "") Then
                    NDP &= ", LoRa"
                Else
                    NDP = "LoRa"
                End If

                If (LoRaMode_DropDown.SelectedIndex = 1) Then
                    NDP &= ", Mode_Standalone"
                Else
                    NDP &= ", Valve"
                End If
                If (LoRaHumidityCheckBox.Checked = True) Then
                    NDP &= ", Humidity"
                    If AlarmCtrlLimit_Second_TextBox.Text <> "" Then
                        ' Packs the second alarm control limit into the bits from 16 upward, above
                        ' the first; e.g. second 3 and first 5 give 3 × 65536 + 5 = 196613.
                        AlarmCtrlLimit = (Int(AlarmCtrlLimit_Second_TextBox.Text) << 16) + AlarmCtrlLimit
                    End If

                    Dim FixLCL1 As Decimal
                    Dim FixLCL2 As Decimal
                    Dim FixUCL1 As Decimal
                    Dim FixUCL2 As Decimal

                    ' The first pair of limits is read straight from the boxes, defaulting to 0
                    ' and 100 and clamped to 0..100, so each fits below the 8-bit shift used at
                    ' the end.
                    If (LCL_TextBox.Text = "") Then
                        FixLCL1 = 0
                    Else
                        FixLCL1 = Val(LCL_TextBox.Text)
                    End If
                    If (UCL_TextBox.Text = "") Then
                        FixUCL1 = 100
                    Else
                        FixUCL1 = Val(UCL_TextBox.Text)
                    End If

                    If FixLCL1 < 0 Then
                        FixLCL1 = 0
                    End If

                    If FixUCL1 < 0 Then
                        FixUCL1 = 0
                    End If

                    If FixLCL1 > 100 Then
                        FixLCL1 = 100
                    End If
                    If FixUCL1 > 100 Then
                        FixUCL1 = 100
                    End If

                    ' The second pair defaults to 55 and 85. It is converted from Fahrenheit when
                    ' the units are F, scaled by 10, rounded and capped at 1250, which is 125.0
                    ' before scaling; negative values are not clamped.
                    If (LCL_Second_TextBox.Text = "") Then
                        FixLCL2 = 55
                    Else
                        FixLCL2 = Val(LCL_Second_TextBox.Text)
                    End If
                    If (UCL_Second_TextBox.Text = "") Then
                        FixUCL2 = 85
                    Else
                        FixUCL2 = Val(UCL_Second_TextBox.Text)
                    End If
                    If (Units = "F") Or (Units = "°F") Then
                        FixLCL2 = (FixLCL2 - CDec(32)) / 1.8
                        FixUCL2 = (FixUCL2 - CDec(32)) / 1.8
                    End If
                    ' Math.Round on a Decimal rounds halves to even, so 12.25 × 10 = 122.5 becomes
                    ' 122.
                    FixLCL2 = Round(FixLCL2 * CDec(10), 0)
                    FixUCL2 = Round(FixUCL2 * CDec(10), 0)

                    If FixLCL2 > CDec(1250) Then
                        FixLCL2 = 1250
                    End If
                    If FixUCL2 > CDec(1250) Then
                        FixUCL2 = 1250
                    End If
                    ' Each limit packs the scaled second value above 8 bits and the first value
                    ' below. For example, a second LCL of 55 °C (550) and a first LCL of 20 give
                    ' 550 × 256 + 20 = 140820, stored as a numeric string.
                    LCL = ((Decimal.ToInt32(FixLCL2) << 8) + Decimal.ToInt16(FixLCL1))
                    UCL = ((Decimal.ToInt32(FixUCL2) << 8) + Decimal.ToInt16(FixUCL1))
                End If

                If (ENG_CheckBox.Checked = True) Then
                    NDP &= ", ENG"
                End If

                If Modbus_Checkbox.Checked = True Then
                    NDP &= ", MODBUS"
                End If

            End If

            ' The set of IDs already in the database is read once, and it decides between update
            ' and insert for every ID in the loop.
            ListOfNodeID = globalObject.GetNodeIDListFromDB
            Conn = New SqlConnection(str_Connection)
            Conn.Open()
            I = 0
            ' For LoRa, an empty DeviceID box takes the first list ID; otherwise the typed value
            ' is converted with GetLoRaDBNodeID_NewScheme. This DeviceID is reused for all IDs in
            ' the loop.
            DeviceID = DeviceID_TextBox.Text

            If (LoRaCheckBox.Checked = True) Then

                If (DeviceID = "") Then
                    DeviceID = NodeIDList(I)
                Else
                    DeviceID = globalObject.GetLoRaDBNodeID_NewScheme(DeviceID)
                End If

            End If
            ' Builds the slash-separated path from channel, port, node, a fixed 0, sub-channel and
            ' sub-ID.
            str_ID = Channel_TextBox.Text + "/" + Port_TextBox.Text + "/" + NodeIDTextBox.Text + "/0/" + SubChannel_TextBox.Text + "/" + SubID_TextBox.Text

            ' When this path differs from the new-scheme form of the first ID, the IDs to write
            ' come from GetNodeList instead. Clear empties the caller's list before the local
            ' reference is replaced.
            If WTR_RadioButton.Checked AndAlso (str_ID <> globalObject.GetLoRaNodeID_NewScheme(NodeIDList(I))) Then
                NodeIDList.Clear()
                NodeIDList = globalObject.GetNodeList(str_ID)
            End If
            For I = 0 To NodeIDList.Count - 1

                ' updateNodeID is set for each ID from IsNodeIDExists and picks the update path.
                ' The row is then written only if the ID is also in ListOfNodeID.
                If globalObject.IsNodeIDExists(NodeIDList(I)) Then
                    updateNodeID = True
                Else
                    updateNodeID = False
                End If
                ' Under LoRa, only the box is refreshed for display. Otherwise a slash in the box
                ' sets DeviceID to the current ID; the box then holds that number without a slash,
                ' so later IDs keep the first one's DeviceID.
                If LoRaCheckBox.Checked Then
                    If LoRaMode_DropDown.SelectedIndex = 0 Then
                        DeviceID_TextBox.Text = globalObject.GetLoRaNodeID(NodeIDList(I))
                    Else
                        DeviceID_TextBox.Text = globalObject.GetLoRaNodeID_NewScheme(NodeIDList(I))
                    End If

                ElseIf DeviceID_TextBox.Text.Contains("/") Then
                    DeviceID = NodeIDList(I)
                    DeviceID_TextBox.Text = DeviceID
                End If
                If updateNodeID Then
                    Query = "UPDATE [dbo].[NodeSettings] Set [Description]=@Description,[SampleRateSec]=@SampleRateSec,[Units]=@Units,[MinValue]=@MinValue,[MaxValue]=@MaxValue,[LCL]=@LCL,[UCL]=@UCL,[SMSAlarm]=@SMSAlarm,[Excursion_Limit]=@Excursion_Limit,[DeviceID]=@DeviceID,[Precision]=@Precision,[NodeDetail]=@NodeDetail,[NodeConfigDetail]=@NodeConfigDetail,[DeviceType]=@DeviceType,[DeviceDetail]=@DeviceDetail,[IPAddress]=@IPAddress,[DEV_EUI]=@DEV_EUI Where [NodeID]=@NodeID"
                    ' An ID reported as existing but missing from ListOfNodeID gets no write, and
                    ' the Continue still skips the insert.
                    If ListOfNodeID.Contains(NodeIDList(I)) Then
                        Dim Objcmd As New SqlCommand(Query, Conn)
                        Objcmd.Parameters.AddWithValue("@Description", NodeDescription)
                        Objcmd.Parameters.AddWithValue("@SampleRateSec", UpdateRate)
                        Objcmd.Parameters.AddWithValue("@Units", Units)
                        Objcmd.Parameters.AddWithValue("@MinValue", MinValue)
                        Objcmd.Parameters.AddWithValue("@MaxValue", MaxValue)
                        Objcmd.Parameters.AddWithValue("@LCL", Double.Parse(LCL))
                        Objcmd.Parameters.AddWithValue("@UCL", UCL)
                        Objcmd.Parameters.AddWithValue("@SMSAlarm", SMSAlarm)
                        Objcmd.Parameters.AddWithValue("@Excursion_Limit", AlarmCtrlLimit)
                        Objcmd.Parameters.AddWithValue("@DeviceID", DeviceID)
                        Objcmd.Parameters.AddWithValue("@Precision", Precision)
                        Objcmd.Parameters.AddWithValue("@NodeDetail", NDP)
                        Objcmd.Parameters.AddWithValue("@NodeConfigDetail", ConfigDetail.ToString)
                        Objcmd.Parameters.AddWithValue("@DeviceType", NodeConfigDetail)
                        Objcmd.Parameters.AddWithValue("@DeviceDetail", DeviceDetail)
                        Objcmd.Parameters.AddWithValue("@IPAddress", IPAddress)
                        Objcmd.Parameters.AddWithValue("@DEV_EUI", DevEUI)
                        Objcmd.Parameters.AddWithValue("@NodeID", NodeIDList(I))
                        ' ExecuteScalar runs the statement; its return value is not read.
                        Dim TempObj = Objcmd.ExecuteScalar()
                        ' Clearing the description means only the first written row keeps the
                        ' typed name; later IDs get generated descriptions.
                        NodeDescription = ""
                        ' The log message uses the node box text, not the ID just written.
                        globalObject.Log("NodeID " + NodeIDTextBox.Text + " updated.", "NodeConfig_Trace", "")
                    End If
                    ' After the update branch the loop moves on to the next ID, so the insert
                    ' below is skipped for this one.
                    Continue For
                End If
                ' Generated descriptions read, for example, "NodeID 12", or, for LoRa, the text
                ' "LoRa NodeID " or "WTR LoRa Node " plus the converted ID.
                If (NodeDescription = "") Then
                    If Not LoRaCheckBox.Checked Then
                        NodeDescription = "NodeID " + NodeIDList(I).ToString
                    ElseIf LoRaMode_DropDown.SelectedIndex = 0 Then
                        NodeDescription = "LoRa NodeID " + globalObject.GetLoRaNodeID(NodeIDList(I))
                    Else
                        If WTR_RadioButton.Checked Then
                            NodeDescription = "WTR LoRa Node " + globalObject.GetLoRaNodeID_NewScheme(NodeIDList(I))
                        Else
                            NodeDescription = "LoRa NodeID " + globalObject.GetLoRaNodeID_NewScheme(NodeIDList(I))
                        End If

                    End If
                End If

                ' Once filled from the first inserted ID, DeviceID stays set for the remaining
                ' IDs.
                If DeviceID = "" Then
                    DeviceID = NodeIDList(I)
                End If
                Query = "INSERT INTO [dbo].[NodeSettings]([NodeID],[Description],[SampleRateSec],[Units],[MinValue],[MaxValue],[LCL],[UCL],[SMSAlarm],[LCL_Tripped],[UCL_Tripped], [Excursion_Limit], [DeviceID],[Precision],[NodeDetail], [NodeConfigDetail], [DeviceType],[DeviceDetail],[IPAddress],[DEV_EUI])VALUES(@NodeID,@Description,@SampleRateSec,@Units,@MinValue,@MaxValue,@LCL,@UCL,@SMSAlarm,0,0,@Excursion_Limit,@DeviceID,@Precision,@NodeDetail,@NodeConfigDetail,@DeviceType,@DeviceDetail,@IPAddress,@DEV_EUI)"
                ' Inserts start with both tripped flags at 0.
                If Not ListOfNodeID.Contains(NodeIDList(I)) Then
                    Dim Objcmd As New SqlCommand(Query, Conn)
                    Objcmd.Parameters.AddWithValue("@NodeID", NodeIDList(I))
                    Objcmd.Parameters.AddWithValue("@Description", NodeDescription)
                    Objcmd.Parameters.AddWithValue("@SampleRateSec", UpdateRate)
                    Objcmd.Parameters.AddWithValue("@Units", Units)
                    Objcmd.Parameters.AddWithValue("@MinValue", MinValue)
                    Objcmd.Parameters.AddWithValue("@MaxValue", MaxValue)
                    Objcmd.Parameters.AddWithValue("@LCL", LCL)
                    Objcmd.Parameters.AddWithValue("@UCL", UCL)
                    Objcmd.Parameters.AddWithValue("@SMSAlarm", SMSAlarm)
                    Objcmd.Parameters.AddWithValue("@Excursion_Limit", AlarmCtrlLimit)
                    Objcmd.Parameters.AddWithValue("@DeviceID", DeviceID)
                    Objcmd.Parameters.AddWithValue("@Precision", Precision)
                    Objcmd.Parameters.AddWithValue("@NodeDetail", NDP)
                    Objcmd.Parameters.AddWithValue("@NodeConfigDetail", ConfigDetail.ToString)
                    Objcmd.Parameters.AddWithValue("@DeviceType", NodeConfigDetail)
                    Objcmd.Parameters.AddWithValue("@DeviceDetail", DeviceDetail)
                    Objcmd.Parameters.AddWithValue("@IPAddress", IPAddress)
                    Objcmd.Parameters.AddWithValue("@DEV_EUI", DevEUI)
                    Dim TempObj = Objcmd.ExecuteScalar()
                    NodeDescription = ""
                    globalObject.Log("New NodeID " + NodeIDTextBox.Text + " added.", "NodeConfig_Trace", "")
                End If
            Next

            ' OPC tags are refreshed and the dirty flags are set only after every ID has been
            ' handled.
            Conn.Close()
            UpdateOPCNodeTags()
            globalObject.OPCTagIsDirty()
            globalObject.NodeIsDirty()

        Catch ex As Exception
            ' Conn is Nothing when the failure happened during form parsing. Rows written before
            ' the failure remain, since the statements run without a transaction.
            If (Conn IsNot Nothing) Then
                Conn.Close()
            End If
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
    End Sub
End Class
