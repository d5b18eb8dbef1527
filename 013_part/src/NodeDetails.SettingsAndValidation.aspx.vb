' Code-behind for a node configuration page that shows, hides, enables or clears groups of input
' controls as checkboxes, radio buttons and drop-downs change, checks the entered node settings,
' and moves to the next configured node. The selected index of LoRaMode_DropDown (0, 1 or 2) is
' read in the same way by EnableLoRaSettings, ValidateNodeData and Next_Button_Click, so the
' fields shown, the ranges checked and the node ID string built always follow the same mode.
' Next_Button_Click runs ValidateNodeData first, builds an ID string from the form, finds that ID
' in the rows returned by sp_GetNodeConfiguration, and passes the row after it to
' UpdateNodeForNext. The Enable helpers clear the text of the fields they disable, so disabled
' fields never keep stale values.
Imports System.Data.SqlClient

Partial Public Class NodeDetails
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Status first sets the shared visibility of every LoRa field; the mode branch then overrides
    ''' individual fields. While the LoRa fields are shown, DeviceID_TextBox is read-only. Turning
    ''' LoRa off resets the mode to index 1, so the next time LoRa is turned on it starts in mode 1.
    ''' </summary>
    Private Sub EnableLoRaSettings(ByVal Status As Boolean)

        lbl_Group.Visible = Status
        GroupID_TextBox.Visible = Status

        lbl_Port.Visible = Status
        Port_TextBox.Visible = Status

        lbl_Channel.Visible = Status
        Channel_TextBox.Visible = Status

        lbl_SubChannel.Visible = Status
        SubChannel_TextBox.Visible = Status

        lbl_SubID.Visible = Status
        SubID_TextBox.Visible = Status

        LoRaMode_DropDown.Visible = Status
        DeviceID_TextBox.Enabled = Not Status
        LoRaHumidityCheckBox.Visible = Status
        ENG_CheckBox.Visible = Status

        If Status Then
            ' Mode 0 uses the group ID and no sub fields. The humidity and ENG checkboxes stay
            ' visible only in modes 1 and 2, which keep the visibility set above.
            If LoRaMode_DropDown.SelectedIndex = 0 Then
                lbl_Group.Visible = LoRaCheckBox.Checked
                GroupID_TextBox.Visible = LoRaCheckBox.Checked

                lbl_SubChannel.Visible = False
                SubChannel_TextBox.Visible = False

                lbl_SubID.Visible = False
                SubID_TextBox.Visible = False

                LoRaHumidityCheckBox.Visible = False
                ENG_CheckBox.Visible = False
            ElseIf LoRaMode_DropDown.SelectedIndex = 1 Then
                lbl_Group.Visible = False
                GroupID_TextBox.Visible = False

                ' In mode 1, any sub channel or sub ID typed earlier is discarded each time this
                ' runs. Next_Button_Click later substitutes "0" for these blanks.
                SubID_TextBox.Text = String.Empty
                SubChannel_TextBox.Text = String.Empty

                ' In mode 1, the sub fields are offered only when WTR_RadioButton is selected.
                ' Mode 2 below always shows them.
                If WTR_RadioButton.Checked Then
                    lbl_SubChannel.Visible = True
                    SubChannel_TextBox.Visible = True

                    lbl_SubID.Visible = True
                    SubID_TextBox.Visible = True
                Else
                    lbl_SubChannel.Visible = False
                    SubChannel_TextBox.Visible = False

                    lbl_SubID.Visible = False
                    SubID_TextBox.Visible = False
                End If


            ElseIf LoRaMode_DropDown.SelectedIndex = 2 Then
                lbl_Group.Visible = False
                GroupID_TextBox.Visible = False

                lbl_SubChannel.Visible = True
                SubChannel_TextBox.Visible = True

                lbl_SubID.Visible = True
                SubID_TextBox.Visible = True

            End If
        Else
            LoRaMode_DropDown.SelectedIndex = 1
        End If
    End Sub

    ''' <summary>
    ''' Status True switches the alarm area to a two-channel layout. The primary boxes are
    ''' relabelled for humidity, the _Second boxes for temperature, and the primary controls are
    ''' moved with absolute CSS left/top values. Status False restores the single-alarm wording and
    ''' positions.
    ''' </summary>
    Private Sub ChangeLoRaHTSettings(ByVal Status As Boolean)


        AlarmCtrlLimit_Second_TextBox.Visible = Status
        LCL_Second_TextBox.Visible = Status
        UCL_Second_TextBox.Visible = Status

        lblHumidExcursion.Visible = Status
        lblTempExcursion.Visible = Status
        lbl_Second_MinAlarm.Visible = Status
        lbl_Second_MaxAlarm.Visible = Status

        If Status Then

            ' Tooltips, label texts and positions are set in both branches because each value
            ' stays on the control until it is overwritten, so switching back must undo every
            ' change.
            AlarmCtrlLimit_TextBox.ToolTip = "Number of consecutive humidity alarm excursions before notification"
            AlarmCtrlLimit_Second_TextBox.ToolTip = "Number of consecutive temperature alarm excursions before notification"

            LCL_TextBox.ToolTip = "Enter lower control limit for humidity alarm trigger"

            LCL_TextBox.Style.Item("left") = "332px"
            LCL_TextBox.Style.Item("top") = "32px"

            UCL_TextBox.ToolTip = "Enter upper control limit for humidity alarm trigger"
            UCL_TextBox.Style.Item("left") = "460px"
            UCL_TextBox.Style.Item("top") = "32px"

            LCL_Second_TextBox.ToolTip = "Enter lower control limit for temperature alarm trigger"
            UCL_Second_TextBox.ToolTip = "Enter upper control limit for temperature alarm trigger"

            lblAlarmExcursion.Style.Item("left") = "185px"
            lblAlarmExcursion.Style.Item("top") = "9px"

            AlarmCtrlLimit_TextBox.Style.Item("top") = "8px"

            lblMinAlarm.Text = "Humidity Min"

            lblMinAlarm.Style.Item("left") = "212px"
            lblMinAlarm.Style.Item("top") = "33px"

            lblMaxAlarm.Text = "Max"

            lblMaxAlarm.Style.Item("left") = "410px"
            lblMaxAlarm.Style.Item("top") = "33px"

        Else
            AlarmCtrlLimit_TextBox.ToolTip = "Number of consecutive alarm excursions before notification"

            LCL_TextBox.ToolTip = "Enter lower control limit for alarm trigger"

            LCL_TextBox.Style.Item("left") = "270px"
            LCL_TextBox.Style.Item("top") = "44px"

            UCL_TextBox.ToolTip = "Enter upper control limit for alarm trigger"
            UCL_TextBox.Style.Item("left") = "390px"
            UCL_TextBox.Style.Item("top") = "44px"

            lblAlarmExcursion.Style.Item("left") = "225px"
            lblAlarmExcursion.Style.Item("top") = "12px"

            AlarmCtrlLimit_TextBox.Style.Item("top") = "11px"

            lblMinAlarm.Text = "Min"

            lblMinAlarm.Style.Item("left") = "225px"
            lblMinAlarm.Style.Item("top") = "44px"

            lblMaxAlarm.Text = "Max"

            lblMaxAlarm.Style.Item("left") = "340px"
            lblMaxAlarm.Style.Item("top") = "44px"

        End If

    End Sub


    ''' <summary>
    ''' Disabling clears all three offset boxes before disabling them. Enabling only re-enables
    ''' them, and may then prefill them from stored values below.
    ''' </summary>
    Private Sub EnableOffset(ByVal Status As Boolean)

        If Status = False Then
            VOffset_TextBox.Text = ""
            POffset_TextBox.Text = ""
            ColdJunction_TextBox.Text = ""
            VOffset_TextBox.Enabled = Status
            POffset_TextBox.Enabled = Status
            ColdJunction_TextBox.Enabled = Status
        ElseIf Status = True Then
            VOffset_TextBox.Enabled = Status
            POffset_TextBox.Enabled = Status
            ColdJunction_TextBox.Enabled = Status
        End If


        ' The prefill runs only when the offset checkbox is ticked and the WTR type is "K".
        ' POffset_TextBox is never filled here.
        If Status And Offset_CheckBox.Checked Then
            Try
                If WTRType_DropDownList.Text = "K" Then
                    Dim offsetvolt As Double = 0.0
                    Dim offsetcoldjunction As Double = 0.0
                    Dim nodeid As Integer = 0
                    Dim deviceid As Long = 0
                    ' A blank node or device ID is sent as 0. Non-numeric text makes CInt/CLng
                    ' throw, which lands in the Catch and shows the generic error message.
                    If NodeIDTextBox.Text <> "" Then
                        nodeid = CInt(NodeIDTextBox.Text)

                    End If
                    If DeviceID_TextBox.Text <> "" Then
                        deviceid = CLng(DeviceID_TextBox.Text)
                    End If

                    ' The two Double locals start at 0.0, are handed to GetOffsetValueForNode, and
                    ' are then displayed with two decimals, e.g. 1.5 shows as "1.50".
                    globalObject.GetOffsetValueForNode(nodeid, deviceid, offsetvolt, offsetcoldjunction)
                    VOffset_TextBox.Text = FormatNumber(offsetvolt, 2)
                    ColdJunction_TextBox.Text = FormatNumber(offsetcoldjunction, 2)
                End If
            Catch ex As Exception
                globalObject.Log("Offset_CheckBox_CheckedChanged() Error;" & ex.Message, "TALVITRAWebApp", ModuleName)
                ErrorDisplay_Label.Text = globalObject.Error_Message
            End Try
        End If
    End Sub

    Protected Sub SMS_CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles SMS_CheckBox.CheckedChanged
        If SMS_CheckBox.Checked = True Then
            EnableSMS(True)
        Else
            EnableSMS(False)
        End If
    End Sub

    ''' <summary>
    ''' Only the two consecutive-excursion count boxes follow the SMS checkbox. Their contents are
    ''' left untouched when they are disabled.
    ''' </summary>
    Private Sub EnableSMS(ByVal status As Boolean)
        AlarmCtrlLimit_TextBox.Enabled = status
        AlarmCtrlLimit_Second_TextBox.Enabled = status
    End Sub

    Protected Sub Responsitivity_CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Responsitivity_CheckBox.CheckedChanged
        If Responsitivity_CheckBox.Checked = True Then
            EnableResponsitivity(True)
        Else
            EnableResponsitivity(False)
        End If
    End Sub

    ''' <summary>
    ''' The four responsitivity values are cleared only when disabling, so re-enabling starts from
    ''' empty boxes.
    ''' </summary>
    Private Sub EnableResponsitivity(ByVal Status As Boolean)
        If Status = False Then
            V1_TextBox.Text = ""
            V2_TextBox.Text = ""
            P1_TextBox.Text = ""
            P2_TextBox.Text = ""
        End If
        V1_TextBox.Enabled = Status
        V2_TextBox.Enabled = Status
        P1_TextBox.Enabled = Status
        P2_TextBox.Enabled = Status
    End Sub

    ''' <summary>
    ''' Type "K" locks the responsitivity checkbox and clears its fields. Any other type forces
    ''' responsitivity on. The offset checkbox is enabled in both cases.
    ''' </summary>
    Protected Sub WTRType_DropDownList_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles WTRType_DropDownList.SelectedIndexChanged
        If WTRType_DropDownList.Text = "K" Then

            Responsitivity_CheckBox.Enabled = False
            EnableResponsitivity(False)
            Offset_CheckBox.Enabled = True
        Else

            Responsitivity_CheckBox.Enabled = True
            Responsitivity_CheckBox.Checked = True
            EnableResponsitivity(True)

            Offset_CheckBox.Enabled = True

        End If
    End Sub


    ''' <summary>
    ''' DiscoverNodes does the actual work; this only forwards the click.
    ''' </summary>
    Protected Sub Refresh_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Refresh_Button.Click
        DiscoverNodes()
    End Sub

    ''' <summary>
    ''' Moves the page to the node that follows the current one in the configured node list. If the
    ''' current node is not found, or is the last one, the method returns without changing anything.
    ''' </summary>
    Protected Sub Next_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Next_Button.Click
        globalObject.Log("Enter Next_Button_Click()", "TALVITRAWebApp", ModuleName)
        ErrorDisplay_Label.Text = ""
        Try
            ' A blank node ID stops silently with no message. ValidateNodeData sets its own
            ' message before returning False. Int32.Parse inside it throws on non-numeric text,
            ' and that exception is caught below.
            If NodeIDTextBox.Text = "" Or ValidateNodeData() = False Then
                Return
            End If
            Dim nodeIdStr As String = ""

            If LoRaCheckBox.Checked Then
                ' Blank sub fields default to "0" so the mode 1 and mode 2 strings always have six
                ' parts. In mode 2, blanks never reach this point because ValidateNodeData rejects
                ' them.
                If SubChannel_TextBox.Text = "" Then
                    SubChannel_TextBox.Text = "0"
                End If
                If SubID_TextBox.Text = "" Then
                    SubID_TextBox.Text = "0"
                End If

                ' Example: channel 3, port 5, group 2, node 10 gives "3/5/2/10" in mode 0. The
                ' same values give "3/5/10/0/0/0" in mode 1 and "3/5/10/1/0/0" in mode 2 with
                ' blank sub fields. The literal 0 or 1 in the fourth position distinguishes modes
                ' 1 and 2.
                If LoRaMode_DropDown.SelectedIndex = 0 Then
                    nodeIdStr = Me.Channel_TextBox.Text & "/" & Me.Port_TextBox.Text & "/" & Me.GroupID_TextBox.Text & "/" & Me.NodeIDTextBox.Text
                ElseIf LoRaMode_DropDown.SelectedIndex = 1 Then
                    nodeIdStr = Me.Channel_TextBox.Text & "/" & Me.Port_TextBox.Text & "/" & Me.NodeIDTextBox.Text & "/0/" & Me.SubChannel_TextBox.Text & "/" & Me.SubID_TextBox.Text
                ElseIf LoRaMode_DropDown.SelectedIndex = 2 Then
                    nodeIdStr = Me.Channel_TextBox.Text & "/" & Me.Port_TextBox.Text & "/" & Me.NodeIDTextBox.Text & "/1/" & Me.SubChannel_TextBox.Text & "/" & Me.SubID_TextBox.Text
                End If
            Else
                ' A node without LoRa is identified by its plain node ID text.
                nodeIdStr = Me.NodeIDTextBox.Text
            End If


            Dim nodeType As String = ""
            If Request.QueryString("DeviceDetail") IsNot Nothing Then
                nodeType = Request.QueryString("DeviceDetail")
            End If

            ' The configuration procedure is queried as "TALVITRA" when the page is opened for "WTR",
            ' so both page types walk the same node list.
            If nodeType = "WTR" Then
                nodeType = "TALVITRA"
            End If

            Dim newNodeStr As String = ""
            Dim nextNodeIndex As Integer = 0
            Dim nodeid As Integer = 0
            Dim nodeDetail As String = ""
            Dim TALVITRAString As String = "sp_GetNodeConfiguration"

            ' The connection is closed in Finally even if Open, ExecuteReader or Load throws. The
            ' rows are fully loaded into table1 first, so the walk below works without an open
            ' connection.
            Dim conn As SqlConnection = New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString)
            Dim table1 As DataTable = New DataTable()
            Try
                conn.Open()

                Dim cmd As SqlCommand = New SqlCommand(TALVITRAString, conn)
                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.AddWithValue("@DeviceType", nodeType)

                Dim dr As SqlDataReader = cmd.ExecuteReader()

                table1.Load(dr)

                dr.Close()
            Finally
                conn.Close()
            End Try

            Dim currentNodeListIDStr As String = ""
            Dim currentNodeListDetailStr As String = ""
            Dim currentlistID As Integer = 0
            Dim currentListIndex As Integer = 0

            ' Each row's ID is rebuilt in the same string form as nodeIdStr so the two can be
            ' compared. A NodeDetail containing "LoRa" selects a LoRa ID helper, and "Mode"
            ' selects the new scheme.
            For Each rowTemp As DataRow In table1.Rows
                currentlistID = rowTemp("NodeID")
                currentNodeListDetailStr = rowTemp("NodeDetail")

                If currentNodeListDetailStr.Contains("LoRa") Then
                    If currentNodeListDetailStr.Contains("Mode") Then
                        currentNodeListIDStr = globalObject.GetLoRaNodeID_NewScheme(currentlistID)
                    Else
                        currentNodeListIDStr = globalObject.GetLoRaNodeID(currentlistID)
                    End If

                Else
                    currentNodeListIDStr = rowTemp("NodeID")
                End If
                ' The counter is incremented before the match test, so after the loop it holds the
                ' index of the row after the match. Example: a match at row 0 leaves 1, so row 1
                ' is the next node. With no match the loop runs out and leaves Rows.Count.
                currentListIndex = currentListIndex + 1

                If currentNodeListIDStr = nodeIdStr Then
                    Exit For
                End If

            Next
            nextNodeIndex = 0
            newNodeStr = ""
            ' This fails both when no row matched and when the match was the last row, because the
            ' index then equals Rows.Count.
            If currentListIndex < table1.Rows.Count Then

                Dim nextrowTemp As DataRow
                nextrowTemp = table1.Rows.Item(currentListIndex)

                ' Columns are read by position: 0 is the node ID, 10 the next node index, 12 the
                ' node detail and 14 the device type. Any change to the procedure's column order
                ' changes what is read here.
                nodeid = nextrowTemp.ItemArray(0)
                nextNodeIndex = nextrowTemp.ItemArray(10)

                nodeDetail = nextrowTemp.ItemArray(12)
                nodeType = nextrowTemp.ItemArray(14)
                If nodeDetail.Contains("LoRa") Then

                    If nodeDetail.Contains("Mode") Then
                        nodeIdStr = globalObject.GetLoRaNodeID_NewScheme(nodeid)
                        newNodeStr = globalObject.GetLoRaNodeID_NewScheme(nextNodeIndex)
                    Else
                        nodeIdStr = globalObject.GetLoRaNodeID(nodeid)
                        newNodeStr = globalObject.GetLoRaNodeID(nextNodeIndex)

                    End If

                Else
                    ' For nodes without LoRa, both integers are implicitly converted to their
                    ' decimal strings.
                    nodeIdStr = nodeid
                    newNodeStr = nextNodeIndex
                End If

            Else
                Return
            End If

            ' Receives the next row's own ID and the ID formed from its column-10 value, in the
            ' same string form used for the comparison.
            UpdateNodeForNext(nodeIdStr, newNodeStr)
        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
        globalObject.Log("Exit Next_Button_Click()", "TALVITRAWebApp", ModuleName)
    End Sub

    ''' <summary>
    ''' The selected missing node's value fills both the node ID and the device ID boxes.
    ''' </summary>
    Protected Sub AddDiscoverNode_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles AddDiscoverNode_Button.Click
        NodeIDTextBox.Text = MissingNodes_DropDownList.SelectedValue
        DeviceID_TextBox.Text = MissingNodes_DropDownList.SelectedValue
    End Sub

    Protected Sub UPSOffset_CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles UPSOffset_CheckBox.CheckedChanged
        If UPSOffset_CheckBox.Checked = True Then
            EnableUPSOffset(True)
        Else
            EnableUPSOffset(False)
        End If
    End Sub

    ''' <summary>
    ''' Like EnableOffset: disabling clears the UPS offset and gain before disabling them, and
    ''' enabling only re-enables them.
    ''' </summary>
    Private Sub EnableUPSOffset(ByVal Status As Boolean)
        If Status = False Then
            UPSOffset_TextBox.Text = ""
            UPSGain_TextBox.Text = ""
            UPSOffset_TextBox.Enabled = Status
            UPSGain_TextBox.Enabled = Status
            Exit Sub
        ElseIf Status = True Then
            UPSOffset_TextBox.Enabled = Status
            UPSGain_TextBox.Enabled = Status
        End If
    End Sub

    Protected Sub UPS_RadioButton_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles UPS_RadioButton.CheckedChanged
        If UPS_RadioButton.Checked = True Then
            ' Choosing UPS turns off the WTR and TALVITRA sections, so only one device section is
            ' active at a time.
            EnableUPS(True)
            EnableWTR(False)
            EnableTALVITRA(False)
        Else
            EnableUPS(False)
        End If
    End Sub

    ''' <summary>
    ''' Setting WTRType_DropDownList.Text selects the "K" item in code, and that does not raise its
    ''' SelectedIndexChanged event on the server. This handler therefore clears responsitivity
    ''' itself instead of relying on WTRType_DropDownList_SelectedIndexChanged. Device types other
    ''' than WSTM unlock the type list and enable responsitivity without ticking the checkbox.
    ''' </summary>
    Protected Sub DeviceDetail_DropDownList_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DeviceDetail_DropDownList.SelectedIndexChanged
        If DeviceDetail_DropDownList.Text = "WSTM" Then
            WTRType_DropDownList.Text = "K"
            WTRType_DropDownList.Enabled = False
            Responsitivity_CheckBox.Checked = False
            EnableResponsitivity(False)
        Else
            WTRType_DropDownList.Enabled = True
            EnableResponsitivity(True)
        End If
    End Sub

    ''' <summary>
    ''' Returns False at the first failed check, after writing that check's message to
    ''' ErrorDisplay_Label. The order of the checks decides which message the user sees. Blank
    ''' optional fields pass.
    ''' </summary>
    Private Function ValidateNodeData() As Boolean
        If Precision_TextBox.Text <> "" Then
            ' A precision outside 0 to 3 is rejected.
            If Int32.Parse(Precision_TextBox.Text) < 0 OrElse Int32.Parse(Precision_TextBox.Text) > 3 Then
                ErrorDisplay_Label.Text = "The Decimal Precision must be a numeric value between 0 and 3."
                Return False
            End If
        End If
        ' Only the trimmed length is checked: 16 characters of any kind pass.
        If DevEUI_TextBox.Text.Trim().Length > 0 Then
            If DevEUI_TextBox.Text.Trim().Length <> 16 Then
                ErrorDisplay_Label.Text = "DevEUI is not in correct format"
                Return False
            End If
        End If
        If GWIP_TextBox.Text.Trim().Length > 0 Then
            If GWIP_TextBox.Text.Trim().Contains(".") Then
                If GWIP_TextBox.Text.Trim().Split(".").Length <> 4 Then
                    ErrorDisplay_Label.Text = "Gateway IP Address is not in correct format"
                    Return False
                End If
            Else
                ErrorDisplay_Label.Text = "Gateway IP Address is not in correct format"
                Return False
            End If
        End If
        ' Without LoRa, a given node ID must be at least 1. With LoRa, 0 through 255 is accepted,
        ' and the ID is required.
        If LoRaCheckBox.Checked = False Then
            If NodeIDTextBox.Text <> "" Then
                If Int32.Parse(NodeIDTextBox.Text) < 1 Then
                    ErrorDisplay_Label.Text = "The Node ID must be a numeric value greater than 0."
                    Return False
                End If
            End If
        Else
            If String.IsNullOrEmpty(NodeIDTextBox.Text) OrElse NodeIDTextBox.Text.Trim() = "" Then
                ErrorDisplay_Label.Text = "The Node ID is required for LoRa device."
                Return False
            End If
            If NodeIDTextBox.Text <> "" Then
                If Int32.Parse(NodeIDTextBox.Text) < 0 OrElse Int32.Parse(NodeIDTextBox.Text) > 255 Then
                    ErrorDisplay_Label.Text = "The Node ID must be 0 - 255 for LoRa device."
                    Return False
                End If
            End If

            ' Port limits depend on the mode: 1 to 31 in mode 0, 1 to 2 in modes 1 and 2. Group ID
            ' is required only in mode 0, and the sub fields only in mode 2.
            If LoRaMode_DropDown.SelectedIndex = 0 Then

                If String.IsNullOrEmpty(GroupID_TextBox.Text) OrElse GroupID_TextBox.Text.Trim() = "" Then
                    ErrorDisplay_Label.Text = "The Group ID is required for LoRa device."
                    Return False
                End If

                If GroupID_TextBox.Text <> "" Then
                    If Int32.Parse(GroupID_TextBox.Text) < 0 OrElse Int32.Parse(GroupID_TextBox.Text) > 255 Then
                        ErrorDisplay_Label.Text = "The Group ID must be 0 - 255 for LoRa device."
                        Return False
                    End If
                End If

                If String.IsNullOrEmpty(Port_TextBox.Text) OrElse Port_TextBox.Text.Trim() = "" Then
                    ErrorDisplay_Label.Text = "The Port Number is required for LoRa device."
                    Return False
                End If

                If Port_TextBox.Text <> "" Then
                    If Int32.Parse(Port_TextBox.Text) < 1 OrElse Int32.Parse(Port_TextBox.Text) > 31 Then
                        ErrorDisplay_Label.Text = "The Port Number must be 1 - 31 for LoRa device."
                        Return False
                    End If
                End If
            ElseIf LoRaMode_DropDown.SelectedIndex = 1 Then

                If String.IsNullOrEmpty(Port_TextBox.Text) OrElse Port_TextBox.Text.Trim() = "" Then
                    ErrorDisplay_Label.Text = "The Port Number is required for LoRa Standalone device."
                    Return False
                End If

                If Port_TextBox.Text <> "" Then
                    If Int32.Parse(Port_TextBox.Text) < 1 OrElse Int32.Parse(Port_TextBox.Text) > 2 Then
                        ErrorDisplay_Label.Text = "The Port Number must be 1 - 2 for LoRa Standalone device."
                        Return False
                    End If
                End If

            ElseIf LoRaMode_DropDown.SelectedIndex = 2 Then

                If String.IsNullOrEmpty(Port_TextBox.Text) OrElse Port_TextBox.Text.Trim() = "" Then
                    ErrorDisplay_Label.Text = "The Port Number is required for LoRa Valve Configuration device."
                    Return False
                End If

                If Port_TextBox.Text <> "" Then
                    If Int32.Parse(Port_TextBox.Text) < 1 OrElse Int32.Parse(Port_TextBox.Text) > 2 Then
                        ErrorDisplay_Label.Text = "The Port Number must be 1 - 2 for LoRa Valve Configuration device."
                        Return False
                    End If
                End If

                If String.IsNullOrEmpty(SubChannel_TextBox.Text) OrElse SubChannel_TextBox.Text.Trim() = "" Then
                    ErrorDisplay_Label.Text = "The Sub Channel is required for LoRa Valve Configuration device."
                    Return False
                End If

                If SubChannel_TextBox.Text <> "" Then
                    If Int32.Parse(SubChannel_TextBox.Text) < 0 OrElse Int32.Parse(SubChannel_TextBox.Text) > 7 Then
                        ErrorDisplay_Label.Text = "The Sub Channel must be 0 - 7 for LoRa Valve Configuration device."
                        Return False
                    End If
                End If

                If String.IsNullOrEmpty(SubID_TextBox.Text) OrElse SubID_TextBox.Text.Trim() = "" Then
                    ErrorDisplay_Label.Text = "The Sub ID is required for LoRa Valve Configuration device."
                    Return False
                End If

                If SubID_TextBox.Text <> "" Then
                    If Int32.Parse(SubID_TextBox.Text) < 0 OrElse Int32.Parse(SubID_TextBox.Text) > 3 Then
                        ErrorDisplay_Label.Text = "The Sub ID must be 0 - 3 for LoRa Valve Configuration device."
                        Return False
                    End If
                End If

            End If

            ' The channel subset (0 to 7) is checked after the mode branch, so it applies to every
            ' LoRa mode.
            If String.IsNullOrEmpty(Channel_TextBox.Text) OrElse Channel_TextBox.Text.Trim() = "" Then
                ErrorDisplay_Label.Text = "The Channel Subset is required for LoRa device."
                Return False
            End If

            If Channel_TextBox.Text <> "" Then
                If Int32.Parse(Channel_TextBox.Text) < 0 OrElse Int32.Parse(Channel_TextBox.Text) > 7 Then
                    ErrorDisplay_Label.Text = "The Channel Subset must be 0 - 7 for LoRa device."
                    Return False
                End If
            End If

        End If

        Return True
    End Function

    ''' <summary>
    ''' The WSTM device ID must parse with CInt. Only the first node ID of the returned list is
    ''' added. The script then reloads the opener window only if it exists and is still open.
    ''' </summary>
    Protected Sub WSTMOK_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles WSTMOK_Button.Click
        globalObject.Log("Enter Update_Button_Click()", "TALVITRAWebApp", ModuleName)
        ErrorDisplay_Label.Text = ""
        If Not ValidateWSTMdata() Then
            Exit Sub
        End If
        Try

            Dim ListOfNodeID As List(Of Integer) = GetWSTMNodeIDList(CInt(WSTMDeviceID_TextBox.Text))
            ' An empty list ends the click without any message.
            If ListOfNodeID.Count = 0 Then
                Exit Sub
            End If
            Dim nodeID As Integer = ListOfNodeID(0)
            AddWSTMNode(nodeID)
            Response.Write("<script language='javascript'> { if (window.opener && !window.opener.closed) { window.opener.location.reload();}}</script>")
        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
        globalObject.Log("Exit Update_Button_Click()", "TALVITRAWebApp", ModuleName)
    End Sub

    ''' <summary>
    ''' Returns True when any other device (DeviceID different from the one given) uses the alarm
    ''' profile. Only the first returned row is read, and -1 marks that no row was found. On any
    ''' error it logs, shows the generic message and returns True, so a failed lookup counts as "in
    ''' use".
    ''' </summary>
    Private Function IsAlarmProfileUsedByDevice(ByVal AlarmProfID As Integer, ByVal DeviceID As Integer) As Boolean
        Dim connetionString As String = System.Configuration.ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
        Dim cnn As SqlConnection = Nothing
        Try
            cnn = New SqlConnection(connetionString)

            Dim sql As String = "select deviceID from DeviceInfo where AlarmProfileID = @AlarmProfID and DeviceID <> @DeviceID"
            cnn.Open()
            Dim cmd As New SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@AlarmProfID", AlarmProfID)
            cmd.Parameters.AddWithValue("@DeviceID", DeviceID)
            Dim odr As SqlDataReader = cmd.ExecuteReader()
            Dim DeviceListCount As Integer = -1
            While odr.Read()
                DeviceListCount = CInt(odr(0))
                Exit While
            End While
            cnn.Close()

            If DeviceListCount <> -1 Then

                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            If cnn IsNot Nothing Then
                cnn.Close()
            End If
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Builds the list with 1 then 2, whatever DeviceID is, so WSTMOK_Button_Click always adds node
    ''' 1.
    ''' </summary>
    Private Function GetWSTMNodeIDList(ByVal DeviceID As Integer) As List(Of Integer)
        Dim MyIDList As New List(Of Integer)
        MyIDList.Add(1)
        MyIDList.Add(2)
        Return MyIDList
    End Function

End Class
