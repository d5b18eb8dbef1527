<%@ Page Language="C#" AutoEventWireup="false" Inherits="NodeDetails" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Node Details</title>
    <style type="text/css">
        .area { position: relative; border: 1px solid #bbb; margin: 2px 0; }
        .abs { position: absolute; }
    </style>
</head>
<body>
    <form id="form1" runat="server">
        <asp:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:Label ID="ErrorDisplay_Label" runat="server" ForeColor="Red" />
        <ajaxToolkit:TabContainer ID="Tabs" runat="server" ActiveTabIndex="0" Width="900px">
            <ajaxToolkit:TabPanel ID="TabPanel_TALVITRA" runat="server" HeaderText="TALVITRA">
                <ContentTemplate>
                    <asp:Panel ID="Panel1" runat="server" style="position:relative;height:600px;">
                        <div>
                            <asp:Button ID="Update_Button" runat="server" Text="Save" />
                            <asp:Button ID="Close_Button" runat="server" Text="Close" />
                            <asp:Button ID="Refresh_Button" runat="server" Text="Refresh" />
                            <asp:Button ID="Next_Button" runat="server" Text="Next" />
                            <asp:Label ID="AvailableNodeList_Label" runat="server" Text="Discovered nodes" />
                            <asp:DropDownList ID="MissingNodes_DropDownList" runat="server" />
                            <asp:Button ID="AddDiscoverNode_Button" runat="server" Text="Add" />
                        </div>
                        <div>
                            <asp:Label ID="Label1" runat="server" Text="Node ID" />
                            <asp:TextBox ID="NodeIDTextBox" runat="server" Width="70px" />
                            <ajaxToolkit:FilteredTextBoxExtender ID="FilteredTextBoxExtender2" runat="server" TargetControlID="NodeIDTextBox" />
                            <asp:Label ID="Label2" runat="server" Text="Device ID" />
                            <asp:TextBox ID="DeviceID_TextBox" runat="server" Width="110px" />
                            <asp:Label ID="Label8" runat="server" Text="Name" />
                            <asp:TextBox ID="NameTextBox" runat="server" Width="200px" />
                            <ajaxToolkit:FilteredTextBoxExtender ID="FilteredTextBoxExtender1" runat="server" TargetControlID="NameTextBox" />
                        </div>
                        <div>
                            <asp:CheckBox ID="LoRaCheckBox" runat="server" Text="LoRa" AutoPostBack="true" />
                            <asp:DropDownList ID="LoRaMode_DropDown" runat="server" AutoPostBack="true">
                                <asp:ListItem>ELEGANT</asp:ListItem>
                                <asp:ListItem>ANT</asp:ListItem>
                                <asp:ListItem>SOURCE</asp:ListItem>
                            </asp:DropDownList>
                            <asp:CheckBox ID="LoRaHumidityCheckBox" runat="server" Text="Humidity/Temperature" AutoPostBack="true" />
                            <asp:CheckBox ID="ENG_CheckBox" runat="server" Text="ENG" />
                        </div>
                        <div>
                            <asp:Label ID="lbl_Channel" runat="server" Text="Channel" />
                            <asp:TextBox ID="Channel_TextBox" runat="server" Width="40px" />
                            <ajaxToolkit:FilteredTextBoxExtender ID="FilteredTextBoxExtender21" runat="server" TargetControlID="Channel_TextBox" />
                            <asp:Label ID="lbl_Port" runat="server" Text="Port" />
                            <asp:TextBox ID="Port_TextBox" runat="server" Width="40px" />
                            <ajaxToolkit:FilteredTextBoxExtender ID="FilteredTextBoxExtender20" runat="server" TargetControlID="Port_TextBox" />
                            <asp:Label ID="lbl_Group" runat="server" Text="Group" />
                            <asp:TextBox ID="GroupID_TextBox" runat="server" Width="40px" />
                            <asp:Label ID="lbl_SubChannel" runat="server" Text="Sub Channel" />
                            <asp:TextBox ID="SubChannel_TextBox" runat="server" Width="40px" />
                            <asp:Label ID="lbl_SubID" runat="server" Text="Sub ID" />
                            <asp:TextBox ID="SubID_TextBox" runat="server" Width="40px" />
                        </div>
                        <div>
                            <asp:Label ID="Label3" runat="server" Text="Units" />
                            <asp:RadioButton ID="Unit_RadioButton" runat="server" GroupName="Unit" Checked="true" AutoPostBack="true" />
                            <asp:TextBox ID="Unit_TextBox" runat="server" Width="60px" />
                            <ajaxToolkit:FilteredTextBoxExtender ID="FilteredTextBoxExtender25" runat="server" TargetControlID="Unit_TextBox" />
                            <asp:RadioButton ID="Unit1_RadioButton" runat="server" GroupName="Unit" Text="Binary" AutoPostBack="true" />
                            <asp:DropDownList ID="BinaryUnit_DropDownList" runat="server" Enabled="false">
                                <asp:ListItem Value="0">True/False</asp:ListItem>
                                <asp:ListItem Value="1">On/Off</asp:ListItem>
                                <asp:ListItem Value="2">Active/Inactive</asp:ListItem>
                                <asp:ListItem Value="3">Open/Close</asp:ListItem>
                                <asp:ListItem Value="4">Close/Open</asp:ListItem>
                            </asp:DropDownList>
                        </div>
                        <div>
                            <asp:CheckBox ID="NodeDelta_CheckBox" runat="server" Text="Node delta" AutoPostBack="true" />
                            <asp:TextBox ID="Node1_TextBox" runat="server" Width="60px" Enabled="false" />
                            <ajaxToolkit:FilteredTextBoxExtender ID="FilteredTextBoxExtender19" runat="server" TargetControlID="Node1_TextBox" />
                            <asp:DropDownList ID="Logical_DropDownList" runat="server" Enabled="false">
                                <asp:ListItem>-</asp:ListItem>
                                <asp:ListItem>+</asp:ListItem>
                            </asp:DropDownList>
                            <asp:TextBox ID="Node2_TextBox" runat="server" Width="60px" Enabled="false" />
                            <ajaxToolkit:FilteredTextBoxExtender ID="FilteredTextBoxExtender26" runat="server" TargetControlID="Node2_TextBox" />
                            <asp:Label ID="Label18" runat="server" Text="Precision" />
                            <asp:TextBox ID="Precision_TextBox" runat="server" Width="40px" />
                            <ajaxToolkit:FilteredTextBoxExtender ID="FilteredTextBoxExtender4" runat="server" TargetControlID="Precision_TextBox" />
                            <asp:Label ID="Label27" runat="server" Text="Update rate (s)" />
                            <asp:TextBox ID="UpdateRate_TextBox" runat="server" Width="60px" />
                            <ajaxToolkit:FilteredTextBoxExtender ID="FilteredTextBoxExtender3" runat="server" TargetControlID="UpdateRate_TextBox" />
                        </div>
                        <div>
                            <asp:Label ID="lbl_GWIP" runat="server" Text="Gateway IP" />
                            <asp:TextBox ID="GWIP_TextBox" runat="server" Width="120px" />
                            <asp:Label ID="lbl_DEVEUI" runat="server" Text="DevEUI" />
                            <asp:TextBox ID="DevEUI_TextBox" runat="server" Width="160px" />
                        </div>
                        <asp:Panel ID="Panel3" runat="server" CssClass="area" style="height:86px;width:880px;">
                            <asp:CheckBox ID="SMS_CheckBox" runat="server" Text="Alarm" AutoPostBack="true" CssClass="abs" style="left:4px;top:10px;" />
                            <asp:Label ID="lblAlarmExcursion" runat="server" Text="Excursions" CssClass="abs" style="left:225px;top:12px;" />
                            <asp:Label ID="lblHumidExcursion" runat="server" Visible="false" Text="Humidity" CssClass="abs" style="left:80px;top:9px;" />
                            <asp:TextBox ID="AlarmCtrlLimit_TextBox" runat="server" Width="40px" CssClass="abs" style="left:300px;top:11px;" />
                            <ajaxToolkit:FilteredTextBoxExtender ID="FilteredTextBoxExtender6" runat="server" TargetControlID="AlarmCtrlLimit_TextBox" />
                            <asp:Label ID="lblTempExcursion" runat="server" Visible="false" Text="Temperature" CssClass="abs" style="left:560px;top:9px;" />
                            <asp:TextBox ID="AlarmCtrlLimit_Second_TextBox" runat="server" Visible="false" Width="40px" CssClass="abs" style="left:660px;top:8px;" />
                            <ajaxToolkit:FilteredTextBoxExtender ID="FilteredTextBoxExtender22" runat="server" TargetControlID="AlarmCtrlLimit_Second_TextBox" />
                            <asp:Label ID="Label19" runat="server" Text="Limits" CssClass="abs" style="left:80px;top:44px;" />
                            <asp:Label ID="lblMinAlarm" runat="server" Text="Min" CssClass="abs" style="left:225px;top:44px;" />
                            <asp:TextBox ID="LCL_TextBox" runat="server" Width="60px" CssClass="abs" style="left:270px;top:44px;" />
                            <ajaxToolkit:FilteredTextBoxExtender ID="FilteredTextBoxExtender5" runat="server" TargetControlID="LCL_TextBox" />
                            <asp:Label ID="lblMaxAlarm" runat="server" Text="Max" CssClass="abs" style="left:340px;top:44px;" />
                            <asp:TextBox ID="UCL_TextBox" runat="server" Width="60px" CssClass="abs" style="left:390px;top:44px;" />
                            <ajaxToolkit:FilteredTextBoxExtender ID="FilteredTextBoxExtender7" runat="server" TargetControlID="UCL_TextBox" />
                            <asp:Label ID="lbl_Second_MinAlarm" runat="server" Visible="false" Text="Temperature Min" CssClass="abs" style="left:560px;top:33px;" />
                            <asp:TextBox ID="LCL_Second_TextBox" runat="server" Visible="false" Width="60px" CssClass="abs" style="left:680px;top:32px;" />
                            <ajaxToolkit:FilteredTextBoxExtender ID="FilteredTextBoxExtender23" runat="server" TargetControlID="LCL_Second_TextBox" />
                            <asp:Label ID="lbl_Second_MaxAlarm" runat="server" Visible="false" Text="Max" CssClass="abs" style="left:750px;top:33px;" />
                            <asp:TextBox ID="UCL_Second_TextBox" runat="server" Visible="false" Width="60px" CssClass="abs" style="left:790px;top:32px;" />
                            <ajaxToolkit:FilteredTextBoxExtender ID="FilteredTextBoxExtender24" runat="server" TargetControlID="UCL_Second_TextBox" />
                        </asp:Panel>
                        <asp:Panel ID="Panel4" runat="server" CssClass="area abs" style="left:0px;top:274px;width:880px;height:90px;">
                            <asp:RadioButton ID="TALVITRA_RadioButton" runat="server" GroupName="NodeType" Text="TALVITRA" Checked="true" AutoPostBack="true" />
                            <asp:Label ID="Label4" runat="server" Text="Min" />
                            <asp:TextBox ID="Min_TextBox" runat="server" Width="60px" />
                            <ajaxToolkit:FilteredTextBoxExtender ID="FilteredTextBoxExtender8" runat="server" TargetControlID="Min_TextBox" />
                            <asp:Label ID="Label5" runat="server" Text="Max" />
                            <asp:TextBox ID="Max_TextBox" runat="server" Width="60px" />
                            <ajaxToolkit:FilteredTextBoxExtender ID="FilteredTextBoxExtender9" runat="server" TargetControlID="Max_TextBox" />
                            <asp:CheckBox ID="Verify_CheckBox" runat="server" Text="Verify" />
                            <asp:CheckBox ID="Modbus_Checkbox" runat="server" Text="Modbus" />
                        </asp:Panel>
                        <asp:Panel ID="Panel5" runat="server" CssClass="area abs" style="left:0px;top:274px;width:880px;height:90px;">
                            <asp:RadioButton ID="UPS_RadioButton" runat="server" GroupName="NodeType" Text="WBM" AutoPostBack="true" />
                            <asp:Label ID="Label22" runat="server" Text="Min" />
                            <asp:TextBox ID="UPSMin_TextBox" runat="server" Width="60px" />
                            <ajaxToolkit:FilteredTextBoxExtender ID="FilteredTextBoxExtender10" runat="server" TargetControlID="UPSMin_TextBox" />
                            <asp:Label ID="Label23" runat="server" Text="Max" />
                            <asp:TextBox ID="UPSMax_TextBox" runat="server" Width="60px" />
                            <ajaxToolkit:FilteredTextBoxExtender ID="FilteredTextBoxExtender11" runat="server" TargetControlID="UPSMax_TextBox" />
                            <asp:CheckBox ID="WBC_CheckBox" runat="server" Text="WBC" />
                            <asp:CheckBox ID="UPSOffset_CheckBox" runat="server" Text="Offset" AutoPostBack="true" />
                            <asp:Label ID="Label24" runat="server" Text="Gain" />
                            <asp:TextBox ID="UPSGain_TextBox" runat="server" Width="60px" />
                            <asp:Label ID="Label25" runat="server" Text="Offset" />
                            <asp:TextBox ID="UPSOffset_TextBox" runat="server" Width="60px" />
                        </asp:Panel>
                        <asp:Panel ID="Panel2" runat="server" CssClass="area abs" style="left:0px;top:370px;width:880px;height:120px;">
                            <asp:RadioButton ID="WTR_RadioButton" runat="server" GroupName="NodeType" Text="WTR" AutoPostBack="true" />
                            <asp:CheckBox ID="Log_CheckBox" runat="server" Text="Log" />
                            <asp:Label ID="Label26" runat="server" Text="Device" />
                            <asp:DropDownList ID="DeviceDetail_DropDownList" runat="server" AutoPostBack="true">
                                <asp:ListItem>WTR</asp:ListItem>
                                <asp:ListItem>WFM</asp:ListItem>
                                <asp:ListItem>WSTM</asp:ListItem>
                            </asp:DropDownList>
                            <asp:CheckBox ID="Responsitivity_CheckBox" runat="server" Text="Responsitivity" AutoPostBack="true" />
                            <asp:Label ID="Label9" runat="server" Text="Type" />
                            <asp:DropDownList ID="WTRType_DropDownList" runat="server" AutoPostBack="true">
                                <asp:ListItem Value="5">0-5 V</asp:ListItem>
                                <asp:ListItem Value="10">0-10 V</asp:ListItem>
                                <asp:ListItem Value="20">0-20 mA</asp:ListItem>
                                <asp:ListItem Value="4">OPT1-2</asp:ListItem>
                                <asp:ListItem Value="K">K thermocouple</asp:ListItem>
                                <asp:ListItem Value="Thermistor">Thermistor</asp:ListItem>
                            </asp:DropDownList>
                            <br />
                            <asp:Label ID="Label10" runat="server" Text="V1" />
                            <asp:TextBox ID="V1_TextBox" runat="server" Width="60px" />
                            <ajaxToolkit:FilteredTextBoxExtender ID="FilteredTextBoxExtender12" runat="server" TargetControlID="V1_TextBox" />
                            <asp:Label ID="Label12" runat="server" Text="P1" />
                            <asp:TextBox ID="P1_TextBox" runat="server" Width="60px" />
                            <ajaxToolkit:FilteredTextBoxExtender ID="FilteredTextBoxExtender14" runat="server" TargetControlID="P1_TextBox" />
                            <asp:Label ID="Label11" runat="server" Text="V2" />
                            <asp:TextBox ID="V2_TextBox" runat="server" Width="60px" />
                            <ajaxToolkit:FilteredTextBoxExtender ID="FilteredTextBoxExtender13" runat="server" TargetControlID="V2_TextBox" />
                            <asp:Label ID="Label13" runat="server" Text="P2" />
                            <asp:TextBox ID="P2_TextBox" runat="server" Width="60px" />
                            <ajaxToolkit:FilteredTextBoxExtender ID="FilteredTextBoxExtender15" runat="server" TargetControlID="P2_TextBox" />
                            <br />
                            <asp:CheckBox ID="Offset_CheckBox" runat="server" Text="Offset" AutoPostBack="true" />
                            <asp:Label ID="Label15" runat="server" Text="V offset" />
                            <asp:TextBox ID="VOffset_TextBox" runat="server" Width="60px" />
                            <ajaxToolkit:FilteredTextBoxExtender ID="FilteredTextBoxExtender16" runat="server" TargetControlID="VOffset_TextBox" />
                            <asp:Label ID="Label16" runat="server" Text="P offset" />
                            <asp:TextBox ID="POffset_TextBox" runat="server" Width="60px" />
                            <ajaxToolkit:FilteredTextBoxExtender ID="FilteredTextBoxExtender17" runat="server" TargetControlID="POffset_TextBox" />
                            <asp:Label ID="Label20" runat="server" Text="Cold junction" />
                            <asp:TextBox ID="ColdJunction_TextBox" runat="server" Width="60px" />
                            <ajaxToolkit:FilteredTextBoxExtender ID="FilteredTextBoxExtender18" runat="server" TargetControlID="ColdJunction_TextBox" />
                        </asp:Panel>
                    </asp:Panel>
                </ContentTemplate>
            </ajaxToolkit:TabPanel>
            <ajaxToolkit:TabPanel ID="TabPanel_WSTM" runat="server" HeaderText="WSTM">
                <ContentTemplate>
                    <asp:Panel ID="Panel7" runat="server" style="position:relative;height:760px;">
                        <div>
                            <asp:Label ID="Label28" runat="server" Text="Device ID" />
                            <asp:TextBox ID="WSTMDeviceID_TextBox" runat="server" Width="110px" />
                            <asp:Button ID="WSTMOK_Button" runat="server" Text="Save" />
                            <asp:Button ID="WSTMClose_Button" runat="server" Text="Close" />
                        </div>
                        <div>
                            <asp:Label ID="Label50" runat="server" Text="Units" />
                            <asp:DropDownList ID="WSTMUnit_DropDownList" runat="server" AutoPostBack="true">
                                <asp:ListItem Value="C">°C</asp:ListItem>
                                <asp:ListItem Value="F">°F</asp:ListItem>
                            </asp:DropDownList>
                            <asp:Label ID="Label51" runat="server" Text="Decimal precision" />
                            <asp:DropDownList ID="WSTMDecimalPrecision_DropDownList" runat="server">
                                <asp:ListItem></asp:ListItem>
                                <asp:ListItem>0</asp:ListItem>
                                <asp:ListItem>1</asp:ListItem>
                                <asp:ListItem>2</asp:ListItem>
                                <asp:ListItem>3</asp:ListItem>
                            </asp:DropDownList>
                            <asp:Label ID="Label60" runat="server" Text="Update rate (s)" />
                            <asp:TextBox ID="WSTMUpdateRate_TextBox" runat="server" Width="60px" />
                        </div>
                        <asp:Panel ID="TrapInfo_Panel" runat="server" CssClass="area abs" style="left:0px;top:60px;width:880px;height:130px;">
                            <asp:Label ID="Label59" runat="server" Text="Trap information" Font-Bold="true" /><br />
                            <asp:Label ID="Label30" runat="server" Text="Name" />
                            <asp:TextBox ID="WSTMName_TextBox" runat="server" Width="160px" />
                            <asp:Label ID="Label34" runat="server" Text="Location" />
                            <asp:TextBox ID="WSTMLocation_TextBox" runat="server" Width="160px" />
                            <asp:Label ID="Label35" runat="server" Text="Model number" />
                            <asp:TextBox ID="WSTMModelNumber_TextBox" runat="server" Width="120px" /><br />
                            <asp:Label ID="Label31" runat="server" Text="Application" />
                            <asp:DropDownList ID="WSTMApplication_DropDownList" runat="server" />
                            <asp:Label ID="Label29" runat="server" Text="Type" />
                            <asp:DropDownList ID="WSTMType_DropDownList" runat="server" />
                            <asp:Label ID="Label32" runat="server" Text="Manufacturer" />
                            <asp:DropDownList ID="WSTMManufacturer_DropDownList" runat="server" /><br />
                            <asp:Label ID="Label33" runat="server" Text="Size" />
                            <asp:DropDownList ID="WSTMSize_DropDownList" runat="server" />
                            <asp:Label ID="Label21" runat="server" Text="Pressure" />
                            <asp:TextBox ID="WSTMPressure_TextBox" runat="server" Width="60px" />
                            <asp:DropDownList ID="WSTMPressureUnit_DropDownList" runat="server" />
                        </asp:Panel>
                        <asp:Panel ID="TrapAlarmProfile_Panel" runat="server" CssClass="area abs" style="left:0px;top:200px;width:880px;height:394px;">
                            <asp:Label ID="Label58" runat="server" Text="Alarm profile" Font-Bold="true" />
                            <asp:DropDownList ID="WSTMAlarmProfile_DropDownList" runat="server" AutoPostBack="true" />
                            <asp:Button ID="WSTMAlarmProfileEdit_Button" runat="server" Text="Edit" />
                            <asp:Button ID="WSTMAlarmProfileNew_Button" runat="server" Text="New" />
                            <asp:Button ID="WSTMAlarmProfileDelete_Button" runat="server" Text="Delete" /><br />
                            <asp:Label ID="Label36" runat="server" Text="Profile name" />
                            <asp:TextBox ID="WSTMProfileName_TextBox" runat="server" Width="160px" />
                            <asp:CheckBox ID="WSTMEnableAlarm_CheckBox1" runat="server" Text="Enable alarm" />
                            <asp:Label ID="Label49" runat="server" Text="Excursion limit" />
                            <asp:DropDownList ID="WSTMExcursionLimit_DropDownList" runat="server" />
                            <asp:Panel ID="InletTempLimits_Panel" runat="server" CssClass="area" style="height:110px;">
                                <asp:Label ID="Label56" runat="server" Text="Inlet temperature limits" Font-Bold="true" /><br />
                                <asp:Image ID="Image1" runat="server" AlternateText="Cold" />
                                <asp:Label ID="Label37" runat="server" Text="Cold" />
                                <asp:Label ID="Label38" runat="server" Text="Min good" />
                                <asp:TextBox ID="WSTMInletMinGoodTemp_TextBox" runat="server" Width="60px" />
                                <asp:Image ID="Image2" runat="server" AlternateText="Good" />
                                <asp:Label ID="Label39" runat="server" Text="Good" />
                                <asp:Label ID="Label40" runat="server" Text="Max out of service" />
                                <asp:TextBox ID="WSTMInletMaxOOSTemp_TextBox" runat="server" Width="60px" />
                                <asp:Image ID="Image3" runat="server" AlternateText="Out of service" />
                                <asp:Label ID="Label41" runat="server" Text="Out of service" />
                            </asp:Panel>
                            <asp:Panel ID="OutletTempLimits_Panel" runat="server" CssClass="area" style="height:130px;">
                                <asp:Label ID="Label57" runat="server" Text="Outlet temperature limits" Font-Bold="true" /><br />
                                <asp:Label ID="Label42" runat="server" Text="Max leaking" />
                                <asp:TextBox ID="WSTMOutletMaxLeakingTemp_TextBox" runat="server" Width="60px" />
                                <asp:Label ID="Label43" runat="server" Text="Leaking" />
                                <asp:Image ID="Image8" runat="server" AlternateText="Leaking" />
                                <asp:Label ID="Label44" runat="server" Text="Max good" />
                                <asp:TextBox ID="WSTMOutletMaxGoodTemp_TextBox" runat="server" Width="60px" />
                                <asp:Label ID="Label45" runat="server" Text="Max out of service" />
                                <asp:TextBox ID="WSTMOutletMaxOOSTemp_TextBox" runat="server" Width="60px" /><br />
                                <asp:Image ID="Image5" runat="server" AlternateText="Good" />
                                <asp:Label ID="Label46" runat="server" Text="Good" />
                                <asp:Image ID="Image6" runat="server" AlternateText="Blow through" />
                                <asp:Label ID="Label47" runat="server" Text="Blow through" />
                                <asp:Label ID="Label48" runat="server" Text="Out of service" />
                                <asp:Image ID="Image7" runat="server" AlternateText="Out of service" />
                            </asp:Panel>
                        </asp:Panel>
                        <asp:Panel ID="OnePointCal_Panel" runat="server" CssClass="area abs" style="left:0px;top:650px;width:880px;height:100px;">
                            <asp:CheckBox ID="OnePointCal_CheckBox" runat="server" Text="One-point calibration" AutoPostBack="true" />
                            <asp:Label ID="InletValueMeasured_Label" runat="server" Text="Inlet" />
                            <asp:Label ID="Label14" runat="server" Text="Outlet" /><br />
                            <asp:Label ID="Label52" runat="server" Text="Constant inlet / outlet" />
                            <asp:TextBox ID="InletCalConst_TextBox" runat="server" Width="60px" />
                            <asp:TextBox ID="OutletCalConst_TextBox" runat="server" Width="60px" />
                            <asp:Label ID="Label53" runat="server" Text="Current inlet / outlet" />
                            <asp:TextBox ID="InletCurrentVal_TextBox" runat="server" Width="60px" />
                            <asp:TextBox ID="OutletCurrentVal_TextBox" runat="server" Width="60px" />
                            <asp:Label ID="Label54" runat="server" Text="Desired inlet" />
                            <asp:TextBox ID="InletDesiredVal_TextBox" runat="server" Width="60px" />
                            <asp:Label ID="Label55" runat="server" Text="Desired outlet" />
                            <asp:TextBox ID="OutletDesiredVal_TextBox" runat="server" Width="60px" />
                        </asp:Panel>
                    </asp:Panel>
                </ContentTemplate>
            </ajaxToolkit:TabPanel>
        </ajaxToolkit:TabContainer>
    </form>
</body>
</html>
