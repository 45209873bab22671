using System;

namespace Priveren.InstallUI
{
    public class Dlg2Checkboxes : Dlg_Template
    {
        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.ipLabel_Explanation = new Priveren.InstallUI.IPLabel();
            this.ipCheckBox_Option1 = new Priveren.InstallUI.IPCheckBox();
            this.ipCheckBox_Option2 = new Priveren.InstallUI.IPCheckBox();
            this.ipLabel_Option1Description = new Priveren.InstallUI.IPLabel();
            this.ipLabel_Option2Description = new Priveren.InstallUI.IPLabel();
            this.imageList1 = new System.Windows.Forms.ImageList(this.components);
            this.pictureBox_Graphic1 = new System.Windows.Forms.PictureBox();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox_Graphic1)).BeginInit();
            this.SuspendLayout();
            // 
            // button_Back
            // 
            this.button_Back.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(175, 184, 188);
            this.button_Back.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(226, 231, 232);
            this.button_Back.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(226, 231, 232);
            // 
            // button_Next
            // 
            this.button_Next.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(0, 123, 137);
            this.button_Next.FlatAppearance.BorderSize = 0;
            this.button_Next.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(33, 156, 165);
            this.button_Next.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(33, 156, 165);
            // 
            // ipLabel_Explanation
            // 
            this.ipLabel_Explanation.AllowWebBrowserDrop = false;
            this.ipLabel_Explanation.CSSClass = "font12 colormain";
            this.ipLabel_Explanation.CSSDivClass = "";
            this.ipLabel_Explanation.Location = new System.Drawing.Point(225, 113);
            this.ipLabel_Explanation.Margin = new System.Windows.Forms.Padding(0);
            this.ipLabel_Explanation.MinimumSize = new System.Drawing.Size(20, 20);
            this.ipLabel_Explanation.Name = "ipLabel_Explanation";
            this.ipLabel_Explanation.ScriptErrorsSuppressed = true;
            this.ipLabel_Explanation.ScrollBarsEnabled = false;
            this.ipLabel_Explanation.Size = new System.Drawing.Size(513, 75);
            this.ipLabel_Explanation.TabIndex = 32;
            this.ipLabel_Explanation.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.top;
            // 
            // ipCheckBox_Option1
            // 
            this.ipCheckBox_Option1.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel);
            this.ipCheckBox_Option1.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
            this.ipCheckBox_Option1.IPUseCustom = false;
            this.ipCheckBox_Option1.Location = new System.Drawing.Point(225, 200);
            this.ipCheckBox_Option1.Name = "ipCheckBox_Option1";
            this.ipCheckBox_Option1.Size = new System.Drawing.Size(300, 32);
            this.ipCheckBox_Option1.TabIndex = 4;
            this.ipCheckBox_Option1.Text = "Option 1";
            this.ipCheckBox_Option1.UseVisualStyleBackColor = true;
            this.ipCheckBox_Option1.Click += new System.EventHandler(this.ipCheckBox_Option1_Click);
            // 
            // ipCheckBox_Option2
            // 
            this.ipCheckBox_Option2.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel);
            this.ipCheckBox_Option2.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
            this.ipCheckBox_Option2.IPUseCustom = false;
            this.ipCheckBox_Option2.Location = new System.Drawing.Point(225, 350);
            this.ipCheckBox_Option2.Name = "ipCheckBox_Option2";
            this.ipCheckBox_Option2.Size = new System.Drawing.Size(300, 32);
            this.ipCheckBox_Option2.TabIndex = 5;
            this.ipCheckBox_Option2.Text = "Option 2";
            this.ipCheckBox_Option2.UseVisualStyleBackColor = true;
            this.ipCheckBox_Option2.Click += new System.EventHandler(this.ipCheckBox_Option2_Click);
            // 
            // ipLabel_Option1Description
            // 
            this.ipLabel_Option1Description.AllowWebBrowserDrop = false;
            this.ipLabel_Option1Description.CSSClass = "font11 colormain";
            this.ipLabel_Option1Description.CSSDivClass = "";
            this.ipLabel_Option1Description.Location = new System.Drawing.Point(243, 235);
            this.ipLabel_Option1Description.Margin = new System.Windows.Forms.Padding(0);
            this.ipLabel_Option1Description.MinimumSize = new System.Drawing.Size(20, 20);
            this.ipLabel_Option1Description.Name = "ipLabel_Option1Description";
            this.ipLabel_Option1Description.ScriptErrorsSuppressed = true;
            this.ipLabel_Option1Description.ScrollBarsEnabled = false;
            this.ipLabel_Option1Description.Size = new System.Drawing.Size(275, 105);
            this.ipLabel_Option1Description.TabIndex = 35;
            this.ipLabel_Option1Description.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.top;
            // 
            // ipLabel_Option2Description
            // 
            this.ipLabel_Option2Description.AllowWebBrowserDrop = false;
            this.ipLabel_Option2Description.CSSClass = "font11 colormain";
            this.ipLabel_Option2Description.CSSDivClass = "";
            this.ipLabel_Option2Description.Location = new System.Drawing.Point(243, 385);
            this.ipLabel_Option2Description.Margin = new System.Windows.Forms.Padding(0);
            this.ipLabel_Option2Description.MinimumSize = new System.Drawing.Size(20, 20);
            this.ipLabel_Option2Description.Name = "ipLabel_Option2Description";
            this.ipLabel_Option2Description.ScriptErrorsSuppressed = true;
            this.ipLabel_Option2Description.ScrollBarsEnabled = false;
            this.ipLabel_Option2Description.Size = new System.Drawing.Size(275, 105);
            this.ipLabel_Option2Description.TabIndex = 36;
            this.ipLabel_Option2Description.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.top;
            // 
            // imageList1
            // 
            this.imageList1.ColorDepth = System.Windows.Forms.ColorDepth.Depth8Bit;
            this.imageList1.ImageSize = new System.Drawing.Size(16, 16);
            this.imageList1.TransparentColor = System.Drawing.Color.Transparent;
            // 
            // pictureBox_Graphic1
            // 
            this.pictureBox_Graphic1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.pictureBox_Graphic1.Location = new System.Drawing.Point(540, 200);
            this.pictureBox_Graphic1.Margin = new System.Windows.Forms.Padding(0);
            this.pictureBox_Graphic1.Name = "pictureBox_Graphic1";
            this.pictureBox_Graphic1.Size = new System.Drawing.Size(200, 280);
            this.pictureBox_Graphic1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage;
            this.pictureBox_Graphic1.TabIndex = 37;
            this.pictureBox_Graphic1.TabStop = false;
            // 
            // Dlg2Checkboxes
            // 
            this.ClientSize = new System.Drawing.Size(758, 560);
            this.Controls.Add(this.pictureBox_Graphic1);
            this.Controls.Add(this.ipLabel_Option2Description);
            this.Controls.Add(this.ipLabel_Option1Description);
            this.Controls.Add(this.ipCheckBox_Option2);
            this.Controls.Add(this.ipCheckBox_Option1);
            this.Controls.Add(this.ipLabel_Explanation);
            this.Name = "Dlg2Checkboxes";
            this.Controls.SetChildIndex(this.button_Back, 0);
            this.Controls.SetChildIndex(this.button_Next, 0);
            this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
            this.Controls.SetChildIndex(this.ipLabel_Explanation, 0);
            this.Controls.SetChildIndex(this.ipCheckBox_Option1, 0);
            this.Controls.SetChildIndex(this.ipCheckBox_Option2, 0);
            this.Controls.SetChildIndex(this.ipLabel_Option1Description, 0);
            this.Controls.SetChildIndex(this.ipLabel_Option2Description, 0);
            this.Controls.SetChildIndex(this.pictureBox_Graphic1, 0);
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox_Graphic1)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Drawing.Bitmap m_bitmapOption1OnlySelected;
        private System.Drawing.Bitmap m_bitmapOption2OnlySelected;
        private System.Drawing.Bitmap m_bitmapOptions1And2Selected;
        private System.Drawing.Bitmap m_bitmapNoneSelected;

        public bool m_bOption1;
        public bool m_bOption2;
        public bool m_bDisableOption1;
        public bool m_bDisableOption2;
        public String m_strDialogInstance;
        public String m_strExplanation;
        public String m_strOption1Caption;
        public String m_strOption1Description;
        public String m_strOption2Caption;
        public String m_strOption2Description;

        private const String DLG_INSTANCE_WUG_FEATURES = "WUGDeploymentOptions";

        private IPLabel ipLabel_Explanation;
        private IPCheckBox ipCheckBox_Option1;
        private IPCheckBox ipCheckBox_Option2;
        private IPLabel ipLabel_Option1Description;
        private IPLabel ipLabel_Option2Description;
        private System.Windows.Forms.ImageList imageList1;
        private System.Windows.Forms.PictureBox pictureBox_Graphic1;

        public Dlg2Checkboxes()
        {
            InitializeComponent();
            m_strDialogInstance = "";
            m_strExplanation = "";
            m_strOption1Caption = "";
            m_strOption1Description = "";
            m_strOption2Caption = "";
            m_strOption2Description = "";
            m_bDisableOption1 = false;
            m_bDisableOption2 = false;
            m_bitmapOptions1And2Selected = null;
            m_bitmapOption1OnlySelected = null;
            m_bitmapOption2OnlySelected = null;
            m_bitmapNoneSelected = null;
        }

        public int InitDialogInstance()
        {
            int nReturnValue = 0;
            InitTemplateDialogInstance();

            ipLabel_Explanation.Text = m_strExplanation;
            if (m_strExplanation.Length == 0)
            {
                ipLabel_Explanation.Visible = false;
            }
            ipCheckBox_Option1.Text = m_strOption1Caption;
            ipLabel_Option1Description.Text = m_strOption1Description;
            ipCheckBox_Option1.Checked = m_bOption1;
            ipCheckBox_Option1.Enabled = !m_bDisableOption1;
            ipCheckBox_Option2.Text = m_strOption2Caption;
            ipLabel_Option2Description.Text = m_strOption2Description;
            ipCheckBox_Option2.Checked = m_bOption2;
            ipCheckBox_Option2.Enabled = !m_bDisableOption2;

            if (String.Compare(m_strDialogInstance, DLG_INSTANCE_WUG_FEATURES, true) == 0)
            {
                try
                {
                    m_bitmapOptions1And2Selected = global::Priveren.InstallUI.Properties.Resources.WUG_Distributed_Failover;
                    m_bitmapOption1OnlySelected = global::Priveren.InstallUI.Properties.Resources.WUG_Distributed;
                    m_bitmapOption2OnlySelected = global::Priveren.InstallUI.Properties.Resources.WUG_Failover;
                    m_bitmapNoneSelected = global::Priveren.InstallUI.Properties.Resources.WUG_Standalone;
                }
                catch
                {
                }
            }
            if ((ipCheckBox_Option1.Checked == true) && (ipCheckBox_Option2.Checked == true))
            {
                pictureBox_Graphic1.BackgroundImage = m_bitmapOptions1And2Selected;
            }
            else if (ipCheckBox_Option1.Checked == true)
            {
                pictureBox_Graphic1.BackgroundImage = m_bitmapOption1OnlySelected;
            }
            else if (ipCheckBox_Option2.Checked == true)
            {
                pictureBox_Graphic1.BackgroundImage = m_bitmapOption2OnlySelected;
            }
            else
            {
                pictureBox_Graphic1.BackgroundImage = m_bitmapNoneSelected;
            }

            return nReturnValue;
        }

        private void ipCheckBox_Option1_Click(object sender, EventArgs e)
        {
            m_bOption1 = ipCheckBox_Option1.Checked;
            if ((ipCheckBox_Option1.Checked == true) && (ipCheckBox_Option2.Checked == true))
            {
                pictureBox_Graphic1.BackgroundImage = m_bitmapOptions1And2Selected;
            }
            else if (ipCheckBox_Option1.Checked == true)
            {
                pictureBox_Graphic1.BackgroundImage = m_bitmapOption1OnlySelected;
            }
            else if (ipCheckBox_Option2.Checked == true)
            {
                pictureBox_Graphic1.BackgroundImage = m_bitmapOption2OnlySelected;
            }
            else
            {
                pictureBox_Graphic1.BackgroundImage = m_bitmapNoneSelected;
            }
        }

        private void ipCheckBox_Option2_Click(object sender, EventArgs e)
        {
            m_bOption2 = ipCheckBox_Option2.Checked;
            if ((ipCheckBox_Option1.Checked == true) && (ipCheckBox_Option2.Checked == true))
            {
                pictureBox_Graphic1.BackgroundImage = m_bitmapOptions1And2Selected;
            }
            else if (ipCheckBox_Option1.Checked == true)
            {
                pictureBox_Graphic1.BackgroundImage = m_bitmapOption1OnlySelected;
            }
            else if (ipCheckBox_Option2.Checked == true)
            {
                pictureBox_Graphic1.BackgroundImage = m_bitmapOption2OnlySelected;
            }
            else
            {
                pictureBox_Graphic1.BackgroundImage = m_bitmapNoneSelected;
            }
        }
    }
}
