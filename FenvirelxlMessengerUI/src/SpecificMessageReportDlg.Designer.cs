namespace Fenvirel.xlMessenger.UI
{
      partial class SpecificMessageReportDlg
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
                  this.label1 = new System.Windows.Forms.Label();
                  this.txtMessageId = new System.Windows.Forms.TextBox();
                  this.btnOK = new System.Windows.Forms.Button();
                  this.btnCancel = new System.Windows.Forms.Button();
                  this.SuspendLayout();
                  // 
                  // label1
                  // 
                  this.label1.AutoSize = true;
                  this.label1.Location = new System.Drawing.Point(12, 18);
                  this.label1.Name = "label1";
                  this.label1.Size = new System.Drawing.Size(139, 17);
                  this.label1.TabIndex = 0;
                  this.label1.Text = "Message &Reference:";
                  // 
                  // txtMessageId
                  // 
                  this.txtMessageId.Location = new System.Drawing.Point(157, 15);
                  this.txtMessageId.Name = "txtMessageId";
                  this.txtMessageId.Size = new System.Drawing.Size(315, 22);
                  this.txtMessageId.TabIndex = 1;
                  // 
                  // btnOK
                  // 
                  this.btnOK.Location = new System.Drawing.Point(266, 56);
                  this.btnOK.Name = "btnOK";
                  this.btnOK.Size = new System.Drawing.Size(100, 28);
                  this.btnOK.TabIndex = 2;
                  this.btnOK.Text = "&OK";
                  this.btnOK.UseVisualStyleBackColor = true;
                  this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
                  // 
                  // btnCancel
                  // 
                  this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
                  this.btnCancel.Location = new System.Drawing.Point(372, 56);
                  this.btnCancel.Name = "btnCancel";
                  this.btnCancel.Size = new System.Drawing.Size(100, 28);
                  this.btnCancel.TabIndex = 3;
                  this.btnCancel.Text = "&Cancel";
                  this.btnCancel.UseVisualStyleBackColor = true;
                  this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
                  // 
                  // SpecificMessageReportDlg
                  // 
                  this.AcceptButton = this.btnOK;
                  this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
                  this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
                  this.CancelButton = this.btnCancel;
                  this.ClientSize = new System.Drawing.Size(484, 96);
                  this.Controls.Add(this.btnCancel);
                  this.Controls.Add(this.btnOK);
                  this.Controls.Add(this.txtMessageId);
                  this.Controls.Add(this.label1);
                  this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
                  this.MaximizeBox = false;
                  this.MinimizeBox = false;
                  this.Name = "SpecificMessageReportDlg";
                  this.ShowInTaskbar = false;
                  this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
                  this.Text = "SpecificMessageReportDlg";
                  this.ResumeLayout(false);
                  this.PerformLayout();
            }

            #endregion

            private System.Windows.Forms.Label label1;
            private System.Windows.Forms.TextBox txtMessageId;
            private System.Windows.Forms.Button btnOK;
            private System.Windows.Forms.Button btnCancel;
      }
}
