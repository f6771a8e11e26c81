namespace Fenvirel.xlMessenger.UI
{
      partial class ConnectionSettingsCapture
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
                  this.lblInfo = new System.Windows.Forms.Label();
                  this.lblDomain = new System.Windows.Forms.Label();
                  this.txtDomain = new System.Windows.Forms.TextBox();
                  this.btnOK = new System.Windows.Forms.Button();
                  this.btnCancel = new System.Windows.Forms.Button();
                  this.SuspendLayout();
                  // 
                  // lblInfo
                  // 
                  this.lblInfo.Location = new System.Drawing.Point(12, 12);
                  this.lblInfo.Name = "lblInfo";
                  this.lblInfo.Size = new System.Drawing.Size(360, 36);
                  this.lblInfo.TabIndex = 0;
                  this.lblInfo.Text = "Enter the domain of your messaging service, e.g. example.com.";
                  // 
                  // lblDomain
                  // 
                  this.lblDomain.AutoSize = true;
                  this.lblDomain.Location = new System.Drawing.Point(12, 58);
                  this.lblDomain.Name = "lblDomain";
                  this.lblDomain.Size = new System.Drawing.Size(60, 17);
                  this.lblDomain.TabIndex = 1;
                  this.lblDomain.Text = "&Domain:";
                  // 
                  // txtDomain
                  // 
                  this.txtDomain.Location = new System.Drawing.Point(100, 55);
                  this.txtDomain.Name = "txtDomain";
                  this.txtDomain.Size = new System.Drawing.Size(272, 22);
                  this.txtDomain.TabIndex = 2;
                  // 
                  // btnOK
                  // 
                  this.btnOK.Location = new System.Drawing.Point(166, 96);
                  this.btnOK.Name = "btnOK";
                  this.btnOK.Size = new System.Drawing.Size(100, 28);
                  this.btnOK.TabIndex = 3;
                  this.btnOK.Text = "&OK";
                  this.btnOK.UseVisualStyleBackColor = true;
                  this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
                  // 
                  // btnCancel
                  // 
                  this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
                  this.btnCancel.Location = new System.Drawing.Point(272, 96);
                  this.btnCancel.Name = "btnCancel";
                  this.btnCancel.Size = new System.Drawing.Size(100, 28);
                  this.btnCancel.TabIndex = 4;
                  this.btnCancel.Text = "&Cancel";
                  this.btnCancel.UseVisualStyleBackColor = true;
                  this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
                  // 
                  // ConnectionSettingsCapture
                  // 
                  this.AcceptButton = this.btnOK;
                  this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
                  this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
                  this.CancelButton = this.btnCancel;
                  this.ClientSize = new System.Drawing.Size(384, 136);
                  this.Controls.Add(this.btnCancel);
                  this.Controls.Add(this.btnOK);
                  this.Controls.Add(this.txtDomain);
                  this.Controls.Add(this.lblDomain);
                  this.Controls.Add(this.lblInfo);
                  this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
                  this.MaximizeBox = false;
                  this.MinimizeBox = false;
                  this.Name = "ConnectionSettingsCapture";
                  this.ShowInTaskbar = false;
                  this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
                  this.Text = "ConnectionSettingsCapture";
                  this.ResumeLayout(false);
                  this.PerformLayout();
            }

            #endregion

            private System.Windows.Forms.Label lblInfo;
            private System.Windows.Forms.Label lblDomain;
            private System.Windows.Forms.TextBox txtDomain;
            private System.Windows.Forms.Button btnOK;
            private System.Windows.Forms.Button btnCancel;
      }
}
