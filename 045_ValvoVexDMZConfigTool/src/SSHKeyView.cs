/*
 * A dialog that shows a public key in up to two read-only boxes, one for OpenSSH format and one
 * for SSH2 format, with an optional header message. The constructor only stores the three texts in
 * the controls. The Load handler then hides every section and re-stacks the non-empty ones from
 * the top, moving the Close button and resizing the form to fit. Each copy button puts its own
 * box's text on the clipboard.
 */
namespace ValvoVex.DMZ.ConfigTool
{
    using System;
    using System.Drawing;
    using System.Windows.Forms;

    /// <summary>
    /// Displays a window with the public key
    /// </summary>
    public class SSHKeyView : System.Windows.Forms.Form
    {
        /// <summary>
        /// The detault constructor
        /// </summary>
        /// <param name="publicKeyOpenSshFormat">The key in Openssh format</param>
        /// <param name="publicKeySsh2Format">The key in SSH2 format</param>
        /// <param name="headerMessage">A header to display instead of the default one</param>
        public SSHKeyView(String publicKeyOpenSshFormat = "", String publicKeySsh2Format = "", String headerMessage = "")
        {    
			InitializeComponent();
            // These texts must be in place before the form is shown, because SSHKeyView_Load
            // decides visibility and layout from them.
            txtOpenSSHView.Text = publicKeyOpenSshFormat;
            txtSSH2View.Text = publicKeySsh2Format;
            lblMessage.Text = headerMessage;
        }

        /// <summary>
        /// Shows the message and the text boxes
        /// </summary>
        private void SSHKeyView_Load(object sender, System.EventArgs e)
        {
            // Worked trace with all three parts present. The message moves the top from 9 to 59.
            // The OpenSSH label goes to 59, its box to 75 and its button to 241, and the top
            // becomes 284. The SSH2 label goes to 284, its box to 300 and its button to 466, and
            // the top becomes 509. Close then sits at 509 and the form height is 589.
            int currentTop = 9;

            // Hiding everything first means an empty section leaves no gap and the designer's
            // placeholder message never shows.
            lblMessage.Visible = false;
            lblOpenSshView.Visible = txtOpenSSHView.Visible = btnCopyOpenSshToClipboard.Visible = false;
            lblSsh2View.Visible = txtSSH2View.Visible = btnCopySsh2ToClipboard.Visible = false;            

            // An empty header, the constructor default, replaces the designer text, so the message
            // row is skipped.
            if (!String.IsNullOrEmpty(lblMessage.Text))
            {
                lblMessage.Visible = true;
                currentTop += 50;
            }

            if (!String.IsNullOrEmpty(txtOpenSSHView.Text))
            {
                lblOpenSshView.Visible = true;
                lblOpenSshView.Top = currentTop;
                txtOpenSSHView.Visible = true;
                txtOpenSSHView.Top = lblOpenSshView.Top + 16;
                btnCopyOpenSshToClipboard.Visible = true;
                // 166 is the box's designer height of 160 plus a 6-pixel gap.
                btnCopyOpenSshToClipboard.Top = txtOpenSSHView.Top + 166;
                // Each shown key section takes 225 pixels: 16 for the label, 166 down to the
                // button, and the button and spacing below it.
                currentTop += 225;
            }

            if (!String.IsNullOrEmpty(txtSSH2View.Text))
            {
                lblSsh2View.Visible = true;
                lblSsh2View.Top = currentTop;
                txtSSH2View.Visible = true;
                txtSSH2View.Top = lblSsh2View.Top + 16;
                btnCopySsh2ToClipboard.Visible = true;
                btnCopySsh2ToClipboard.Top = txtSSH2View.Top + 166;
                currentTop += 225;
            }

            // With no message and no keys, Close lands at 9 and the form is 89 pixels tall.
            btnClose.Top = currentTop;
            // Height is the outer window height, so the extra 80 covers the Close button, the
            // margin, the title bar and the borders.
            this.Height = currentTop + 80;
        }

        /// <summary>
        /// Close button click
        /// </summary>
        private void btnClose_Click(object sender, System.EventArgs e)
        {
            this.Close();
        }

        /// <summary>
        /// Copy OpenSSH text to clipboard
        /// </summary>
        private void btnCopyOpenSshToClipboard_Click(object sender, System.EventArgs e)
        {
            // Clipboard.SetText rejects empty text. This button is only shown when the box is
            // non-empty, which keeps that case from arising here.
            System.Windows.Forms.Clipboard.SetText(this.txtOpenSSHView.Text);
        }

        /// <summary>
        /// Copy SSH2 formatted text to clipboard
        /// </summary>
        private void btnCopySsh2ToClipboard_Click(object sender, System.EventArgs e)
        {
            System.Windows.Forms.Clipboard.SetText(this.txtSSH2View.Text);
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose( bool disposing )
        {
            if( disposing && this.components != null )
            {
                this.components.Dispose();
            }
            base.Dispose( disposing );
        }

        #region Windows Form Designer generated code
		
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.IContainer components;
		private System.Windows.Forms.Label lblOpenSshView;
		private System.Windows.Forms.TextBox txtSSH2View;
		private System.Windows.Forms.Label lblSsh2View;
		private System.Windows.Forms.TextBox txtOpenSSHView;
		private System.Windows.Forms.Button btnClose;
		private System.Windows.Forms.Label lblMessage;
		private System.Windows.Forms.Button btnCopyOpenSshToClipboard;
		private System.Windows.Forms.Button btnCopySsh2ToClipboard;

		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(SSHKeyView));
			this.lblOpenSshView = new System.Windows.Forms.Label();
			this.txtSSH2View = new System.Windows.Forms.TextBox();
			this.lblSsh2View = new System.Windows.Forms.Label();
			this.txtOpenSSHView = new System.Windows.Forms.TextBox();
			this.btnClose = new System.Windows.Forms.Button();
			this.lblMessage = new System.Windows.Forms.Label();
			this.btnCopyOpenSshToClipboard = new System.Windows.Forms.Button();
			this.btnCopySsh2ToClipboard = new System.Windows.Forms.Button();
			this.SuspendLayout();
			// 
			// lblOpenSshView
			// 
			this.lblOpenSshView.AutoSize = true;
			this.lblOpenSshView.Location = new System.Drawing.Point(12, 53);
			this.lblOpenSshView.Name = "lblOpenSshView";
			this.lblOpenSshView.Size = new System.Drawing.Size(93, 13);
			this.lblOpenSshView.TabIndex = 5;
			this.lblOpenSshView.Text = "Open SSH Format";
			// 
			// txtSSH2View
			// 
			this.txtSSH2View.Anchor = System.Windows.Forms.AnchorStyles.Top;
			this.txtSSH2View.Font = new System.Drawing.Font("Lucida Console", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.txtSSH2View.Location = new System.Drawing.Point(11, 275);
			this.txtSSH2View.Multiline = true;
			this.txtSSH2View.Name = "txtSSH2View";
			this.txtSSH2View.ReadOnly = true;
			this.txtSSH2View.Size = new System.Drawing.Size(540, 160);
			this.txtSSH2View.TabIndex = 3;
			this.txtSSH2View.TabStop = false;
			// 
			// lblSsh2View
			// 
			this.lblSsh2View.AutoSize = true;
			this.lblSsh2View.Location = new System.Drawing.Point(11, 259);
			this.lblSsh2View.Name = "lblSsh2View";
			this.lblSsh2View.Size = new System.Drawing.Size(70, 13);
			this.lblSsh2View.TabIndex = 3;
			this.lblSsh2View.Text = "SSH2 Format";
			// 
			// txtOpenSSHView
			// 
			this.txtOpenSSHView.Anchor = System.Windows.Forms.AnchorStyles.Top;
			this.txtOpenSSHView.Font = new System.Drawing.Font("Lucida Console", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.txtOpenSSHView.Location = new System.Drawing.Point(12, 69);
			this.txtOpenSSHView.Multiline = true;
			this.txtOpenSSHView.Name = "txtOpenSSHView";
			this.txtOpenSSHView.ReadOnly = true;
			this.txtOpenSSHView.Size = new System.Drawing.Size(540, 160);
			this.txtOpenSSHView.TabIndex = 1;
			this.txtOpenSSHView.TabStop = false;
			// 
			// btnClose
			// 
			this.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.btnClose.Location = new System.Drawing.Point(479, 506);
			this.btnClose.Name = "btnClose";
			this.btnClose.Size = new System.Drawing.Size(73, 26);
			this.btnClose.TabIndex = 5;
			this.btnClose.Text = "Close";
			this.btnClose.UseVisualStyleBackColor = true;
			this.btnClose.Click += new System.EventHandler(this.btnClose_Click);
			// 
			// lblMessage
			// 
			this.lblMessage.AutoSize = true;
			this.lblMessage.Location = new System.Drawing.Point(12, 9);
			this.lblMessage.MaximumSize = new System.Drawing.Size(540, 30);
			this.lblMessage.Name = "lblMessage";
			this.lblMessage.Size = new System.Drawing.Size(123, 13);
			this.lblMessage.TabIndex = 8;
			this.lblMessage.Text = "Extra message to display";
			// 
			// btnCopyOpenSshToClipboard
			// 
			this.btnCopyOpenSshToClipboard.Location = new System.Drawing.Point(436, 235);
			this.btnCopyOpenSshToClipboard.Name = "btnCopyOpenSshToClipboard";
			this.btnCopyOpenSshToClipboard.Size = new System.Drawing.Size(116, 23);
			this.btnCopyOpenSshToClipboard.TabIndex = 2;
			this.btnCopyOpenSshToClipboard.Text = "Copy to Clipboard";
			this.btnCopyOpenSshToClipboard.UseVisualStyleBackColor = true;
			this.btnCopyOpenSshToClipboard.Click += new System.EventHandler(this.btnCopyOpenSshToClipboard_Click);
			// 
			// btnCopySsh2ToClipboard
			// 
			this.btnCopySsh2ToClipboard.Location = new System.Drawing.Point(435, 441);
			this.btnCopySsh2ToClipboard.Name = "btnCopySsh2ToClipboard";
			this.btnCopySsh2ToClipboard.Size = new System.Drawing.Size(116, 23);
			this.btnCopySsh2ToClipboard.TabIndex = 4;
			this.btnCopySsh2ToClipboard.Text = "Copy to Clipboard";
			this.btnCopySsh2ToClipboard.UseVisualStyleBackColor = true;
			this.btnCopySsh2ToClipboard.Click += new System.EventHandler(this.btnCopySsh2ToClipboard_Click);
			// 
			// SSHKeyView
			// 
			this.AcceptButton = this.btnClose;
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.CancelButton = this.btnClose;
			this.ClientSize = new System.Drawing.Size(564, 545);
			this.Controls.Add(this.btnCopySsh2ToClipboard);
			this.Controls.Add(this.btnCopyOpenSshToClipboard);
			this.Controls.Add(this.lblMessage);
			this.Controls.Add(this.btnClose);
			this.Controls.Add(this.lblOpenSshView);
			this.Controls.Add(this.txtSSH2View);
			this.Controls.Add(this.lblSsh2View);
			this.Controls.Add(this.txtOpenSSHView);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "SSHKeyView";
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
			this.Text = "SSH Public Key";
			this.Load += new System.EventHandler(this.SSHKeyView_Load);
			this.ResumeLayout(false);
			this.PerformLayout();
		}
		#endregion
	}
}
