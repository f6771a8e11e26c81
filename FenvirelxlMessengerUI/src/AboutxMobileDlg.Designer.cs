namespace Fenvirel.xlMessenger.UI
{
      partial class AboutxMobileDlg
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
                  this.lblAppName = new System.Windows.Forms.Label();
                  this.lblVersion = new System.Windows.Forms.Label();
                  this.lblDescription = new System.Windows.Forms.Label();
                  this.btnOK = new System.Windows.Forms.Button();
                  this.SuspendLayout();
                  // 
                  // lblAppName
                  // 
                  this.lblAppName.Font = new System.Drawing.Font("Microsoft Sans Serif", 12F, System.Drawing.FontStyle.Bold);
                  this.lblAppName.Location = new System.Drawing.Point(12, 12);
                  this.lblAppName.Name = "lblAppName";
                  this.lblAppName.Size = new System.Drawing.Size(360, 24);
                  this.lblAppName.TabIndex = 0;
                  // 
                  // lblVersion
                  // 
                  this.lblVersion.Location = new System.Drawing.Point(12, 42);
                  this.lblVersion.Name = "lblVersion";
                  this.lblVersion.Size = new System.Drawing.Size(360, 20);
                  this.lblVersion.TabIndex = 1;
                  // 
                  // lblDescription
                  // 
                  this.lblDescription.Location = new System.Drawing.Point(12, 68);
                  this.lblDescription.Name = "lblDescription";
                  this.lblDescription.Size = new System.Drawing.Size(360, 40);
                  this.lblDescription.TabIndex = 2;
                  this.lblDescription.Text = "Send SMS and Voice messages from Excel application.";
                  // 
                  // btnOK
                  // 
                  this.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK;
                  this.btnOK.Location = new System.Drawing.Point(272, 116);
                  this.btnOK.Name = "btnOK";
                  this.btnOK.Size = new System.Drawing.Size(100, 28);
                  this.btnOK.TabIndex = 3;
                  this.btnOK.Text = "&OK";
                  this.btnOK.UseVisualStyleBackColor = true;
                  this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
                  // 
                  // AboutxMobileDlg
                  // 
                  this.AcceptButton = this.btnOK;
                  this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
                  this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
                  this.CancelButton = this.btnOK;
                  this.ClientSize = new System.Drawing.Size(384, 156);
                  this.Controls.Add(this.btnOK);
                  this.Controls.Add(this.lblDescription);
                  this.Controls.Add(this.lblVersion);
                  this.Controls.Add(this.lblAppName);
                  this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
                  this.MaximizeBox = false;
                  this.MinimizeBox = false;
                  this.Name = "AboutxMobileDlg";
                  this.ShowInTaskbar = false;
                  this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
                  this.Text = "AboutxMobileDlg";
                  this.ResumeLayout(false);
            }

            #endregion

            private System.Windows.Forms.Label lblAppName;
            private System.Windows.Forms.Label lblVersion;
            private System.Windows.Forms.Label lblDescription;
            private System.Windows.Forms.Button btnOK;
      }
}
