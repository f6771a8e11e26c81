namespace Fenvirel.xlMessenger.UI
{
      partial class ProgressDlg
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
                  this.lblProgress = new System.Windows.Forms.Label();
                  this.pbProgress = new System.Windows.Forms.ProgressBar();
                  this.btnCancel = new System.Windows.Forms.Button();
                  this.SuspendLayout();
                  // 
                  // lblProgress
                  // 
                  this.lblProgress.Location = new System.Drawing.Point(12, 12);
                  this.lblProgress.Name = "lblProgress";
                  this.lblProgress.Size = new System.Drawing.Size(360, 20);
                  this.lblProgress.TabIndex = 0;
                  // 
                  // pbProgress
                  // 
                  this.pbProgress.Location = new System.Drawing.Point(12, 38);
                  this.pbProgress.Name = "pbProgress";
                  this.pbProgress.Size = new System.Drawing.Size(360, 20);
                  this.pbProgress.TabIndex = 1;
                  // 
                  // btnCancel
                  // 
                  this.btnCancel.Enabled = false;
                  this.btnCancel.Location = new System.Drawing.Point(272, 70);
                  this.btnCancel.Name = "btnCancel";
                  this.btnCancel.Size = new System.Drawing.Size(100, 28);
                  this.btnCancel.TabIndex = 2;
                  this.btnCancel.Text = "&Cancel";
                  this.btnCancel.UseVisualStyleBackColor = true;
                  this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
                  // 
                  // ProgressDlg
                  // 
                  this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
                  this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
                  this.ClientSize = new System.Drawing.Size(384, 108);
                  this.ControlBox = false;
                  this.Controls.Add(this.btnCancel);
                  this.Controls.Add(this.pbProgress);
                  this.Controls.Add(this.lblProgress);
                  this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
                  this.MaximizeBox = false;
                  this.MinimizeBox = false;
                  this.Name = "ProgressDlg";
                  this.ShowInTaskbar = false;
                  this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
                  this.Text = "ProgressDlg";
                  this.ResumeLayout(false);
            }

            #endregion

            private System.Windows.Forms.Label lblProgress;
            private System.Windows.Forms.ProgressBar pbProgress;
            private System.Windows.Forms.Button btnCancel;
      }
}
