namespace Priveren.InstallUI
{
    partial class DlgMsgBox1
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

        private void InitializeComponent()
        {
            this.button_OK = new System.Windows.Forms.Button();
            this.panel_Text1 = new System.Windows.Forms.Panel();
            this.label_Text1 = new IPLabel();
            this.linkLabel_Text2 = new IPLabel();
            this.linkLabel_Text3 = new IPLabel();
            this.linkLabel_Cancel = new System.Windows.Forms.LinkLabel();
            this.label_DlgID = new System.Windows.Forms.Label();
            this.panel_Text1.SuspendLayout();
            this.SuspendLayout();
            // 
            // button_OK
            // 
            this.button_OK.BackColor = System.Drawing.Color.FromArgb(0, 123, 137);
            this.button_OK.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.button_OK.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(0, 123, 137);
            this.button_OK.FlatAppearance.BorderSize = 0;
            this.button_OK.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(33, 156, 165);
            this.button_OK.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(33, 156, 165);
            this.button_OK.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.button_OK.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, ((byte)(0)));
            this.button_OK.ForeColor = System.Drawing.Color.White;
            this.button_OK.Location = new System.Drawing.Point(430, 235);
            this.button_OK.Name = "button_OK";
            this.button_OK.Size = new System.Drawing.Size(120, 32);
            this.button_OK.TabIndex = 1;
            this.button_OK.Text = "OK";
            this.button_OK.UseVisualStyleBackColor = false;
            this.button_OK.Click += new System.EventHandler(this.button_OK_Click);
            // 
            // panel_Text1
            // 
            this.panel_Text1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.panel_Text1.Controls.Add(this.label_Text1);
            this.panel_Text1.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, ((byte)(0)));
            this.panel_Text1.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
            this.panel_Text1.Location = new System.Drawing.Point(10, 15);
            this.panel_Text1.Name = "panel_Text1";
            this.panel_Text1.Size = new System.Drawing.Size(540, 50);
            this.panel_Text1.TabIndex = 2;
            // 
            // label_Text1
            // 
            this.label_Text1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.label_Text1.CSSClass = "font12 colormain";
            this.label_Text1.Location = new System.Drawing.Point(0, 0);
            this.label_Text1.Name = "label_Text1";
            this.label_Text1.Size = new System.Drawing.Size(538, 48);
            this.label_Text1.TabIndex = 0;
            this.label_Text1.Text = "Text1";
            this.label_Text1.VerticalTextAlign = IPLabel.TextAlign.center;
            // 
            // linkLabel_Text2
            // 
            this.linkLabel_Text2.CSSClass = "font12 colormain";
            this.linkLabel_Text2.Location = new System.Drawing.Point(10, 75);
            this.linkLabel_Text2.Name = "linkLabel_Text2";
            this.linkLabel_Text2.Size = new System.Drawing.Size(537, 60);
            this.linkLabel_Text2.TabIndex = 3;
            this.linkLabel_Text2.TabStop = true;
            this.linkLabel_Text2.Text = "Text2";
            this.linkLabel_Text2.VerticalTextAlign = IPLabel.TextAlign.center;
            // 
            // linkLabel_Text3
            // 
            this.linkLabel_Text3.CSSClass = "font12 colormain";
            this.linkLabel_Text3.Location = new System.Drawing.Point(10, 150);
            this.linkLabel_Text3.Name = "linkLabel_Text3";
            this.linkLabel_Text3.Size = new System.Drawing.Size(537, 60);
            this.linkLabel_Text3.TabIndex = 4;
            this.linkLabel_Text3.TabStop = true;
            this.linkLabel_Text3.Text = "Text3";
            // 
            // linkLabel_Cancel
            // 
            this.linkLabel_Cancel.ActiveLinkColor = System.Drawing.Color.FromArgb(0, 123, 137);
            this.linkLabel_Cancel.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Underline, System.Drawing.GraphicsUnit.Pixel);
            this.linkLabel_Cancel.ImageAlign = System.Drawing.ContentAlignment.TopLeft;
            this.linkLabel_Cancel.LinkColor = System.Drawing.Color.FromArgb(0, 123, 137);
            this.linkLabel_Cancel.Location = new System.Drawing.Point(310, 235);
            this.linkLabel_Cancel.Name = "linkLabel_Cancel";
            this.linkLabel_Cancel.Size = new System.Drawing.Size(100, 32);
            this.linkLabel_Cancel.TabIndex = 2;
            this.linkLabel_Cancel.TabStop = true;
            this.linkLabel_Cancel.Text = "Cancel";
            this.linkLabel_Cancel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            this.linkLabel_Cancel.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.linkLabel_Cancel_LinkClicked);
            this.linkLabel_Cancel.Click += new System.EventHandler(this.linkLabel_Cancel_Click);
            // 
            // label_DlgID
            // 
            this.label_DlgID.Location = new System.Drawing.Point(14, 245);
            this.label_DlgID.Name = "label_DlgID";
            this.label_DlgID.Size = new System.Drawing.Size(150, 17);
            this.label_DlgID.TabIndex = 5;
            this.label_DlgID.Text = "Dlg ID (for automation)";
            // 
            // DlgMsgBox1
            // 
            this.AcceptButton = this.button_OK;
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.BackColor = System.Drawing.Color.White;
            this.CancelButton = this.linkLabel_Cancel;
            this.ClientSize = new System.Drawing.Size(559, 275);
            this.Controls.Add(this.label_DlgID);
            this.Controls.Add(this.linkLabel_Cancel);
            this.Controls.Add(this.linkLabel_Text3);
            this.Controls.Add(this.linkLabel_Text2);
            this.Controls.Add(this.panel_Text1);
            this.Controls.Add(this.button_OK);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "DlgMsgBox1";
            this.ShowIcon = false;
            this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "DlgMsgBox1";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.DlgMsgBox1_FormClosing);
            this.Shown += new System.EventHandler(this.DlgMsgBox1_Shown);
            this.panel_Text1.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        private System.Windows.Forms.Button button_OK;
        private System.Windows.Forms.Panel panel_Text1;
        private IPLabel label_Text1;
        private IPLabel linkLabel_Text2;
        private IPLabel linkLabel_Text3;
        private System.Windows.Forms.LinkLabel linkLabel_Cancel;
        private System.Windows.Forms.Label label_DlgID;
    }
}
