namespace Fenvirel.xlMessenger.UI
{
      partial class MessagesViewDlg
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
                  this.lvMessages = new System.Windows.Forms.ListView();
                  this.lvcSN = new System.Windows.Forms.ColumnHeader();
                  this.lvcReference = new System.Windows.Forms.ColumnHeader();
                  this.lvcSenderId = new System.Windows.Forms.ColumnHeader();
                  this.lvcMessage = new System.Windows.Forms.ColumnHeader();
                  this.lvcScheduleTime = new System.Windows.Forms.ColumnHeader();
                  this.btnClose = new System.Windows.Forms.Button();
                  this.SuspendLayout();
                  // 
                  // lvMessages
                  // 
                  this.lvMessages.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
                        this.lvcSN,
                        this.lvcReference,
                        this.lvcSenderId,
                        this.lvcMessage,
                        this.lvcScheduleTime});
                  this.lvMessages.FullRowSelect = true;
                  this.lvMessages.HideSelection = false;
                  this.lvMessages.Location = new System.Drawing.Point(8, 14);
                  this.lvMessages.MultiSelect = false;
                  this.lvMessages.Name = "lvMessages";
                  this.lvMessages.Size = new System.Drawing.Size(670, 300);
                  this.lvMessages.TabIndex = 0;
                  this.lvMessages.UseCompatibleStateImageBehavior = false;
                  this.lvMessages.View = System.Windows.Forms.View.Details;
                  // 
                  // lvcSN
                  // 
                  this.lvcSN.Text = "#";
                  this.lvcSN.Width = 38;
                  // 
                  // lvcReference
                  // 
                  this.lvcReference.Text = "Message Reference";
                  this.lvcReference.Width = 150;
                  // 
                  // lvcSenderId
                  // 
                  this.lvcSenderId.Text = "Sender ID";
                  this.lvcSenderId.Width = 100;
                  // 
                  // lvcMessage
                  // 
                  this.lvcMessage.Text = "Message";
                  this.lvcMessage.Width = 210;
                  // 
                  // lvcScheduleTime
                  // 
                  this.lvcScheduleTime.Text = "Scheduled For";
                  this.lvcScheduleTime.Width = 150;
                  // 
                  // btnClose
                  // 
                  this.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel;
                  this.btnClose.Location = new System.Drawing.Point(578, 326);
                  this.btnClose.Name = "btnClose";
                  this.btnClose.Size = new System.Drawing.Size(100, 28);
                  this.btnClose.TabIndex = 1;
                  this.btnClose.Text = "&Close";
                  this.btnClose.UseVisualStyleBackColor = true;
                  this.btnClose.Click += new System.EventHandler(this.btnClose_Click);
                  // 
                  // MessagesViewDlg
                  // 
                  this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
                  this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
                  this.CancelButton = this.btnClose;
                  this.ClientSize = new System.Drawing.Size(686, 364);
                  this.Controls.Add(this.btnClose);
                  this.Controls.Add(this.lvMessages);
                  this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
                  this.MaximizeBox = false;
                  this.MinimizeBox = false;
                  this.Name = "MessagesViewDlg";
                  this.ShowInTaskbar = false;
                  this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
                  this.Text = "MessagesViewDlg";
                  this.ResumeLayout(false);
            }

            #endregion

            private System.Windows.Forms.ListView lvMessages;
            private System.Windows.Forms.ColumnHeader lvcSN;
            private System.Windows.Forms.ColumnHeader lvcReference;
            private System.Windows.Forms.ColumnHeader lvcSenderId;
            private System.Windows.Forms.ColumnHeader lvcMessage;
            private System.Windows.Forms.ColumnHeader lvcScheduleTime;
            private System.Windows.Forms.Button btnClose;
      }
}
