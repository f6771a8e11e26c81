namespace Fenvirel.xlMessenger.UI
{
      partial class LoginDlg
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
                  this.lblLogin = new System.Windows.Forms.Label();
                  this.txtLogin = new System.Windows.Forms.TextBox();
                  this.lblPassword = new System.Windows.Forms.Label();
                  this.txtPassword = new System.Windows.Forms.TextBox();
                  this.btnOK = new System.Windows.Forms.Button();
                  this.btnCancel = new System.Windows.Forms.Button();
                  this.SuspendLayout();
                  // 
                  // lblLogin
                  // 
                  this.lblLogin.AutoSize = true;
                  this.lblLogin.Location = new System.Drawing.Point(12, 18);
                  this.lblLogin.Name = "lblLogin";
                  this.lblLogin.Size = new System.Drawing.Size(47, 17);
                  this.lblLogin.TabIndex = 0;
                  this.lblLogin.Text = "&Login:";
                  // 
                  // txtLogin
                  // 
                  this.txtLogin.Location = new System.Drawing.Point(100, 15);
                  this.txtLogin.Name = "txtLogin";
                  this.txtLogin.Size = new System.Drawing.Size(220, 22);
                  this.txtLogin.TabIndex = 1;
                  // 
                  // lblPassword
                  // 
                  this.lblPassword.AutoSize = true;
                  this.lblPassword.Location = new System.Drawing.Point(12, 52);
                  this.lblPassword.Name = "lblPassword";
                  this.lblPassword.Size = new System.Drawing.Size(73, 17);
                  this.lblPassword.TabIndex = 2;
                  this.lblPassword.Text = "&Password:";
                  // 
                  // txtPassword
                  // 
                  this.txtPassword.Location = new System.Drawing.Point(100, 49);
                  this.txtPassword.Name = "txtPassword";
                  this.txtPassword.Size = new System.Drawing.Size(220, 22);
                  this.txtPassword.TabIndex = 3;
                  this.txtPassword.UseSystemPasswordChar = true;
                  // 
                  // btnOK
                  // 
                  this.btnOK.Location = new System.Drawing.Point(114, 92);
                  this.btnOK.Name = "btnOK";
                  this.btnOK.Size = new System.Drawing.Size(100, 28);
                  this.btnOK.TabIndex = 4;
                  this.btnOK.Text = "&OK";
                  this.btnOK.UseVisualStyleBackColor = true;
                  this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
                  // 
                  // btnCancel
                  // 
                  this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
                  this.btnCancel.Location = new System.Drawing.Point(220, 92);
                  this.btnCancel.Name = "btnCancel";
                  this.btnCancel.Size = new System.Drawing.Size(100, 28);
                  this.btnCancel.TabIndex = 5;
                  this.btnCancel.Text = "&Cancel";
                  this.btnCancel.UseVisualStyleBackColor = true;
                  this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
                  // 
                  // LoginDlg
                  // 
                  this.AcceptButton = this.btnOK;
                  this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
                  this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
                  this.CancelButton = this.btnCancel;
                  this.ClientSize = new System.Drawing.Size(334, 132);
                  this.Controls.Add(this.btnCancel);
                  this.Controls.Add(this.btnOK);
                  this.Controls.Add(this.txtPassword);
                  this.Controls.Add(this.lblPassword);
                  this.Controls.Add(this.txtLogin);
                  this.Controls.Add(this.lblLogin);
                  this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
                  this.MaximizeBox = false;
                  this.MinimizeBox = false;
                  this.Name = "LoginDlg";
                  this.ShowInTaskbar = false;
                  this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
                  this.Text = "LoginDlg";
                  this.ResumeLayout(false);
                  this.PerformLayout();
            }

            #endregion

            private System.Windows.Forms.Label lblLogin;
            private System.Windows.Forms.TextBox txtLogin;
            private System.Windows.Forms.Label lblPassword;
            private System.Windows.Forms.TextBox txtPassword;
            private System.Windows.Forms.Button btnOK;
            private System.Windows.Forms.Button btnCancel;
      }
}
