namespace Fenvirel.xlMessenger.UI
{
      partial class SendSMSDlg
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
                  this.lblSender = new System.Windows.Forms.Label();
                  this.cboSender = new System.Windows.Forms.ComboBox();
                  this.lblMessageType = new System.Windows.Forms.Label();
                  this.cboMessageType = new System.Windows.Forms.ComboBox();
                  this.lblMessage = new System.Windows.Forms.Label();
                  this.txtMessage = new System.Windows.Forms.TextBox();
                  this.lblCount = new System.Windows.Forms.Label();
                  this.lvDests = new System.Windows.Forms.ListView();
                  this.lvcPhone = new System.Windows.Forms.ColumnHeader();
                  this.lvcCountry = new System.Windows.Forms.ColumnHeader();
                  this.lvcValues = new System.Windows.Forms.ColumnHeader();
                  this.groupBox1 = new System.Windows.Forms.GroupBox();
                  this.btnAddDests = new System.Windows.Forms.Button();
                  this.btnSend = new System.Windows.Forms.Button();
                  this.btnClose = new System.Windows.Forms.Button();
                  this.SuspendLayout();
                  // 
                  // lblSender
                  // 
                  this.lblSender.AutoSize = true;
                  this.lblSender.Location = new System.Drawing.Point(8, 17);
                  this.lblSender.Name = "lblSender";
                  this.lblSender.Size = new System.Drawing.Size(56, 17);
                  this.lblSender.TabIndex = 0;
                  this.lblSender.Text = "Sender:";
                  // 
                  // cboSender
                  // 
                  this.cboSender.Location = new System.Drawing.Point(90, 14);
                  this.cboSender.Name = "cboSender";
                  this.cboSender.Size = new System.Drawing.Size(200, 24);
                  this.cboSender.TabIndex = 1;
                  // 
                  // lblMessageType
                  // 
                  this.lblMessageType.AutoSize = true;
                  this.lblMessageType.Location = new System.Drawing.Point(330, 17);
                  this.lblMessageType.Name = "lblMessageType";
                  this.lblMessageType.Size = new System.Drawing.Size(44, 17);
                  this.lblMessageType.TabIndex = 2;
                  this.lblMessageType.Text = "Type:";
                  // 
                  // cboMessageType
                  // 
                  this.cboMessageType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
                  this.cboMessageType.Location = new System.Drawing.Point(378, 14);
                  this.cboMessageType.Name = "cboMessageType";
                  this.cboMessageType.Size = new System.Drawing.Size(200, 24);
                  this.cboMessageType.TabIndex = 3;
                  this.cboMessageType.SelectedIndexChanged += new System.EventHandler(this.message_Changed);
                  // 
                  // lblMessage
                  // 
                  this.lblMessage.AutoSize = true;
                  this.lblMessage.Location = new System.Drawing.Point(8, 48);
                  this.lblMessage.Name = "lblMessage";
                  this.lblMessage.Size = new System.Drawing.Size(69, 17);
                  this.lblMessage.TabIndex = 4;
                  this.lblMessage.Text = "Message:";
                  // 
                  // txtMessage
                  // 
                  this.txtMessage.Location = new System.Drawing.Point(8, 68);
                  this.txtMessage.Multiline = true;
                  this.txtMessage.Name = "txtMessage";
                  this.txtMessage.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
                  this.txtMessage.Size = new System.Drawing.Size(570, 96);
                  this.txtMessage.TabIndex = 5;
                  this.txtMessage.TextChanged += new System.EventHandler(this.message_Changed);
                  // 
                  // lblCount
                  // 
                  this.lblCount.AutoSize = true;
                  this.lblCount.Location = new System.Drawing.Point(8, 170);
                  this.lblCount.Name = "lblCount";
                  this.lblCount.Size = new System.Drawing.Size(200, 17);
                  this.lblCount.TabIndex = 6;
                  this.lblCount.Text = "Characters: 0, Messages: 0";
                  // 
                  // lvDests
                  // 
                  this.lvDests.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
                        this.lvcPhone,
                        this.lvcCountry,
                        this.lvcValues});
                  this.lvDests.FullRowSelect = true;
                  this.lvDests.HideSelection = false;
                  this.lvDests.Location = new System.Drawing.Point(8, 194);
                  this.lvDests.Name = "lvDests";
                  this.lvDests.Size = new System.Drawing.Size(570, 140);
                  this.lvDests.TabIndex = 7;
                  this.lvDests.UseCompatibleStateImageBehavior = false;
                  this.lvDests.View = System.Windows.Forms.View.Details;
                  // 
                  // lvcPhone
                  // 
                  this.lvcPhone.Text = "Phone Number";
                  this.lvcPhone.Width = 150;
                  // 
                  // lvcCountry
                  // 
                  this.lvcCountry.Text = "Country";
                  this.lvcCountry.Width = 120;
                  // 
                  // lvcValues
                  // 
                  this.lvcValues.Text = "Values";
                  this.lvcValues.Width = 280;
                  // 
                  // groupBox1
                  // 
                  this.groupBox1.Location = new System.Drawing.Point(-7, 344);
                  this.groupBox1.Name = "groupBox1";
                  this.groupBox1.Size = new System.Drawing.Size(600, 6);
                  this.groupBox1.TabIndex = 8;
                  this.groupBox1.TabStop = false;
                  // 
                  // btnAddDests
                  // 
                  this.btnAddDests.Location = new System.Drawing.Point(8, 364);
                  this.btnAddDests.Name = "btnAddDests";
                  this.btnAddDests.Size = new System.Drawing.Size(140, 28);
                  this.btnAddDests.TabIndex = 9;
                  this.btnAddDests.Text = "&Add from Sheet";
                  this.btnAddDests.UseVisualStyleBackColor = true;
                  this.btnAddDests.Click += new System.EventHandler(this.btnAddDests_Click);
                  // 
                  // btnSend
                  // 
                  this.btnSend.Location = new System.Drawing.Point(357, 364);
                  this.btnSend.Name = "btnSend";
                  this.btnSend.Size = new System.Drawing.Size(100, 28);
                  this.btnSend.TabIndex = 10;
                  this.btnSend.Text = "S&end";
                  this.btnSend.UseVisualStyleBackColor = true;
                  this.btnSend.Click += new System.EventHandler(this.btnSend_Click);
                  // 
                  // btnClose
                  // 
                  this.btnClose.Location = new System.Drawing.Point(474, 364);
                  this.btnClose.Name = "btnClose";
                  this.btnClose.Size = new System.Drawing.Size(100, 28);
                  this.btnClose.TabIndex = 11;
                  this.btnClose.Text = "&Close";
                  this.btnClose.UseVisualStyleBackColor = true;
                  this.btnClose.Click += new System.EventHandler(this.btnClose_Click);
                  // 
                  // SendSMSDlg
                  // 
                  this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
                  this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
                  this.ClientSize = new System.Drawing.Size(584, 402);
                  this.Controls.Add(this.btnClose);
                  this.Controls.Add(this.btnSend);
                  this.Controls.Add(this.btnAddDests);
                  this.Controls.Add(this.groupBox1);
                  this.Controls.Add(this.lvDests);
                  this.Controls.Add(this.lblCount);
                  this.Controls.Add(this.txtMessage);
                  this.Controls.Add(this.lblMessage);
                  this.Controls.Add(this.cboMessageType);
                  this.Controls.Add(this.lblMessageType);
                  this.Controls.Add(this.cboSender);
                  this.Controls.Add(this.lblSender);
                  this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
                  this.MaximizeBox = false;
                  this.MinimizeBox = false;
                  this.Name = "SendSMSDlg";
                  this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
                  this.Text = "SendSMSDlg";
                  this.Load += new System.EventHandler(this.SendSMSDlg_Load);
                  this.ResumeLayout(false);
                  this.PerformLayout();
            }

            #endregion

            private System.Windows.Forms.Label lblSender;
            private System.Windows.Forms.ComboBox cboSender;
            private System.Windows.Forms.Label lblMessageType;
            private System.Windows.Forms.ComboBox cboMessageType;
            private System.Windows.Forms.Label lblMessage;
            private System.Windows.Forms.TextBox txtMessage;
            private System.Windows.Forms.Label lblCount;
            private System.Windows.Forms.ListView lvDests;
            private System.Windows.Forms.ColumnHeader lvcPhone;
            private System.Windows.Forms.ColumnHeader lvcCountry;
            private System.Windows.Forms.ColumnHeader lvcValues;
            private System.Windows.Forms.GroupBox groupBox1;
            private System.Windows.Forms.Button btnAddDests;
            private System.Windows.Forms.Button btnSend;
            private System.Windows.Forms.Button btnClose;
      }
}
