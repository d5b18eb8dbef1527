using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace LoRa_IND_DeviceImporter
{
    public partial class frmGatewayManager : Form
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private IContainer components = null;
        private Button Manager_OK_Button;
        private Label label3;
        private ComboBox Manager_Combo_FSB;
        private Button Manager_Set_FSB_Button;
        private TextBox tbGateway_Management;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.Manager_OK_Button = new System.Windows.Forms.Button();
            this.label3 = new System.Windows.Forms.Label();
            this.Manager_Combo_FSB = new System.Windows.Forms.ComboBox();
            this.Manager_Set_FSB_Button = new System.Windows.Forms.Button();
            this.tbGateway_Management = new System.Windows.Forms.TextBox();
            this.SuspendLayout();
            // 
            // Manager_OK_Button
            // 
            this.Manager_OK_Button.Font = new System.Drawing.Font("Constantia", 13.8F);
            this.Manager_OK_Button.Location = new System.Drawing.Point(155, 161);
            this.Manager_OK_Button.Name = "Manager_OK_Button";
            this.Manager_OK_Button.Size = new System.Drawing.Size(78, 30);
            this.Manager_OK_Button.TabIndex = 4;
            this.Manager_OK_Button.Text = "Close";
            this.Manager_OK_Button.UseVisualStyleBackColor = true;
            this.Manager_OK_Button.Click += new System.EventHandler(this.Manager_OK_Button_Click);
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Font = new System.Drawing.Font("Constantia", 13.8F);
            this.label3.Location = new System.Drawing.Point(18, 31);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(190, 23);
            this.label3.TabIndex = 0;
            this.label3.Text = "Frequency Sub Band: ";
            // 
            // Manager_Combo_FSB
            // 
            this.Manager_Combo_FSB.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.Manager_Combo_FSB.Font = new System.Drawing.Font("Microsoft Sans Serif", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point,
        ((byte)(0)));
            this.Manager_Combo_FSB.FormattingEnabled = true;
            this.Manager_Combo_FSB.Items.AddRange(new object[] {"1", "2", "3", "4", "5", "6", "7", "8"});
            this.Manager_Combo_FSB.Location = new System.Drawing.Point(204, 29);
            this.Manager_Combo_FSB.Name = "Manager_Combo_FSB";
            this.Manager_Combo_FSB.Size = new System.Drawing.Size(67, 28);
            this.Manager_Combo_FSB.TabIndex = 1;
            // 
            // Manager_Set_FSB_Button
            // 
            this.Manager_Set_FSB_Button.Font = new System.Drawing.Font("Constantia", 13.8F);
            this.Manager_Set_FSB_Button.Location = new System.Drawing.Point(289, 27);
            this.Manager_Set_FSB_Button.Name = "Manager_Set_FSB_Button";
            this.Manager_Set_FSB_Button.Size = new System.Drawing.Size(78, 30);
            this.Manager_Set_FSB_Button.TabIndex = 2;
            this.Manager_Set_FSB_Button.Text = "Set";
            this.Manager_Set_FSB_Button.UseVisualStyleBackColor = true;
            this.Manager_Set_FSB_Button.Click += new System.EventHandler(this.Manager_Set_FSB_Button_Click);
            // 
            // tbGateway_Management
            // 
            this.tbGateway_Management.Font = new System.Drawing.Font("Courier New", 9.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point,
        ((byte)(0)));
            this.tbGateway_Management.Location = new System.Drawing.Point(22, 65);
            this.tbGateway_Management.Multiline = true;
            this.tbGateway_Management.Name = "tbGateway_Management";
            this.tbGateway_Management.ReadOnly = true;
            this.tbGateway_Management.ScrollBars = System.Windows.Forms.ScrollBars.Both;
            this.tbGateway_Management.Size = new System.Drawing.Size(345, 87);
            this.tbGateway_Management.TabIndex = 3;
            this.tbGateway_Management.WordWrap = false;
            // 
            // frmGatewayManager
            // 
            this.AcceptButton = this.Manager_OK_Button;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(388, 200);
            this.ControlBox = false;
            this.Controls.Add(this.tbGateway_Management);
            this.Controls.Add(this.Manager_Set_FSB_Button);
            this.Controls.Add(this.Manager_Combo_FSB);
            this.Controls.Add(this.label3);
            this.Controls.Add(this.Manager_OK_Button);
            this.DoubleBuffered = true;
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmGatewayManager";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Gateway Management";
            this.ResumeLayout(false);
            this.PerformLayout();
        }
        #endregion
    }
}
