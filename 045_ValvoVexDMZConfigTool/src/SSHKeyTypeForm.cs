/*
 * A modal dialog for picking an SSH key algorithm and size from four radio buttons in one group
 * box. RSA 2048 starts checked. OK and Cancel close the dialog only by setting DialogResult, and
 * the form has no click handlers of its own. After the dialog closes, the caller is expected to
 * read the choice through GetKeyTypeAndSize, which maps the checked button to a string.
 */
namespace ValvoVex.DMZ.ConfigTool
{
    using System;
    using System.ComponentModel;
    using System.Drawing;
    using System.Windows.Forms;

    /// <summary>
    /// Selects the SSH key type and size
    /// </summary>
    public class SSHKeyTypeForm : System.Windows.Forms.Form
	{
		#region Constructor
        /// <summary>
        /// Create new SSHKeyType object and Initialize form
        /// </summary>
        public SSHKeyTypeForm()
		{
			InitializeComponent();
		}
		#endregion

		#region Windows Form Designer generated code

		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.IContainer components;
		private System.Windows.Forms.GroupBox groupBoxSSHKeyType;
		private System.Windows.Forms.RadioButton rbDSS1024;
		private System.Windows.Forms.ColorDialog colorDialog1;
		private System.Windows.Forms.RadioButton rbRSA4096;
		private System.Windows.Forms.RadioButton rbRSA3072;
		private System.Windows.Forms.RadioButton rbRSA2048;
		private System.Windows.Forms.Button btnSSHKeyTypeOK;
		private System.Windows.Forms.Button btnSSHKeyTypeCancel;

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
		{
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(SSHKeyTypeForm));
            this.groupBoxSSHKeyType = new System.Windows.Forms.GroupBox();
            this.rbRSA4096 = new System.Windows.Forms.RadioButton();
            this.rbRSA3072 = new System.Windows.Forms.RadioButton();
            this.rbRSA2048 = new System.Windows.Forms.RadioButton();
            this.rbDSS1024 = new System.Windows.Forms.RadioButton();
            this.colorDialog1 = new System.Windows.Forms.ColorDialog();
            this.btnSSHKeyTypeOK = new System.Windows.Forms.Button();
            this.btnSSHKeyTypeCancel = new System.Windows.Forms.Button();
            this.groupBoxSSHKeyType.SuspendLayout();
            this.SuspendLayout();
            // 
            // groupBoxSSHKeyType
            // 
            this.groupBoxSSHKeyType.Controls.Add(this.rbRSA4096);
            this.groupBoxSSHKeyType.Controls.Add(this.rbRSA3072);
            this.groupBoxSSHKeyType.Controls.Add(this.rbRSA2048);
            this.groupBoxSSHKeyType.Controls.Add(this.rbDSS1024);
            this.groupBoxSSHKeyType.Location = new System.Drawing.Point(17, 13);
            this.groupBoxSSHKeyType.Name = "groupBoxSSHKeyType";
            this.groupBoxSSHKeyType.Size = new System.Drawing.Size(241, 134);
            this.groupBoxSSHKeyType.TabIndex = 1;
            this.groupBoxSSHKeyType.TabStop = false;
            this.groupBoxSSHKeyType.Text = "Desired key type and size";
            // 
            // rbRSA4096
            // 
            this.rbRSA4096.AutoSize = true;
            this.rbRSA4096.Location = new System.Drawing.Point(17, 102);
            this.rbRSA4096.Name = "rbRSA4096";
            this.rbRSA4096.Size = new System.Drawing.Size(124, 21);
            this.rbRSA4096.TabIndex = 5;
            this.rbRSA4096.TabStop = true;
            this.rbRSA4096.Text = "RSA / 4096 bits";
            this.rbRSA4096.UseVisualStyleBackColor = true;
            // 
            // rbRSA3072
            // 
            this.rbRSA3072.AutoSize = true;
            this.rbRSA3072.Location = new System.Drawing.Point(17, 75);
            this.rbRSA3072.Name = "rbRSA3072";
            this.rbRSA3072.Size = new System.Drawing.Size(124, 21);
            this.rbRSA3072.TabIndex = 4;
            this.rbRSA3072.TabStop = true;
            this.rbRSA3072.Text = "RSA / 3072 bits";
            this.rbRSA3072.UseVisualStyleBackColor = true;
            // 
            // rbRSA2048
            // 
            this.rbRSA2048.AutoSize = true;
            this.rbRSA2048.Checked = true;
            this.rbRSA2048.Location = new System.Drawing.Point(17, 48);
            this.rbRSA2048.Name = "rbRSA2048";
            this.rbRSA2048.Size = new System.Drawing.Size(124, 21);
            this.rbRSA2048.TabIndex = 3;
            this.rbRSA2048.TabStop = true;
            this.rbRSA2048.Text = "RSA / 2048 bits";
            this.rbRSA2048.UseVisualStyleBackColor = true;
            // 
            // rbDSS1024
            // 
            this.rbDSS1024.AutoSize = true;
            this.rbDSS1024.Location = new System.Drawing.Point(17, 21);
            this.rbDSS1024.Name = "rbDSS1024";
            this.rbDSS1024.Size = new System.Drawing.Size(124, 21);
            this.rbDSS1024.TabIndex = 2;
            this.rbDSS1024.TabStop = true;
            this.rbDSS1024.Text = "DSS / 1024 bits";
            this.rbDSS1024.UseVisualStyleBackColor = true;
            // 
            // btnSSHKeyTypeOK
            // 
            this.btnSSHKeyTypeOK.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.btnSSHKeyTypeOK.Location = new System.Drawing.Point(45, 165);
            this.btnSSHKeyTypeOK.Name = "btnSSHKeyTypeOK";
            this.btnSSHKeyTypeOK.Size = new System.Drawing.Size(75, 28);
            this.btnSSHKeyTypeOK.TabIndex = 2;
            this.btnSSHKeyTypeOK.Text = "OK";
            this.btnSSHKeyTypeOK.UseVisualStyleBackColor = true;
            // 
            // btnSSHKeyTypeCancel
            // 
            this.btnSSHKeyTypeCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnSSHKeyTypeCancel.Location = new System.Drawing.Point(154, 165);
            this.btnSSHKeyTypeCancel.Name = "btnSSHKeyTypeCancel";
            this.btnSSHKeyTypeCancel.Size = new System.Drawing.Size(75, 28);
            this.btnSSHKeyTypeCancel.TabIndex = 3;
            this.btnSSHKeyTypeCancel.Text = "Cancel";
            this.btnSSHKeyTypeCancel.UseVisualStyleBackColor = true;
            // 
            // SSHKeyTypeForm
            // 
            this.AcceptButton = this.btnSSHKeyTypeOK;
            this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(273, 207);
            this.Controls.Add(this.btnSSHKeyTypeCancel);
            this.Controls.Add(this.btnSSHKeyTypeOK);
            this.Controls.Add(this.groupBoxSSHKeyType);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Name = "SSHKeyTypeForm";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Adding SSH Key";
            this.groupBoxSSHKeyType.ResumeLayout(false);
            this.groupBoxSSHKeyType.PerformLayout();
            this.ResumeLayout(false);

		}
		#endregion

		#region Public Methods
        /// <summary>
        /// Gets the key type and size
        /// </summary>
        public string GetKeyTypeAndSize()
        {
            // "unknown" is returned only if no button is checked, which the designer default of
            // RSA 2048 normally prevents.
            String keyType = "unknown";
            if (this.rbDSS1024.Checked)
            {
                // Each result is the SSH algorithm name and the bit size joined by '|'. For
                // example, the third button yields "ssh-rsa|3072".
                keyType = "ssh-dss|1024";
            }
            else if (this.rbRSA2048.Checked)
            {
                keyType = "ssh-rsa|2048";
            }
            else if (this.rbRSA3072.Checked)
            {
                keyType = "ssh-rsa|3072";
            }
            else if (this.rbRSA4096.Checked)
            {
                keyType = "ssh-rsa|4096";
            }

            return keyType;
        }
		#endregion

		#region Overrides
		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			// components can be null because no designer component ever adds to it.
			if( disposing && this.components != null )
			{
				this.components.Dispose();
			}
			base.Dispose( disposing );
		}
		#endregion
	}
}
