' Serves an administration page for the "master" user that lists text log files from a fixed
' folder and shows a chosen one, deletes Readings and Diagnostic rows in a typed time range, and
' edits the site's device types. Page_Load checks the user and fills the file list and device-type
' checkboxes on the first request. On every request it shows only the device tabs whose names
' appear in CGlobal.GetDeviceList. Update_Button_Click stores the checked types, then
' UpdateDefaultPage reads the same checkbox state to rewrite a redirecting default page, so the
' update step must finish adjusting the checkboxes first.
Imports System.Data.SqlClient
Imports System.Math
Imports System.IO
Imports System.Configuration
Imports System.Web.UI.WebControls

Public Class admin
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Protected WithEvents ErrorDisplay_Label As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label13 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents DeviceType_CheckBoxList As Global.System.Web.UI.WebControls.CheckBoxList
    Protected WithEvents Update_Button As Global.System.Web.UI.WebControls.Button
    Protected WithEvents Panel3 As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents TabPanel1 As Global.AjaxControlToolkit.TabPanel
    Protected WithEvents Label15 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents EndDT_TextBox As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents StartDT_TextBox As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label4 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Delete_Button As Global.System.Web.UI.WebControls.Button
    Protected WithEvents Panel1 As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents TabPanel2 As Global.AjaxControlToolkit.TabPanel
    Protected WithEvents ListBox1 As Global.System.Web.UI.WebControls.ListBox
    Protected WithEvents Button7 As Global.System.Web.UI.WebControls.Button
    Protected WithEvents TextBox1 As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label6 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents HyperLink1 As Global.System.Web.UI.WebControls.HyperLink
    Protected WithEvents Panel2 As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents TabPanel3 As Global.AjaxControlToolkit.TabPanel
    Protected WithEvents Button2 As Global.System.Web.UI.WebControls.Button
    Protected WithEvents Button4 As Global.System.Web.UI.WebControls.Button
    Protected WithEvents Button6 As Global.System.Web.UI.WebControls.Button
    Protected WithEvents Panel4 As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents TabPanel_TALVITRA As Global.AjaxControlToolkit.TabPanel
    Protected WithEvents Button1 As Global.System.Web.UI.WebControls.Button
    Protected WithEvents Button8 As Global.System.Web.UI.WebControls.Button
    Protected WithEvents Button9 As Global.System.Web.UI.WebControls.Button
    Protected WithEvents Panel5 As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents TabPanel_WSTM As Global.AjaxControlToolkit.TabPanel
    Protected WithEvents Button5 As Global.System.Web.UI.WebControls.Button
    Protected WithEvents Button10 As Global.System.Web.UI.WebControls.Button
    Protected WithEvents Button11 As Global.System.Web.UI.WebControls.Button
    Protected WithEvents Panel6 As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents TabPanel_WFM As Global.AjaxControlToolkit.TabPanel
    Protected WithEvents Button3 As Global.System.Web.UI.WebControls.Button
    Protected WithEvents Button12 As Global.System.Web.UI.WebControls.Button
    Protected WithEvents Button13 As Global.System.Web.UI.WebControls.Button
    Protected WithEvents Panel7 As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents TabPanel_WBM As Global.AjaxControlToolkit.TabPanel
    Protected WithEvents Tabs As Global.AjaxControlToolkit.TabContainer
    Protected WithEvents SqlDataSource1 As Global.System.Web.UI.WebControls.SqlDataSource

#Region "add for admin objects"


    Enum serviceStatus
        Service_stop = 0
        service_start = 1
    End Enum
#End Region

    ''' <summary>
    ''' Shared by every handler for device-list lookups and logging; ASP.NET builds a new page
    ''' object per request, so this instance is new each request too.
    ''' </summary>
    Dim globalObject As New CGlobal
    Dim ModuleName As String = "Admin.aspx"
    ''' <summary>
    ''' Read when the page object is constructed; if the named entry is missing from configuration,
    ''' ConnectionStrings returns Nothing and reading ConnectionString throws before any handler
    ''' runs.
    ''' </summary>
    Dim ConnectionString As String = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString

    ''' <summary>
    ''' Target file that UpdateDefaultPage overwrites on each device-type update.
    ''' </summary>
    Const DEFAULT_PAGE_FILE As String = "c:\\wgrlog\\default.aspx"

    '''<summary>
    '''Profile property.
    '''</summary>
    Protected ReadOnly Property Profile() As Global.System.Web.Profile.DefaultProfile
        Get
            Return CType(Me.Context.Profile, Global.System.Web.Profile.DefaultProfile)
        End Get
    End Property

    '''<summary>
    '''ApplicationInstance property.
    '''</summary>
    Protected ReadOnly Property ApplicationInstance() As Global.ASP.global_asax
        Get
            Return CType(Me.Context.ApplicationInstance, Global.ASP.global_asax)
        End Get
    End Property

    '''<summary>
    '''Master property.
    '''</summary>
    Public Shadows ReadOnly Property Master() As Global.MasterPage
        Get
            ' Shadows the base Master with the typed master page so Update_Button_Click can call
            ' its UpdateMenu method directly.
            Return CType(MyBase.Master, Global.MasterPage)
        End Get
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' No caching, so the browser requests the page again each time, the login check runs
        ' again, and the tabs reflect the stored device list.
        Response.Cache.SetCacheability(System.Web.HttpCacheability.NoCache)

        '  Check authentication of this page
        If User.Identity.Name <> "master" Or Not User.Identity.IsAuthenticated = True Then

            ' Both tests are evaluated because of Or, so either a name other than "master" or an
            ' unauthenticated user is sent to login with the full current URL as ReturnUrl.
            ' Response.Redirect(url) ends the response, so the rest of Page_Load does not run for
            ' them.
            Response.Redirect("login.aspx?ReturnUrl=" + Request.Url.ToString())

        End If

        ' The list and checkboxes are filled only on the first GET; on postbacks view state keeps
        ' them, so the user's new checkbox choices reach Update_Button_Click instead of being
        ' reset from the database.
        If Not IsPostBack Then

            ' List in the file listbox
            Dim strPath As String = "C:\TALVITRALog"

            ' fill list with file names
            Dim di As New IO.DirectoryInfo(strPath & "\")
            ' Only *.txt files directly in the folder are listed; subfolders are not searched.
            Dim aryFi As IO.FileInfo() = di.GetFiles("*.txt")
            Dim fi As IO.FileInfo
            Dim liFile As ListItem

            ' clear files
            ListBox1.Items.Clear()

            ' add files to list box
            For Each fi In aryFi
                liFile = New ListItem(fi.Name, strPath & "\" & fi.Name)
                ' Only the Value (full path) is added, so each list item's Text and Value are both
                ' the full path, e.g. "C:\TALVITRALog\run.txt"; Button7_Click depends on Text
                ' holding that full path.
                ListBox1.Items.Add(liFile.Value)
            Next

            GetSiteDetail()
        End If

        Dim devicelist As String = ""

        ' Runs on postbacks too, so tab visibility always follows the stored setting rather than
        ' the unsaved checkbox state.
        devicelist = globalObject.GetDeviceList()

        ' Hide empty tab to view
        If devicelist.Contains("WSTM") Then

            TabPanel_WSTM.Visible = True

        Else

            TabPanel_WSTM.Visible = False

        End If

        ' Each test is a substring match: a list of ";WFM;WBM" shows the WFM and WBM tabs and
        ' hides the WSTM and TALVITRA tabs.
        If devicelist.Contains("TALVITRA/WTR") Then

            TabPanel_TALVITRA.Visible = True

        Else

            TabPanel_TALVITRA.Visible = False

        End If


        If devicelist.Contains("WFM") Then

            TabPanel_WFM.Visible = True

        Else

            TabPanel_WFM.Visible = False

        End If

        If devicelist.Contains("WBM") Then

            TabPanel_WBM.Visible = True
        Else

            TabPanel_WBM.Visible = False

        End If

        ' Set Default tab
        Tabs.ActiveTabIndex = 0
    End Sub

#Region "DB maintain"

    Protected Sub Delete_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Delete_Button.Click
        DeleteNodes()
    End Sub

    ''' <summary>
    ''' Deletes matching rows from Readings first, then Diagnostic, on one connection and without a
    ''' transaction, so a failure in the second delete leaves the first delete in place.
    ''' </summary>
    Private Sub DeleteNodes()

        Dim strSQL As String = ""
        Dim myConnection As SqlConnection = Nothing

        Try
            myConnection = New SqlConnection(ConnectionString)

            ' Open DB connections
            myConnection.Open()

            ' Clean Readings table
            strSQL = "DELETE FROM [dbo].[Readings] where [Timestamp] between @StartDT and @EndDT"

            Dim myCommand As SqlCommand = New SqlCommand(strSQL, myConnection)
            ' The raw text box strings are sent as parameters and SQL Server converts them for the
            ' comparison with Timestamp. Text it cannot convert raises an error, which the Catch
            ' writes to the event log. BETWEEN includes both end values.
            myCommand.Parameters.AddWithValue("@StartDT", StartDT_TextBox.Text)
            myCommand.Parameters.AddWithValue("@EndDT", EndDT_TextBox.Text)

            Dim returnValue As Object
            ' ExecuteScalar runs the DELETE; the statement returns no result set, so returnValue
            ' is Nothing while the rows are still removed.
            returnValue = myCommand.ExecuteScalar()

            myCommand = Nothing

            ' Clean Diagnostic table
            strSQL = "DELETE FROM [dbo].[Diagnostic] where [Timestamp] between @StartDT and @EndDT"

            Dim myCommand2 As SqlCommand = New SqlCommand(strSQL, myConnection)
            myCommand2.Parameters.AddWithValue("@StartDT", StartDT_TextBox.Text)
            myCommand2.Parameters.AddWithValue("@EndDT", EndDT_TextBox.Text)

            Dim returnValue2 As Object
            returnValue2 = myCommand2.ExecuteScalar()

            myCommand2 = Nothing

            ' Close DB connections
            myConnection.Close()

        Catch ex As Exception
            ' The connection may be Nothing if the constructor itself failed, so it is closed only
            ' when it was created.
            If myConnection IsNot Nothing Then
                myConnection.Close()
            End If

            globalObject.WriteToEventLog(ex.Message, EventLogEntryType.Error)
        End Try

    End Sub

#End Region

    Protected Sub Button7_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button7.Click
        ' The base folder is normalized the same way as the chosen path so the prefix test below
        ' compares like with like.
        Dim strBase As String = Path.GetFullPath("C:\TALVITRALog")
        ' With no file chosen in the list there is nothing to show.
        If ListBox1.SelectedItem Is Nothing Then
            Return
        End If
        ' GetFullPath resolves relative and ".." segments, so the check below sees the real
        ' location of the selected file.
        Dim strPath As String = Path.GetFullPath(ListBox1.SelectedItem.Text)

        ' only files inside the log folder are shown
        If Not strPath.StartsWith(strBase, StringComparison.OrdinalIgnoreCase) Then
            ' For example "C:\TALVITRALog\run.txt" passes and is shown, while "C:\Other\run.txt"
            ' returns without changing TextBox1.
            Return
        End If

        ' The whole file is loaded into TextBox1 in one read.
        Dim objReader As New StreamReader(strPath)

        ' read all file content
        TextBox1.Text = objReader.ReadToEnd()

        ' close
        objReader.Close()
    End Sub

    ''' <summary>
    '''     * GetSiteDetail
    '''     * This function retrieves the device types of this site
    '''     * and selects them in the device type list.
    ''' </summary>
    Private Sub GetSiteDetail()
        ' Called only on the first request from Page_Load, so it sets the initial checkbox state
        ' that the user then edits.
        Try

            ' Retrieve DeviceType for this site
            Dim strDeviceType As String = globalObject.GetDeviceList()
            ' An empty device list leaves every checkbox unchecked.
            If strDeviceType = "" Then
                ' do nothing
            Else
                ' The checkbox indexes are fixed: 0 TALVITRA/WTR, 1 WFM, 2 WSTM, 3 WBM, 4 WBC.
                ' Reordering the list items in the markup breaks this mapping.
                If strDeviceType.Contains("TALVITRA/WTR") Then
                    ' Substring tests, so ";TALVITRA/WTR;WBC" checks items 0 and 4 and leaves the
                    ' others unchanged.
                    DeviceType_CheckBoxList.Items(0).Selected = True
                End If


                If strDeviceType.Contains("WFM") Then
                    DeviceType_CheckBoxList.Items(1).Selected = True
                End If

                If strDeviceType.Contains("WSTM") Then
                    DeviceType_CheckBoxList.Items(2).Selected = True
                End If

                If strDeviceType.Contains("WBM") Then
                    DeviceType_CheckBoxList.Items(3).Selected = True
                End If

                If strDeviceType.Contains("WBC") Then
                    DeviceType_CheckBoxList.Items(4).Selected = True
                End If

            End If

        Catch ex As Exception
            ' Failures such as a list with fewer than five items (index out of range) are logged,
            ' and the page shows a generic message instead of throwing.
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = "Please Verify the input and try again."
        End Try
        ' Logged on both the success and failure paths.
        globalObject.Log("Exit GetSiteDetail()", "TALVITRAWebApp", ModuleName)
    End Sub

    Protected Sub Update_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Update_Button.Click
        Dim strSQL As String = ""

        Try
            ' Get the devices selected
            Dim strDeviceType As String = ""
            Dim iSelectedIndex As Integer = 0

            ' Builds a string of each checked item's Text in list order, each with a leading ";";
            ' checking WFM and WBM gives ";WFM;WBM".
            For iSelectedIndex = 0 To DeviceType_CheckBoxList.Items.Count - 1
                If DeviceType_CheckBoxList.Items(iSelectedIndex).Selected = True Then
                    strDeviceType = strDeviceType & ";" & DeviceType_CheckBoxList.Items(iSelectedIndex).Text
                End If
            Next

            ' With nothing checked, TALVITRA/WTR is stored and checked so the site always has a device
            ' type. A TALVITRA/WTR the user checked stays checked for the default page below.
            If strDeviceType = "" Then
                ' Not selected, set the default device type
                strDeviceType = ";TALVITRA/WTR"
                ' Checking item 0 here also makes UpdateDefaultPage find a checked item and write
                ' the TALVITRA start page.
                DeviceType_CheckBoxList.Items(0).Selected = True
            ElseIf Not strDeviceType.Contains("TALVITRA/WTR") Then
                DeviceType_CheckBoxList.Items(0).Selected = False
            End If

            ' Using disposes the connection even if the update throws.
            Using myConnection As New SqlConnection(ConnectionString)

                myConnection.Open()

                ' The statement has no WHERE clause, so the device-type string is written into
                ' Modem_PhoneNum on every SiteSettings row.
                strSQL = "Update [dbo].[SiteSettings]Set Modem_PhoneNum=@DeviceType"

                Dim myCommand As SqlCommand = New SqlCommand(strSQL, myConnection)
                myCommand.Parameters.AddWithValue("@DeviceType", strDeviceType)

                Dim returnValue As Object
                ' ExecuteScalar executes the UPDATE; no result set comes back, so returnValue
                ' stays Nothing.
                returnValue = myCommand.ExecuteScalar()

                myConnection.Close()
            End Using

            ' Update default page based on the device (Master, freezer, UPS, ST)
            UpdateDefaultPage()

            ' Update menu
            Master.UpdateMenu()

            ' Redirecting to the same URL turns the postback into a fresh GET, so Page_Load
            ' re-reads the stored device list, resets the checkboxes and updates tab visibility.
            Response.Redirect(Request.Url.ToString())
            globalObject.Log("DeviceType =" + strDeviceType + " selected.", "SiteSettings_Trace", "")

        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = "Please Verify the input and try again."
        End Try
        globalObject.Log("Exit Update_Button_Click()", "TALVITRAWebApp", ModuleName)
    End Sub

    ''' <summary>
    ''' Uses the current checkbox state, so it must run after Update_Button_Click has settled which
    ''' items are checked.
    ''' </summary>
    Private Sub UpdateDefaultPage()
        Dim strDefaultPage As String = ""
        Dim objStreamWriter As StreamWriter
        Dim iSelectedIndex As Integer

        Try
            ' Every branch ends with Exit For, so only the first checked item in list order
            ' decides the page. With WFM and WBM checked, WFM at index 1 is reached first and the
            ' page redirects to Default_Freezer.aspx.
            For iSelectedIndex = 0 To DeviceType_CheckBoxList.Items.Count - 1
                If DeviceType_CheckBoxList.Items(iSelectedIndex).Selected = True Then
                    ' Update default page based on selected device
                    Dim DeviceTemp As String = DeviceType_CheckBoxList.Items(iSelectedIndex).Text

                    ' Exact string comparisons, unlike the substring tests elsewhere. A checked
                    ' item with any other text, such as WBC, falls to the Else branch and gets the
                    ' TALVITRA start page.
                    If DeviceTemp = "TALVITRA/WTR" Then
                        ' Write to C:\Wgrlog\default.aspx
                        strDefaultPage = "<html> <head> <title>TALVITRA Webapp</title> " & _
                                         "<meta HTTP-EQUIV='Content-Type' Content='text-html; charset=Windows-1252'>" & _
                                         " <% Response.Redirect(""Default_TALVITRA.aspx"") %>" & _
                                         " </head> </html>"
                        Exit For
                    ElseIf DeviceTemp = "WFM" Then
                        ' Write to C:\Wgrlog\default.aspx
                        strDefaultPage = "<html> <head> <title>TALVITRA Webapp</title> " & _
                                         "<meta HTTP-EQUIV='Content-Type' Content='text-html; charset=Windows-1252'>" & _
                                         " <% Response.Redirect(""Default_Freezer.aspx"") %>" & _
                                         " </head> </html>"
                        Exit For
                    ElseIf DeviceTemp = "WSTM" Then
                        ' Write to C:\Wgrlog\default.aspx
                        strDefaultPage = "<html> <head> <title>TALVITRA Webapp</title> " & _
                                         "<meta HTTP-EQUIV='Content-Type' Content='text-html; charset=Windows-1252'>" & _
                                         " <% Response.Redirect(""Default_ST.aspx"") %>" & _
                                         " </head> </html>"
                        Exit For
                    ElseIf DeviceTemp = "WBM" Then
                        ' Write to C:\Wgrlog\default.aspx
                        strDefaultPage = "<html> <head> <title>TALVITRA Webapp</title> " & _
                                         "<meta HTTP-EQUIV='Content-Type' Content='text-html; charset=Windows-1252'>" & _
                                         " <% Response.Redirect(""Default_UPS.aspx"") %>" & _
                                         " </head> </html>"
                        Exit For
                    Else
                        ' Default
                        strDefaultPage = "<html> <head> <title>TALVITRA Webapp</title> " & _
                                         "<meta HTTP-EQUIV='Content-Type' Content='text-html; charset=Windows-1252'>" & _
                                         " <% Response.Redirect(""Default_TALVITRA.aspx"") %>" & _
                                         " </head> </html>"
                        Exit For
                    End If

                End If
            Next

            ' If no item was checked, strDefaultPage is still "" here and an empty file is
            ' written.
            objStreamWriter = Nothing

            ' Set default to Main menu page
            objStreamWriter = File.CreateText(DEFAULT_PAGE_FILE)
            ' add text line to file; 
            objStreamWriter.Write(strDefaultPage)
            ' close file StreamWriter 
            objStreamWriter.Close()
        Catch ex As Exception
            ' Write failures, for example a missing folder or denied access, are logged and leave
            ' the previous default page file as it was on disk.
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = "Please Verify the input and try again."
        End Try
    End Sub

End Class
