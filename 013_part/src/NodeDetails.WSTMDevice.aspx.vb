' Drives the device setup form on the node details page: it fills the category and alarm-profile
' lists, loads a stored device into the form, reads one-point calibration readings, and saves the
' form through a stored procedure. When the page loads a device, UpdateWSTMDevice first calls
' UpdateWSTMCategories so the lists have their items, then fills controls from the stored config
' and switches calibration on or off through EnableOnePointCal. On save, AddWSTMNode turns the
' controls into node, device and alarm-profile records, converts Fahrenheit input to Celsius,
' works out a gain constant for each channel, and encodes both channels as "key=value," strings.
' After the procedure call it refreshes the OPC tags. Shared page state ties the steps together:
' updateNodeID and WSTMNewAlarmProfile choose between insert and update, and a non-empty
' ErrorDisplay_Label marks a failed step.
Imports System
Imports System.Text
Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Configuration
Imports System.Math


Partial Public Class NodeDetails
Inherits System.Web.UI.Page


#Region "WSTM Functions"

    'DeviceAdd

    Private Sub AddWSTMNode(ByVal WSTMNodeID As Integer)
        ' Each database call here opens its own connection from the shared configuration entry and
        ' closes it at the end of the method.
        Dim WSTMDBConnectionString As String = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
        Dim StoredProcName As String = ""
        Dim WSTMDBConnection As SqlConnection = Nothing

        Try

            Dim NodeDescription As String = NameTextBox.Text

            'Alarm profile info
            Dim WSTMDeviceAlarmProfileData As CGlobal.WSTMDeviceAlarmProfileInfo
            'WSTM LoggedPoint info
            Dim WSTMDevice As CGlobal.WSTMDeviceInfo
            'Node Info
            Dim Node As CGlobal.NodeInfoAll
            ' Defaults used when the form leaves these fields blank. A precision of -1 means none,
            ' and UpdateWSTMDevice turns -1 back into an empty dropdown; the sample rate is kept
            ' as a string and falls back to "600".
            Node.Precision = -1
            Node.SampleRateSec = CType(600, String)

            Dim InletDecimalPrecision As String
            Dim OutletDecimalPrecision As String
            Dim InletTriggerInterval As String
            Dim OutletTriggerInterval As String
            Dim SampleDuration As String
            Dim SampleRate As String

            Dim NodeDetail1Str As New StringBuilder
            Dim nodeDetail2Str As New StringBuilder
            Dim InletReadFunctionCode As String
            Dim OutletReadFunctionCode As String
            Dim OutletLeakWriteFunctionCode As String
            Dim OutletGoodWriteFunctionCode As String
            Dim InletGainConstant As Double = 1
            Dim OutletGainConstant As Double = 1
            Dim NodeExisted As Boolean
            Dim NodeIDList As List(Of Integer)

            Dim SPDataReader As SqlDataReader
            Dim RecordsAffected As Integer
            Dim Result As Integer = 0
            Dim InletCurrentVal As Double
            Dim InletDesiredVal As Double
            Dim OutletCurrentVal As Double
            Dim OutletDesiredVal As Double
            Dim ColdJunctionTemp As Double

            ''''''Node Data
            If WSTMDecimalPrecision_DropDownList.Text <> "" Then
                ' Val reads only the leading number of the text, so "2" gives 2, and text with no
                ' leading digits gives 0 rather than an error.
                Node.Precision = CType(Val(WSTMDecimalPrecision_DropDownList.Text), Integer)
            End If

            If WSTMUpdateRate_TextBox.Text <> "" Then
                Node.SampleRateSec = WSTMUpdateRate_TextBox.Text
            End If
            Node.Units = WSTMUnit_DropDownList.Text
            ' The node keeps the device ID as a Long and passes that value to the stored
            ' procedure. Empty or non-numeric text throws here, and the Catch block logs the error
            ' and shows the message.
            Node.DeviceID = CType(WSTMDeviceID_TextBox.Text, Long)
            Node.DeviceType = "WTR_K"
            Node.DeviceDetail = "WSTM"
            Node.NodeDetail = "WTR"
            'end of node data

            ''''''Device Data
            WSTMDevice.DeviceID = CType(WSTMDeviceID_TextBox.Text, Integer)
            WSTMDevice.Name = WSTMName_TextBox.Text
            WSTMDevice.Application = WSTMApplication_DropDownList.Text
            WSTMDevice.Type = WSTMType_DropDownList.Text
            WSTMDevice.Location = WSTMLocation_TextBox.Text
            WSTMDevice.Mfr = WSTMManufacturer_DropDownList.Text
            WSTMDevice.ModelNumber = WSTMModelNumber_TextBox.Text
            WSTMDevice.Pressure = CType(WSTMPressure_TextBox.Text, Decimal)
            WSTMDevice.PressureUnit = WSTMPressureUnit_DropDownList.Text
            WSTMDevice.Size = WSTMSize_DropDownList.Text
            ''''''Alarm Profile info
            If (WSTMEnableAlarm_CheckBox1.Checked) Then
                WSTMDeviceAlarmProfileData.AlarmEnabled = True
            Else
                WSTMDeviceAlarmProfileData.AlarmEnabled = False
            End If

            ' Strict CType conversions: a blank or non-numeric excursion limit or profile value
            ' throws, and the whole save ends in the Catch block.
            WSTMDeviceAlarmProfileData.ExcursionLimit = CType(WSTMExcursionLimit_DropDownList.Text, Integer)

            WSTMDeviceAlarmProfileData.Name = WSTMProfileName_TextBox.Text
            ' The profile ID chosen here is then checked for newness. That result,
            ' WSTMNewAlarmProfile, is sent as @newProfileFlag, so the procedure can tell a new
            ' profile from an existing one.
            WSTMDeviceAlarmProfileData.AlarmProfileID = CType(WSTMAlarmProfile_DropDownList.SelectedValue, Integer)

            'check if this is a new WSTM Alarm profile
            WSTMNewAlarmProfile = globalObject.IsAlarmProfileIDNew(WSTMDeviceAlarmProfileData.AlarmProfileID)

            ' These Decimal casts run for every unit, so each limit box must hold a number even
            ' when the Fahrenheit branch below replaces the values.
            WSTMDeviceAlarmProfileData.InletMaxOSTemp = CType(WSTMInletMaxOOSTemp_TextBox.Text, Decimal)
            WSTMDeviceAlarmProfileData.InletMinGoodTemp = CType(WSTMInletMinGoodTemp_TextBox.Text, Decimal)
            WSTMDeviceAlarmProfileData.OutletMaxGoodTemp = CType(WSTMOutletMaxGoodTemp_TextBox.Text, Decimal)
            WSTMDeviceAlarmProfileData.OutletMaxLeakingTemp = CType(WSTMOutletMaxLeakingTemp_TextBox.Text, Decimal)
            WSTMDeviceAlarmProfileData.OutletMaxOSTemp = CType(WSTMOutletMaxOOSTemp_TextBox.Text, Decimal)

            'convert all alarm temperature values back to metric
            If ((WSTMUnit_DropDownList.SelectedValue = "F") Or (WSTMUnit_DropDownList.SelectedValue = "°F")) Then
                ' Limits are stored in Celsius. Both "F" and "°F" count as Fahrenheit, and each
                ' box is re-read with Val and converted. For example, 212 gives (212 - 32) / 1.8 =
                ' 100 and 32 gives 0.
                WSTMDeviceAlarmProfileData.InletMaxOSTemp = ((Val(WSTMInletMaxOOSTemp_TextBox.Text) - 32) / 1.8)
                WSTMDeviceAlarmProfileData.InletMinGoodTemp = ((Val(WSTMInletMinGoodTemp_TextBox.Text) - 32) / 1.8)
                WSTMDeviceAlarmProfileData.OutletMaxGoodTemp = ((Val(WSTMOutletMaxGoodTemp_TextBox.Text) - 32) / 1.8)
                WSTMDeviceAlarmProfileData.OutletMaxLeakingTemp = ((Val(WSTMOutletMaxLeakingTemp_TextBox.Text) - 32) / 1.8)
                WSTMDeviceAlarmProfileData.OutletMaxOSTemp = ((Val(WSTMOutletMaxOOSTemp_TextBox.Text) - 32) / 1.8)
            End If

            ' Both desired values stay 0 unless calibration is on and the matching box has text.
            InletDesiredVal = 0
            OutletDesiredVal = 0
            'Calculate Gain constant
            If OnePointCal_CheckBox.Enabled = True And OnePointCal_CheckBox.Checked = True Then
                ''Inlet Current Val
                If InletCurrentVal_TextBox.Text <> "" Then
                    ' A blank current reading counts as 0, and so does a blank cold-junction box.
                    InletCurrentVal = CType(InletCurrentVal_TextBox.Text, Double)
                Else
                    InletCurrentVal = 0
                End If
                ColdJunctionTemp = 0
                If ColdJunction_TextBox.Text <> "" Then
                    ColdJunctionTemp = CType(ColdJunction_TextBox.Text, Double)
                End If
                ''Inlet Desired Val
                If InletDesiredVal_TextBox.Text <> "" Then
                    ' In Fahrenheit the desired value, the current reading and the cold-junction
                    ' temperature are all converted, so CalculateGainConstant always works in
                    ' Celsius. For example, 100 becomes 37.78. The cold junction is converted only
                    ' in this inlet branch, and the outlet step reuses the converted value.
                    If ((WSTMUnit_DropDownList.SelectedValue = "F") Or (WSTMUnit_DropDownList.SelectedValue = "°F")) Then
                        InletDesiredVal = ((Val(InletDesiredVal_TextBox.Text) - 32) / 1.8)
                        InletCurrentVal = ((InletCurrentVal - 32) / 1.8)
                        ColdJunctionTemp = ((ColdJunctionTemp - 32) / 1.8)
                    Else
                        InletDesiredVal = CType(InletDesiredVal_TextBox.Text, Double)
                    End If
                End If
                If InletDesiredVal_TextBox.Text <> "" Then
                    ' The gain constant is rounded to four decimals by formatting it and parsing
                    ' it back, so 1.234567 becomes 1.2346. After the call, any text in the error
                    ' label counts as a failure and ends the save before anything is written.
                    InletGainConstant = CType(FormatNumber(CalculateGainConstant(InletCurrentVal, InletDesiredVal, ColdJunctionTemp), 4), Double)
                    If ErrorDisplay_Label.Text <> "" Then
                        'there was an error
                        Exit Sub
                    End If
                Else
                    ' With calibration switched on, a blank desired value stops the save. The
                    ' error is logged and shown, and the database is not touched.
                    globalObject.Log("InletValueDesired_TextBox.Text is empty. ", "TALVITRAWebApp", ModuleName)
                    ErrorDisplay_Label.Text = globalObject.Error_Message
                    Exit Sub
                End If

                ''Outlet Current Val
                If OutletCurrentVal_TextBox.Text <> "" Then
                    ' The outlet reading follows the inlet rules: blank means 0, and it is
                    ' converted only when its own desired box has text.
                    OutletCurrentVal = CType(OutletCurrentVal_TextBox.Text, Double)
                Else
                    OutletCurrentVal = 0
                End If
                ''Outlet Desired Val
                If OutletDesiredVal_TextBox.Text <> "" Then
                    ' Only the outlet values are converted here. ColdJunctionTemp already went
                    ' through the Fahrenheit conversion in the inlet branch, when that branch ran.
                    If ((WSTMUnit_DropDownList.SelectedValue = "F") Or (WSTMUnit_DropDownList.SelectedValue = "°F")) Then
                        OutletDesiredVal = ((Val(OutletDesiredVal_TextBox.Text) - 32) / 1.8)
                        OutletCurrentVal = ((OutletCurrentVal - 32) / 1.8)
                    Else
                        OutletDesiredVal = CType(OutletDesiredVal_TextBox.Text, Double)
                    End If
                End If
                If OutletDesiredVal_TextBox.Text <> "" Then
                    ' Uses the same four-decimal rounding and error-label check as the inlet
                    ' constant, with the shared cold-junction temperature.
                    OutletGainConstant = CType(FormatNumber(CalculateGainConstant(OutletCurrentVal, OutletDesiredVal, ColdJunctionTemp), 4), Double)

                    If ErrorDisplay_Label.Text <> "" Then
                        'there was an error
                        Exit Sub
                    End If
                Else
                    globalObject.Log("OutletValueDesired_TextBox.Text is empty. ", "TALVITRAWebApp", ModuleName)
                    ErrorDisplay_Label.Text = globalObject.Error_Message
                    Exit Sub
                End If
            Else
                ' Without calibration both channels get a neutral constant of 1, and the
                ' cold-junction box is cleared so no stale reading stays on the form.
                InletGainConstant = 1
                OutletGainConstant = 1
                ColdJunction_TextBox.Text = ""
            End If
            'end of device data

            NodeDetail1Str.Append("GC=" & InletGainConstant & ",")
            ' The layout gives positions: index 0 holds GC, index 5 PO and index 6 VO, and
            ' UpdateWSTMDevice reads them back by those positions. A stored string looks like
            ' "GC=1.2346,P1=,P2=,V1=,V2=,PO=70,VO=72,WTRTYPE=K,". PO and VO hold the raw box text
            ' in the display unit, not the converted values.
            NodeDetail1Str.Append("P1=,")
            NodeDetail1Str.Append("P2=,")
            NodeDetail1Str.Append("V1=,")
            NodeDetail1Str.Append("V2=,")
            NodeDetail1Str.Append("PO=" & InletCurrentVal_TextBox.Text & ",")
            NodeDetail1Str.Append("VO=" & InletDesiredVal_TextBox.Text & ",")
            NodeDetail1Str.Append("WTRTYPE=K" & ",")

            ' The outlet string uses the same layout, with the outlet constant and the outlet box
            ' texts.
            nodeDetail2Str.Append("GC=" & OutletGainConstant & ",")
            nodeDetail2Str.Append("P1=,")
            nodeDetail2Str.Append("P2=,")
            nodeDetail2Str.Append("V1=,")
            nodeDetail2Str.Append("V2=,")
            nodeDetail2Str.Append("PO=" & OutletCurrentVal_TextBox.Text & ",")
            nodeDetail2Str.Append("VO=" & OutletDesiredVal_TextBox.Text & ",")
            nodeDetail2Str.Append("WTRTYPE=K" & ",")

            'We need this array list to determine if we have reached the last possible nodeID in the NodeArray for the specified gatewayID 
            NodeIDList = globalObject.GetNodeIDListFromDB

            ' The connection opens only after all form parsing and gain calculations succeed, so a
            ' rejected form never opens one.
            WSTMDBConnection = New SqlConnection(WSTMDBConnectionString)
            WSTMDBConnection.Open()

            'Check if this is new device id
            If globalObject.IsWSTMDeviceIDExists(Node.DeviceID) Then
                ' An existing device ID makes the call an update. The flag is only set to True
                ' here; otherwise it keeps whatever value it already had, such as the UPDATE query
                ' value read by UpdateWSTMDevice.
                updateNodeID = True
            End If
            ''SQL SP
            StoredProcName = "sp_WSTM_SetDeviceCfg"
            ' One stored procedure call writes the node, device details, config strings and alarm
            ' profile together.
            Dim WSTMDeviceCMD As New SqlCommand(StoredProcName, WSTMDBConnection)
            WSTMDeviceCMD.CommandType = CommandType.StoredProcedure


            WSTMDeviceCMD.Parameters.AddWithValue("@DeviceID", Node.DeviceID)
            WSTMDeviceCMD.Parameters.AddWithValue("@Name", WSTMDevice.Name)
            ' Each parameter is typed from its .NET value, so the sample rate goes as text and the
            ' device ID as a Long.
            WSTMDeviceCMD.Parameters.AddWithValue("@SampleRateSec", Node.SampleRateSec)
            WSTMDeviceCMD.Parameters.AddWithValue("@TempUnit", Node.Units)
            WSTMDeviceCMD.Parameters.AddWithValue("@NodeDetail", Node.NodeDetail.ToString)
            ' The inlet string goes as detail 1, and the outlet string goes as both detail 2 and
            ' detail 3.
            WSTMDeviceCMD.Parameters.AddWithValue("@NodeConfigDetail1", NodeDetail1Str.ToString)
            WSTMDeviceCMD.Parameters.AddWithValue("@NodeConfigDetail2", nodeDetail2Str.ToString)
            WSTMDeviceCMD.Parameters.AddWithValue("@NodeConfigDetail3", nodeDetail2Str.ToString)
            WSTMDeviceCMD.Parameters.AddWithValue("@Precision", Node.Precision)
            WSTMDeviceCMD.Parameters.AddWithValue("@DeviceType", Node.DeviceType)
            WSTMDeviceCMD.Parameters.AddWithValue("@DeviceDetail", Node.DeviceDetail)
            WSTMDeviceCMD.Parameters.AddWithValue("@Location", WSTMDevice.Location)
            WSTMDeviceCMD.Parameters.AddWithValue("@ModelNumber", WSTMDevice.ModelNumber)
            WSTMDeviceCMD.Parameters.AddWithValue("@AppName", WSTMDevice.Application)
            WSTMDeviceCMD.Parameters.AddWithValue("@TypeName", WSTMDevice.Type)
            WSTMDeviceCMD.Parameters.AddWithValue("@MfrName", WSTMDevice.Mfr)
            WSTMDeviceCMD.Parameters.AddWithValue("@SizeStr", WSTMDevice.Size)
            WSTMDeviceCMD.Parameters.AddWithValue("@Pressure", WSTMDevice.Pressure)
            WSTMDeviceCMD.Parameters.AddWithValue("@PUnitName", WSTMDevice.PressureUnit)
            WSTMDeviceCMD.Parameters.AddWithValue("@ProfileID", WSTMDeviceAlarmProfileData.AlarmProfileID)
            WSTMDeviceCMD.Parameters.AddWithValue("@ProfileName", WSTMDeviceAlarmProfileData.Name)
            WSTMDeviceCMD.Parameters.AddWithValue("@AlarmEnabled", WSTMDeviceAlarmProfileData.AlarmEnabled)
            WSTMDeviceCMD.Parameters.AddWithValue("@ExcursionLimit", WSTMDeviceAlarmProfileData.ExcursionLimit)
            WSTMDeviceCMD.Parameters.AddWithValue("@InletMinGoodTemp", WSTMDeviceAlarmProfileData.InletMinGoodTemp)
            WSTMDeviceCMD.Parameters.AddWithValue("@InletMaxOSTemp", WSTMDeviceAlarmProfileData.InletMaxOSTemp)
            WSTMDeviceCMD.Parameters.AddWithValue("@OutletMaxLeakingTemp", WSTMDeviceAlarmProfileData.OutletMaxLeakingTemp)
            WSTMDeviceCMD.Parameters.AddWithValue("@OutletMaxGoodTemp", WSTMDeviceAlarmProfileData.OutletMaxGoodTemp)
            WSTMDeviceCMD.Parameters.AddWithValue("@OutletMaxOSTemp", WSTMDeviceAlarmProfileData.OutletMaxOSTemp)
            ' The new-device flag is the inverse of updateNodeID, so an ID found by the existence
            ' check above is sent as not new.
            WSTMDeviceCMD.Parameters.AddWithValue("@newDeviceFlag", Not (updateNodeID))
            WSTMDeviceCMD.Parameters.AddWithValue("@newProfileFlag", WSTMNewAlarmProfile)
            'added output value
            Result = 0
            ' The procedure's RETURN value comes back through this parameter. Zero means success;
            ' any other value is treated as an error number.
            WSTMDeviceCMD.Parameters.AddWithValue("@Return", Result)
            WSTMDeviceCMD.Parameters(("@Return")).Direction = ParameterDirection.ReturnValue

            ' The reader is closed straight away because no rows are used. In ADO.NET the
            ' return-value parameter is filled only once the reader is closed, so this order must
            ' stay before the value is read.
            SPDataReader = WSTMDeviceCMD.ExecuteReader()
            SPDataReader.Close()

            Result = CType(WSTMDeviceCMD.Parameters("@Return").Value, Integer)
            ' A non-zero code is logged and shown, but the method still goes on to close the
            ' connection and refresh the OPC tags.
            If Result <> 0 Then
                globalObject.Log("Error while adding Node data, Error#=" & CType(Result, String), "TALVITRAWebApp", ModuleName)
                ErrorDisplay_Label.Text = globalObject.Error_Message
            End If
            WSTMDBConnection.Close()
            'Update OPC Nodes
            UpdateOPCNodeTags()
            ' Runs after the connection closes. OPC tags are rebuilt and both dirty flags are
            ' raised so other parts pick up the changed node.
            globalObject.OPCTagIsDirty()
            globalObject.NodeIsDirty()

        Catch ex As Exception
            ' Any failure after the connection opened, including a failed parse or SQL error,
            ' closes it here before logging and showing the shared error message.
            If WSTMDBConnection IsNot Nothing Then
                WSTMDBConnection.Close()
            End If
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try

    End Sub

#End Region


    Protected Sub WSTMClose_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles WSTMClose_Button.Click

        ' Writes a script into the response so the browser closes the pop-up window after the
        ' postback.
        Response.Write("<script language='javascript'> { window.close();}</script>")

    End Sub



    Protected Sub OnePointCal_CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles OnePointCal_CheckBox.CheckedChanged
        ' Runs on the checkbox postback; checking it loads fresh readings, and clearing it empties
        ' the current-value boxes.
        If OnePointCal_CheckBox.Checked Then
            EnableOnePointCal(True)

        Else
            EnableOnePointCal(False)
        End If

    End Sub

    ''' <summary>
    ''' False clears both current-reading boxes. True loads readings only when the checkbox is also
    ''' checked, so passing True with the box cleared does nothing.
    ''' </summary>
    Private Sub EnableOnePointCal(ByVal Status As Boolean)
        If Status = False Then
            InletCurrentVal_TextBox.Text = ""
            OutletCurrentVal_TextBox.Text = ""
        End If
        If Status And OnePointCal_CheckBox.Checked Then
            Try
                Dim DeviceID As Long = 0
                Dim InletCurrentVal As Double = 0
                Dim OutletCurrentVal As Double = 0
                Dim ColdJunctionTemp As Double = 0
                Dim InDataRate As Integer
                Dim InPrecision As Integer

                ' Readings need a device ID. Without one, both boxes are cleared and the method
                ' returns before any database call.
                If WSTMDeviceID_TextBox.Text <> "" Then
                    DeviceID = CType(WSTMDeviceID_TextBox.Text, Long)
                Else
                    InletCurrentVal_TextBox.Text = ""
                    OutletCurrentVal_TextBox.Text = ""
                    Exit Sub
                End If
                ' The three values start at 0 and are shown after the call as they stand, so a
                ' device with no readings shows zeros.
                globalObject.GetWSTMOnePointCalValueForDevice(DeviceID, InletCurrentVal, OutletCurrentVal, ColdJunctionTemp)
                InletCurrentVal_TextBox.Text = InletCurrentVal
                OutletCurrentVal_TextBox.Text = OutletCurrentVal

                ' The cold-junction reading goes to its own box, where AddWSTMNode reads it back
                ' as ColdJunctionTemp on save.
                ColdJunction_TextBox.Text = ColdJunctionTemp 'this is Temp1

            Catch ex As Exception
                globalObject.Log("EnableOnePointCal() Error;" & ex.Message, "TALVITRAWebApp", ModuleName)
                ErrorDisplay_Label.Text = globalObject.Error_Message
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Fills the form for the device named in the query string. With no ID it leaves just the empty
    ''' lists and defaults, and it returns early for devices that are not WSTM.
    ''' </summary>
    Private Sub UpdateWSTMDevice()
        Dim DeviceID As Integer = 0
        Dim NodeDetail1Array() As String
        Dim NodeDetail2Array() As String

        Try
            ' The DeviceID query value wins; NodeID is used only when DeviceID is missing or
            ' empty.
            WSTMDeviceID_TextBox.Text = Request.QueryString("DeviceID")
            If WSTMDeviceID_TextBox.Text = "" Then
                WSTMDeviceID_TextBox.Text = Request.QueryString("NodeID")
            End If
            Response.Write("<script language='javascript'> {window.opener.document }</script>")
            If Request.QueryString("UPDATE") IsNot Nothing Then
                ' UPDATE must be text that converts to Boolean, such as "True" or "False"; any
                ' other value throws and ends in the Catch block.
                updateNodeID = CType(Request.QueryString("UPDATE"), Boolean)
            End If
            ' Shows 900 until a stored rate replaces it. The save side uses 600 only when this box
            ' is blank.
            WSTMUpdateRate_TextBox.Text = "900"
            ' The lists are filled before any stored values are assigned, so the Text assignments
            ' below have items to select.
            UpdateWSTMCategories()
            If WSTMDeviceID_TextBox.Text = "" Then
                Exit Sub
            End If

            'Node Info
            Dim Node As New CGlobal.NodeInfoAll
            'WSTM device info
            Dim WSTMDevice As New CGlobal.WSTMDeviceInfo
            'Alarm profile info
            Dim WSTMDeviceAlarmProfileData As New CGlobal.WSTMDeviceAlarmProfileInfo

            DeviceID = CType(WSTMDeviceID_TextBox.Text, Integer)
            ' Form fields change only when the config lookup returns True; otherwise the lists
            ' keep their defaults.
            If GetWSTMDeviceConfigData(DeviceID, Node, WSTMDevice, WSTMDeviceAlarmProfileData) Then
                If Node.DeviceDetail <> "WSTM" Then
                    Exit Sub
                End If
                WSTMUnit_DropDownList.Text = Node.Units
                ' Turns the -1 "none" precision back into an empty selection, matching the default
                ' used when saving.
                If Node.Precision = -1 Then
                    WSTMDecimalPrecision_DropDownList.Text = ""
                Else
                    WSTMDecimalPrecision_DropDownList.Text = CType(Node.Precision, String)
                End If
                If Node.SampleRateSec <> "" Then
                    WSTMUpdateRate_TextBox.Text = Node.SampleRateSec
                End If
                WSTMName_TextBox.Text = WSTMDevice.Name
                WSTMLocation_TextBox.Text = WSTMDevice.Location
                WSTMManufacturer_DropDownList.Text = WSTMDevice.Mfr
                WSTMModelNumber_TextBox.Text = WSTMDevice.ModelNumber
                WSTMType_DropDownList.Text = WSTMDevice.Type
                WSTMSize_DropDownList.Text = WSTMDevice.Size
                WSTMApplication_DropDownList.Text = WSTMDevice.Application
                WSTMPressure_TextBox.Text = CType(WSTMDevice.Pressure, String)
                WSTMPressureUnit_DropDownList.Text = WSTMDevice.PressureUnit
                WSTMAlarmProfile_DropDownList.SelectedValue = CType(WSTMDeviceAlarmProfileData.AlarmProfileID, String)
                UpdateWSTMAlarmProfileControls(WSTMDeviceAlarmProfileData.AlarmProfileID)

                ' Parses the strings built by AddWSTMNode. For "GC=1.2346,...,PO=70,VO=72,...",
                ' index 0 splits into "GC" and "1.2346", index 5 gives "70" and index 6 gives
                ' "72". Shorter strings would throw on these fixed indexes.
                If Node.NodeConfigDetail <> "" Then
                    'Inlet config
                    NodeDetail1Array = Node.NodeConfigDetail.Split(","c)
                    If NodeDetail1Array(0).Split("="c)(0) <> "" Then
                        Me.CurrentGainConstant = CType(NodeDetail1Array(0).Split("="c)(1), Double)
                        InletCalConst_TextBox.Text = CType(CurrentGainConstant, String)
                    End If
                    InletCurrentVal_TextBox.Text = NodeDetail1Array(5).Split("="c)(1)
                    InletDesiredVal_TextBox.Text = NodeDetail1Array(6).Split("="c)(1)

                    'Outlet config
                    NodeDetail2Array = Node.NodeConfigDetail1.Split(","c)
                    If NodeDetail2Array(0).Split("="c)(0) <> "" Then
                        Me.CurrentGainConstant = CType(NodeDetail2Array(0).Split("="c)(1), Double)
                        OutletCalConst_TextBox.Text = CType(CurrentGainConstant, String)
                    End If
                    OutletCurrentVal_TextBox.Text = NodeDetail2Array(5).Split("="c)(1)
                    OutletDesiredVal_TextBox.Text = NodeDetail2Array(6).Split("="c)(1)

                    ' A stored inlet desired value means calibration was in use. The saved
                    ' readings are cleared and replaced by live readings through
                    ' EnableOnePointCal, while the saved desired values stay.
                    If InletDesiredVal_TextBox.Text <> "" Then
                        InletCurrentVal_TextBox.Text = ""
                        OutletCurrentVal_TextBox.Text = ""
                        OnePointCal_CheckBox.Checked = True
                        EnableOnePointCal(True)
                    Else
                        OnePointCal_CheckBox.Checked = False
                        EnableOnePointCal(False)
                    End If
                Else
                    OnePointCal_CheckBox.Checked = False
                    EnableOnePointCal(False)
                End If
            End If

        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds every list from the database on each call. Clearing them first stops repeated page
    ''' loads from adding duplicate items.
    ''' </summary>
    Private Sub UpdateWSTMCategories()
        Dim WSTMDBConnectionString As String = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
        Dim CategoryFound As Boolean
        ' Each row pairs one list entry with the TypeID of its category; the category name column
        ' is read but not used.
        Dim SQLString As String = "select cd.Data,ct.Name as [Type],ct.TypeID from dbo.CategoryData cd Join Categories ct on ct.TypeID=cd.TypeID"
        Dim WSTMDBConnection As SqlConnection = Nothing
        CategoryFound = False
        Dim CategoryCMD As SqlCommand
        Dim ProfileCMD As SqlCommand
        Dim TypeID As Integer
        Dim CategoryReader As SqlDataReader
        Dim ProfileReader As SqlDataReader
        Dim ProfileItem As ListItem

        Try
            WSTMApplication_DropDownList.Items.Clear()
            WSTMManufacturer_DropDownList.Items.Clear()
            WSTMPressureUnit_DropDownList.Items.Clear()
            WSTMSize_DropDownList.Items.Clear()
            WSTMType_DropDownList.Items.Clear()
            WSTMAlarmProfile_DropDownList.Items.Clear()

            WSTMDBConnection = New SqlConnection(WSTMDBConnectionString)
            WSTMDBConnection.Open()

            'Categories
            CategoryCMD = New SqlCommand(SQLString, WSTMDBConnection)
            CategoryReader = CategoryCMD.ExecuteReader()
            TypeID = 0
            ' Maps TypeID to a list: 1 application, 2 type, 3 manufacturer, 4 size and 5 pressure
            ' unit. Rows with any other TypeID are skipped.
            While CategoryReader.Read()
                TypeID = CType(CategoryReader(2), Integer)
                Select Case TypeID
                    Case 1
                        WSTMApplication_DropDownList.Items.Add(CategoryReader(0))
                    Case 3
                        WSTMManufacturer_DropDownList.Items.Add(CategoryReader(0))
                    Case 5
                        WSTMPressureUnit_DropDownList.Items.Add(CategoryReader(0))
                    Case 4
                        WSTMSize_DropDownList.Items.Add(CategoryReader(0))
                    Case 2
                        WSTMType_DropDownList.Items.Add(CategoryReader(0))
                End Select
            End While
            CategoryReader.Close()

            'Alarm profiles
            SQLString = "Select AlarmProfileID, Name from dbo.AlarmProfiles"
            ProfileCMD = New SqlCommand(SQLString, WSTMDBConnection)
            ProfileReader = ProfileCMD.ExecuteReader()
            While ProfileReader.Read()
                ' Items show the profile name and keep the numeric ID as the value, which
                ' AddWSTMNode later sends as @ProfileID.
                ProfileItem = New ListItem(CType(ProfileReader(1), String), CType(ProfileReader(0), String))
                ' The profile named "Default Profile" with ID 1 is preselected, so a new device
                ' starts with it.
                If ProfileItem.Text = "Default Profile" And CType(ProfileItem.Value, Double) = 1 Then
                    ProfileItem.Selected = True
                End If
                WSTMAlarmProfile_DropDownList.Items.Add(ProfileItem)
            End While
            ' A DropDownList with items but no explicit selection reports its first item, so this
            ' loads the default profile or else the first one. An empty profile table gives an
            ' empty value, the cast throws, and the Catch block handles it.
            UpdateWSTMAlarmProfileControls(CType(WSTMAlarmProfile_DropDownList.SelectedValue, Integer))

            ' Starts with both temperature-limit panels hidden and moves and resizes the
            ' calibration and alarm-profile panels to match.
            InletTempLimits_Panel.Visible = False
            OutletTempLimits_Panel.Visible = False
            OnePointCal_Panel.Style("top") = "430px"
            TrapAlarmProfile_Panel.Style("height") = "160px"

            ' New devices default to "Unknown" in these three lists. UpdateWSTMDevice replaces
            ' these defaults when it loads a stored device.
            WSTMApplication_DropDownList.SelectedValue = "Unknown"
            WSTMManufacturer_DropDownList.SelectedValue = "Unknown"
            WSTMType_DropDownList.SelectedValue = "Unknown"

            ' The connection is closed only after both readers have been used.
            WSTMDBConnection.Close()

        Catch ex As Exception
            WSTMDBConnection.Close()
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try

    End Sub
End Class
