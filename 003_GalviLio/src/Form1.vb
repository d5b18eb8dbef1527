' Fills placeholder tokens in command and SQL script templates with values typed on the form or
' with the computer's current name, then runs a command script and shows the outcome. The three
' active button handlers share one order: back up a template to a _Copy file, read it, delete it,
' and rewrite it with tokens replaced. Each then starts a script and waits for it, deletes the
' filled file and moves the backup back into its place. Each handler writes its log text, success
' message or exception message to its own output text box.
Imports System.IO

Public Class Form1
    'ver 1.0
    Private Sub CompNameChange_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CompNameChange_Button.Click
        ' The _Copy file keeps the untouched command template, with its MACHINE_NAME token, so it
        ' can be moved back after the script has run.
        Dim strCmdPath As String = "C:\share\RenameServer\ChangeMachineName.Cmd"
        Dim strCmdCopy As String = "C:\share\RenameServer\ChangeMachineName_Copy.Cmd"

        Dim str_SQL_Path As String = "C:\share\RenameServer\RenameServer.SQL"
        Dim str_SQL_Copy As String = "C:\share\RenameServer\RenameServer_Copy.SQL"


        Try
            ' File.Copy without the overwrite flag throws if the _Copy file already exists, which
            ' sends control to the Catch before any template is changed.
            File.Copy(strCmdPath, strCmdCopy)
            File.Copy(str_SQL_Path, str_SQL_Copy)

            Dim fileReader_Cmd As StreamReader = New StreamReader(strCmdPath)
            Dim str_Cmd_Content As String = fileReader_Cmd.ReadToEnd()
            fileReader_Cmd.Close()
            ' The reader is closed before the delete, so the file is not held open when it is
            ' removed and recreated under the same path.
            File.Delete(strCmdPath)
            ' For example, if Name_TextBox holds SRV02, every MACHINE_NAME in the command text
            ' becomes SRV02; WriteLine then adds one line ending after the content.
            str_Cmd_Content = str_Cmd_Content.Replace("MACHINE_NAME", Name_TextBox.Text)
            Dim sw_Cmd As StreamWriter = Nothing
            sw_Cmd = File.CreateText(strCmdPath)
            sw_Cmd.WriteLine(str_Cmd_Content)
            sw_Cmd.Close()

            Dim fileReader_SQL As StreamReader = New StreamReader(str_SQL_Path)
            Dim str_SQL_Content As String = fileReader_SQL.ReadToEnd()
            fileReader_SQL.Close()
            File.Delete(str_SQL_Path)
            ' The current computer name is read here, before the script runs, so OLD_MACHINE_NAME
            ' receives the name in effect at this point.
            str_SQL_Content = str_SQL_Content.Replace("OLD_MACHINE_NAME", My.Computer.Name)
            Dim sw_SQL As StreamWriter = Nothing
            sw_SQL = File.CreateText(str_SQL_Path)
            sw_SQL.WriteLine(str_SQL_Content)
            sw_SQL.Close()

            Dim start_info As ProcessStartInfo = New ProcessStartInfo(strCmdPath)
            Dim p_Rename As Process = New Process
            p_Rename.StartInfo = start_info
            p_Rename.Start()
            ' WaitForExit blocks the form until the script ends, so the filled command file is not
            ' deleted while the script may still be using it.
            p_Rename.WaitForExit()

            File.Delete(strCmdPath)
            File.Move(strCmdCopy, strCmdPath)
            ' This message depends only on no exception being thrown; the script's exit code is
            ' not read.
            ResultOut_TextBox.Text = "Change Machine Name Successful."
        Catch ex As Exception
            ResultOut_TextBox.Text = ex.Message
        End Try
    End Sub

    Private Sub Cust_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cust_Button.Click
        Dim str_Out As String
        'Variable to hold the file content
        Dim SQL_Path As String = "C:\share\RenameServer\RenameServer.SQL"
        Dim SQL_Copy As String = "C:\share\RenameServer\RenameServer_Copy.SQL"
        Dim strLogFile As String = "C:\share\RenameServer\RenameServer.log"
        Dim strCmdPath As String = "C:\share\RenameServer\RenameServer.cmd"
        Dim strCmdCopy As String = "C:\share\RenameServer\RenameServer_Copy.cmd"

        Try
            ' A copy is taken here only when RenameServer_Copy.SQL does not exist already; an
            ' existing one is kept for the Move at the end.
            If Not File.Exists(SQL_Copy) Then File.Copy(SQL_Path, SQL_Copy)
            Dim fileReader_SQL As StreamReader = New StreamReader(SQL_Path)
            Dim str_SQL_Content As String = fileReader_SQL.ReadToEnd()
            fileReader_SQL.Close()
            File.Delete(SQL_Path)
            ' SITE_NAME_VAL is replaced before MACHINE_NAME, and both values come from the form;
            ' MachineName_TextBox is disabled at load, so it holds the computer name.
            str_SQL_Content = str_SQL_Content.Replace("SITE_NAME_VAL", SiteName_TextBox.Text)
            str_SQL_Content = str_SQL_Content.Replace("MACHINE_NAME", MachineName_TextBox.Text)
            Dim sw_SQL As StreamWriter = Nothing
            sw_SQL = File.CreateText(SQL_Path)
            sw_SQL.WriteLine(str_SQL_Content)
            sw_SQL.Close()

            Dim rKey As Microsoft.Win32.RegistryKey
            ' OpenSubKey with True opens the key for writing; if the key is missing it returns
            ' Nothing, and SetValue then throws into the Catch.
            rKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Cypress", True)
            rKey.SetValue("SiteID", SiteID_TextBox.Text)
            rKey.Close()
            Dim start_info As ProcessStartInfo = New ProcessStartInfo(strCmdPath)
            Dim p_Rename As Process = New Process
            p_Rename.StartInfo = start_info
            p_Rename.Start()
            p_Rename.WaitForExit()

            ' The log is read only after the script has exited, and its whole text is shown in
            ' TextBox3.
            Dim fr_logFile As StreamReader = New StreamReader(strLogFile)
            str_Out = fr_logFile.ReadToEnd()
            fr_logFile.Close()
            File.Delete(SQL_Path)
            File.Move(SQL_Copy, SQL_Path)
            TextBox3.Text = str_Out
        Catch ex As Exception
            TextBox3.Text = ex.Message
        End Try

    End Sub

    ''' <summary>
    ''' End stops the application at once, without further form events.
    ''' </summary>
    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click
        End
    End Sub


    Private Sub Verify_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim verifyinfo As ProcessStartInfo = New ProcessStartInfo("C:\share\RenameServer\Keyfinder.exe")
        Dim p_Verfiy As Process = New Process
        p_Verfiy.StartInfo = verifyinfo
        p_Verfiy.Start()
        p_Verfiy.WaitForExit()
    End Sub


    Private Sub SiteName_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SiteName_Button.Click
        'ver 1.1
        Dim str_Out As String
        'Variable to hold the file content
        Dim SQL_Path As String = "C:\share\RenameServer\ChangeSiteName.SQL"
        Dim SQL_Copy As String = "C:\share\RenameServer\ChangeSiteName_Copy.SQL"
        Dim strLogFile As String = "C:\share\RenameServer\ChangeSiteName.log"
        Dim strCmdPath As String = "C:\share\RenameServer\ChangeSiteName.cmd"

        Try
            ' This copy runs every time, so an existing _Copy file makes File.Copy throw before
            ' ChangeSiteName.SQL is touched.
            File.Copy(SQL_Path, SQL_Copy)
            Dim fileReader_SQL As StreamReader = New StreamReader(SQL_Path)
            Dim str_SQL_Content As String = fileReader_SQL.ReadToEnd()
            fileReader_SQL.Close()
            File.Delete(SQL_Path)
            str_SQL_Content = str_SQL_Content.Replace("SITE_NAME_VAL", SiteName1_TextBox.Text)
            Dim sw_SQL As StreamWriter = Nothing
            sw_SQL = File.CreateText(SQL_Path)
            sw_SQL.WriteLine(str_SQL_Content)
            sw_SQL.Close()


            Dim start_info As ProcessStartInfo = New ProcessStartInfo(strCmdPath)
            Dim p_Rename As Process = New Process
            p_Rename.StartInfo = start_info
            p_Rename.Start()
            p_Rename.WaitForExit()

            Dim fr_logFile As StreamReader = New StreamReader(strLogFile)
            str_Out = fr_logFile.ReadToEnd()
            fr_logFile.Close()
            File.Delete(SQL_Path)
            File.Move(SQL_Copy, SQL_Path)
            TextBox2.Text = str_Out
        Catch ex As Exception
            TextBox2.Text = ex.Message
        End Try

    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' All three name boxes start with the current computer name, and only MachineName_TextBox
        ' is locked against editing.
        MachineName_TextBox.Text = My.Computer.Name
        Name_TextBox.Text = My.Computer.Name
        SiteName_TextBox.Text = My.Computer.Name
        MachineName_TextBox.Enabled = False
    End Sub
End Class
