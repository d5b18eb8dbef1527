' Loads, edits, deletes and checks the alarm profiles of a WSTM device on a node details page,
' using SQL Server tables reached through a connection string from the application configuration.
' GetWSTMDeviceConfigData fills three ByRef structures from one joined query. The profile
' drop-down drives UpdateWSTMAlarmProfileControls, which copies one AlarmProfiles row into the
' text boxes and treats the stored temperatures as Celsius, converting them when Fahrenheit is
' selected. The New, Edit and Delete handlers change the drop-down list and the visibility and
' layout of the temperature-limit panels, and Delete reloads the controls from profile 1
' afterwards. Each database method opens its own connection and closes it on success or error;
' exceptions are logged through globalObject, and globalObject.Error_Message is shown in
' ErrorDisplay_Label.
Imports TALVITRAWebApp.WebApp
Imports System.Data.SqlClient
Imports System.Configuration

Partial Public Class NodeDetails
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Fills NodeInfo1, DeviceInfo1 and AlarmInfo1 from the rows of one query and returns True once
    ''' at least one row has been read. Callers must check the result, because the structures are
    ''' left untouched when no row matches the device ID or when the query fails before the first
    ''' row is finished.
    ''' </summary>
    Private Function GetWSTMDeviceConfigData(ByVal DeviceID As Integer, ByRef NodeInfo1 As CGlobal.NodeInfoAll, ByRef DeviceInfo1 As CGlobal.WSTMDeviceInfo, ByRef AlarmInfo1 As CGlobal.WSTMDeviceAlarmProfileInfo) As Boolean
        Dim DBConStr As String = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
        ' The column order here fixes the reader indexes used below: 0–8 come from NodeSettings,
        ' 9–17 from the device subquery, and 18–26 from AlarmProfiles. Adding or moving a column
        ' shifts every later Item(n). The category names come in through LEFT JOINs, so a missing
        ' category gives NULL rather than dropping the row. The WHERE clause tests NS columns, so
        ' only devices with a matching NodeSettings row of detail 'WSTM' are returned. The inner
        ' JOIN also drops a device whose AlarmProfileID has no profile row.
        Dim DBSelectCmd As String = "SELECT NS.DeviceID,NS.[Description],NS.[SampleRateSec],NS.[Units], NS.[NodeDetail],NS.[NodeConfigDetail],NS.[Precision],NS.[DeviceType],NS.[DeviceDetail], " _
                                     & " DI.Name, DI.Location, DI.ModelNumber, DI.Application, DI.Type, DI.Manufacturer, DI.Size, DI.Pressure, DI.Pressureunit, AP.Name, AP.AlarmEnabled, AP.[ExcursionLimit], AP.InletMinGoodTemp, AP.InletMaxOSTemp, AP.OutletMaxLeakingTemp, AP.OutletMaxGoodTemp, AP.OutletMaxOSTemp,AP.AlarmProfileID " _
                                     & " FROM [dbo].[NodeSettings] NS RIGHT JOIN ( SELECT d.DeviceID, d.Name, d.Location, d.Pressure, d.ModelNumber, d.AlarmProfileID, " _
                                     & " cda.Data as [Application], cdm.Data as [Manufacturer], cds.Data as [Size],cdt.Data as [Type], " _
                                     & " cdpu.Data as [PressureUnit] FROM [dbo].[DeviceInfo] d " _
                                     & " LEFT JOIN CategoryData cda " _
                                     & " ON d.ApplicationID = cda.ID " _
                                     & " LEFT JOIN CategoryData cdm " _
                                     & "	ON d.MfrID = cdm.ID" _
                                     & " LEFT JOIN CategoryData cds " _
                                     & "	ON d.SizeID = cds.ID " _
                                     & " LEFT JOIN [dbo].[CategoryData] cdt" _
                                     & " ON d.TypeID=cdt.ID" _
                                     & " LEFT JOIN CategoryData cdpu" _
                                     & " ON d.PressureUnitID=cdpu.ID" _
                                     & " ) as DI" _
                                     & " on DI.DeviceID=NS.DeviceID " _
                                     & " JOIN AlarmProfiles AP" _
                                     & " on AP.AlarmProfileID=DI.AlarmprofileID " _
                                     & " where(NS.DeviceID = @DeviceID and NS.DeviceDetail='WSTM')"
        Dim DBConn As SqlConnection = Nothing
        ' Stays False until a whole row has been copied, so an exception part-way through the
        ' first row still makes the function return False.
        Dim bDataFound As Boolean = False

        Try
            Dim record As Integer
            DBConn = New SqlConnection(DBConStr)
            DBConn.Open()
            Dim DBSelectReader As SqlDataReader

            Dim DBSelectComm As New SqlCommand(DBSelectCmd, DBConn)
            ' The device ID is passed as a parameter, not joined into the SQL text.
            DBSelectComm.Parameters.AddWithValue("@DeviceID", DeviceID)

            DBSelectReader = DBSelectComm.ExecuteReader()
            ' Counts the rows read so far. Row 0 supplies nearly every field, row 1 supplies only
            ' a second NodeConfigDetail, and any later rows are read but ignored.
            record = 0
            While DBSelectReader.Read()
                If record = 0 Then
                    ' On the first row, NULL in most string columns becomes "" and NULL precision
                    ' becomes -1. Columns 0–3, 19 and 26 are assigned without a NULL test.
                    NodeInfo1.DeviceID = DBSelectReader.Item(0)
                    NodeInfo1.Description = DBSelectReader.Item(1)
                    NodeInfo1.SampleRateSec = DBSelectReader.Item(2)
                    NodeInfo1.Units = DBSelectReader.Item(3)
                    ' Column 19 is AP.AlarmEnabled. It is copied both here and into
                    ' AlarmInfo1.AlarmEnabled below, and column 20 (ExcursionLimit) likewise goes
                    ' to both NodeInfo1 and AlarmInfo1.
                    NodeInfo1.SMSAlarm = DBSelectReader.Item(19)
                    If DBSelectReader.Item(20) Is System.DBNull.Value Then
                        NodeInfo1.ExcursionLimit = ""
                    Else
                        NodeInfo1.ExcursionLimit = DBSelectReader.Item(20)
                    End If

                    If DBSelectReader.Item(4) Is System.DBNull.Value Then
                        NodeInfo1.NodeDetail = ""
                    Else
                        NodeInfo1.NodeDetail = DBSelectReader.Item(4)
                    End If

                    If DBSelectReader.Item(5) Is System.DBNull.Value Then
                        NodeInfo1.NodeConfigDetail = ""
                    Else
                        NodeInfo1.NodeConfigDetail = DBSelectReader.Item(5)
                    End If

                    If DBSelectReader.Item(6) Is System.DBNull.Value Then
                        ' -1 marks a missing precision, so code that reads Precision can tell it
                        ' apart from a real value of 0.
                        NodeInfo1.Precision = -1
                    Else
                        NodeInfo1.Precision = DBSelectReader.Item(6)
                    End If

                    If DBSelectReader.Item(7) Is System.DBNull.Value Then
                        NodeInfo1.DeviceType = ""
                    Else
                        NodeInfo1.DeviceType = DBSelectReader.Item(7)
                    End If

                    If DBSelectReader.Item(8) Is System.DBNull.Value Then
                        NodeInfo1.DeviceDetail = ""
                    Else
                        NodeInfo1.DeviceDetail = DBSelectReader.Item(8)
                    End If

                    If DBSelectReader.Item(9) Is System.DBNull.Value Then
                        DeviceInfo1.Name = ""
                    Else
                        DeviceInfo1.Name = DBSelectReader.Item(9)
                    End If

                    If DBSelectReader.Item(10) Is System.DBNull.Value Then
                        DeviceInfo1.Location = ""
                    Else
                        DeviceInfo1.Location = DBSelectReader.Item(10)
                    End If

                    If DBSelectReader.Item(11) Is System.DBNull.Value Then
                        DeviceInfo1.ModelNumber = ""
                    Else
                        DeviceInfo1.ModelNumber = DBSelectReader.Item(11)
                    End If

                    If DBSelectReader.Item(12) Is System.DBNull.Value Then
                        DeviceInfo1.Application = ""
                    Else
                        DeviceInfo1.Application = DBSelectReader.Item(12)
                    End If

                    If DBSelectReader.Item(13) Is System.DBNull.Value Then
                        DeviceInfo1.Type = ""
                    Else
                        DeviceInfo1.Type = DBSelectReader.Item(13)
                    End If

                    If DBSelectReader.Item(14) Is System.DBNull.Value Then
                        DeviceInfo1.Mfr = ""
                    Else
                        DeviceInfo1.Mfr = DBSelectReader.Item(14)
                    End If

                    If DBSelectReader.Item(15) Is System.DBNull.Value Then
                        DeviceInfo1.Size = ""
                    Else
                        DeviceInfo1.Size = DBSelectReader.Item(15)
                    End If

                    If DBSelectReader.Item(16) Is System.DBNull.Value Then
                        DeviceInfo1.Pressure = ""
                    Else
                        DeviceInfo1.Pressure = DBSelectReader.Item(16)
                    End If

                    If DBSelectReader.Item(17) Is System.DBNull.Value Then
                        DeviceInfo1.PressureUnit = ""
                    Else
                        DeviceInfo1.PressureUnit = DBSelectReader.Item(17)
                    End If

                    If DBSelectReader.Item(18) Is System.DBNull.Value Then
                        AlarmInfo1.Name = ""
                    Else
                        AlarmInfo1.Name = DBSelectReader.Item(18)
                    End If

                    If DBSelectReader.Item(19) Is System.DBNull.Value Then
                        AlarmInfo1.AlarmEnabled = ""
                    Else
                        AlarmInfo1.AlarmEnabled = DBSelectReader.Item(19)
                    End If

                    If DBSelectReader.Item(20) Is System.DBNull.Value Then
                        AlarmInfo1.ExcursionLimit = ""
                    Else
                        AlarmInfo1.ExcursionLimit = DBSelectReader.Item(20)
                    End If

                    If DBSelectReader.Item(21) Is System.DBNull.Value Then
                        AlarmInfo1.InletMinGoodTemp = ""
                    Else
                        AlarmInfo1.InletMinGoodTemp = DBSelectReader.Item(21)
                    End If

                    If DBSelectReader.Item(22) Is System.DBNull.Value Then
                        AlarmInfo1.InletMaxOSTemp = ""
                    Else
                        AlarmInfo1.InletMaxOSTemp = DBSelectReader.Item(22)
                    End If

                    If DBSelectReader.Item(23) Is System.DBNull.Value Then
                        AlarmInfo1.OutletMaxLeakingTemp = ""
                    Else
                        AlarmInfo1.OutletMaxLeakingTemp = DBSelectReader.Item(23)
                    End If

                    If DBSelectReader.Item(24) Is System.DBNull.Value Then
                        AlarmInfo1.OutletMaxGoodTemp = ""
                    Else
                        AlarmInfo1.OutletMaxGoodTemp = DBSelectReader.Item(24)
                    End If

                    If DBSelectReader.Item(25) Is System.DBNull.Value Then
                        AlarmInfo1.OutletMaxOSTemp = ""
                    Else
                        AlarmInfo1.OutletMaxOSTemp = DBSelectReader.Item(25)
                    End If

                    ' The profile ID is read without a NULL test. The inner JOIN on AlarmProfileID
                    ' means a returned row always has a matching profile.
                    AlarmInfo1.AlarmProfileID = DBSelectReader.Item(26)
                End If

                ' A second row for the same device contributes only its NodeConfigDetail column,
                ' stored as NodeConfigDetail1 ("" when NULL).
                If record = 1 Then
                    If DBSelectReader.Item(5) Is System.DBNull.Value Then
                        NodeInfo1.NodeConfigDetail1 = ""
                    Else
                        NodeInfo1.NodeConfigDetail1 = DBSelectReader.Item(5)
                    End If
                End If

                bDataFound = True
                record = record + 1
            End While
            DBConn.Close()
        Catch ex As Exception
            ' After an error the page shows the generic message, and the return value reflects
            ' whether any full row was read before the failure.
            DBConn.Close()
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try

        Return bDataFound
    End Function

    Protected Sub WSTMAlarmProfile_DropDownList_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles WSTMAlarmProfile_DropDownList.SelectedIndexChanged
        Dim ProfileID As Integer
        ' The list item values are profile IDs, so the selected value is converted to an integer
        ' and the controls are reloaded from the database.
        ProfileID = CInt(WSTMAlarmProfile_DropDownList.SelectedValue)
        UpdateWSTMAlarmProfileControls(ProfileID)

    End Sub

    ''' <summary>
    ''' Shows one AlarmProfiles row in the edit controls. Temperatures are written in Celsius first,
    ''' then overwritten with Fahrenheit values if the unit list selects F or °F. Example: a stored
    ''' 100 becomes 100 × 1.8 + 32 = 212.
    ''' </summary>
    Private Sub UpdateWSTMAlarmProfileControls(ByVal AlarmProfileID As Integer)
        Dim DBConStr As String = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
        Dim DBSelectCmd As String = "Select AlarmProfileID, Name, AlarmEnabled,ExcursionLimit, InletMinGoodTemp,InletMaxOSTemp, OutletMaxLeakingTemp, OutletMAxGoodTemp, OutletMaxOSTemp from dbo.AlarmProfiles where AlarmProfileID=@AlarmProfileID"
        Dim OldInletMinGoodTempF, OldInletMaxOSTempF, OldOutletMaxLeakingTempF, OldOutletMaxGoodTempF, OldOutletMaxOSTempF As Double
        Dim DBConn As SqlConnection = Nothing
        Try
            DBConn = New SqlConnection(DBConStr)
            DBConn.Open()
            Dim DBSelectComm As New SqlCommand(DBSelectCmd, DBConn)
            DBSelectComm.Parameters.AddWithValue("@AlarmProfileID", AlarmProfileID)
            Dim DBSelectReader As SqlDataReader
            DBSelectReader = DBSelectComm.ExecuteReader()
            ' These hold the raw stored temperatures for the unit conversion. If no row matches,
            ' they stay 0.0. In Celsius mode the text boxes then keep their earlier contents, but
            ' in Fahrenheit mode all five are set to 32.
            OldInletMinGoodTempF = 0.0
            OldInletMaxOSTempF = 0.0
            OldOutletMaxLeakingTempF = 0.0
            OldOutletMaxGoodTempF = 0.0
            OldOutletMaxOSTempF = 0.0

            ' The ID is the primary filter, so normally one row is read. If there were several,
            ' the last one would win.
            While DBSelectReader.Read()
                WSTMProfileName_TextBox.Text = DBSelectReader.Item(1)
                WSTMEnableAlarm_CheckBox1.Checked = DBSelectReader.Item(2)
                WSTMExcursionLimit_DropDownList.Text = DBSelectReader.Item(3)
                WSTMInletMinGoodTemp_TextBox.Text = DBSelectReader.Item(4)
                WSTMInletMaxOOSTemp_TextBox.Text = DBSelectReader.Item(5)
                WSTMOutletMaxLeakingTemp_TextBox.Text = DBSelectReader.Item(6)
                WSTMOutletMaxGoodTemp_TextBox.Text = DBSelectReader.Item(7)
                WSTMOutletMaxOOSTemp_TextBox.Text = DBSelectReader.Item(8)

                ' The numeric values are kept apart from the text boxes so the conversion below
                ' starts from the stored numbers, not from text.
                OldInletMinGoodTempF = DBSelectReader.Item(4)
                OldInletMaxOSTempF = DBSelectReader.Item(5)
                OldOutletMaxLeakingTempF = DBSelectReader.Item(6)
                OldOutletMaxGoodTempF = DBSelectReader.Item(7)
                OldOutletMaxOSTempF = DBSelectReader.Item(8)
            End While
            ' Both "F" and "°F" count as Fahrenheit, matching the test in ValidateWSTMdata. Only
            ' the °F captions are set here, so switching back to Celsius relies on the labels'
            ' default text.
            If WSTMUnit_DropDownList.SelectedValue = "F" Or WSTMUnit_DropDownList.SelectedValue = "°F" Then
                WSTMInletMinGoodTemp_TextBox.Text = (OldInletMinGoodTempF * 1.8) + 32.0
                WSTMInletMaxOOSTemp_TextBox.Text = (OldInletMaxOSTempF * 1.8) + 32.0
                WSTMOutletMaxLeakingTemp_TextBox.Text = (OldOutletMaxLeakingTempF * 1.8) + 32.0
                WSTMOutletMaxGoodTemp_TextBox.Text = (OldOutletMaxGoodTempF * 1.8) + 32.0
                WSTMOutletMaxOOSTemp_TextBox.Text = (OldOutletMaxOSTempF * 1.8) + 32.0

                'Switch to degF limits
                Label56.Text = "Inlet Temperature Limits (°F)"
                Label57.Text = "Outlet Temperature Limits (°F)"
            End If
            ' The reader is not closed separately. Closing the connection ends the command before
            ' the method returns.
            DBConn.Close()
        Catch ex As Exception
            DBConn.Close()
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try

    End Sub

    Protected Sub WSTMAlarmProfileNew_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles WSTMAlarmProfileNew_Button.Click
        WSTMProfileName_TextBox.Text = "New Alarm Profile"
        ' The flag marks that the name and limits now on screen belong to a profile not yet stored
        ' in the database. The new item and its ID exist only in the drop-down list.
        WSTMNewAlarmProfile = True

        ' The new item's value is one more than the highest value in the list, not from the
        ' database. With values 1, 2 and 5 the new profile gets value "6".
        Dim newID As Integer = 0
        ' An empty list leaves newID at 0, so the first new profile gets value "1". Every item
        ' value must be an integer, or CInt throws.
        For Each item As ListItem In WSTMAlarmProfile_DropDownList.Items
            newID = Math.Max(newID, CInt(item.Value))
        Next
        Dim newItem As New ListItem(WSTMProfileName_TextBox.Text, (newID + 1).ToString)

        WSTMAlarmProfile_DropDownList.Items.Add(newItem)
        WSTMAlarmProfile_DropDownList.SelectedValue = newItem.Value

        ' Creating a profile always opens the limit panels. When the inlet panel was hidden, the
        ' layout is moved to its expanded positions, the same 650px/394px that the Edit button
        ' uses.
        If InletTempLimits_Panel.Visible = False Then
            InletTempLimits_Panel.Visible = True
            OnePointCal_Panel.Style.Item("top") = "650px"
            TrapAlarmProfile_Panel.Style.Item("height") = "394px"
        End If

        If OutletTempLimits_Panel.Visible = False Then
            OutletTempLimits_Panel.Visible = True
        End If
    End Sub

    Protected Sub WSTMAlarmProfileEdit_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles WSTMAlarmProfileEdit_Button.Click
        ' Each panel's visibility is flipped on its own, so the two panels stay in step only if
        ' they started in the same state.
        If InletTempLimits_Panel.Visible = True Then
            InletTempLimits_Panel.Visible = False
        Else
            InletTempLimits_Panel.Visible = True
        End If

        If OutletTempLimits_Panel.Visible = True Then
            OutletTempLimits_Panel.Visible = False
        Else
            OutletTempLimits_Panel.Visible = True
        End If

        ' The layout follows the inlet panel alone: visible gives top 650px and height 394px,
        ' hidden gives top 450px and height 160px.
        If InletTempLimits_Panel.Visible = True Then
            OnePointCal_Panel.Style.Item("top") = "650px"
            TrapAlarmProfile_Panel.Style.Item("height") = "394px"
        Else
            OnePointCal_Panel.Style.Item("top") = "450px"
            TrapAlarmProfile_Panel.Style.Item("height") = "160px"
        End If
    End Sub

    Protected Sub WSTMAlarmProfileDelete_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles WSTMAlarmProfileDelete_Button.Click
        Dim DBConStr As String = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
        Dim DBCmd As String
        Dim DeviceID As Integer
        Dim ProfileID As Integer

        ' The node ID box is parsed only to build a command parameter. A non-numeric entry stops
        ' the delete before any database work.
        If Not Integer.TryParse(WSTMDeviceID_TextBox.Text, DeviceID) Then
            ErrorDisplay_Label.Text = "The Node ID must be a numeric value between 1 and 255."
            Exit Sub
        End If
        ProfileID = CInt(WSTMAlarmProfile_DropDownList.SelectedValue)
        ' Profile 1 is the default that devices fall back to, so removing it would leave the
        ' reassignment below with no target.
        If ProfileID = 1 Then
            'default alarm profile cannot be deleted!
            ErrorDisplay_Label.Text = "Default Profile cannot be deleted."
            Exit Sub
        Else
            ' Both statements run in one batch, with the reassignment first so devices are
            ' moved to the default before their profile row is removed. Every DeviceInfo row
            ' using the profile is reassigned.
            DBCmd = " update DeviceInfo set AlarmProfileID = 1 where AlarmProfileID = @ProfileID" &
                    " delete AlarmProfiles where AlarmProfileID = @ProfileID"
        End If

        Dim DBConn As SqlConnection = Nothing
        Dim bSuccess As Boolean = True
        ' No rows are expected back from the batch. Success is judged only by the absence of an
        ' exception.
        Try
            DBConn = New SqlConnection(DBConStr)
            DBConn.Open()
            Dim DBSelectComm As New SqlCommand(DBCmd, DBConn)
            DBSelectComm.Parameters.AddWithValue("@DeviceID", DeviceID)
            DBSelectComm.Parameters.AddWithValue("@ProfileID", ProfileID)
            Dim DBSelectReader As SqlDataReader = DBSelectComm.ExecuteScalar()
            DBConn.Close()
        Catch ex As Exception
            ' On failure the drop-down is left unchanged, so the profile still appears in the
            ' list.
            bSuccess = False
            DBConn.Close()
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
        ' This runs only when the delete succeeded. The list must contain an item with value
        ' 1, and the deleted profile's item is removed from the list here.
        If bSuccess Then
            WSTMAlarmProfile_DropDownList.Items.Remove(WSTMAlarmProfile_DropDownList.Items.FindByValue(ProfileID.ToString))
            WSTMAlarmProfile_DropDownList.SelectedValue = 1
            ' Reloading from profile 1 replaces the deleted profile's values with the default's in
            ' the edit controls.
            UpdateWSTMAlarmProfileControls(CInt(WSTMAlarmProfile_DropDownList.SelectedValue))
        End If

    End Sub

    Protected Sub Close_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Close_Button.Click
        ' Writes a script into the response that asks the browser to close the current window when
        ' the page loads.
        Response.Write("<script language='javascript'> { window.close();}</script>")
    End Sub

    ''' <summary>
    ''' Checks the WSTM form fields in a fixed order and stops at the first failure, putting its
    ''' message in ErrorDisplay_Label and returning False. Returns True only when every node, rate,
    ''' pressure, temperature range and temperature ordering check passes.
    ''' </summary>
    Private Function ValidateWSTMdata() As Boolean
        ' The node ID must be numeric, at least 1 and at most 255. The first test rejects empty or
        ' non-numeric text before the later tests convert it.
        If WSTMDeviceID_TextBox.Text = "" Or Not IsNumeric(WSTMDeviceID_TextBox.Text) Then
            ErrorDisplay_Label.Text = "The Node ID must be a numeric value between 1 and 255."
            Return (False)
        ElseIf WSTMDeviceID_TextBox.Text <> "" And Integer.Parse(WSTMDeviceID_TextBox.Text) < 1 Then
            ErrorDisplay_Label.Text = "The Node ID must be a numeric value between 1 and 255."
            Return (False)
        ElseIf WSTMDeviceID_TextBox.Text < 0 Or WSTMDeviceID_TextBox.Text > 255 Then
            ErrorDisplay_Label.Text = "The Node ID must be a numeric value between 1 and 255."
            Return (False)
        ElseIf WSTMName_TextBox.Text = "" Then
            ErrorDisplay_Label.Text = "Please enter the node name."
            Return (False)
        ElseIf Not IsNumeric(WSTMUpdateRate_TextBox.Text) OrElse WSTMUpdateRate_TextBox.Text < 1 OrElse WSTMUpdateRate_TextBox.Text > 65535 Then
            ErrorDisplay_Label.Text = "The sample rate must be a numeric value between 1 and 65535."
            Return (False)
        ElseIf Not IsNumeric(WSTMPressure_TextBox.Text) OrElse WSTMPressure_TextBox.Text < 0 Then
            ErrorDisplay_Label.Text = "The pressure must be a positive, numeric value."
            Return (False)
        ElseIf Not IsNumeric(WSTMInletMinGoodTemp_TextBox.Text) Or Not IsNumeric(WSTMInletMaxOOSTemp_TextBox.Text) Or Not IsNumeric(WSTMOutletMaxGoodTemp_TextBox.Text) Or Not IsNumeric(WSTMOutletMaxLeakingTemp_TextBox.Text) Or Not IsNumeric(WSTMOutletMaxOOSTemp_TextBox.Text) Then
            ErrorDisplay_Label.Text = "Alarm temperatures must be numeric values."
            Return (False)
        End If

        ' The limits depend on the chosen unit. The Fahrenheit bounds are the Celsius bounds
        ' converted: -199.93 × 1.8 + 32 = -327.874 and 1371.44 × 1.8 + 32 = 2500.592. Val reads
        ' only the leading numeric part of each text box, so all five fields are tested against
        ' the same pair of bounds.
        If WSTMUnit_DropDownList.SelectedValue = "F" Or WSTMUnit_DropDownList.SelectedValue = "°F" Then
            If Val(WSTMInletMinGoodTemp_TextBox.Text) > 2500.592 Or Val(WSTMInletMinGoodTemp_TextBox.Text) < -327.874 Or Val(WSTMInletMaxOOSTemp_TextBox.Text) > 2500.592 Or Val(WSTMInletMaxOOSTemp_TextBox.Text) < -327.874 Or Val(WSTMOutletMaxGoodTemp_TextBox.Text) > 2500.592 Or Val(WSTMOutletMaxGoodTemp_TextBox.Text) < -327.874 Or Val(WSTMOutletMaxLeakingTemp_TextBox.Text) > 2500.592 Or Val(WSTMOutletMaxLeakingTemp_TextBox.Text) < -327.874 Or Val(WSTMOutletMaxOOSTemp_TextBox.Text) > 2500.592 Or Val(WSTMOutletMaxOOSTemp_TextBox.Text) < -327.874 Then
                ErrorDisplay_Label.Text = "Alarm temperatures must be numeric values between " & -327.874 & " °F and " & 2500.592 & " °F"
                Return (False)
            End If
        ElseIf Val(WSTMInletMinGoodTemp_TextBox.Text) > 1371.44 Or Val(WSTMInletMinGoodTemp_TextBox.Text) < -199.93 Or Val(WSTMInletMaxOOSTemp_TextBox.Text) > 1371.44 Or Val(WSTMInletMaxOOSTemp_TextBox.Text) < -199.93 Or Val(WSTMOutletMaxGoodTemp_TextBox.Text) > 1371.44 Or Val(WSTMOutletMaxGoodTemp_TextBox.Text) < -199.93 Or Val(WSTMOutletMaxLeakingTemp_TextBox.Text) > 1371.44 Or Val(WSTMOutletMaxLeakingTemp_TextBox.Text) < -199.93 Or Val(WSTMOutletMaxOOSTemp_TextBox.Text) > 1371.44 Or Val(WSTMOutletMaxOOSTemp_TextBox.Text) < -199.93 Then
            ErrorDisplay_Label.Text = "Alarm temperatures must be numeric values between -199.93 °C and 1371.44 °C"
            Return (False)
        End If


        ' All comparisons are strict, so equal values pass. Inlet Min Good must be at least Inlet
        ' Max OOS, and the outlet values must run OOS ≤ Good ≤ Leaking. For example, OOS 50, Good
        ' 80 and Leaking 120 pass. Good 40 with OOS 50 fails the third branch. Good 130 with
        ' Leaking 120 is caught first by the second branch, so it gets the Leaking message.
        If Val(WSTMInletMinGoodTemp_TextBox.Text) < Val(WSTMInletMaxOOSTemp_TextBox.Text) Then
            ErrorDisplay_Label.Text = "The Inlet ‘Min Good Temp’ value must be greater than the Inlet ‘Max Out of Service Temp’ value."
            Return (False)
        ElseIf Val(WSTMOutletMaxLeakingTemp_TextBox.Text) < Val(WSTMOutletMaxOOSTemp_TextBox.Text) Or Val(WSTMOutletMaxLeakingTemp_TextBox.Text) < Val(WSTMOutletMaxGoodTemp_TextBox.Text) Then
            ErrorDisplay_Label.Text = "The Outlet ‘Max Leaking Temp’ value must be greater than the Outlet ‘Max Good Temp’ and ‘Max Out of Service’ value."
            Return (False)
        ElseIf Val(WSTMOutletMaxGoodTemp_TextBox.Text) > Val(WSTMOutletMaxLeakingTemp_TextBox.Text) Or Val(WSTMOutletMaxGoodTemp_TextBox.Text) < Val(WSTMOutletMaxOOSTemp_TextBox.Text) Then
            ErrorDisplay_Label.Text = "The Outlet ‘Max Good Temp’ value must be greater than the Outlet ‘Max Out of Service’ value and less than the ‘Max Leaking Temp’ value."
            Return (False)
        Else
            ' Reached only when none of the range or ordering checks above has returned False.
            Return (True)
        End If
    End Function
End Class
