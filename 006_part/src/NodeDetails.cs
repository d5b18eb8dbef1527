/*
 * Turns the values entered on a node settings page into one settings row per node ID and writes
 * each row to the NodeSettings table. First the device kind (WTR analog input, TALVITRA or UPS) is
 * read from the radio buttons. That choice sets the device type, the scaling range, the alarm
 * limits and two text fields: a short NodeDetail tag list and a key=value NodeConfigDetail string.
 * Unit, delta, LoRa and humidity options then adjust those values, and the alarm limits may be
 * packed into integers. Last, one database connection updates the first existing node or inserts
 * each new one, and the shared global object is told that node and tag data has changed.
 */
using System;
using System.Collections.Generic;
using Microsoft.VisualBasic;
using System.Data.SqlClient;
using System.Configuration;
using System.Web;
using System.Web.Security;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;

public partial class NodeDetails : System.Web.UI.Page, System.Web.SessionState.IRequiresSessionState
{
    /// <summary>
    /// Reads every input from page controls, so it must run after the controls hold posted values.
    /// The values are computed once and shared by all IDs in NodeIDList. Any conversion or database
    /// exception ends in the catch at the bottom, which logs it and shows the generic error
    /// message. Rows already written stay written, because no transaction wraps the commands.
    /// </summary>
    private void AddNodes(List<int> NodeIDList)
    {
        SqlConnection DBConnection;
        string connectionString = ConfigurationManager.ConnectionStrings["TALVITRADataConnectionString"].ConnectionString;
        string cmdStr = "";
        DBConnection = null;

        string DeviceDetail = "";
        string Description = "";
        int i, smsAlarm;
        double MinValue = 0d, MaxValue = 0d;
        // These reads are repeated at the start of the try block; the values used later come from
        // there.
        string LCL = Convert.ToString(LCL_TextBox.Text), UCL = Convert.ToString(UCL_TextBox.Text), NodeDetail = "";
        System.Text.StringBuilder NodeConfigDetail;
        double LogYScale = 0d;
        double LogYOffset = 0d;

        // Implementing for new Alarm 
        int excursionLimit = 0; // if a new node is added, Excursion Limit will be set to 0: No alarms
        string timeAlarmLimit;

        // -1 is stored when the precision box is left blank.
        int precision = -1;
        string Units = Unit_TextBox.Text.ToUpper();
        string Type = "TALVITRA";
        // Sample period written to SampleRateSec when the update-rate box is blank.
        int updateRate = 600;
        double InputGainConst = 1.0f; // For UPS: 1.0 (Reading/Input)
        double InputOffsetConst = 0.0f; // For UPS: 0.0 (Reading/Input + Offset)

        string IPAddress = "";
        string DEV_EUI = "";
        try
        {
            Description = NameTextBox.Text;
            Units = Unit_TextBox.Text.ToUpper();
            LCL = LCL_TextBox.Text;
            UCL = UCL_TextBox.Text;
            NodeDetail = "";
            NodeConfigDetail = new System.Text.StringBuilder();
            MinValue = 0.0f; MaxValue = 0.0f;
            smsAlarm = 0;
            timeAlarmLimit = "";
            precision = -1;
            Type = "TALVITRA";
            InputGainConst = 1; InputOffsetConst = 0.0f;
            IPAddress = "";
            DEV_EUI = "";

            // An empty Max box gives a range of 0 to 100. Text that does not parse throws
            // FormatException, which the catch handles.
            if (Min_TextBox.Text != "") MinValue = Convert.ToDouble(Min_TextBox.Text);
            if (Max_TextBox.Text != "") MaxValue = Convert.ToDouble(Max_TextBox.Text); else MaxValue = 100.0f;

            // The WTR branch turns a two-point calibration (PR1,VR1)-(PR2,VR2) plus optional
            // offsets into a slope and intercept. The slope is held in MaxValue until the
            // full-scale multiply further down, and the intercept in MinValue.
            if (WTR_RadioButton.Checked == true)
            {
                double PR1;
                double PR2;
                double VR1;
                double VR2;
                double pOffset, vOffset, gainConst;
                PR1 = 0;
                PR2 = 100.0f;
                VR1 = 0.0f;
                VR2 = 5.0f;
                pOffset = 0.0f;
                vOffset = 0.0f;
                gainConst = 1.0f;

                // The dropdown sets the default electrical span VR1..VR2 and the stored device
                // type. Typed P/V points can replace the span when the responsivity box is
                // checked.
                if (WTRType_DropDownList.SelectedValue == "5") // 5 volt
                {
                    VR1 = 0;
                    VR2 = 5;
                    Type = "WTR_5V";
                }
                else if (WTRType_DropDownList.SelectedValue == "10") // 10 volt
                {
                    VR1 = 0;
                    VR2 = 10;
                    Type = "WTR_10V";
                }
                else if (WTRType_DropDownList.SelectedValue == "20") // 20 mA
                {
                    VR1 = 0;
                    VR2 = 20;
                    Type = "WTR_20mA";
                }
                else if (WTRType_DropDownList.SelectedValue == "4") // 4-20 mA
                {
                    VR1 = 0;
                    VR2 = 4.16;
                    Type = "WTR_OPT1-2";
                }
                else if (WTRType_DropDownList.SelectedValue == "K") // K Type Thermocouple
                {
                    VR1 = 0;
                    VR2 = 0;
                    Type = "WTR_K";
                    // Determine Offset value (Gain Constant)
                    if (Offset_CheckBox.Enabled && Offset_CheckBox.Checked)
                    {
                        if (VOffset_TextBox.Text != "")
                        {
                            vOffset = Convert.ToDouble(VOffset_TextBox.Text);
                        }
                        if (POffset_TextBox.Text != "")
                        {
                            pOffset = Convert.ToDouble(POffset_TextBox.Text);
                        }
                        double ColdJunctionTemp = 0;
                        if (ColdJunction_TextBox.Text != "")
                        {
                            ColdJunctionTemp = Convert.ToDouble(ColdJunction_TextBox.Text);
                        }
                        // The computed gain is rounded to 4 decimals by FormatNumber and parsed
                        // back to a double. With no P offset, the gain already in use is kept
                        // through GetCurrentGainConst.
                        if (POffset_TextBox.Text != "")
                            gainConst = Convert.ToDouble(Strings.FormatNumber(this.CalculateGainConstant(vOffset, pOffset, ColdJunctionTemp), 4));
                        else
                            gainConst = GetCurrentGainConst();
                    }
                    else
                    {
                        gainConst = 1.0f;
                        POffset_TextBox.Text = ""; VOffset_TextBox.Text = ""; ColdJunction_TextBox.Text = "";
                    }
                    // Clearing the P/V boxes makes the config string below record empty P1, P2, V1
                    // and V2 entries for K type.
                    P1_TextBox.Text = ""; P2_TextBox.Text = ""; V1_TextBox.Text = ""; V2_TextBox.Text = "";
                    PR1 = 0.0f; PR2 = 0.0f; VR1 = 0.0f; VR2 = 0.0f;
                }
                else if (WTRType_DropDownList.SelectedValue == "L") // L Type Thermocouple
                {
                    VR1 = 0;
                    VR2 = 5;
                    Type = "WTR_L";
                }
                else if (WTRType_DropDownList.SelectedValue == "Thermistor") // Thermistor
                {
                    // The thermistor range is fixed. If responsivity is checked it may be
                    // overwritten below, but it is set again in the full-scale step further down
                    // when delta is off.
                    MaxValue = 11648.3;
                    MinValue = -148.0f;
                    Type = "WTR_Thermistor";
                }
                // Only boxes with text override the span defaults, so a blank P1 keeps 0 and a
                // blank V2 keeps the dropdown's full-scale value.
                if (Responsitivity_CheckBox.Checked == true)
                {
                    if (P1_TextBox.Text != "") PR1 = Convert.ToDouble(P1_TextBox.Text);
                    if (P2_TextBox.Text != "") PR2 = Convert.ToDouble(P2_TextBox.Text);
                    if (V1_TextBox.Text != "") VR1 = Convert.ToDouble(V1_TextBox.Text);
                    if (V2_TextBox.Text != "") VR2 = Convert.ToDouble(V2_TextBox.Text);
                }
                if (Offset_CheckBox.Checked == true)
                {
                    if (VOffset_TextBox.Text != "") vOffset = Convert.ToDouble(VOffset_TextBox.Text);
                    if (POffset_TextBox.Text != "") pOffset = Convert.ToDouble(POffset_TextBox.Text);
                }

                // Example for the linear case: P 0..100 over V 0..5 with no offsets gives slope
                // (100-0)/(5-0)=20 and intercept 0. If VR2 equals VR1 the double division yields
                // infinity or NaN and does not throw.
                if (WTRType_DropDownList.SelectedValue != "K" && WTRType_DropDownList.SelectedValue != "L" && Responsitivity_CheckBox.Checked == true)
                {
                    if (Log_CheckBox.Checked == true)
                    {
                        // Example for the log case: P 1..1000 over V 0..5 gives slope (3-0)/5=0.6
                        // and intercept log10(1)=0. PR1 minus the P offset must be positive, or
                        // Log10 returns NaN or negative infinity.
                        LogYScale = (System.Math.Log10(PR2) - System.Math.Log10(PR1)) / (VR2 - VR1);
                        LogYOffset = System.Math.Log10((PR1 - pOffset)) - LogYScale * (VR1 - vOffset);
                    }
                    else
                    {
                        LogYScale = (PR2 - PR1) / (VR2 - VR1);
                        LogYOffset = PR1 - pOffset - LogYScale * (VR1 - vOffset);
                    }
                    // MaxValue holds only the slope at this point; it becomes a range end once it
                    // is multiplied by the full-scale value further down.
                    MaxValue = LogYScale;
                    if (WTRType_DropDownList.SelectedValue == "20") // For back compatible to original designed
                    {
                        // For 20 mA the stored minimum is the reading at 4 units. Example: P
                        // 0..100 over 0..20 mA gives slope 5, so the minimum is 5*4+0=20.
                        MinValue = LogYScale * 4 + LogYOffset;
                    }
                    else
                    {
                        MinValue = LogYOffset;
                    }

                }
                else
                { MaxValue = 1.0f; MinValue = 0.0f; }
                // Save the changes in the DB
                NodeConfigDetail.Append("GC=" + Convert.ToString(gainConst) + ",");
                // Each point is written only when its box has text, otherwise the key is left
                // empty. Example: gain 1 with only P2=100 typed gives
                // "GC=1,P1=,P2=100,V1=,V2=,PO=,VO=,WTRTYPE=5,".
                if (P1_TextBox.Text != "")
                    NodeConfigDetail.Append("P1=" + Convert.ToString(PR1) + ",");
                else
                    NodeConfigDetail.Append("P1=,");
                if (P2_TextBox.Text != "")
                    NodeConfigDetail.Append("P2=" + Convert.ToString(PR2) + ",");
                else
                    NodeConfigDetail.Append("P2=,");
                if (V1_TextBox.Text != "")
                    NodeConfigDetail.Append("V1=" + Convert.ToString(VR1) + ",");
                else
                    NodeConfigDetail.Append("V1=,");
                if (V2_TextBox.Text != "")
                    NodeConfigDetail.Append("V2=" + Convert.ToString(VR2) + ",");
                else
                    NodeConfigDetail.Append("V2=,");
                NodeConfigDetail.Append("PO=" + POffset_TextBox.Text + ",");
                NodeConfigDetail.Append("VO=" + VOffset_TextBox.Text + ",");
                NodeConfigDetail.Append("WTRTYPE=" + WTRType_DropDownList.Text + ",");
                // DeviceDetail is set from the device-detail dropdown only in the WTR path.
                DeviceDetail = DeviceDetail_DropDownList.Text;
            }
            else
            if (TALVITRA_RadioButton.Checked == true)
            {
                if (MinValue == 0.0f) MinValue = 0.0f;
                Type = "TALVITRA";
                DeviceDetail = "TALVITRA";
            }
            else if (UPS_RadioButton.Checked == true)
            {
                Type = "UPS";
                // The WBC box changes only DeviceDetail; the device type stays UPS.
                if (WBC_CheckBox.Checked == true)
                {
                    DeviceDetail = "WBC";
                }
                else
                {
                    DeviceDetail = "UPS";
                }
                // The UPS range boxes replace the general Min/Max values read earlier, with 0 and
                // 100 as defaults.
                if (UPSMin_TextBox.Text != "") MinValue = Convert.ToDouble(UPSMin_TextBox.Text);
                else MinValue = 0.0f;
                if (UPSMax_TextBox.Text != "") MaxValue = Convert.ToDouble(UPSMax_TextBox.Text);
                else MaxValue = 100.0f;
                if (UPSOffset_CheckBox.Checked == true)
                {
                    if (UPSGain_TextBox.Text != "") InputGainConst = Convert.ToDouble(UPSGain_TextBox.Text);
                    if (UPSOffset_TextBox.Text != "") InputOffsetConst = Convert.ToDouble(UPSOffset_TextBox.Text);
                    // Gain and offset go into NodeDetail and NodeConfigDetail as bare numbers.
                    // Because NodeDetail is then non-empty, the binary-unit branch below no longer
                    // matches; with Unit1 selected, control reaches the error branch instead.
                    NodeDetail = Convert.ToString(InputGainConst); NodeConfigDetail.Append(InputOffsetConst);
                }
            }

            // This condition is true for every unit string, so empty limits become 10 and 90 here
            // whatever the unit. The Fahrenheit branch below therefore always sees non-empty
            // limits.
            if (Units != "F" || Units != "°F")
            {
                if (LCL == "") LCL = "10";
                if (UCL == "") UCL = "90";
            }

            if (Units == "F" || Units == "°F") // Fahrenheit Units
            {
                // Without the ENG box, Fahrenheit limits are stored in Celsius with 2 decimals.
                // Example: 50 gives (50-32)/1.8 = "10.00". Conversion.Val reads only the leading
                // numeric part of the text.
                if (ENG_CheckBox.Checked == false)
                {
                    if (LCL != "")
                        LCL = Strings.FormatNumber((Conversion.Val(LCL) - 32) / 1.8, 2);
                    if (UCL != "")
                        UCL = Strings.FormatNumber((Conversion.Val(UCL) - 32) / 1.8, 2);
                }
                else
                {
                    if (LCL == "") LCL = "10";
                    if (UCL == "") UCL = "90";
                }
            }
            // Integer conversions below throw FormatException on non-integer text, and the catch
            // handles it.
            if (SMS_CheckBox.Checked == true) smsAlarm = 1;
            if (Precision_TextBox.Text != "")
            {
                precision = Convert.ToInt32(Precision_TextBox.Text);
            }
            if (UpdateRate_TextBox.Text != "")
            {
                updateRate = Convert.ToInt32(UpdateRate_TextBox.Text);
            }

            if (GWIP_TextBox.Text != "")
            {
                IPAddress = GWIP_TextBox.Text;
            }
            if (DevEUI_TextBox.Text != "")
            {
                DEV_EUI = DevEUI_TextBox.Text;
            }

            if (AlarmCtrlLimit_TextBox.Text != "")
            {
                excursionLimit = Convert.ToInt32(AlarmCtrlLimit_TextBox.Text);
            }

            // options
            if (Verify_CheckBox.Checked == true)
            {
                NodeConfigDetail.Append("EnableVerify=True,");
            }

            // Analog units: a blank box without ENG becomes "PSI". Otherwise the box text is
            // stored exactly as typed, without the upper-casing applied at the start.
            if (Unit_RadioButton.Checked == true) // Normal analog data
            {
                if (Units == "" && ENG_CheckBox.Checked == false) Units = "PSI"; else Units = Unit_TextBox.Text;
            }
            else if (Unit1_RadioButton.Checked == true && NodeDetail == "")  // Can be either Binary Alarm data
            {
                if (BinaryUnit_DropDownList.Text == "0") NodeDetail = "BINARY-T/F";
                if (BinaryUnit_DropDownList.Text == "1") NodeDetail = "BINARY-O/O";
                if (BinaryUnit_DropDownList.Text == "2") NodeDetail = "BINARY-A/I";
                if (BinaryUnit_DropDownList.Text == "3") NodeDetail = "BINARY-O/C";
                if (BinaryUnit_DropDownList.Text == "4") NodeDetail = "BINARY-C/O";
                MinValue = 0;
                MaxValue = 1;
                LCL = "0";
                UCL = "1";
                Units = " ";
            }
            else  // Error
            {
                // Returns before any database work, so no connection has been opened at this
                // point.
                ErrorDisplay_Label.Text = globalObject.Error_Message;
                return;
            }
            // The delta tag replaces any NodeDetail set so far, for example "DELTA=3,-,7". The
            // range becomes 0 up to the span of the first node's stored Max minus Min. A
            // non-numeric Node1 box throws in Convert.ToInt32.
            if (NodeDelta_CheckBox.Checked == true) // Channel Delta Press
            {
                CGlobal.NodeInfoAll Node1_Config;
                NodeDetail = "DELTA=" + Node1_TextBox.Text + "," + Logical_DropDownList.Text + "," + Node2_TextBox.Text;
                Node1_Config = new CGlobal.NodeInfoAll();
                GetNodeConfigData(Convert.ToInt32(Node1_TextBox.Text), ref Node1_Config);
                MinValue = 0;
                MaxValue = Convert.ToDouble(Node1_Config.MaxValue - Node1_Config.MinValue);

            }
            if (WTR_RadioButton.Checked == true)
            {
                // WTR-LOG replaces whatever NodeDetail holds, including a delta tag; plain WTR is
                // used only when nothing was set.
                if (Log_CheckBox.Checked == true) NodeDetail = "WTR-LOG";
                else if (Log_CheckBox.Checked == false && NodeDetail == "") NodeDetail = "WTR";
                // Turns the stored slope into the reading at full scale. Example: slope 20 for 5 V
                // gives 20*5=100. The 4-20 and L cases keep the value as it is.
                if (NodeDelta_CheckBox.Checked == false)
                {
                    if (WTRType_DropDownList.SelectedValue == "10") // 10 volt
                    {
                        MaxValue = MaxValue * 10;
                    }
                    else if (WTRType_DropDownList.SelectedValue == "5") // 5 volt
                    {
                        MaxValue = MaxValue * 5;
                    }
                    else if (WTRType_DropDownList.SelectedValue == "20") // 20 mA
                    {
                        // For 20 mA the maximum is the reading at 20 units; with slope 5 and
                        // intercept 0 it is 100.
                        MaxValue = MaxValue * 20 + LogYOffset; ;

                    }
                    else if (WTRType_DropDownList.SelectedValue == "4") // 4-20 mA
                    {
                        MaxValue = MaxValue;
                    }
                    else if (WTRType_DropDownList.SelectedValue == "K") // K Type Thermocouple
                    {
                        MaxValue = 0;
                        MinValue = 0;
                    }
                    else if (WTRType_DropDownList.SelectedValue == "Thermistor") // Thermistor
                    {
                        MaxValue = 11648.3;
                        MinValue = -148.0f;
                        // Thermistor nodes store no config string and no detail tag, so the GC/P/V
                        // entries built above are discarded.
                        NodeConfigDetail.Remove(0, NodeConfigDetail.Length); NodeDetail = "";
                    }
                    else if (WTRType_DropDownList.SelectedValue == "L") // L Type Thermocouple
                    {
                        MaxValue = MaxValue;  // By default 5 volt
                    }
                }
            }

            // LoRa tags are appended after any existing tag, separated by ", ", giving for example
            // "WTR, LoRa, Valve, Humidity, ENG". Dropdown index 1 marks standalone mode; any other
            // index marks valve.
            if (LoRaCheckBox.Checked == true)
            {
                if (NodeDetail != "") NodeDetail = NodeDetail + ", LoRa";
                else NodeDetail = "LoRa";
                if (LoRaMode_DropDown.SelectedIndex == 1)
                {
                    NodeDetail = NodeDetail + ", Mode_Standalone";
                }
                else
                {
                    NodeDetail = NodeDetail + ", Valve";
                }
                if (LoRaHumidityCheckBox.Checked == true)
                {
                    NodeDetail = NodeDetail + ", Humidity";
                    if (AlarmCtrlLimit_Second_TextBox.Text != "")
                    {
                        // The second excursion limit goes into the upper 16 bits and the first
                        // stays in the lower bits. Example: second 3 and first 5 give
                        // 3*65536+5=196613. The second value is truncated toward negative infinity
                        // before shifting.
                        excursionLimit = Convert.ToInt32((Convert.ToInt64(Conversion.Int(Convert.ToDouble(AlarmCtrlLimit_Second_TextBox.Text))) << 16) + excursionLimit);
                    }

                    // The humidity limits are clamped to 0..100. The second limits default to 55
                    // and 85, are converted from Fahrenheit when the unit says so, then stored in
                    // tenths and capped at 1250.
                    decimal LCLnumber, LCL1number, UCLnumber, UCL1number;

                    if (LCL_TextBox.Text == "")
                    {
                        LCLnumber = 0;
                    }
                    else
                    {
                        LCLnumber = Convert.ToDecimal(Conversion.Val(LCL_TextBox.Text));
                    }
                    if (UCL_TextBox.Text == "")
                    {
                        UCLnumber = 100;
                    }
                    else
                    {
                        UCLnumber = Convert.ToDecimal(Conversion.Val(UCL_TextBox.Text));
                    }
                    if (LCLnumber < 0) LCLnumber = 0;
                    if (UCLnumber < 0) UCLnumber = 0;
                    if (LCLnumber > 100) LCLnumber = 100;
                    if (UCLnumber > 100) UCLnumber = 100;
                    if (LCL_Second_TextBox.Text == "")
                    {
                        LCL1number = 55;
                    }
                    else
                    {
                        LCL1number = Convert.ToDecimal(Conversion.Val(LCL_Second_TextBox.Text));
                    }
                    if (UCL_Second_TextBox.Text == "")
                    {
                        UCL1number = 85;
                    }
                    else
                    {
                        UCL1number = Convert.ToDecimal(Conversion.Val(UCL_Second_TextBox.Text));
                    }
                    if (Units == "F" || Units == "°F") // Fahrenheit Units
                    {
                        // Only the second limits are converted; the humidity limits stay as
                        // percentages.
                        LCL1number = Convert.ToDecimal(Convert.ToDouble(LCL1number - 32) / 1.8);
                        UCL1number = Convert.ToDecimal(Convert.ToDouble(UCL1number - 32) / 1.8);
                    }

                    LCL1number = Math.Round(LCL1number * 10, 0);
                    UCL1number = Math.Round(UCL1number * 10, 0);
                    if (LCL1number > 1250) LCL1number = 1250;
                    if (UCL1number > 1250) UCL1number = 1250;

                    // Packs the second limit in tenths above the low 8 bits and adds the humidity
                    // limit, truncated to an integer. Example in Celsius: 55 becomes 550, and
                    // 550<<8 plus 10 gives "140810". In Fahrenheit, 55 becomes 128 tenths, giving
                    // 32778.
                    LCL = Convert.ToString((decimal.ToInt32(LCL1number) << 8) + decimal.ToInt16(LCLnumber));
                    UCL = Convert.ToString((decimal.ToInt32(UCL1number) << 8) + decimal.ToInt16(UCLnumber));
                }

                if (ENG_CheckBox.Checked)
                {
                    NodeDetail = NodeDetail + ", ENG";
                }
                if (Modbus_Checkbox.Checked)
                {
                    NodeDetail = NodeDetail + ", MODBUS";
                }
            }

            List<int> dbNodeIDList;

            // The set of IDs already in the table is read once. It guards both branches below:
            // update only IDs present, insert only IDs absent.
            dbNodeIDList = globalObject.GetNodeIDListFromDB();

            DBConnection = new SqlConnection(connectionString);
            DBConnection.Open();
            i = 0;

            // DeviceID written for every node: the typed device ID, or for LoRa the first node ID
            // when blank, or else the typed ID converted by the new scheme. Indexing an empty
            // NodeIDList throws ArgumentOutOfRangeException, which the catch handles.
            string queryString = DeviceID_TextBox.Text;
            if (LoRaCheckBox.Checked == true)
            {
                if (queryString == "")
                {
                    queryString = Convert.ToString(NodeIDList[i]);
                }
                else
                {
                    // for backward power node, use new scheme always
                    queryString = Convert.ToString(globalObject.GetLoRaDBNodeID_NewScheme(queryString));
                }

            };
            // see if this is a secondary node that is for the same physical device as another node
            string checkChannelPortString = Channel_TextBox.Text + "/" + Port_TextBox.Text + "/" +
                NodeIDTextBox.Text + "/0/" + SubChannel_TextBox.Text + "/" + SubID_TextBox.Text;

            // When the WTR key differs from the first ID's new-scheme form, the ID list is rebuilt
            // from the key. Clear empties the caller's list too, while the reassignment is visible
            // only inside this method.
            if (WTR_RadioButton.Checked == true && checkChannelPortString != globalObject.GetLoRaNodeID_NewScheme(NodeIDList[0])) // adding or updating new node, resave nodeid list
            {
                NodeIDList.Clear();
                NodeIDList = globalObject.GetNodeList(checkChannelPortString);
            }

            for (i = 0; i < NodeIDList.Count; i++)
            {
                if (globalObject.IsNodeIDExists(NodeIDList[i]) == true)
                {
                    // Nothing in this method resets updateNodeID, so once any ID exists the update
                    // branch is taken.
                    updateNodeID = true;
                }
                if (LoRaCheckBox.Checked == true) // Lorasas
                {
                    if (LoRaMode_DropDown.SelectedIndex == 0)
                    {
                        // The device box is rewritten for each node so the page shows the LoRa ID
                        // of the node just processed. Index 0 uses the older ID form and any other
                        // index the new scheme.
                        this.DeviceID_TextBox.Text = globalObject.GetLoRaNodeID(Convert.ToInt32(NodeIDList[i]));
                    }
                    else
                    {
                        this.DeviceID_TextBox.Text = globalObject.GetLoRaNodeID_NewScheme(Convert.ToInt32(NodeIDList[i]));
                    }
                }
                else
                {
                    // A device box holding a slash-separated key is replaced by the numeric node
                    // ID, and that ID is also written as DeviceID.
                    if (DeviceID_TextBox.Text.Contains("/"))
                    {
                        queryString = Convert.ToString(NodeIDList[i]);
                        this.DeviceID_TextBox.Text = queryString;
                    }
                }

                if (updateNodeID == true) // Updating existing node configuration
                {
                    // The update sends LCL as a parsed double, while the insert sends it as text.
                    // double.Parse throws on text that is not a number, and the catch handles it.
                    double lclValue = double.Parse(LCL);
                    cmdStr = "UPDATE [dbo].[NodeSettings] Set [Description]=@Description" +
                             ",[SampleRateSec]=@SampleRateSec" +
                             ",[Units]=@Units,[MinValue]=@MinValue" +
                             ",[MaxValue]=@MaxValue" +
                             ",[LCL]=@LCL" +
                             ",[UCL]=@UCL,[SMSAlarm]=@SMSAlarm" +
                             ",[Excursion_Limit]=@Excursion_Limit" +
                             ",[DeviceID]=@DeviceID,[Precision]=@Precision" +
                             ",[NodeDetail]=@NodeDetail" +
                             ",[NodeConfigDetail]=@NodeConfigDetail" +
                             ",[DeviceType]=@DeviceType,[DeviceDetail]=@DeviceDetail" +
                             ",[IPAddress]=@IPAddress" +
                             ",[DEV_EUI]=@DEV_EUI" +
                             " Where [NodeID]=@NodeID";
                    // An ID that exists but is not in the table list is skipped; the break below
                    // still ends the loop.
                    if (dbNodeIDList.Contains(NodeIDList[i]))
                    {
                        SqlCommand command = new SqlCommand(cmdStr, DBConnection);
                        command.Parameters.AddWithValue("@Description", Description);
                        command.Parameters.AddWithValue("@SampleRateSec", updateRate);
                        command.Parameters.AddWithValue("@Units", Units);
                        command.Parameters.AddWithValue("@MinValue", MinValue);
                        command.Parameters.AddWithValue("@MaxValue", MaxValue);
                        command.Parameters.AddWithValue("@LCL", lclValue);
                        command.Parameters.AddWithValue("@UCL", UCL);
                        command.Parameters.AddWithValue("@SMSAlarm", smsAlarm);
                        command.Parameters.AddWithValue("@Excursion_Limit", excursionLimit);
                        command.Parameters.AddWithValue("@DeviceID", queryString);
                        command.Parameters.AddWithValue("@Precision", precision);
                        command.Parameters.AddWithValue("@NodeDetail", NodeDetail);
                        command.Parameters.AddWithValue("@NodeConfigDetail", NodeConfigDetail.ToString());
                        command.Parameters.AddWithValue("@DeviceType", Type);
                        command.Parameters.AddWithValue("@DeviceDetail", DeviceDetail);
                        command.Parameters.AddWithValue("@IPAddress", IPAddress);
                        command.Parameters.AddWithValue("@DEV_EUI", DEV_EUI);
                        command.Parameters.AddWithValue("@NodeID", NodeIDList[i]);
                        object result = command.ExecuteScalar();
                        // Clearing Description means any later inserted node gets an automatic
                        // name instead of the typed one.
                        Description = "";
                        globalObject.Log("NodeID " + NodeIDTextBox.Text + " updated.", "NodeConfig_Trace", "");
                    }
                    // Only the first node reaching the update branch is processed; IDs after it in
                    // the list are not touched.
                    break;
                }
                else  // Adding new node
                {
                    // Only the first new node uses the typed name; later nodes are named from
                    // their ID, with the LoRa form chosen by mode and by the WTR option.
                    if (Description == "")
                    {
                        if (LoRaCheckBox.Checked == false)
                        {
                            Description = "NodeID " + Convert.ToString(NodeIDList[i]);
                        }
                        else
                        {
                            if (LoRaMode_DropDown.SelectedIndex == 0)
                                Description = "LoRa NodeID " + globalObject.GetLoRaNodeID(Convert.ToInt32(NodeIDList[i]));
                            else
                            {
                                if (WTR_RadioButton.Checked == true)
                                {
                                    Description = "WTR LoRa Node " + globalObject.GetLoRaNodeID_NewScheme(Convert.ToInt32(NodeIDList[i]));
                                }
                                else
                                {
                                    Description = "LoRa NodeID " + globalObject.GetLoRaNodeID_NewScheme(Convert.ToInt32(NodeIDList[i]));
                                }
                            }

                        }
                    }
                    // A DeviceID is still blank only outside LoRa with an empty box; it then takes
                    // this node's ID and keeps it for the remaining nodes.
                    if (queryString == "") queryString = Convert.ToString(NodeIDList[i]);
                    // New rows start with both tripped flags at literal 0; every other column
                    // comes from the values computed above.
                    cmdStr = "INSERT INTO [dbo].[NodeSettings]" +
                             "([NodeID],[Description],[SampleRateSec],[Units],[MinValue],[MaxValue]," +
                             "[LCL],[UCL],[SMSAlarm],[LCL_Tripped],[UCL_Tripped], [Excursion_Limit], [DeviceID]," +
                             "[Precision],[NodeDetail], [NodeConfigDetail], [DeviceType],[DeviceDetail],[IPAddress],[DEV_EUI])" +
                             "VALUES(@NodeID" +
                             ",@Description,@SampleRateSec," +
                             "@Units,@MinValue," +
                             "@MaxValue," +
                             "@LCL,@UCL," +
                             "@SMSAlarm," + "0" + ",0" + ",@Excursion_Limit,@DeviceID," +
                             "@Precision," +
                             "@NodeDetail," +
                             "@NodeConfigDetail," +
                             "@DeviceType,@DeviceDetail,@IPAddress,@DEV_EUI)";
                    // IDs already in the table are skipped silently, so adding an existing ID
                    // writes nothing.
                    if (dbNodeIDList.Contains(NodeIDList[i]) == false)
                    {
                        SqlCommand command = new SqlCommand(cmdStr, DBConnection);
                        command.Parameters.AddWithValue("@NodeID", NodeIDList[i]);
                        command.Parameters.AddWithValue("@Description", Description);
                        command.Parameters.AddWithValue("@SampleRateSec", updateRate);
                        command.Parameters.AddWithValue("@Units", Units);
                        command.Parameters.AddWithValue("@MinValue", MinValue);
                        command.Parameters.AddWithValue("@MaxValue", MaxValue);
                        command.Parameters.AddWithValue("@LCL", LCL);
                        command.Parameters.AddWithValue("@UCL", UCL);
                        command.Parameters.AddWithValue("@SMSAlarm", smsAlarm);
                        command.Parameters.AddWithValue("@Excursion_Limit", excursionLimit);
                        command.Parameters.AddWithValue("@DeviceID", queryString);
                        command.Parameters.AddWithValue("@Precision", precision);
                        command.Parameters.AddWithValue("@NodeDetail", NodeDetail);
                        command.Parameters.AddWithValue("@NodeConfigDetail", NodeConfigDetail.ToString());
                        command.Parameters.AddWithValue("@DeviceType", Type);
                        command.Parameters.AddWithValue("@DeviceDetail", DeviceDetail);
                        command.Parameters.AddWithValue("@IPAddress", IPAddress);
                        command.Parameters.AddWithValue("@DEV_EUI", DEV_EUI);
                        object result = command.ExecuteScalar();
                        Description = "";
                        globalObject.Log("New NodeID " + NodeIDTextBox.Text + " added.", "NodeConfig_Trace", "");
                    }
                }
            }
            // The connection is closed before the notifications, so they run without it.
            DBConnection.Close();
            // for node add or update, tell Station Manager to update its node record database to pick up changes
            UpdateOPCNodeTags();

            globalObject.OPCTagIsDirty(); // tell any applications using OPC tags to them if they are out of date
            globalObject.NodeIsDirty();

        }
        catch (Exception exc)
        {
            // The connection is null here when the failure happened before it was opened. The
            // exception text goes to the log, and the page shows only the global error message.
            if (DBConnection != null) DBConnection.Close();
            globalObject.Log(exc.Message, "TALVITRAWebApp", ModuleName);
            ErrorDisplay_Label.Text = globalObject.Error_Message;
        }
    }
}
