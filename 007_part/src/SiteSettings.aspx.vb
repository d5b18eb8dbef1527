' Backs a settings page that keeps the text-message recipient list in a database table, and site
' and mail-server details split between a database row and a machine-wide registry key. It also
' stores steam-trap preferences: visible reading columns in a cookie, cost of steam in the
' registry, and category lists in the database. Page_Load fills every control once, on the first
' request. The button handlers write their changes and then refresh only the control they affect.
' Database and registry failures are caught inside each method, and the user sees a generic
' message in ErrorDisplay_Label.
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Web

Partial Class SiteSettings
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Shared by every handler for trace logging and for the device list. Some Catch blocks declare
    ''' a local variable with the same name, which hides this field inside that block.
    ''' </summary>
    Private globalObject As New CGlobal
    ''' <summary>
    ''' Read when the page instance is created, so each request uses the connection string in the
    ''' configuration at that moment; GetData, GetSiteDetail and the recipient handlers all open
    ''' their connections with it.
    ''' </summary>
    Dim ConnectionString As String = System.Configuration.ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
    ''' <summary>
    ''' Passed as the last argument of the trace Log calls so entries can be traced to this page.
    ''' </summary>
    Dim ModuleName As String = "SiteSettings.aspx"


    ''' <summary>
    ''' Adds a recipient or updates an existing one, keyed by its description, and then rebinds the
    ''' grid so the change shows straight away.
    ''' </summary>
    Protected Sub AddButton_Click(sender As Object, e As EventArgs) Handles AddButton.Click
        globalObject.Log("Enter AddButton_Click()", "TALVITRAWebApp", ModuleName)
        Dim Name As String = "" ' Read From the form
        ' An empty email ends the handler before any database work, so no row is written and the
        ' exit trace entry is not logged.
        If Email_TextBox.Text = "" Then
            Exit Sub
        End If
        ' A blank name falls back to the fixed text "Recipient Name", the same default
        ' Delete_Button_Click uses, so a recipient saved without a name can be deleted again with
        ' the name box left blank.
        If Name_TextBox.Text = "" Then
            Name = "Recipient Name"
        Else
            Name = Name_TextBox.Text
        End If
        Try

            ' A single batch upsert: if a row with this description exists its email is replaced,
            ' otherwise a new row is inserted. Description acts as the key, so entering an
            ' existing name overwrites that recipient's email instead of adding a duplicate.
            Dim command As String = "IF EXISTS (SELECT Description from dbo.SMSRecipients where Description=@Name)  BEGIN  UPDATE dbo.SMSRecipients SET  Description =@Name,Email =@Email WHERE Description =@Name End  Else  INSERT INTO dbo.SMSRecipients (Description, Email) VALUES(@Name,@Email)"
            Using connection As New SqlConnection(ConnectionString)
                connection.Open()
                'insert the data
                Dim cmd As New SqlCommand(command, connection)
                cmd.Parameters.AddWithValue("@Name", Name)
                cmd.Parameters.AddWithValue("@Email", Email_TextBox.Text)
                ' The statement returns no result set; ExecuteScalar is used only to run it, and
                ' its return value is ignored.
                Dim result = cmd.ExecuteScalar()
                connection.Close()
            End Using

            ' The grid is rebound only after the Using block has closed the connection. An
            ' exception in the write skips the rebind, so the grid keeps showing the old data.
            GetData()
            globalObject.Log("Email " + Email_TextBox.Text + " added successfully.", "SiteSettings_Trace", "")
        Catch ex As Exception
            ' Errors here go to the Windows event log through a new CGlobal instance, whereas
            ' Update_Button_Click sends its errors to the trace log.
            Dim globalObject As New CGlobal
            globalObject.WriteToEventLog(ex.Message, EventLogEntryType.Error)
            ErrorDisplay_Label.Text = "Please Verify the input and try again."

        End Try
        globalObject.Log("Exit AddButton_Click()", "TALVITRAWebApp", ModuleName)

    End Sub
    ''' <summary>
    ''' Reloads every recipient (email, description and index) into a DataTable and binds it to the
    ''' grid. Page_Load calls it on the first request, and the add and delete handlers call it after
    ''' they change the table.
    ''' </summary>
    Private Sub GetData()
        Dim selectSQL As String = "SELECT Email, Description,[index] FROM [dbo].[SMSRecipients]"
        Try
            Using connection As New SqlConnection(ConnectionString)
                connection.Open()
                Dim cmd As New SqlCommand(selectSQL, connection)
                Dim dr As SqlDataReader = cmd.ExecuteReader()
                Dim Datat As New System.Data.DataTable()
                ' DataTable.Load reads the whole reader, so the reader can be closed before the
                ' grid is bound.
                Datat.Load(dr)
                dr.Close()

                Me.GridGroupingControl_SiteSettings.DataSource = Datat
                Me.GridGroupingControl_SiteSettings.DataBind()
                connection.Close()
            End Using
            selectSQL = String.Empty
        Catch ex As Exception
            Dim globalObject As New CGlobal
            globalObject.WriteToEventLog(ex.Message, EventLogEntryType.Error)
            ErrorDisplay_Label.Text = "Please Verify the input and try again."

        End Try
    End Sub


    ''' <summary>
    ''' Runs before any button handler on a postback. Controls are filled only on the first request;
    ''' after that, view state keeps their values between postbacks.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        Response.Cache.SetCacheability(HttpCacheability.NoCache)
        ' Response.Redirect with a single argument ends the response, so the rest of this method
        ' does not run for anonymous users.
        If User.Identity.IsAuthenticated = False Then
            Response.Redirect("login.aspx?ReturnUrl=" + Request.Url.ToString())
        End If
        ' UpdateArchiveData rebuilds the history menu and the archive label on the first request
        ' only, before the site details are loaded.
        If IsPostBack = False Then
            UpdateArchiveData()
        End If

        Dim DeviceList As String = ""
        If Not IsPostBack Then
            GetSiteDetail()
            Panel3.Visible = True
            GetData()
            ' GetSiteDetail must run first, because the checkbox is set from the SMTP server text
            ' it loads. A blank server value means the page treats local SMTP as turned off.
            If (SMTPServer_TextBox.Text <> "") Then
                chLocalSMTPServer.Checked = True
            Else
                chLocalSMTPServer.Checked = False
            End If
            ' Mirrors chLocalSMTPServer_CheckedChanged. With the box unchecked, the SMTP fields
            ' are disabled and blanked, so a later Update_Button_Click saves them empty.
            If chLocalSMTPServer.Checked = False Then
                SMTPPort_TextBox.Enabled = False
                SMTPPort_TextBox.Text = ""
                SMTPServer_TextBox.Enabled = False
                SMTPServer_TextBox.Text = ""
                Domain_TextBox.Enabled = False
                Domain_TextBox.Text = ""
                Password_TextBox.Enabled = False
                Password_TextBox.Text = " "
                UserID_TextBox.Enabled = False
                UserID_TextBox.Text = " "

            Else
                SMTPPort_TextBox.Enabled = True
                SMTPServer_TextBox.Enabled = True
                Domain_TextBox.Enabled = True
                Password_TextBox.Enabled = True
                UserID_TextBox.Enabled = True
            End If

            'start Site config tab settings
            DeviceList = globalObject.GetDeviceList()
            'display WSTM tab if the device list exists
            If DeviceList.Contains("WSTM") Then

                ' Tab index 2 is shown when the device list has a WSTM entry, and index 1
                ' otherwise, so the steam-trap tab is only opened when it is visible.
                TabPanel_WSTM.Visible = True
                Me.Tabs.ActiveTabIndex = 2
            Else
                TabPanel_WSTM.Visible = False
                Me.Tabs.ActiveTabIndex = 1
            End If
            'update WSTM categories
            UpdateWSTMCategories()

            ' Display/hide Wstm columns
            UpdateWSTMColumnCheckList()

            'display message to confirm delete action
            WSTMRemove_Button.Attributes.Add("onclick", "javascript:return confirm('Are you sure, you want to remove the Category?')")

            'open the log data page in a new window
            Button1.Attributes.Add("onclick", "javascript:window.open('logdata.aspx?SITESETTINGS'); return false;")
        End If

        ' Page_Load runs before the control event handlers, so clearing the label here removes the
        ' last response's message while still keeping any error the current handler sets.
        If IsPostBack Then
            ErrorDisplay_Label.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Sets both Cancel and Handled so that a grid row edit never reaches the data source.
    ''' Recipients are changed only through the add and delete buttons.
    ''' </summary>
    Protected Sub RowEditUpdate(ByVal sender As Object, ByVal e As Syncfusion.Web.UI.WebControls.Grid.Grouping.GridDataSourceControlRowUpdateEventArgs)
        'Cancel the edit
        e.Cancel = True
        e.Handled = True
    End Sub

    Private Sub RowDeleting(ByVal sender As Object, ByVal e As Syncfusion.Web.UI.WebControls.Grid.Grouping.GridDataSourceControlRowDeleteEventArgs)
    End Sub


    ''' <summary>
    ''' Fills the SMTP and site fields from the site settings table, then reads the site ID, proxy
    ''' and cost of steam from the registry. A NULL column leaves its text box unchanged, and if the
    ''' table has several rows the last row read wins.
    ''' </summary>
    Private Sub GetSiteDetail()
        Dim queryString As String = "SELECT SiteName, SMTPserver, SMTPPort, SMTPUserID, SMTPUserPwd, SMTPDomain, Modem_Phonenum FROM [dbo].[SiteSettings]"
        Try

            Dim PhoneNumber As String = ""
            Using connection As New SqlConnection(ConnectionString)
                connection.Open()
                'get common SiteSetting values from SiteSettings table
                Dim command As New SqlCommand(queryString, connection)
                Dim reader As SqlDataReader = command.ExecuteReader()
                Dim fl As Boolean = False
                ' The modem phone number is read into a local variable only; no control on this
                ' page shows it.
                Do While reader.Read()
                    If reader(0) IsNot DBNull.Value Then
                        SiteName_TextBox.Text = reader(0)
                    End If
                    If reader(1) IsNot DBNull.Value Then
                        SMTPServer_TextBox.Text = reader(1)
                    End If
                    If reader(2) IsNot DBNull.Value Then
                        SMTPPort_TextBox.Text = reader(2)
                    End If
                    If reader(3) IsNot DBNull.Value Then
                        UserID_TextBox.Text = reader(3)
                    End If

                    If reader(4) IsNot DBNull.Value Then
                        Password_TextBox.Text = reader(4)
                    End If
                    If reader(5) IsNot DBNull.Value Then
                        Domain_TextBox.Text = reader(5)
                    End If
                    If reader(6) IsNot DBNull.Value Then
                        PhoneNumber = reader(6)
                    End If

                Loop
                connection.Close()
            End Using
            Dim DmrRegKey As Microsoft.Win32.RegistryKey
            ' The key is opened read-only. If it does not exist, OpenSubKey returns Nothing and
            ' the first GetValue throws, which lands in the Catch with the generic message. A
            ' missing value returns Nothing, and Nothing compares equal to "" here, so that field
            ' is skipped.
            DmrRegKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Cypress", False)

            'get Site ID
            If DmrRegKey.GetValue("SiteID") <> "" Then
                SiteID_Label.Text = "Site ID - " & DmrRegKey.GetValue("SiteID")
            End If
            'get Proxy server

            If DmrRegKey.GetValue("ProxyString") <> "" Then
                ProxyServer_TextBox.Text = DmrRegKey.GetValue("ProxyString")
            End If

            'get WSTM_cost_of_steam
            If DmrRegKey.GetValue("WSTM_Cost_Of_Steam") <> "" Then
                ' The stored value has the form "<amount> <unit>", as written by
                ' UpdateWSTMReadings_Button_Click. For example, "20 Kg" splits into "20" and "Kg",
                ' which gives a text box value of 20 and the kilogram entry at index 1.
                Dim values = DmrRegKey.GetValue("WSTM_Cost_Of_Steam").ToString().Split(New Char() {" "c})
                ' A value without a space, for example "20", yields one element, and the amount
                ' falls back to 15. A value stored from an empty box, " lbs", splits into "" and
                ' "lbs" and also shows 15, with the unit at index 0.
                If values.Length > 1 Then
                    If values(0) <> "" Then
                        WSTMCostOfSteam_TextBox.Text = values(0)
                    Else
                        WSTMCostOfSteam_TextBox.Text = "15"
                    End If
                    ' The check is case-insensitive and matches any unit containing "kg", so the
                    ' "Kg" this page writes selects index 1. Every other unit selects index 0.
                    If values(1).ToLower().Contains("kg") Then
                        CostOfSteamUnit_DropDownList.SelectedIndex = 1
                    Else
                        CostOfSteamUnit_DropDownList.SelectedIndex = 0
                    End If
                Else
                    WSTMCostOfSteam_TextBox.Text = "15"
                End If

            End If

            DmrRegKey.Close()
        Catch ex As Exception
            Dim globalObject As New CGlobal
            globalObject.WriteToEventLog(ex.Message, EventLogEntryType.Error)
            ErrorDisplay_Label.Text = "Please Verify the input and try again."
        End Try
        globalObject.Log("Exit GetSiteDetail()", "TALVITRAWebApp", ModuleName)
    End Sub

    ''' <summary>
    ''' Saves the SMTP and site-name fields to the database and the proxy string to the registry.
    ''' The modem phone number and the site ID are not written here.
    ''' </summary>
    Protected Sub Update_Button_Click(sender As Object, e As EventArgs) Handles Update_Button.Click


        Dim command As String = ""
        Dim Newname As String = SiteName_TextBox.Text

        Try
            Using connection As New SqlConnection(ConnectionString)
                connection.Open()

                ' The UPDATE has no WHERE clause, so every row in the settings table receives the
                ' same values. The port is bound from the text box as a string.
                command = "Update [dbo].[SiteSettings] Set SiteName=@SiteName, SMTPServer=@SMTPServer, SMTPPort=@SMTPPort, SMTPUserID=@SMTPUserID, SMTPUserPwd=@SMTPUserPwd, SMTPDomain=@SMTPDomain"

                Dim cmd As New SqlCommand(command, connection)
                cmd.Parameters.AddWithValue("@SiteName", Newname)
                cmd.Parameters.AddWithValue("@SMTPServer", SMTPServer_TextBox.Text)
                cmd.Parameters.AddWithValue("@SMTPPort", SMTPPort_TextBox.Text)
                cmd.Parameters.AddWithValue("@SMTPUserID", UserID_TextBox.Text)
                cmd.Parameters.AddWithValue("@SMTPUserPwd", Password_TextBox.Text)
                cmd.Parameters.AddWithValue("@SMTPDomain", Domain_TextBox.Text)
                Dim result = cmd.ExecuteScalar()
                connection.Close()
            End Using

            Dim Reg_Key As Microsoft.Win32.RegistryKey
            ' The key is opened writable for SetValue. If the database update above throws, the
            ' proxy is not saved either, because both steps share one Try block.
            Reg_Key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Cypress", True)

            'get Proxy server
            Dim DetailString As String
            DetailString = ProxyServer_TextBox.Text
            Reg_Key.SetValue("ProxyString", DetailString, Microsoft.Win32.RegistryValueKind.String)

            Reg_Key.Close()
            globalObject.Log("SiteName " + SiteName_TextBox.Text + " added successfully.", "SiteSettings_Trace", "")
        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)

            ErrorDisplay_Label.Text = "Please Verify the input and try again."
        End Try
        globalObject.Log("Exit Update_Button_Click()", "TALVITRAWebApp", ModuleName)
    End Sub

    ''' <summary>
    ''' Switches the SMTP fields on or off to match the checkbox. Unchecking also blanks them, so
    ''' the next Update_Button_Click stores empty values, and the next first load then leaves the
    ''' box unchecked.
    ''' </summary>
    Protected Sub chLocalSMTPServer_CheckedChanged(sender As Object, e As EventArgs) Handles chLocalSMTPServer.CheckedChanged
        If chLocalSMTPServer.Checked = False Then
            SMTPPort_TextBox.Enabled = False
            SMTPServer_TextBox.Text = ""
            SMTPServer_TextBox.Enabled = False
            SMTPPort_TextBox.Text = ""
            Domain_TextBox.Enabled = False
            Domain_TextBox.Text = ""
            Password_TextBox.Enabled = False
            Password_TextBox.Text = ""
            UserID_TextBox.Enabled = False
            UserID_TextBox.Text = ""


        Else
            SMTPPort_TextBox.Enabled = True


            SMTPServer_TextBox.Enabled = True
            Domain_TextBox.Enabled = True
            Password_TextBox.Enabled = True
            UserID_TextBox.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Saves the reading-column choices to the WSTM_Columns cookie, then validates the cost of
    ''' steam and stores it with its unit in the registry.
    ''' </summary>
    Protected Sub UpdateWSTMReadings_Button_Click(sender As Object, e As EventArgs) Handles UpdateWSTMReadings_Button.Click
        Dim postback As Boolean = False
        Dim Item As Object
        Dim itemText As String = String.Empty

        Try
            ' Each item's display text is turned into the cookie subkey used by
            ' UpdateWSTMColumnCheckList. For example, "Inlet Temp" becomes InletTemp. Texts not
            ' listed are used as they are, so any change here must also be made to the reverse
            ' mapping there.
            For Each Item In WSTMReadings_CheckBoxList.Items
                itemText = Item.Text
                If itemText = "Time Stamp" Then
                    itemText = "TimeStamp"
                ElseIf itemText = "ID" Then
                    itemText = "DeviceID"
                ElseIf itemText = "Inlet Temp" Then
                    itemText = "InletTemp"
                ElseIf itemText = "Outlet Temp" Then
                    itemText = "OutletTemp"
                ElseIf itemText = "Delta Temp" Then
                    itemText = "DeltaTemp"
                ElseIf itemText = "Cold Junction Temp" Then
                    itemText = "ColdJunctionTemp"
                End If
                ' Every item gets a subkey set to either Hide or Show, and the cookie expiry is
                ' set to one year from now.
                If (Item.Selected = False) Then
                    Response.Cookies("WSTM_Columns")(itemText) = "Hide"
                Else
                    Response.Cookies("WSTM_Columns")(itemText) = "Show"
                End If

                ' Make the cookie expire in a year.
                Response.Cookies("WSTM_Columns").Expires = DateTime.Now.AddYears(1)
            Next Item

            'update cost of steam
            If WSTMCostOfSteam_TextBox.Text <> "" Then
                ' Validation runs after the cookie loop, so the column choices are still sent back
                ' even when a non-numeric cost ends the handler. An empty cost passes this check
                ' and is stored as just the unit.
                If Not IsNumeric(WSTMCostOfSteam_TextBox.Text) Then
                    ErrorDisplay_Label.Text = "Please enter Numeric value for Cost of Steam."
                    Exit Sub
                End If
            End If
            Dim DmrRegKey As Microsoft.Win32.RegistryKey
            DmrRegKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Cypress", True)

            'update Cost of Steam value
            Dim CONST_strCostOfSteamUnit As String = "lbs"
            ' The unit written back is "Kg" or "lbs", and GetSiteDetail checks it with a
            ' lower-case "kg" test. For example, 12.5 with kilograms stores "12.5 Kg".
            If CostOfSteamUnit_DropDownList.SelectedValue.ToString().ToLower().Contains("kg") Then
                CONST_strCostOfSteamUnit = "Kg"
            End If
            Dim strCostOfSteamUnitItem As String = WSTMCostOfSteam_TextBox.Text.Trim() & " " & CONST_strCostOfSteamUnit
            DmrRegKey.SetValue("WSTM_Cost_Of_Steam", strCostOfSteamUnitItem, Microsoft.Win32.RegistryValueKind.String)

            DmrRegKey.Close()

        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)

            ErrorDisplay_Label.Text = "Please Verify the input and try again."
        End Try
    End Sub
    ''' <summary>
    ''' Returns the HTML-encoded ReadingsPage subkey of the TALVITRAWeb cookie, or "" when that subkey is
    ''' absent.
    ''' </summary>
    Private Function GetUserPref() As String
        Dim prefString As String = ""
        If Request.Cookies("TALVITRAWeb")("ReadingsPage") IsNot Nothing Then
            prefString = Server.HtmlEncode(Request.Cookies("TALVITRAWeb")("ReadingsPage"))
        End If
        Return prefString
    End Function

    ''' <summary>
    ''' Reloads the category list box with the data values for the type chosen in the type
    ''' drop-down, and shows the unit drop-down only for type 4. Called on first load and whenever
    ''' the type changes.
    ''' </summary>
    Private Sub UpdateWSTMCategories()

        Dim selectedType As String = Me.WSTMCatType_DropDownList.SelectedValue
        Dim connString As String = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
        ' Joining Categories means only data rows whose TypeID exists in Categories are listed.
        Dim sqlToFetchCategoryData As String = "select cd.Data from CategoryData cd Join Categories ct  on ct.TypeID=cd.TypeID where ct.TypeID = @TypeID"
        Dim conn As System.Data.SqlClient.SqlConnection = Nothing
        Dim isSuccess As Boolean = False
        Try
            ' The list is cleared before querying, so a failed query leaves it empty rather than
            ' showing the previous type's entries.
            Me.WSTMCatName_ListBox.Items.Clear()
            conn = New System.Data.SqlClient.SqlConnection(connString)
            conn.Open()
            Dim cmd As System.Data.SqlClient.SqlCommand = New System.Data.SqlClient.SqlCommand(sqlToFetchCategoryData, conn)
            cmd.Parameters.AddWithValue("@TypeID", selectedType)
            Dim dr As System.Data.SqlClient.SqlDataReader = cmd.ExecuteReader()
            'add to listbox 
            While dr.Read()
                Me.WSTMCatName_ListBox.Items.Add(dr(0))
            End While
            dr.Close()


            ' selectedType is a string compared with the number 4, which Visual Basic handles by
            ' converting. Type 4 is the one whose entries WSTMAdd_Button_Click stores as a number
            ' followed by the unit chosen in this drop-down.
            If selectedType = 4 Then
                Me.WSTMCatUnit_DropDownList.Visible = True
            Else
                Me.WSTMCatUnit_DropDownList.Visible = False
            End If
            conn.Close()
        Catch ex As Exception
            conn.Close()
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = Me.globalObject.Error_Message

        End Try
    End Sub

    ''' <summary>
    ''' Sets the column checkboxes from the WSTM_Columns cookie when it exists, and otherwise
    ''' applies a fixed default in which a set list of columns starts unchecked.
    ''' </summary>
    Private Sub UpdateWSTMColumnCheckList()
        If Not Request.Cookies("WSTM_Columns") Is Nothing Then

            ' Read the cookie that contains user's column preferences.
            Dim eventCatName As String = String.Empty
            Dim eventCatItemStringArray As String()
            Dim WSTMColumnsCookieValueCollection As System.Collections.Specialized.NameValueCollection

            ' This is the way how you are going to read a value from above Cookie string.
            WSTMColumnsCookieValueCollection = Request.Cookies("WSTM_Columns").Values

            ' Each cookie subkey is turned back into checkbox text using the reverse of the
            ' mapping in UpdateWSTMReadings_Button_Click. The result must match an existing item,
            ' because FindByText's result is used directly.
            For Each itemKey As Object In WSTMColumnsCookieValueCollection.Keys
                If itemKey = "TimeStamp" Then
                    eventCatName = "Time Stamp"
                ElseIf itemKey = "DeviceID" Then
                    eventCatName = "ID"
                ElseIf itemKey = "InletTemp" Then
                    eventCatName = "Inlet Temp"
                ElseIf itemKey = "OutletTemp" Then
                    eventCatName = "Outlet Temp"
                ElseIf itemKey = "DeltaTemp" Then
                    eventCatName = "Delta Temp"
                ElseIf itemKey = "ColdJunctionTemp" Then
                    eventCatName = "Cold Junction Temp"
                Else
                    eventCatName = itemKey
                End If

                ' GetValues returns every value stored under the key. The loop applies them in
                ' order, so the last value decides the checkbox state, and any value other than
                ' Hide counts as Show.
                eventCatItemStringArray = WSTMColumnsCookieValueCollection.GetValues(itemKey)


                If Not eventCatItemStringArray Is Nothing Then
                    For Each itemString As String In eventCatItemStringArray
                        If (itemString = "Hide") Then
                            WSTMReadings_CheckBoxList.Items.FindByText(eventCatName).Selected = False
                        Else
                            WSTMReadings_CheckBoxList.Items.FindByText(eventCatName).Selected = True
                        End If
                    Next itemString
                End If

            Next itemKey
        Else
            ' Used only when no cookie has been saved yet, which is before the user has pressed
            ' UpdateWSTMReadings_Button for the first time.
            For Each item As System.Web.UI.WebControls.ListItem In WSTMReadings_CheckBoxList.Items
                Select Case item.Text
                    Case "Location", "Type", "Application", "Pressure", "Model", "Delta Temp", "RSSI", "Cold Junction Temp"

                        'uncheck by default
                        item.Selected = False

                    Case Else
                        'check by default
                        item.Selected = True
                        Exit Select
                End Select
            Next item
        End If
    End Sub

    ''' <summary>
    ''' A new type is chosen, so its categories are listed and the unit drop-down is shown or
    ''' hidden.
    ''' </summary>
    Protected Sub WSTMCatType_DropDownList_SelectedIndexChanged(sender As Object, e As EventArgs) Handles WSTMCatType_DropDownList.SelectedIndexChanged
        UpdateWSTMCategories()
    End Sub
    Protected Sub WSTMCatType_DropDownList_TextChanged(sender As Object, e As EventArgs) Handles WSTMCatType_DropDownList.TextChanged
    End Sub
    ''' <summary>
    ''' Adds a category for the selected type to the list box and to the category table, unless an
    ''' equal entry is already listed. Type 4 entries must be numeric and are stored with their unit
    ''' appended.
    ''' </summary>
    Protected Sub WSTMAdd_Button_Click(sender As Object, e As EventArgs) Handles WSTMAdd_Button.Click
        'process the add operation
        Dim itemText As String = Me.WSTMCategoryName_TextBox.Text.Trim()
        Dim cate As New System.Web.UI.WebControls.ListItem(itemText)
        Dim typeID As String = Me.WSTMCatType_DropDownList.SelectedValue
        ' For example, a size of 2 with the unit "in" becomes "2 in". Trim removes the trailing
        ' space left when the unit text is empty.
        If typeID = 4 Then
            'add size category with its unit
            If Not IsNumeric(Me.WSTMCategoryName_TextBox.Text) Then
                ErrorDisplay_Label.Text = "Please enter Numeric value for Size."
                Exit Sub
            End If
            itemText = Trim(Me.WSTMCategoryName_TextBox.Text.Trim() + " " + Me.WSTMCatUnit_DropDownList.SelectedItem.Text)
            cate = New System.Web.UI.WebControls.ListItem(itemText)
        End If

        'make sure no duplicates
        If Not Me.WSTMCatName_ListBox.Items.Contains(cate) Then

            ' The duplicate check compares the text of entries loaded from the database, whose
            ' value equals their text, with cate, so an identical name for the same type is
            ' ignored. The list box entry is added before the insert runs.
            WSTMCatName_ListBox.Items.Add(itemText)
            'insert into db
            Dim connString As String = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
            ' The insert names its database explicitly, whereas UpdateWSTMCategories reads
            ' CategoryData from the connection's default database. Description is stored as NULL.
            Dim InsertSqlStr As String = "Insert into wgrdata.dbo.CategoryData (TypeID,Description,Data) Values ( @TypeID,null,@Data )"
            Dim conn As System.Data.SqlClient.SqlConnection = Nothing
            Dim isSuccess As Boolean = False
            Try
                conn = New System.Data.SqlClient.SqlConnection(connString)
                conn.Open()
                Dim cmd As New System.Data.SqlClient.SqlCommand(InsertSqlStr, conn)
                cmd.Parameters.AddWithValue("@TypeID", Me.WSTMCatType_DropDownList.SelectedValue)
                cmd.Parameters.AddWithValue("@Data", itemText)
                Dim result = cmd.ExecuteScalar()
                conn.Close()

            Catch ex As Exception
                conn.Close()
                globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
                ErrorDisplay_Label.Text = Me.globalObject.Error_Message

            End Try

        End If

    End Sub

    ''' <summary>
    ''' Deletes the selected category for the current type, but only when IsWSTMCatNameUsed finds no
    ''' device using it; otherwise it shows an information message instead.
    ''' </summary>
    Protected Sub WSTMRemove_Button_Click(sender As Object, e As EventArgs) Handles WSTMRemove_Button.Click
        If Me.WSTMCatName_ListBox.SelectedItem Is Nothing Then
            Exit Sub
        End If
        Dim itemText As String = Me.WSTMCatName_ListBox.SelectedItem.Text
        'make sure the category is not in use
        If IsWSTMCatNameUsed(itemText) Then
            ' The category text comes from the database and is HTML-encoded before it is placed
            ' into the label.
            Info_Label.Text = "Cannot remove this Category-" & Server.HtmlEncode(itemText) & ", because Category is used by a Device."
            Exit Sub
        End If

        Dim cate As New System.Web.UI.WebControls.ListItem(itemText)
        Dim connString As String = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
        ' The delete matches both the type and the text, so an entry with the same text under
        ' another type stays in place.
        Dim DeleteSQlStr As String = "delete from wgrdata.dbo.CategoryData where TypeID = @TypeID and Data=@Data "
        Dim conn As System.Data.SqlClient.SqlConnection = Nothing

        Try
            conn = New System.Data.SqlClient.SqlConnection(connString)
            conn.Open()
            Dim cmd As New System.Data.SqlClient.SqlCommand(DeleteSQlStr, conn)
            cmd.Parameters.AddWithValue("@TypeID", Me.WSTMCatType_DropDownList.SelectedValue)
            cmd.Parameters.AddWithValue("@Data", itemText)
            Dim result = cmd.ExecuteScalar()
            conn.Close()
            ' The list box entry is removed only after the delete succeeds, so after a failure the
            ' list still matches the table.
            Me.WSTMCatName_ListBox.Items.Remove(itemText)

        Catch ex As Exception
            conn.Close()
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = Me.globalObject.Error_Message

        End Try
    End Sub
    ''' <summary>
    ''' Reports whether any device refers to a category whose data equals CatName, checking the
    ''' application, manufacturer, size, type and pressure-unit links. On a query error it returns
    ''' False.
    ''' </summary>
    Private Function IsWSTMCatNameUsed(ByVal CatName As String) As Boolean
        Dim selectedType As String = Me.WSTMCatType_DropDownList.SelectedValue
        Dim connString As String = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
        ' Each device row yields 'TRUE' if any of its five joined categories matches, and ''
        ' otherwise. Sorting descending puts a 'TRUE' first. For example, devices with "Boiler"
        ' and no match give 'TRUE' and '' in that order. The match is on the data text alone,
        ' whatever the category type.
        Dim sqlToFindCategoryData As String = "select case " & _
             " when  cda.Data = @CatName OR cds.Data = @CatName OR cdt.Data = " & _
             "@CatName OR cdpu.Data = @CatName OR cdm.Data= @CatName then 'TRUE' " & _
             " else '' end as cat_exist " & _
             " FROM [dbo].[DeviceInfo] d " & _
             " LEFT JOIN CategoryData cda " & _
             "  ON d.ApplicationID = cda.ID " & _
             " LEFT JOIN CategoryData cdm " & _
             "             ON d.MfrID = cdm.ID" & _
             " LEFT JOIN CategoryData cds" & _
             " ON d.SizeID = cds.ID " & _
             " LEFT JOIN [dbo].[CategoryData]  cdt" & _
             " ON d.TypeID=cdt.ID" & _
             " LEFT JOIN CategoryData cdpu" & _
             " ON d.PressureUnitID=cdpu.ID " & _
             " ORDER BY cat_exist DESC"

        Dim conn As System.Data.SqlClient.SqlConnection = Nothing
        Dim result As Boolean = False
        Try

            conn = New System.Data.SqlClient.SqlConnection(connString)
            conn.Open()
            Dim cmd As System.Data.SqlClient.SqlCommand = New System.Data.SqlClient.SqlCommand(sqlToFindCategoryData, conn)
            cmd.Parameters.AddWithValue("@CatName", CatName)
            ' ExecuteScalar returns the first column of the first row. With no devices it returns
            ' Nothing, which is not equal to "TRUE", so the result stays False.
            If cmd.ExecuteScalar() = "TRUE" Then
                result = True
            End If

            conn.Close()
        Catch ex As Exception
            conn.Close()
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = Me.globalObject.Error_Message

        End Try
        Return result
    End Function


    ''' <summary>
    ''' Deletes the recipient whose description matches the name box, using the same "Recipient
    ''' Name" default as AddButton_Click. The email box is not used.
    ''' </summary>
    Protected Sub Delete_Button_Click(sender As Object, e As EventArgs) Handles Delete_Button.Click
        globalObject.Log("Enter Delete_Button_Click()", "TALVITRAWebApp", ModuleName)

        Dim Name As String = "" ' Read From the form
        If Name_TextBox.Text = "" Then
            Name = "Recipient Name"
        Else
            Name = Name_TextBox.Text

        End If
        Try
            ' Deleting a name that is not in the table affects no rows and raises no error, so the
            ' success trace entry is still logged.
            Dim command As String = "Delete From [dbo].[SMSRecipients]Where [Description]=@Name"
            Using connection As New SqlConnection(ConnectionString)
                connection.Open()
                'Delete the data
                Dim cmd As New SqlCommand(command, connection)
                cmd.Parameters.AddWithValue("@Name", Name)
                Dim result = cmd.ExecuteScalar()
                connection.Close()
            End Using

            ' This rebinds the current data source, and the GetData call below then replaces it
            ' with a freshly loaded table.
            Me.GridGroupingControl_SiteSettings.DataBind()
            globalObject.Log("Name " + Name + " deleted successfully.", "SiteSettings_Trace", "")
            GetData()
        Catch ex As Exception
            Dim globalObject As New CGlobal
            globalObject.WriteToEventLog(ex.Message, EventLogEntryType.Error)
            ErrorDisplay_Label.Text = "Please Verify the input and try again."
        End Try
        globalObject.Log("Exit Delete_Button_Click()", "TALVITRAWebApp", ModuleName)
    End Sub

    ''' <summary>
    ''' Centres the text of column header cells in the recipient grid; other cells keep their
    ''' default style.
    ''' </summary>
    Protected Sub GridGroupingControl_SiteSettings_QueryCellStyleInfo(sender As Object, e As Syncfusion.Web.UI.WebControls.Grid.Grouping.GridTableCellStyleInfoEventArgs) Handles GridGroupingControl_SiteSettings.QueryCellStyleInfo
        'Center align  headers
        If (e.TableCellIdentity.TableCellType = Syncfusion.Web.UI.WebControls.Grid.Grouping.GridTableCellType.ColumnHeaderCell) Then
            e.Style.HorizontalAlignment = Syncfusion.Windows.Forms.Grid.GridHorizontalAlignment.Center
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the Graph History and Table History menu items from the device list, pointing every
    ''' link at the archive data, and fills the archive date-range label.
    ''' </summary>
    Public Sub UpdateArchiveData()
        Dim devicelist As String = globalObject.GetDeviceList()
        ' Two elements (UBound 1) make each matching top item link straight to its page. For
        ' example, "WSTM;" splits into "WSTM" and "". With more elements, each device gets its own
        ' child item instead.
        Dim deviceArray As String() = devicelist.Split(";"c)
        Dim arcdbname As String = "TALVITRAData_Arch"
        Dim url As String = "?DataType=" + arcdbname
        ' Child items are cleared before they are rebuilt, so calling this again does not
        ' duplicate them.
        For i As Integer = 0 To Me.Menu_ARCH.Items.Count - 1
            Dim itemText As String = Me.Menu_ARCH.Items(i).Text
            Select Case itemText

                Case "Graph History"
                    Dim Menuitem As System.Web.UI.WebControls.MenuItem = Me.Menu_ARCH.Items(i)
                    Menuitem.ChildItems.Clear()
                    If devicelist.Contains("TALVITRA/WTR") Then
                        ' The Contains checks are substring tests, so for example "WBC" also
                        ' matches any longer name that contains it.
                        If UBound(deviceArray) = 1 Then
                            Me.Menu_ARCH.Items(i).NavigateUrl = "~/Graph.aspx" + url
                        Else
                            Dim subitem As New System.Web.UI.WebControls.MenuItem
                            subitem.Text = "TALVITRA/WTR"
                            subitem.ToolTip = "Display Node data on Chart graph"
                            subitem.NavigateUrl = "~/Graph.aspx" + url
                            Menuitem.ChildItems.Add(subitem)
                        End If
                    End If
                    If devicelist.Contains("WFM") Then
                        If UBound(deviceArray) = 1 Then
                            Me.Menu_ARCH.Items(i).NavigateUrl = "~/Graph_Freezer.aspx" + url
                        Else
                            Dim subitem As New System.Web.UI.WebControls.MenuItem
                            subitem.Text = "WFM"
                            subitem.ToolTip = "Display Voltage, Temperature, Current,Door Switch on 4 chart graph"
                            subitem.NavigateUrl = "~/Graph_Freezer.aspx" + url
                            Menuitem.ChildItems.Add(subitem)
                        End If
                    End If
                    If devicelist.Contains("WSTM") Then
                        If UBound(deviceArray) = 1 Then
                            Me.Menu_ARCH.Items(i).NavigateUrl = "~/Graph_ST.aspx" + url
                        Else
                            Dim subitem As New System.Web.UI.WebControls.MenuItem
                            subitem.Text = "WSTM"
                            subitem.ToolTip = "Display Steam Trap Nodes on 2 graph, with axis aligned"
                            subitem.NavigateUrl = "~/Graph_ST.aspx" + url
                            Menuitem.ChildItems.Add(subitem)
                        End If
                    End If

                    If devicelist.Contains("WBM") Then
                        If UBound(deviceArray) = 1 Then
                            Me.Menu_ARCH.Items(i).NavigateUrl = "~/Graph_UPS.aspx" + url
                        Else
                            Dim subitem As New System.Web.UI.WebControls.MenuItem
                            subitem.Text = "WBM"
                            subitem.ToolTip = "Display Voltage/Temperature/Resistance on Chart Graph"
                            subitem.NavigateUrl = "~/Graph_UPS.aspx" + url
                            Menuitem.ChildItems.Add(subitem)
                        End If
                    End If
                    If devicelist.Contains("WBC") Then
                        If UBound(deviceArray) = 1 Then
                            Me.Menu_ARCH.Items(i).NavigateUrl = "~/Graph_UPSCurrent.aspx" + url
                        Else
                            Dim subitem As New System.Web.UI.WebControls.MenuItem
                            subitem.Text = "WBCM"
                            subitem.ToolTip = "Display Battery Current on Chart Graph"
                            subitem.NavigateUrl = "~/Graph_UPSCurrent.aspx" + url
                            Menuitem.ChildItems.Add(subitem)
                        End If
                    End If

                    ' With several devices the parent links to its first child. This relies on at
                    ' least one of the checks above having added a child.
                    If UBound(deviceArray) > 1 Then
                        Me.Menu_ARCH.Items(i).NavigateUrl = Me.Menu_ARCH.Items(i).ChildItems(0).NavigateUrl
                    End If

                ' Builds the same structure as the Graph History branch, but points each entry at
                ' the table pages instead of the chart pages.
                Case "Table History"

                    Dim Menuitem As System.Web.UI.WebControls.MenuItem = Me.Menu_ARCH.Items(i)
                    Menuitem.ChildItems.Clear()
                    If devicelist.Contains("TALVITRA/WTR") Then

                        If UBound(deviceArray) = 1 Then
                            Me.Menu_ARCH.Items(i).NavigateUrl = "~/Table.aspx" + url
                        Else
                            Dim subitem As New System.Web.UI.WebControls.MenuItem
                            subitem.Text = "TALVITRA/WTR"
                            subitem.ToolTip = "Display TALVITRA/WTR Node data on Table"
                            subitem.NavigateUrl = "~/Table.aspx" + url
                            Menuitem.ChildItems.Add(subitem)
                        End If
                    End If
                    If devicelist.Contains("WFM") Then
                        If UBound(deviceArray) = 1 Then
                            Me.Menu_ARCH.Items(i).NavigateUrl = "~/Table_Freezer.aspx" + url
                        Else
                            Dim subitem As New System.Web.UI.WebControls.MenuItem
                            subitem.Text = "WFM"
                            subitem.ToolTip = "Display Freezer Voltage, Temperature, Current,Door Switch on Table"
                            subitem.NavigateUrl = "~/Table_Freezer.aspx" + url
                            Menuitem.ChildItems.Add(subitem)
                        End If
                    End If
                    If devicelist.Contains("WSTM") Then
                        If UBound(deviceArray) = 1 Then
                            Me.Menu_ARCH.Items(i).NavigateUrl = "~/Table_ST.aspx" + url
                        Else
                            Dim subitem As New System.Web.UI.WebControls.MenuItem
                            subitem.Text = "WSTM"
                            subitem.ToolTip = "Display Steam Trap Nodes on Table"
                            subitem.NavigateUrl = "~/Table_ST.aspx" + url
                            Menuitem.ChildItems.Add(subitem)
                        End If
                    End If

                    If devicelist.Contains("WBM") Then
                        If UBound(deviceArray) = 1 Then
                            Me.Menu_ARCH.Items(i).NavigateUrl = "~/Table_UPS.aspx" + url
                        Else
                            Dim subitem As New System.Web.UI.WebControls.MenuItem
                            subitem.Text = "WBM"
                            subitem.ToolTip = "Display Battery Voltage/Temperature/Resistance on Table"
                            subitem.NavigateUrl = "~/Table_UPS.aspx" + url
                            Menuitem.ChildItems.Add(subitem)
                        End If
                    End If
                    If devicelist.Contains("WBC") Then
                        If UBound(deviceArray) = 1 Then
                            Me.Menu_ARCH.Items(i).NavigateUrl = "~/Table_UPSCurrent.aspx" + url
                        Else
                            Dim subitem As New System.Web.UI.WebControls.MenuItem
                            subitem.Text = "WBCM"
                            subitem.ToolTip = "Display Battery Bank current in Table"
                            subitem.NavigateUrl = "~/Table_UPSCurrent.aspx" + url
                            Menuitem.ChildItems.Add(subitem)
                        End If
                    End If
                    If UBound(deviceArray) > 1 Then
                        Me.Menu_ARCH.Items(i).NavigateUrl = Me.Menu_ARCH.Items(i).ChildItems(0).NavigateUrl
                    End If


            End Select
        Next 'all menu Items
        Dim query As String = ""
        ' Two result sets: the first holds the earliest timestamps of the two readings tables, the
        ' second the latest, each combined by UNION. The label below shows the first row of each
        ' set.
        query = "use wgrdata_arch  select * from (select MIN(Timestamp) as timestamp from dbo.Readings union  select MIN(Timestamp) as timestamp from dbo.wtrReadings ) tmptable1   select * from (select MAX(Timestamp) as timestamp from dbo.Readings union  select MAX(Timestamp) as timestamp from dbo.wtrReadings ) tmptable2 "

        Dim datasetArc As DataSet
        datasetArc = globalObject.GetDBSelectResult_DS(query, arcdbname)
        ' The label is only updated when a DataSet comes back with rows in its first table;
        ' otherwise it keeps its markup text.
        If Not datasetArc Is Nothing AndAlso datasetArc.Tables(0).Rows.Count > 0 Then
            Archive_Label.Text = "Archived data available from <br/>" & datasetArc.Tables(0).Rows(0)(0) & " - " & datasetArc.Tables(1).Rows(0)(0)
        End If
    End Sub

End Class
