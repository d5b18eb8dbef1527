<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.TabControl1 = New System.Windows.Forms.TabControl
        Me.TabPage1 = New System.Windows.Forms.TabPage
        Me.Label12 = New System.Windows.Forms.Label
        Me.Label9 = New System.Windows.Forms.Label
        Me.ResultOut_TextBox = New System.Windows.Forms.TextBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.CompNameChange_Button = New System.Windows.Forms.Button
        Me.Name_TextBox = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.TabPage3 = New System.Windows.Forms.TabPage
        Me.Label18 = New System.Windows.Forms.Label
        Me.Label11 = New System.Windows.Forms.Label
        Me.TextBox3 = New System.Windows.Forms.TextBox
        Me.Cust_Button = New System.Windows.Forms.Button
        Me.MachineName_TextBox = New System.Windows.Forms.TextBox
        Me.SiteID_TextBox = New System.Windows.Forms.TextBox
        Me.SiteName_TextBox = New System.Windows.Forms.TextBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me.Label8 = New System.Windows.Forms.Label
        Me.TabPage4 = New System.Windows.Forms.TabPage
        Me.Label17 = New System.Windows.Forms.Label
        Me.TextBox2 = New System.Windows.Forms.TextBox
        Me.SiteName_Button = New System.Windows.Forms.Button
        Me.SiteName1_TextBox = New System.Windows.Forms.TextBox
        Me.Label15 = New System.Windows.Forms.Label
        Me.Label16 = New System.Windows.Forms.Label
        Me.Button5 = New System.Windows.Forms.Button
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabPage3.SuspendLayout()
        Me.TabPage4.SuspendLayout()
        Me.SuspendLayout()
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage3)
        Me.TabControl1.Controls.Add(Me.TabPage4)
        Me.TabControl1.Location = New System.Drawing.Point(12, 12)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(575, 356)
        Me.TabControl1.TabIndex = 0
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.Label12)
        Me.TabPage1.Controls.Add(Me.Label9)
        Me.TabPage1.Controls.Add(Me.ResultOut_TextBox)
        Me.TabPage1.Controls.Add(Me.Label4)
        Me.TabPage1.Controls.Add(Me.CompNameChange_Button)
        Me.TabPage1.Controls.Add(Me.Name_TextBox)
        Me.TabPage1.Controls.Add(Me.Label1)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(567, 330)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Computer Name Change"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label12.Location = New System.Drawing.Point(6, 32)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(245, 20)
        Me.Label12.TabIndex = 12
        Me.Label12.Text = "Must Reboot the server after this."
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.Location = New System.Drawing.Point(6, 12)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(556, 20)
        Me.Label9.TabIndex = 12
        Me.Label9.Text = "Enter the computer new name here and select Ok button e.g. TALVITRAServer30. "
        '
        'ResultOut_TextBox
        '
        Me.ResultOut_TextBox.Location = New System.Drawing.Point(85, 128)
        Me.ResultOut_TextBox.Multiline = True
        Me.ResultOut_TextBox.Name = "ResultOut_TextBox"
        Me.ResultOut_TextBox.Size = New System.Drawing.Size(316, 117)
        Me.ResultOut_TextBox.TabIndex = 11
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(81, 110)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(95, 20)
        Me.Label4.TabIndex = 10
        Me.Label4.Text = "Result Out"
        '
        'CompNameChange_Button
        '
        Me.CompNameChange_Button.Location = New System.Drawing.Point(424, 126)
        Me.CompNameChange_Button.Name = "CompNameChange_Button"
        Me.CompNameChange_Button.Size = New System.Drawing.Size(75, 23)
        Me.CompNameChange_Button.TabIndex = 8
        Me.CompNameChange_Button.Text = "Ok"
        Me.CompNameChange_Button.UseVisualStyleBackColor = True
        '
        'Name_TextBox
        '
        Me.Name_TextBox.Location = New System.Drawing.Point(225, 80)
        Me.Name_TextBox.Name = "Name_TextBox"
        Me.Name_TextBox.Size = New System.Drawing.Size(176, 20)
        Me.Name_TextBox.TabIndex = 7
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(81, 78)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(138, 20)
        Me.Label1.TabIndex = 6
        Me.Label1.Text = "Computer Name"
        '
        'TabPage3
        '
        Me.TabPage3.Controls.Add(Me.Label18)
        Me.TabPage3.Controls.Add(Me.Label11)
        Me.TabPage3.Controls.Add(Me.TextBox3)
        Me.TabPage3.Controls.Add(Me.Cust_Button)
        Me.TabPage3.Controls.Add(Me.MachineName_TextBox)
        Me.TabPage3.Controls.Add(Me.SiteID_TextBox)
        Me.TabPage3.Controls.Add(Me.SiteName_TextBox)
        Me.TabPage3.Controls.Add(Me.Label5)
        Me.TabPage3.Controls.Add(Me.Label6)
        Me.TabPage3.Controls.Add(Me.Label7)
        Me.TabPage3.Controls.Add(Me.Label8)
        Me.TabPage3.Location = New System.Drawing.Point(4, 22)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage3.Size = New System.Drawing.Size(567, 330)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Text = "Server Customization"
        Me.TabPage3.UseVisualStyleBackColor = True
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label18.Location = New System.Drawing.Point(67, 30)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(402, 17)
        Me.Label18.TabIndex = 14
        Me.Label18.Text = "After the change Reboot the server. SiteID should be Numeric."
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label11.Location = New System.Drawing.Point(67, 13)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(380, 17)
        Me.Label11.TabIndex = 14
        Me.Label11.Text = "Enter Site Name and unique siteID# here. e.g. Lakeview, 30"
        '
        'TextBox3
        '
        Me.TextBox3.Location = New System.Drawing.Point(70, 195)
        Me.TextBox3.Multiline = True
        Me.TextBox3.Name = "TextBox3"
        Me.TextBox3.Size = New System.Drawing.Size(454, 118)
        Me.TextBox3.TabIndex = 13
        '
        'Cust_Button
        '
        Me.Cust_Button.Location = New System.Drawing.Point(449, 61)
        Me.Cust_Button.Name = "Cust_Button"
        Me.Cust_Button.Size = New System.Drawing.Size(75, 23)
        Me.Cust_Button.TabIndex = 11
        Me.Cust_Button.Text = "Ok"
        Me.Cust_Button.UseVisualStyleBackColor = True
        '
        'MachineName_TextBox
        '
        Me.MachineName_TextBox.Location = New System.Drawing.Point(226, 118)
        Me.MachineName_TextBox.Name = "MachineName_TextBox"
        Me.MachineName_TextBox.Size = New System.Drawing.Size(153, 20)
        Me.MachineName_TextBox.TabIndex = 10
        '
        'SiteID_TextBox
        '
        Me.SiteID_TextBox.Location = New System.Drawing.Point(226, 92)
        Me.SiteID_TextBox.Name = "SiteID_TextBox"
        Me.SiteID_TextBox.Size = New System.Drawing.Size(153, 20)
        Me.SiteID_TextBox.TabIndex = 9
        '
        'SiteName_TextBox
        '
        Me.SiteName_TextBox.Location = New System.Drawing.Point(226, 66)
        Me.SiteName_TextBox.Name = "SiteName_TextBox"
        Me.SiteName_TextBox.Size = New System.Drawing.Size(153, 20)
        Me.SiteName_TextBox.TabIndex = 8
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(66, 126)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(127, 20)
        Me.Label5.TabIndex = 5
        Me.Label5.Text = "Machine Name"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(66, 92)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(65, 20)
        Me.Label6.TabIndex = 4
        Me.Label6.Text = "Site ID"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.Location = New System.Drawing.Point(66, 172)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(95, 20)
        Me.Label7.TabIndex = 7
        Me.Label7.Text = "Result Out"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.Location = New System.Drawing.Point(66, 64)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(92, 20)
        Me.Label8.TabIndex = 6
        Me.Label8.Text = "Site Name"
        '
        'TabPage4
        '
        Me.TabPage4.Controls.Add(Me.Label17)
        Me.TabPage4.Controls.Add(Me.TextBox2)
        Me.TabPage4.Controls.Add(Me.SiteName_Button)
        Me.TabPage4.Controls.Add(Me.SiteName1_TextBox)
        Me.TabPage4.Controls.Add(Me.Label15)
        Me.TabPage4.Controls.Add(Me.Label16)
        Me.TabPage4.Location = New System.Drawing.Point(4, 22)
        Me.TabPage4.Name = "TabPage4"
        Me.TabPage4.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage4.Size = New System.Drawing.Size(567, 330)
        Me.TabPage4.TabIndex = 3
        Me.TabPage4.Text = "Site Name"
        Me.TabPage4.UseVisualStyleBackColor = True
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label17.Location = New System.Drawing.Point(53, 26)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(332, 17)
        Me.Label17.TabIndex = 19
        Me.Label17.Text = "Enter Site Name and click Ok to save. e.g. Lakeview"
        '
        'TextBox2
        '
        Me.TextBox2.Location = New System.Drawing.Point(58, 173)
        Me.TextBox2.Multiline = True
        Me.TextBox2.Name = "TextBox2"
        Me.TextBox2.Size = New System.Drawing.Size(454, 118)
        Me.TextBox2.TabIndex = 18
        '
        'SiteName_Button
        '
        Me.SiteName_Button.Location = New System.Drawing.Point(435, 81)
        Me.SiteName_Button.Name = "SiteName_Button"
        Me.SiteName_Button.Size = New System.Drawing.Size(75, 23)
        Me.SiteName_Button.TabIndex = 17
        Me.SiteName_Button.Text = "Ok"
        Me.SiteName_Button.UseVisualStyleBackColor = True
        '
        'SiteName1_TextBox
        '
        Me.SiteName1_TextBox.Location = New System.Drawing.Point(212, 86)
        Me.SiteName1_TextBox.Name = "SiteName1_TextBox"
        Me.SiteName1_TextBox.Size = New System.Drawing.Size(153, 20)
        Me.SiteName1_TextBox.TabIndex = 16
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label15.Location = New System.Drawing.Point(54, 150)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(95, 20)
        Me.Label15.TabIndex = 15
        Me.Label15.Text = "Result Out"
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label16.Location = New System.Drawing.Point(52, 84)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(92, 20)
        Me.Label16.TabIndex = 14
        Me.Label16.Text = "Site Name"
        '
        'Button5
        '
        Me.Button5.Location = New System.Drawing.Point(253, 374)
        Me.Button5.Name = "Button5"
        Me.Button5.Size = New System.Drawing.Size(75, 23)
        Me.Button5.TabIndex = 11
        Me.Button5.Text = "Close"
        Me.Button5.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(607, 409)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.Button5)
        Me.Name = "Form1"
        Me.Text = "GalviLio"
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.TabPage3.ResumeLayout(False)
        Me.TabPage3.PerformLayout()
        Me.TabPage4.ResumeLayout(False)
        Me.TabPage4.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage3 As System.Windows.Forms.TabPage
    Friend WithEvents ResultOut_TextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents CompNameChange_Button As System.Windows.Forms.Button
    Friend WithEvents Name_TextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents TextBox3 As System.Windows.Forms.TextBox
    Friend WithEvents Button5 As System.Windows.Forms.Button
    Friend WithEvents Cust_Button As System.Windows.Forms.Button
    Friend WithEvents MachineName_TextBox As System.Windows.Forms.TextBox
    Friend WithEvents SiteID_TextBox As System.Windows.Forms.TextBox
    Friend WithEvents SiteName_TextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents TabPage4 As System.Windows.Forms.TabPage
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents TextBox2 As System.Windows.Forms.TextBox
    Friend WithEvents SiteName_Button As System.Windows.Forms.Button
    Friend WithEvents SiteName1_TextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents Label18 As System.Windows.Forms.Label

End Class
