namespace Fenvirel.xlMessenger.UI
{
      partial class ScheduledSpecifierDlg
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
                  this.rbAllMessages = new System.Windows.Forms.RadioButton();
                  this.rbDateRange = new System.Windows.Forms.RadioButton();
                  this.lblFrom = new System.Windows.Forms.Label();
                  this.dtpFrom = new System.Windows.Forms.DateTimePicker();
                  this.lblTo = new System.Windows.Forms.Label();
                  this.dtpTo = new System.Windows.Forms.DateTimePicker();
                  this.btnOK = new System.Windows.Forms.Button();
                  this.btnCancel = new System.Windows.Forms.Button();
                  this.SuspendLayout();
                  // 
                  // rbAllMessages
                  // 
                  this.rbAllMessages.AutoSize = true;
                  this.rbAllMessages.Checked = true;
                  this.rbAllMessages.Location = new System.Drawing.Point(12, 12);
                  this.rbAllMessages.Name = "rbAllMessages";
                  this.rbAllMessages.Size = new System.Drawing.Size(200, 21);
                  this.rbAllMessages.TabIndex = 0;
                  this.rbAllMessages.TabStop = true;
                  this.rbAllMessages.Text = "&All scheduled messages";
                  this.rbAllMessages.UseVisualStyleBackColor = true;
                  // 
                  // rbDateRange
                  // 
                  this.rbDateRange.AutoSize = true;
                  this.rbDateRange.Location = new System.Drawing.Point(12, 40);
                  this.rbDateRange.Name = "rbDateRange";
                  this.rbDateRange.Size = new System.Drawing.Size(260, 21);
                  this.rbDateRange.TabIndex = 1;
                  this.rbDateRange.Text = "Messages scheduled &within the days";
                  this.rbDateRange.UseVisualStyleBackColor = true;
                  this.rbDateRange.CheckedChanged += new System.EventHandler(this.rbDateRange_CheckedChanged);
                  // 
                  // lblFrom
                  // 
                  this.lblFrom.AutoSize = true;
                  this.lblFrom.Location = new System.Drawing.Point(32, 74);
                  this.lblFrom.Name = "lblFrom";
                  this.lblFrom.Size = new System.Drawing.Size(44, 17);
                  this.lblFrom.TabIndex = 2;
                  this.lblFrom.Text = "&From:";
                  // 
                  // dtpFrom
                  // 
                  this.dtpFrom.Enabled = false;
                  this.dtpFrom.Format = System.Windows.Forms.DateTimePickerFormat.Short;
                  this.dtpFrom.Location = new System.Drawing.Point(82, 70);
                  this.dtpFrom.Name = "dtpFrom";
                  this.dtpFrom.Size = new System.Drawing.Size(120, 22);
                  this.dtpFrom.TabIndex = 3;
                  // 
                  // lblTo
                  // 
                  this.lblTo.AutoSize = true;
                  this.lblTo.Location = new System.Drawing.Point(216, 74);
                  this.lblTo.Name = "lblTo";
                  this.lblTo.Size = new System.Drawing.Size(29, 17);
                  this.lblTo.TabIndex = 4;
                  this.lblTo.Text = "&To:";
                  // 
                  // dtpTo
                  // 
                  this.dtpTo.Enabled = false;
                  this.dtpTo.Format = System.Windows.Forms.DateTimePickerFormat.Short;
                  this.dtpTo.Location = new System.Drawing.Point(252, 70);
                  this.dtpTo.Name = "dtpTo";
                  this.dtpTo.Size = new System.Drawing.Size(120, 22);
                  this.dtpTo.TabIndex = 5;
                  // 
                  // btnOK
                  // 
                  this.btnOK.Location = new System.Drawing.Point(166, 112);
                  this.btnOK.Name = "btnOK";
                  this.btnOK.Size = new System.Drawing.Size(100, 28);
                  this.btnOK.TabIndex = 6;
                  this.btnOK.Text = "&OK";
                  this.btnOK.UseVisualStyleBackColor = true;
                  this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
                  // 
                  // btnCancel
                  // 
                  this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
                  this.btnCancel.Location = new System.Drawing.Point(272, 112);
                  this.btnCancel.Name = "btnCancel";
                  this.btnCancel.Size = new System.Drawing.Size(100, 28);
                  this.btnCancel.TabIndex = 7;
                  this.btnCancel.Text = "&Cancel";
                  this.btnCancel.UseVisualStyleBackColor = true;
                  this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
                  // 
                  // ScheduledSpecifierDlg
                  // 
                  this.AcceptButton = this.btnOK;
                  this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
                  this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
                  this.CancelButton = this.btnCancel;
                  this.ClientSize = new System.Drawing.Size(384, 152);
                  this.Controls.Add(this.btnCancel);
                  this.Controls.Add(this.btnOK);
                  this.Controls.Add(this.dtpTo);
                  this.Controls.Add(this.lblTo);
                  this.Controls.Add(this.dtpFrom);
                  this.Controls.Add(this.lblFrom);
                  this.Controls.Add(this.rbDateRange);
                  this.Controls.Add(this.rbAllMessages);
                  this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
                  this.MaximizeBox = false;
                  this.MinimizeBox = false;
                  this.Name = "ScheduledSpecifierDlg";
                  this.ShowInTaskbar = false;
                  this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
                  this.Text = "ScheduledSpecifierDlg";
                  this.ResumeLayout(false);
                  this.PerformLayout();
            }

            #endregion

            private System.Windows.Forms.RadioButton rbAllMessages;
            private System.Windows.Forms.RadioButton rbDateRange;
            private System.Windows.Forms.Label lblFrom;
            private System.Windows.Forms.DateTimePicker dtpFrom;
            private System.Windows.Forms.Label lblTo;
            private System.Windows.Forms.DateTimePicker dtpTo;
            private System.Windows.Forms.Button btnOK;
            private System.Windows.Forms.Button btnCancel;
      }
}
