using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace Priveren.InstallUI{
	/// <summary>
	/// This dialog box is a template that supports two folder name textboxes.
	/// </summary>
	public class Dlg2Folders : Dlg_Template
	{
        /// <summary>
        /// This setting is the main explanation in the dialog box.
        /// </summary>
        public string m_strExplanation;
        /// <summary>
        /// This is the caption that is shown above the FIRST folder name textbox.
        /// </summary>
        public string m_strTextbox1Caption;
        /// <summary>
        /// This is the caption that is shown above the SECOND folder name textbox.
        /// </summary>
        public string m_strTextbox2Caption;
        /// <summary>
        /// This is the maximum number of characters that can be entered into the FIRST textbox.
        /// </summary>
        public string m_strTextbox1MaxLength;
        /// <summary>
        /// This is the maximum number of characters that can be entered into the SECOND textbox.
        /// </summary>        
		public string m_strTextbox2MaxLength;
        /// <summary>
        /// This is the caption of the FIRST button that opens the folder browse dialog box.
        /// </summary>
        public string m_strBrowseButton1Caption;
        /// <summary>
        /// This is the caption of the SECOND button that opens the folder browse dialog box.
        /// </summary>
        public string m_strBrowseButton2Caption;
        /// <summary>
        /// This setting is the default text that is displayed in the FIRST folder name textbox.
        /// </summary>
        public string m_strFolder1;
        /// <summary>
        /// This setting is the default text that is displayed in the SECOND folder name (text) box.
        /// </summary>
        public string m_strFolder2;

       /// <summary>
        /// This is the container object referenced in the base class.
        /// </summary>
        private IContainer components;
        /// <summary>
        /// This is the label that describes the dialog box - main explanation.
        /// </summary>
        private Label label_Explanation;
        /// <summary>
        /// This picture box shows a graphic in the dialog box if the FIRST text box is used.
        /// </summary>
        private PictureBox pictureBox_Textbox1Graphic;
        /// <summary>
        /// This picture box shows a graphic in the dialog box if the SECOND text box is used.
        /// </summary>
        private PictureBox pictureBox_Textbox2Graphic;
        /// <summary>
        /// This is the caption (label) that applies to the FIRST text box.
        /// </summary>
        private Label label_Textbox1Caption;
        /// <summary>
        /// This is the caption (label) that applies to the SECOND text box.
        /// </summary>
        private Label label_Textbox2Caption;
        /// <summary>
        /// This is the FIRST text box that is used to enter input.
        /// </summary>
        private IPTextBox textBox_Folder1;
        /// <summary>
        /// This is the SECOND text box that is used to enter input.
        /// </summary>
        private IPTextBox textBox_Folder2;
        /// <summary>
        /// This is the FIRST browse button that opens the directory browser dialog box.
        /// </summary>
        private Button button_Browse1;
        /// <summary>
        /// This is the SECOND browse button that opens the directory browser dialog box.
        /// </summary>
        private Button button_Browse2;
        /// <summary>
        /// This is the dialog box class constructor. All of the public settings default to empty strings when this constructor is called.
        /// </summary>
		public Dlg2Folders()
		{
            InitializeComponent();

            m_strExplanation               = "";

            m_strTextbox1Caption           = "";
            m_strTextbox2Caption           = "";
            
            m_strTextbox1MaxLength         = "";
            m_strTextbox2MaxLength         = "";

            m_strBrowseButton1Caption      = "";
            m_strBrowseButton2Caption      = "";

            m_strFolder1                   = "";
            m_strFolder2                   = "";
		}

        /// <summary>
        /// This method should be called after all of the public settings are filled in.
        /// It performs one time initialization of the dialog box.
        /// </summary>
        /// <returns>This method always returns 0 (success).</returns>
        public int InitDialogInstance()
        {
            int iRetCode = 0;

            // The template part is set up before any of this dialog's own controls are filled in.
            InitTemplateDialogInstance();

            //  Initial dialog setup
            label_Explanation.Text      = m_strExplanation;

            label_Textbox1Caption.Text  = m_strTextbox1Caption;

            // The icon is hidden only when the caption is empty, so a dialog that leaves the
            // caption blank shows no stray folder graphic above the first box.
            if (label_Textbox1Caption.Text.Length == 0)
            {
                pictureBox_Textbox1Graphic.Visible = false;
            }

            // An empty or null limit leaves the designer default in place. A value that is not a
            // whole number makes Convert.ToInt32 throw, and the empty catch leaves the default
            // too, so a bad setting never stops the dialog. Zero or a negative number is ignored
            // as well; for example "260" limits the box to 260 characters, while "0" or "-5"
            // changes nothing.
            if ((m_strTextbox1MaxLength != null) && (m_strTextbox1MaxLength.Length > 0))
            {
                try
                {
                    int iMaxLength = System.Convert.ToInt32(m_strTextbox1MaxLength);
                    if (iMaxLength > 0)
                    {
                        textBox_Folder1.MaxLength = iMaxLength;
                    }
                }
                catch
                {
                }
            }

            // The limit is set before the default path, so a default longer than the limit is
            // still shown in full; MaxLength only restricts what the user types afterwards.
            textBox_Folder1.Text        = m_strFolder1;

            // An empty caption keeps the designer text "Browse". This line throws if the setting
            // was set to null, unlike the length limit, which checks for null.
            if (m_strBrowseButton1Caption.Length > 0)
            {
                button_Browse1.Text     = m_strBrowseButton1Caption;
            }

            label_Textbox2Caption.Text  = m_strTextbox2Caption;

            // The second icon follows the same rule as the first and hides only when its caption
            // is empty.
            if (label_Textbox2Caption.Text.Length == 0)
            {
                pictureBox_Textbox2Graphic.Visible = false;
            }

            // Same rule as the first box: an empty, null, non-numeric or non-positive limit keeps
            // the default.
            if ((m_strTextbox2MaxLength != null) && (m_strTextbox2MaxLength.Length > 0))
            {
                try
                {
                    int iMaxLength = System.Convert.ToInt32(m_strTextbox2MaxLength);
                    if (iMaxLength > 0)
                    {
                        textBox_Folder2.MaxLength = iMaxLength;
                    }
                }
                catch
                {
                }
            }

            textBox_Folder2.Text        = m_strFolder2;

            if (m_strBrowseButton2Caption.Length > 0)
            {
                button_Browse2.Text     = m_strBrowseButton2Caption;
            }

            return iRetCode;
        }

        private void button_Browse1_Click(object sender, EventArgs e)
        {
            // A fresh browser is created on each click, so it never starts from a path picked
            // earlier in this session.
            FolderBrowserDialog folderBrowserDialog1 = new FolderBrowserDialog();

            DialogResult dlgResult = folderBrowserDialog1.ShowDialog();

            // Cancel or close leaves the text box as it was.
            if (dlgResult != DialogResult.OK)
                return;

            textBox_Folder1.Text = folderBrowserDialog1.SelectedPath;
        }

        private void button_Browse2_Click(object sender, EventArgs e)
        {
            FolderBrowserDialog folderBrowserDialog1 = new FolderBrowserDialog();

            DialogResult dlgResult = folderBrowserDialog1.ShowDialog();

            if (dlgResult != DialogResult.OK)
                return;

            textBox_Folder2.Text = folderBrowserDialog1.SelectedPath;
        }

        /// <summary>
        /// The public folder settings are copied back on every close, whichever button closed the
        /// form, so callers read the edited paths from these fields after the dialog returns.
        /// </summary>
        private void Dlg2Folders_FormClosing(object sender, FormClosingEventArgs e)
        {
            m_strFolder1 = textBox_Folder1.Text;
            m_strFolder2 = textBox_Folder2.Text;
        }

        private void Dlg2Folders_Shown(object sender, EventArgs e)
        {
            // Focus is tried on the second box first so that the first box wins when both are
            // empty; the last Focus call decides which box gets the caret.
            if (textBox_Folder2.Text.Length == 0)
            {
                textBox_Folder2.Focus();
            }

            if (textBox_Folder1.Text.Length == 0)
            {
                textBox_Folder1.Focus();
            }
        }

        /// <summary>
        /// This method is part of the framework
        /// </summary>
        /// <param name="disposing">True to release managed resources as well</param>
        protected override void Dispose(bool disposing)
        {
			if(disposing && (components != null))
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		#region Windows Form Designer generated code
        /// <summary>
        /// This method is part of the Windows Form Designer.
        /// </summary>
		private void InitializeComponent()
		{
            this.label_Explanation = new System.Windows.Forms.Label();
            this.pictureBox_Textbox1Graphic = new System.Windows.Forms.PictureBox();
            this.pictureBox_Textbox2Graphic = new System.Windows.Forms.PictureBox();
            this.label_Textbox1Caption = new System.Windows.Forms.Label();
            this.label_Textbox2Caption = new System.Windows.Forms.Label();
            this.textBox_Folder1 = new IPTextBox();
            this.textBox_Folder2 = new IPTextBox();
            this.button_Browse1 = new System.Windows.Forms.Button();
            this.button_Browse2 = new System.Windows.Forms.Button();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox_Textbox1Graphic)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox_Textbox2Graphic)).BeginInit();
            this.SuspendLayout();
            // 
            // button_Back
            // 
            this.button_Back.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(175)))), ((int)(((byte)(184)))), ((int)(((byte)(188)))));
            this.button_Back.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(226)))), ((int)(((byte)(231)))), ((int)(((byte)(232)))));
            this.button_Back.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(226)))), ((int)(((byte)(231)))), ((int)(((byte)(232)))));
            // 
            // button_Next
            // 
            this.button_Next.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(123)))), ((int)(((byte)(137)))));
            this.button_Next.FlatAppearance.BorderSize = 0;
            this.button_Next.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(156)))), ((int)(((byte)(165)))));
            this.button_Next.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(156)))), ((int)(((byte)(165)))));
            // 
            // label_Explanation
            // 
            this.label_Explanation.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, ((byte)(0)));
            this.label_Explanation.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.label_Explanation.Location = new System.Drawing.Point(225, 113);
            this.label_Explanation.Name = "label_Explanation";
            this.label_Explanation.Size = new System.Drawing.Size(513, 140);
            this.label_Explanation.TabIndex = 17;
            this.label_Explanation.Text = "Explanation";
            // 
            // pictureBox_Textbox1Graphic
            // 
            this.pictureBox_Textbox1Graphic.BackgroundImage = global::Priveren.InstallUI.Properties.Resources.I_Folder_32;
            this.pictureBox_Textbox1Graphic.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.pictureBox_Textbox1Graphic.Location = new System.Drawing.Point(225, 268);
            this.pictureBox_Textbox1Graphic.Name = "pictureBox_Textbox1Graphic";
            this.pictureBox_Textbox1Graphic.Size = new System.Drawing.Size(32, 32);
            this.pictureBox_Textbox1Graphic.TabIndex = 18;
            this.pictureBox_Textbox1Graphic.TabStop = false;
            // 
            // pictureBox_Textbox2Graphic
            // 
            this.pictureBox_Textbox2Graphic.BackgroundImage = global::Priveren.InstallUI.Properties.Resources.I_Folder_32;
            this.pictureBox_Textbox2Graphic.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.pictureBox_Textbox2Graphic.Location = new System.Drawing.Point(225, 388);
            this.pictureBox_Textbox2Graphic.Name = "pictureBox_Textbox2Graphic";
            this.pictureBox_Textbox2Graphic.Size = new System.Drawing.Size(32, 32);
            this.pictureBox_Textbox2Graphic.TabIndex = 19;
            this.pictureBox_Textbox2Graphic.TabStop = false;
            // 
            // label_Textbox1Caption
            // 
            this.label_Textbox1Caption.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel, ((byte)(0)));
            this.label_Textbox1Caption.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.label_Textbox1Caption.Location = new System.Drawing.Point(260, 269);
            this.label_Textbox1Caption.Name = "label_Textbox1Caption";
            this.label_Textbox1Caption.Size = new System.Drawing.Size(370, 30);
            this.label_Textbox1Caption.TabIndex = 20;
            this.label_Textbox1Caption.Text = "Textbox 1 caption";
            this.label_Textbox1Caption.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // label_Textbox2Caption
            // 
            this.label_Textbox2Caption.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel, ((byte)(0)));
            this.label_Textbox2Caption.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.label_Textbox2Caption.Location = new System.Drawing.Point(260, 389);
            this.label_Textbox2Caption.Name = "label_Textbox2Caption";
            this.label_Textbox2Caption.Size = new System.Drawing.Size(370, 30);
            this.label_Textbox2Caption.TabIndex = 21;
            this.label_Textbox2Caption.Text = "Textbox 2 caption";
            this.label_Textbox2Caption.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // textBox_Folder1
            // 
            this.textBox_Folder1.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
            this.textBox_Folder1.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.textBox_Folder1.IPUseCustom = false;
            this.textBox_Folder1.Location = new System.Drawing.Point(225, 301);
            this.textBox_Folder1.Name = "textBox_Folder1";
            this.textBox_Folder1.Size = new System.Drawing.Size(405, 21);
            this.textBox_Folder1.TabIndex = 4;
            this.textBox_Folder1.Text = "Folder 1";
            // 
            // textBox_Folder2
            // 
            this.textBox_Folder2.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
            this.textBox_Folder2.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.textBox_Folder2.IPUseCustom = false;
            this.textBox_Folder2.Location = new System.Drawing.Point(225, 421);
            this.textBox_Folder2.Name = "textBox_Folder2";
            this.textBox_Folder2.Size = new System.Drawing.Size(405, 21);
            this.textBox_Folder2.TabIndex = 6;
            this.textBox_Folder2.Text = "Folder 2";
            // 
            // button_Browse1
            // 
            this.button_Browse1.BackColor = System.Drawing.Color.White;
            this.button_Browse1.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(175)))), ((int)(((byte)(184)))), ((int)(((byte)(188)))));
            this.button_Browse1.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(226)))), ((int)(((byte)(231)))), ((int)(((byte)(232)))));
            this.button_Browse1.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(226)))), ((int)(((byte)(231)))), ((int)(((byte)(232)))));
            this.button_Browse1.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.button_Browse1.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, ((byte)(0)));
            this.button_Browse1.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.button_Browse1.Location = new System.Drawing.Point(633, 299);
            this.button_Browse1.Margin = new System.Windows.Forms.Padding(1);
            this.button_Browse1.Name = "button_Browse1";
            this.button_Browse1.Size = new System.Drawing.Size(100, 25);
            this.button_Browse1.TabIndex = 5;
            this.button_Browse1.Text = "Browse";
            this.button_Browse1.UseVisualStyleBackColor = false;
            this.button_Browse1.Click += new System.EventHandler(this.button_Browse1_Click);
            // 
            // button_Browse2
            // 
            this.button_Browse2.BackColor = System.Drawing.Color.White;
            this.button_Browse2.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(175)))), ((int)(((byte)(184)))), ((int)(((byte)(188)))));
            this.button_Browse2.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(226)))), ((int)(((byte)(231)))), ((int)(((byte)(232)))));
            this.button_Browse2.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(226)))), ((int)(((byte)(231)))), ((int)(((byte)(232)))));
            this.button_Browse2.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.button_Browse2.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, ((byte)(0)));
            this.button_Browse2.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.button_Browse2.Location = new System.Drawing.Point(633, 419);
            this.button_Browse2.Margin = new System.Windows.Forms.Padding(1);
            this.button_Browse2.Name = "button_Browse2";
            this.button_Browse2.Size = new System.Drawing.Size(100, 25);
            this.button_Browse2.TabIndex = 7;
            this.button_Browse2.Text = "Browse";
            this.button_Browse2.UseVisualStyleBackColor = false;
            this.button_Browse2.Click += new System.EventHandler(this.button_Browse2_Click);
            // 
            // Dlg2Folders
            // 
            this.ClientSize = new System.Drawing.Size(758, 560);
            this.Controls.Add(this.button_Browse2);
            this.Controls.Add(this.button_Browse1);
            this.Controls.Add(this.textBox_Folder2);
            this.Controls.Add(this.textBox_Folder1);
            this.Controls.Add(this.label_Textbox2Caption);
            this.Controls.Add(this.label_Textbox1Caption);
            this.Controls.Add(this.pictureBox_Textbox2Graphic);
            this.Controls.Add(this.pictureBox_Textbox1Graphic);
            this.Controls.Add(this.label_Explanation);
            this.Name = "Dlg2Folders";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.Dlg2Folders_FormClosing);
            this.Shown += new System.EventHandler(this.Dlg2Folders_Shown);
            this.Controls.SetChildIndex(this.button_Back, 0);
            this.Controls.SetChildIndex(this.button_Next, 0);
            this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
            this.Controls.SetChildIndex(this.label_Explanation, 0);
            this.Controls.SetChildIndex(this.pictureBox_Textbox1Graphic, 0);
            this.Controls.SetChildIndex(this.pictureBox_Textbox2Graphic, 0);
            this.Controls.SetChildIndex(this.label_Textbox1Caption, 0);
            this.Controls.SetChildIndex(this.label_Textbox2Caption, 0);
            this.Controls.SetChildIndex(this.textBox_Folder1, 0);
            this.Controls.SetChildIndex(this.textBox_Folder2, 0);
            this.Controls.SetChildIndex(this.button_Browse1, 0);
            this.Controls.SetChildIndex(this.button_Browse2, 0);
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox_Textbox1Graphic)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox_Textbox2Graphic)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

		}
		#endregion
	}
}
