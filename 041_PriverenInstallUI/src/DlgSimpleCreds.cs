/*
 * Shows a borderless two-field entry dialog, with a plain first box and a masked second box, under
 * an explanation text. The caller sets the public caption, text and max-length fields, then calls
 * InitDialogInstance before showing the form. When the form closes for any reason, the current box
 * texts are copied back into m_strEdit1 and m_strEdit2. OK returns DialogResult.OK and is the
 * accept button, and Cancel returns DialogResult.Cancel.
 */
using System.Windows.Forms;
using System;

namespace Priveren.InstallUI
{
	public class DlgSimpleCreds : Form
	{
		public string m_strExplanation;

		public string m_strTextbox1Caption;

		public string m_strTextbox2Caption;

		public string m_strEdit1;

		public string m_strEdit2;

		public string m_strErrorMsg;

		public string m_strOKButtonCaption;

		public string m_strCancelButtonCaption;

		/// <summary>
		/// Holds the length as text and is parsed in InitDialogInstance. If it is empty,
		/// non-numeric, out of int range, zero or negative, the box's existing limit stays.
		/// </summary>
		public string m_strTextbox1MaxLength;

		public string m_strTextbox2MaxLength;

		public bool m_bHideEdit1;

		public bool m_bHideEdit2;

		public bool m_bDisableEdit1;

		public bool m_bDisableEdit2;

		private System.ComponentModel.IContainer components;

		private IPLabel Explanation;

		private IPTextBox User;

		private IPTextBox Password;

		private System.Windows.Forms.Button ok;

		private IPLabel UserCaption;

		private IPLabel PasswordCaption;

		private System.Windows.Forms.Panel panel1;

		private System.Windows.Forms.Button cancel;

		public DlgSimpleCreds()
		{
			this.InitializeComponent();
			this.m_strExplanation = "";
			this.m_strTextbox1Caption = "";
			this.m_strTextbox2Caption = "";
			this.m_strEdit1 = "";
			this.m_strEdit2 = "";
			this.m_strErrorMsg = "";
			this.m_strOKButtonCaption = "OK";
			this.m_strCancelButtonCaption = "Cancel";
			this.m_strTextbox1MaxLength = "";
			this.m_strTextbox2MaxLength = "";
			this.m_bHideEdit1 = false;
			this.m_bHideEdit2 = false;
			this.m_bDisableEdit1 = false;
			this.m_bDisableEdit2 = false;
		}

		/// <summary>
		/// Copies the public fields into the controls and always returns 0.
		/// </summary>
		public int InitDialogInstance()
		{
			int result = 0;
			this.Explanation.Text = this.m_strExplanation;
			this.UserCaption.Text = this.m_strTextbox1Caption;
			this.PasswordCaption.Text = this.m_strTextbox2Caption;
			// For example, "32" sets MaxLength to 32. "abc" throws FormatException, which the
			// empty catch swallows. "0" parses but fails the num > 0 test.
			if (!string.IsNullOrEmpty(this.m_strTextbox1MaxLength))
			{
				try
				{
					int num = Convert.ToInt32(this.m_strTextbox1MaxLength);
					if (num > 0)
					{
						this.User.MaxLength = num;
					}
				}
				catch
				{
				}
			}
			if (!string.IsNullOrEmpty(this.m_strTextbox2MaxLength))
			{
				try
				{
					int num2 = Convert.ToInt32(this.m_strTextbox2MaxLength);
					if (num2 > 0)
					{
						this.Password.MaxLength = num2;
					}
				}
				catch
				{
				}
			}
			this.ok.Text = this.m_strOKButtonCaption;
			this.cancel.Text = this.m_strCancelButtonCaption;
			this.User.Text = this.m_strEdit1;
			this.Password.Text = this.m_strEdit2;
			return result;
		}

		/// <summary>
		/// This also runs on Cancel, so only DialogResult tells whether the copied texts were
		/// confirmed.
		/// </summary>
		private void DlgSimpleCreds_FormClosing(object sender, FormClosingEventArgs e)
		{
			this.m_strEdit1 = this.User.Text;
			this.m_strEdit2 = this.Password.Text;
		}

		protected override void Dispose(bool disposing)
		{
			if (disposing && this.components != null)
			{
				this.components.Dispose();
			}
			base.Dispose(disposing);
		}

		private void InitializeComponent()
		{
			this.ok = new System.Windows.Forms.Button();
			this.panel1 = new System.Windows.Forms.Panel();
			this.cancel = new System.Windows.Forms.Button();
			this.PasswordCaption = new IPLabel();
			this.UserCaption = new IPLabel();
			this.Password = new IPTextBox();
			this.User = new IPTextBox();
			this.Explanation = new IPLabel();
			this.panel1.SuspendLayout();
			base.SuspendLayout();
			this.ok.DialogResult = System.Windows.Forms.DialogResult.OK;
			this.ok.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
			this.ok.ForeColor = System.Drawing.SystemColors.ControlDarkDark;
			this.ok.Location = new System.Drawing.Point(127, 160);
			this.ok.Name = "ok";
			this.ok.Size = new System.Drawing.Size(94, 23);
			this.ok.TabIndex = 3;
			this.ok.Text = "Ok";
			this.ok.UseVisualStyleBackColor = true;
			this.panel1.BackColor = System.Drawing.SystemColors.Window;
			this.panel1.Controls.Add(this.cancel);
			this.panel1.Controls.Add(this.PasswordCaption);
			this.panel1.Controls.Add(this.UserCaption);
			this.panel1.Controls.Add(this.ok);
			this.panel1.Controls.Add(this.Password);
			this.panel1.Controls.Add(this.User);
			this.panel1.Controls.Add(this.Explanation);
			this.panel1.Location = new System.Drawing.Point(3, 3);
			this.panel1.Name = "panel1";
			this.panel1.Size = new System.Drawing.Size(344, 200);
			this.panel1.TabIndex = 6;
			this.cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.cancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
			this.cancel.ForeColor = System.Drawing.SystemColors.ControlDarkDark;
			this.cancel.Location = new System.Drawing.Point(228, 160);
			this.cancel.Name = "cancel";
			this.cancel.Size = new System.Drawing.Size(94, 23);
			this.cancel.TabIndex = 4;
			this.cancel.Text = "Cancel";
			this.cancel.UseVisualStyleBackColor = true;
			this.PasswordCaption.AllowWebBrowserDrop = false;
			this.PasswordCaption.CSSClass = "font12 colormain";
			this.PasswordCaption.CSSDivClass = "";
			this.PasswordCaption.Location = new System.Drawing.Point(8, 119);
			this.PasswordCaption.Margin = new System.Windows.Forms.Padding(0);
			this.PasswordCaption.MinimumSize = new System.Drawing.Size(20, 20);
			this.PasswordCaption.Name = "PasswordCaption";
			this.PasswordCaption.ScriptErrorsSuppressed = true;
			this.PasswordCaption.ScrollBarsEnabled = false;
			this.PasswordCaption.Size = new System.Drawing.Size(154, 20);
			this.PasswordCaption.TabIndex = 5;
			this.PasswordCaption.TabStop = false;
			this.PasswordCaption.VerticalTextAlign = IPLabel.TextAlign.top;
			this.UserCaption.AllowWebBrowserDrop = false;
			this.UserCaption.CSSClass = "font12 colormain";
			this.UserCaption.CSSDivClass = "";
			this.UserCaption.Location = new System.Drawing.Point(8, 84);
			this.UserCaption.Margin = new System.Windows.Forms.Padding(0);
			this.UserCaption.MinimumSize = new System.Drawing.Size(20, 20);
			this.UserCaption.Name = "UserCaption";
			this.UserCaption.ScriptErrorsSuppressed = true;
			this.UserCaption.ScrollBarsEnabled = false;
			this.UserCaption.Size = new System.Drawing.Size(154, 20);
			this.UserCaption.TabIndex = 4;
			this.UserCaption.TabStop = false;
			this.UserCaption.VerticalTextAlign = IPLabel.TextAlign.top;
			this.Password.IPUseCustom = false;
			this.Password.Location = new System.Drawing.Point(170, 119);
			this.Password.Name = "Password";
			this.Password.PasswordChar = '*';
			this.Password.Size = new System.Drawing.Size(152, 20);
			this.Password.TabIndex = 2;
			this.User.IPUseCustom = false;
			this.User.Location = new System.Drawing.Point(170, 84);
			this.User.Name = "User";
			this.User.Size = new System.Drawing.Size(152, 20);
			this.User.TabIndex = 1;
			this.Explanation.AllowWebBrowserDrop = false;
			this.Explanation.CSSClass = "font12 colormain bold";
			this.Explanation.CSSDivClass = "";
			this.Explanation.Location = new System.Drawing.Point(8, 8);
			this.Explanation.Margin = new System.Windows.Forms.Padding(0);
			this.Explanation.MinimumSize = new System.Drawing.Size(20, 20);
			this.Explanation.Name = "Explanation";
			this.Explanation.ScriptErrorsSuppressed = true;
			this.Explanation.ScrollBarsEnabled = false;
			this.Explanation.Size = new System.Drawing.Size(328, 50);
			this.Explanation.TabIndex = 0;
			this.Explanation.TabStop = false;
			this.Explanation.VerticalTextAlign = IPLabel.TextAlign.center;
			base.AcceptButton = this.ok;
			base.AutoScaleDimensions = new System.Drawing.SizeF(6f, 13f);
			base.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.BackColor = System.Drawing.SystemColors.ControlDarkDark;
			base.ClientSize = new System.Drawing.Size(350, 206);
			base.ControlBox = false;
			base.Controls.Add(this.panel1);
			base.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
			base.Name = "DlgSimpleCreds";
			this.Text = "SimpleCreds";
			base.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.DlgSimpleCreds_FormClosing);
			this.panel1.ResumeLayout(false);
			this.panel1.PerformLayout();
			base.ResumeLayout(false);
		}
	}
}
