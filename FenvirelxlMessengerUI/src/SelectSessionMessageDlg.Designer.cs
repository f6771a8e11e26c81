namespace Fenvirel.xlMessenger.UI
{
      partial class SelectSessionMessageDlg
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
                  this.components = new System.ComponentModel.Container();
                  this.lvSessionMessages = new System.Windows.Forms.ListView();
                  this.lvcSN = new System.Windows.Forms.ColumnHeader();
                  this.lvcCategory = new System.Windows.Forms.ColumnHeader();
                  this.lvcMessageType = new System.Windows.Forms.ColumnHeader();
                  this.lvcSenderId = new System.Windows.Forms.ColumnHeader();
                  this.lvcSubmitTime = new System.Windows.Forms.ColumnHeader();
                  this.contextMenuStrip1 = new System.Windows.Forms.ContextMenuStrip(this.components);
                  this.openInComposerToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
                  this.subToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
                  this.deleteToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
                  this.forwardToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
                  this.queryReportToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
                  this.toolStripMenuItem1 = new System.Windows.Forms.ToolStripSeparator();
                  this.copyMessageIdToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
                  this.btnQueryReport = new System.Windows.Forms.Button();
                  this.btnClose = new System.Windows.Forms.Button();
                  this.txtMessage = new System.Windows.Forms.TextBox();
                  this.groupBox1 = new System.Windows.Forms.GroupBox();
                  this.txtTemplateId = new System.Windows.Forms.TextBox();
                  this.label1 = new System.Windows.Forms.Label();
                  this.contextMenuStrip1.SuspendLayout();
                  this.SuspendLayout();
                  // 
                  // lvSessionMessages
                  // 
                  this.lvSessionMessages.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
                        this.lvcSN,
                        this.lvcCategory,
                        this.lvcMessageType,
                        this.lvcSenderId,
                        this.lvcSubmitTime});
                  this.lvSessionMessages.FullRowSelect = true;
                  this.lvSessionMessages.HideSelection = false;
                  this.lvSessionMessages.Location = new System.Drawing.Point(8, 14);
                  this.lvSessionMessages.Margin = new System.Windows.Forms.Padding(4);
                  this.lvSessionMessages.MultiSelect = false;
                  this.lvSessionMessages.Name = "lvSessionMessages";
                  this.lvSessionMessages.Size = new System.Drawing.Size(570, 174);
                  this.lvSessionMessages.TabIndex = 0;
                  this.lvSessionMessages.UseCompatibleStateImageBehavior = false;
                  this.lvSessionMessages.View = System.Windows.Forms.View.Details;
                  this.lvSessionMessages.SelectedIndexChanged += new System.EventHandler(this.lvSessionMessages_SelectedIndexChanged);
                  // 
                  // lvcSN
                  // 
                  this.lvcSN.Text = "#";
                  this.lvcSN.Width = 38;
                  // 
                  // lvcCategory
                  // 
                  this.lvcCategory.Text = "Category";
                  this.lvcCategory.Width = 95;
                  // 
                  // lvcMessageType
                  // 
                  this.lvcMessageType.Text = "Type";
                  this.lvcMessageType.Width = 140;
                  // 
                  // lvcSenderId
                  // 
                  this.lvcSenderId.Text = "Sender ID";
                  this.lvcSenderId.Width = 120;
                  // 
                  // lvcSubmitTime
                  // 
                  this.lvcSubmitTime.Text = "Submit Time";
                  this.lvcSubmitTime.Width = 170;
                  // 
                  // contextMenuStrip1
                  // 
                  this.contextMenuStrip1.ImageScalingSize = new System.Drawing.Size(20, 20);
                  this.contextMenuStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
                        this.openInComposerToolStripMenuItem,
                        this.subToolStripMenuItem,
                        this.deleteToolStripMenuItem,
                        this.forwardToolStripMenuItem,
                        this.queryReportToolStripMenuItem,
                        this.toolStripMenuItem1,
                        this.copyMessageIdToolStripMenuItem});
                  this.contextMenuStrip1.Name = "contextMenuStrip1";
                  this.contextMenuStrip1.Size = new System.Drawing.Size(203, 154);
                  // 
                  // openInComposerToolStripMenuItem
                  // 
                  this.openInComposerToolStripMenuItem.Name = "openInComposerToolStripMenuItem";
                  this.openInComposerToolStripMenuItem.Size = new System.Drawing.Size(202, 24);
                  this.openInComposerToolStripMenuItem.Text = "&Open in Composer";
                  // 
                  // subToolStripMenuItem
                  // 
                  this.subToolStripMenuItem.Name = "subToolStripMenuItem";
                  this.subToolStripMenuItem.Size = new System.Drawing.Size(202, 24);
                  this.subToolStripMenuItem.Text = "&Submit Now";
                  // 
                  // deleteToolStripMenuItem
                  // 
                  this.deleteToolStripMenuItem.Name = "deleteToolStripMenuItem";
                  this.deleteToolStripMenuItem.Size = new System.Drawing.Size(202, 24);
                  this.deleteToolStripMenuItem.Text = "&Delete";
                  // 
                  // forwardToolStripMenuItem
                  // 
                  this.forwardToolStripMenuItem.Name = "forwardToolStripMenuItem";
                  this.forwardToolStripMenuItem.Size = new System.Drawing.Size(202, 24);
                  this.forwardToolStripMenuItem.Text = "&Forward";
                  // 
                  // queryReportToolStripMenuItem
                  // 
                  this.queryReportToolStripMenuItem.Name = "queryReportToolStripMenuItem";
                  this.queryReportToolStripMenuItem.Size = new System.Drawing.Size(202, 24);
                  this.queryReportToolStripMenuItem.Text = "Query &Report";
                  // 
                  // toolStripMenuItem1
                  // 
                  this.toolStripMenuItem1.Name = "toolStripMenuItem1";
                  this.toolStripMenuItem1.Size = new System.Drawing.Size(199, 6);
                  // 
                  // copyMessageIdToolStripMenuItem
                  // 
                  this.copyMessageIdToolStripMenuItem.Name = "copyMessageIdToolStripMenuItem";
                  this.copyMessageIdToolStripMenuItem.Size = new System.Drawing.Size(202, 24);
                  this.copyMessageIdToolStripMenuItem.Text = "&Copy Message Id";
                  // 
                  // btnQueryReport
                  // 
                  this.btnQueryReport.Enabled = false;
                  this.btnQueryReport.Location = new System.Drawing.Point(357, 364);
                  this.btnQueryReport.Margin = new System.Windows.Forms.Padding(4);
                  this.btnQueryReport.Name = "btnQueryReport";
                  this.btnQueryReport.Size = new System.Drawing.Size(100, 28);
                  this.btnQueryReport.TabIndex = 2;
                  this.btnQueryReport.Text = "&Select";
                  this.btnQueryReport.UseVisualStyleBackColor = true;
                  this.btnQueryReport.Click += new System.EventHandler(this.btnSelectMessage_Click);
                  // 
                  // btnClose
                  // 
                  this.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel;
                  this.btnClose.Location = new System.Drawing.Point(474, 364);
                  this.btnClose.Margin = new System.Windows.Forms.Padding(4);
                  this.btnClose.Name = "btnClose";
                  this.btnClose.Size = new System.Drawing.Size(100, 28);
                  this.btnClose.TabIndex = 3;
                  this.btnClose.Text = "&Close";
                  this.btnClose.UseVisualStyleBackColor = true;
                  this.btnClose.Click += new System.EventHandler(this.btnClose_Click);
                  // 
                  // txtMessage
                  // 
                  this.txtMessage.Location = new System.Drawing.Point(8, 196);
                  this.txtMessage.Margin = new System.Windows.Forms.Padding(4);
                  this.txtMessage.Multiline = true;
                  this.txtMessage.Name = "txtMessage";
                  this.txtMessage.ReadOnly = true;
                  this.txtMessage.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
                  this.txtMessage.Size = new System.Drawing.Size(570, 85);
                  this.txtMessage.TabIndex = 0;
                  // 
                  // groupBox1
                  // 
                  this.groupBox1.Location = new System.Drawing.Point(-7, 344);
                  this.groupBox1.Margin = new System.Windows.Forms.Padding(4);
                  this.groupBox1.Name = "groupBox1";
                  this.groupBox1.Padding = new System.Windows.Forms.Padding(4);
                  this.groupBox1.Size = new System.Drawing.Size(600, 6);
                  this.groupBox1.TabIndex = 5;
                  this.groupBox1.TabStop = false;
                  // 
                  // txtTemplateId
                  // 
                  this.txtTemplateId.Location = new System.Drawing.Point(153, 298);
                  this.txtTemplateId.Name = "txtTemplateId";
                  this.txtTemplateId.ReadOnly = true;
                  this.txtTemplateId.Size = new System.Drawing.Size(425, 22);
                  this.txtTemplateId.TabIndex = 6;
                  // 
                  // label1
                  // 
                  this.label1.AutoSize = true;
                  this.label1.Location = new System.Drawing.Point(8, 300);
                  this.label1.Name = "label1";
                  this.label1.Size = new System.Drawing.Size(139, 17);
                  this.label1.TabIndex = 7;
                  this.label1.Text = "Message Reference:";
                  // 
                  // SelectSessionMessageDlg
                  // 
                  this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
                  this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
                  this.CancelButton = this.btnClose;
                  this.ClientSize = new System.Drawing.Size(584, 402);
                  this.Controls.Add(this.label1);
                  this.Controls.Add(this.txtTemplateId);
                  this.Controls.Add(this.groupBox1);
                  this.Controls.Add(this.txtMessage);
                  this.Controls.Add(this.btnClose);
                  this.Controls.Add(this.btnQueryReport);
                  this.Controls.Add(this.lvSessionMessages);
                  this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
                  this.Margin = new System.Windows.Forms.Padding(4);
                  this.MaximizeBox = false;
                  this.MinimizeBox = false;
                  this.Name = "SelectSessionMessageDlg";
                  this.ShowInTaskbar = false;
                  this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
                  this.Text = "SessionMessagesDlg";
                  this.Load += new System.EventHandler(this.SessionMessagesDlg_Load);
                  this.contextMenuStrip1.ResumeLayout(false);
                  this.ResumeLayout(false);
                  this.PerformLayout();
            }

            #endregion

            private System.Windows.Forms.ListView lvSessionMessages;
            private System.Windows.Forms.ColumnHeader lvcSN;
            private System.Windows.Forms.ColumnHeader lvcMessageType;
            private System.Windows.Forms.ColumnHeader lvcSenderId;
            private System.Windows.Forms.Button btnQueryReport;
            private System.Windows.Forms.Button btnClose;
            private System.Windows.Forms.TextBox txtMessage;
            private System.Windows.Forms.GroupBox groupBox1;
            private System.Windows.Forms.ContextMenuStrip contextMenuStrip1;
            private System.Windows.Forms.ToolStripMenuItem openInComposerToolStripMenuItem;
            private System.Windows.Forms.ToolStripMenuItem subToolStripMenuItem;
            private System.Windows.Forms.ToolStripMenuItem deleteToolStripMenuItem;
            private System.Windows.Forms.ToolStripMenuItem forwardToolStripMenuItem;
            private System.Windows.Forms.ToolStripMenuItem queryReportToolStripMenuItem;
            private System.Windows.Forms.ToolStripSeparator toolStripMenuItem1;
            private System.Windows.Forms.ToolStripMenuItem copyMessageIdToolStripMenuItem;
            private System.Windows.Forms.ColumnHeader lvcCategory;
            private System.Windows.Forms.ColumnHeader lvcSubmitTime;
            private System.Windows.Forms.TextBox txtTemplateId;
            private System.Windows.Forms.Label label1;
      }
}
