namespace Fenvirel.xlMessenger.UI
{
      partial class HostServerSettingsDlg
      {
            private System.ComponentModel.IContainer components = null;

            protected override void Dispose(bool disposing)
            {
                  if (disposing && (components != null))
                  {
                        components.Dispose();
                  }
                  base.Dispose(disposing);
            }

            #region Windows Form Designer generated code

            private void InitializeComponent()
            {
                  this.lblHost = new System.Windows.Forms.Label();
                  this.txtHost = new System.Windows.Forms.TextBox();
                  this.lblScheme = new System.Windows.Forms.Label();
                  this.cmbScheme = new System.Windows.Forms.ComboBox();
                  this.lblPort = new System.Windows.Forms.Label();
                  this.nudPort = new System.Windows.Forms.NumericUpDown();
                  this.btnOK = new System.Windows.Forms.Button();
                  this.btnCancel = new System.Windows.Forms.Button();
                  ((System.ComponentModel.ISupportInitialize)(this.nudPort)).BeginInit();
                  this.SuspendLayout();
                  // 
                  // lblHost
                  // 
                  this.lblHost.AutoSize = true;
                  this.lblHost.Location = new System.Drawing.Point(12, 18);
                  this.lblHost.Name = "lblHost";
                  this.lblHost.Size = new System.Drawing.Size(60, 17);
                  this.lblHost.TabIndex = 0;
                  this.lblHost.Text = "&Domain:";
                  // 
                  // txtHost
                  // 
                  this.txtHost.Location = new System.Drawing.Point(100, 15);
                  this.txtHost.Name = "txtHost";
                  this.txtHost.Size = new System.Drawing.Size(272, 22);
                  this.txtHost.TabIndex = 1;
                  // 
                  // lblScheme
                  // 
                  this.lblScheme.AutoSize = true;
                  this.lblScheme.Location = new System.Drawing.Point(12, 52);
                  this.lblScheme.Name = "lblScheme";
                  this.lblScheme.Size = new System.Drawing.Size(62, 17);
                  this.lblScheme.TabIndex = 2;
                  this.lblScheme.Text = "&Scheme:";
                  // 
                  // cmbScheme
                  // 
                  this.cmbScheme.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
                  this.cmbScheme.Location = new System.Drawing.Point(100, 49);
                  this.cmbScheme.Name = "cmbScheme";
                  this.cmbScheme.Size = new System.Drawing.Size(120, 24);
                  this.cmbScheme.TabIndex = 3;
                  this.cmbScheme.SelectionChangeCommitted += new System.EventHandler(this.cmbScheme_SelectionChangeCommitted);
                  // 
                  // lblPort
                  // 
                  this.lblPort.AutoSize = true;
                  this.lblPort.Location = new System.Drawing.Point(12, 86);
                  this.lblPort.Name = "lblPort";
                  this.lblPort.Size = new System.Drawing.Size(38, 17);
                  this.lblPort.TabIndex = 4;
                  this.lblPort.Text = "&Port:";
                  // 
                  // nudPort
                  // 
                  this.nudPort.Location = new System.Drawing.Point(100, 84);
                  this.nudPort.Maximum = new decimal(new int[] { 65535, 0, 0, 0 });
                  this.nudPort.Minimum = new decimal(new int[] { 1, 0, 0, 0 });
                  this.nudPort.Name = "nudPort";
                  this.nudPort.Size = new System.Drawing.Size(120, 22);
                  this.nudPort.TabIndex = 5;
                  this.nudPort.Value = new decimal(new int[] { 443, 0, 0, 0 });
                  // 
                  // btnOK
                  // 
                  this.btnOK.Location = new System.Drawing.Point(166, 124);
                  this.btnOK.Name = "btnOK";
                  this.btnOK.Size = new System.Drawing.Size(100, 28);
                  this.btnOK.TabIndex = 6;
                  this.btnOK.Text = "&Save";
                  this.btnOK.UseVisualStyleBackColor = true;
                  this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
                  // 
                  // btnCancel
                  // 
                  this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
                  this.btnCancel.Location = new System.Drawing.Point(272, 124);
                  this.btnCancel.Name = "btnCancel";
                  this.btnCancel.Size = new System.Drawing.Size(100, 28);
                  this.btnCancel.TabIndex = 7;
                  this.btnCancel.Text = "&Cancel";
                  this.btnCancel.UseVisualStyleBackColor = true;
                  this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
                  // 
                  // HostServerSettingsDlg
                  // 
                  this.AcceptButton = this.btnOK;
                  this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
                  this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
                  this.CancelButton = this.btnCancel;
                  this.ClientSize = new System.Drawing.Size(384, 164);
                  this.Controls.Add(this.btnCancel);
                  this.Controls.Add(this.btnOK);
                  this.Controls.Add(this.nudPort);
                  this.Controls.Add(this.lblPort);
                  this.Controls.Add(this.cmbScheme);
                  this.Controls.Add(this.lblScheme);
                  this.Controls.Add(this.txtHost);
                  this.Controls.Add(this.lblHost);
                  this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
                  this.MaximizeBox = false;
                  this.MinimizeBox = false;
                  this.Name = "HostServerSettingsDlg";
                  this.ShowInTaskbar = false;
                  this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
                  this.Text = "HostServerSettingsDlg";
                  ((System.ComponentModel.ISupportInitialize)(this.nudPort)).EndInit();
                  this.ResumeLayout(false);
                  this.PerformLayout();
            }

            #endregion

            private System.Windows.Forms.Label lblHost;
            private System.Windows.Forms.TextBox txtHost;
            private System.Windows.Forms.Label lblScheme;
            private System.Windows.Forms.ComboBox cmbScheme;
            private System.Windows.Forms.Label lblPort;
            private System.Windows.Forms.NumericUpDown nudPort;
            private System.Windows.Forms.Button btnOK;
            private System.Windows.Forms.Button btnCancel;
      }
}
