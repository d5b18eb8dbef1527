Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.IO
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Each test lays a fresh C:\share\RenameServer in its own working folder (start script, "lay") and clicks Ok on one tab.
Public Class Form1Tests
    Implements IDisposable

    Const Share As String = "C:\share\RenameServer\"
    Const ConnectionString As String = "Data Source=127.0.0.1,1433;Initial Catalog=TALVITRAData;User ID=sa;Password=sa"
    Private ReadOnly Shipped As String
    Private ReadOnly Form As GalviLio.Form1
    Private ReadOnly OldSiteName As String

    Public Sub New()
        Dim root As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(root, "start.sh"))
            root = Path.GetDirectoryName(root)
        Loop
        Shipped = Path.Combine(root, "003_GalviLio/share/RenameServer")
        Dim work As String = "/tmp/lora-suite-test/GalviLio"
        If Directory.Exists(work) Then Directory.Delete(work, True)
        Dim lay As New ProcessStartInfo("bash", Path.Combine(root, "start.sh") & " GalviLio lay") With {.UseShellExecute = False}
        lay.EnvironmentVariables("GALVILIO_DIR") = work
        Process.Start(lay).WaitForExit()
        Environment.CurrentDirectory = work
        OldSiteName = Query("SELECT SiteName FROM SiteSettings")
        Form = New GalviLio.Form1()
        Form.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Form.Dispose()
        Using connection As New SqlConnection(ConnectionString)
            connection.Open()
            Dim command As New SqlCommand("UPDATE SiteSettings SET SiteName = @SiteName", connection)
            command.Parameters.AddWithValue("@SiteName", OldSiteName)
            command.ExecuteNonQuery()
        End Using
    End Sub

    Private Shared Function Query(sql As String) As String
        Using connection As New SqlConnection(ConnectionString)
            connection.Open()
            Return CStr(New SqlCommand(sql, connection).ExecuteScalar())
        End Using
    End Function

    Private Function Box(name As String) As Control
        Return Form.Controls.Find(name, True)(0)
    End Function

    ' As the user does: shows the button's tab, then clicks it (PerformClick needs a visible button).
    Private Sub Click(name As String)
        Dim button As Control = Box(name)
        CType(Box("TabControl1"), TabControl).SelectedTab = CType(button.Parent, TabPage)
        CType(button, Button).PerformClick()
    End Sub

    Private Sub AssertTemplateRestored(name As String)
        Assert.Equal(File.ReadAllText(Path.Combine(Shipped, name)), File.ReadAllText(Share & name))
        Assert.False(File.Exists(Share & Path.GetFileNameWithoutExtension(name) & "_Copy" & Path.GetExtension(name)))
    End Sub

    <Fact>
    Public Sub ChangeSiteNameUpdatesTheSiteAndShowsTheLog()
        Box("SiteName1_TextBox").Text = "GalviLio site 8001"
        Click("SiteName_Button")
        Assert.Equal("GalviLio site 8001", Query("SELECT SiteName FROM SiteSettings"))
        Assert.Contains("(1 rows affected)", Box("TextBox2").Text)
        AssertTemplateRestored("ChangeSiteName.SQL")
    End Sub

    <Fact>
    Public Sub ServerCustomizationStoresSiteIDRunsTheSqlAndRestoresTheTemplate()
        ' The computer name change before it leaves this copy of the template.
        File.Copy(Share & "RenameServer.SQL", Share & "RenameServer_Copy.SQL")
        ' Keys are opened afresh after the click: under Mono the form's Close ends every open handle to the key.
        Dim oldSiteID As Object = Registry.LocalMachine.OpenSubKey("Software\Cypress").GetValue("SiteID")
        Try
            Box("SiteName_TextBox").Text = "GalviLio site 8002"
            Box("SiteID_TextBox").Text = "8002"
            Click("Cust_Button")
            Assert.Equal("8002", Registry.LocalMachine.OpenSubKey("Software\Cypress").GetValue("SiteID"))
            Assert.Equal("GalviLio site 8002", Query("SELECT SiteName FROM SiteSettings"))
            Assert.Contains("(1 rows affected)", Box("TextBox3").Text)
            AssertTemplateRestored("RenameServer.SQL")
            ' Without the copy that the computer name change leaves, the template is copied first and so is kept.
            Click("Cust_Button")
            Assert.Contains("(1 rows affected)", Box("TextBox3").Text)
            AssertTemplateRestored("RenameServer.SQL")
        Finally
            Registry.LocalMachine.OpenSubKey("Software\Cypress", True).SetValue("SiteID", oldSiteID)
        End Try
    End Sub

    <Fact>
    Public Sub ChangeMachineNameRunsTheScriptWithTheNewName()
        Box("Name_TextBox").Text = "GALVITEST8003"
        Click("CompNameChange_Button")
        Assert.Equal("Change Machine Name Successful.", Box("ResultOut_TextBox").Text)
        Assert.Contains("'GALVITEST8003' requested", File.ReadAllText(Share & "ChangeMachineName.log"))
        AssertTemplateRestored("ChangeMachineName.Cmd")
        ' The SQL template keeps the old name for the customization after the reboot; its copy is the template.
        Assert.Equal(File.ReadAllText(Path.Combine(Shipped, "RenameServer.SQL")), File.ReadAllText(Share & "RenameServer_Copy.SQL"))
        Assert.Contains("sp_dropserver '" & Environment.MachineName & "'", File.ReadAllText(Share & "RenameServer.SQL"))
    End Sub
End Class
