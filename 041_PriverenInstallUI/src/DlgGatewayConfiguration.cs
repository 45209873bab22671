/*
 * Installer wizard page for choosing how the gateway gets its certificate (an existing file with a
 * password, a self-signed one, or no change) and which network interface and port it listens on.
 * The caller fills the public fields, then calls InitDialogInstance, which copies them into the
 * controls once. While the page is open, the radio button Click handlers keep m_eSelectedOption in
 * step and enable or disable the certificate file, browse and password inputs. On FormClosing the
 * control values are copied back into the same fields, so the caller reads its results there after
 * the form closes.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.IO;

namespace Priveren.InstallUI
{
    public class DlgGatewayConfiguration : Dlg_Template
    {
        /// <summary>
        /// Tracks which certificate radio button was clicked last.
        /// </summary>
        public enum SelectedOption
        {
            Existing
            , SelfSigned
            , NoChanges
        };

        public string m_strExplanation;

        public string m_strCertOptionsCaption;

        public string m_strExistingCertOptionCaption;

        public string m_strExistingCertTextboxCaption;

        /// <summary>
        /// Kept as text and parsed in InitDialogInstance; text that is not a number, or a value of
        /// zero or less, leaves the designer's MaxLength in place.
        /// </summary>
        public string m_strExistingCertTextboxMaxLength;
        /// <summary>
        /// Passed to OpenFileDialog.Filter in the browse handler, with the "Text|pattern" pairs
        /// that property expects; when empty, the handler uses an all-files filter.
        /// </summary>
        public string m_strExistingCertBrowseFilter;

        public string m_strBrowseButtonCaption;

        /// <summary>
        /// Used both ways: it seeds the file text box and is overwritten on close, but only when
        /// Existing is the selected option.
        /// </summary>
        public string m_strExistingCertFile;

        public string m_strExistingCertPasswordCaption;

        public string m_strExistingCertPassword;

        public string m_strSelfSignedCertOptionCaption;

        public string m_strSelfSignedCertOptionDescription;

        public string m_strNoChangesOptionCaption;

        public string m_strInterfaceOptionsCaption;

        public string m_strInterfaceCaption;

        public string m_strInterface;

        /// <summary>
        /// Choices for the interface drop-down; empty entries are skipped, and m_strInterface is
        /// only preselected if it equals one of them.
        /// </summary>
        public List<string> m_listInterfaces;

        public string m_strPortCaption;

        public string m_strPortMaxLength;

        public string m_strPort;

        /// <summary>
        /// Defaults to Existing, is changed only by the radio button Click handlers, and decides at
        /// close whether the file and password are read back.
        /// </summary>
        public SelectedOption m_eSelectedOption;

        private System.ComponentModel.IContainer components;
        private IPLabel label_Explanation;
        private IPLabel label_CertOptionsCaption;
        private IPRadioButton radioButton_ExistingCert;
        private IPRadioButton radioButton_SelfSignedCert;
        private IPLabel label_SelfSignedCert;
        private IPLabel label_InterfaceOptionsCaption;
        private IPLabel label_ListenInterface;
        private IPLabel label_ListenPort;
        private IPTextBox textBox_ListenPort;
        private IPTextBox textBox_ExistingCert;
        private System.Windows.Forms.Button button_Browse;
        private System.Windows.Forms.ComboBox comboBox_ListenInterface;
        private IPLabel label_CertPassword;
        private IPTextBox textBox_CertPassword;
        private IPRadioButton radioButton_NoChanges;

        public DlgGatewayConfiguration()
        {
            InitializeComponent();

            // Set some defaults
            m_strExplanation = "";
            m_strCertOptionsCaption = "";
            m_strExistingCertOptionCaption = "";
            m_strExistingCertTextboxCaption = "";
            m_strExistingCertTextboxMaxLength = "";
            m_strExistingCertBrowseFilter = "";
            m_strExistingCertFile = "";
            m_strBrowseButtonCaption = "";
            m_strExistingCertPasswordCaption = "";
            m_strExistingCertPassword = "";
            m_strSelfSignedCertOptionCaption = "";
            m_strSelfSignedCertOptionDescription = "";
            m_eSelectedOption = SelectedOption.Existing;
            m_strNoChangesOptionCaption = "";
            m_strInterfaceOptionsCaption = "";
            m_strInterfaceCaption = "";
            m_listInterfaces = new List<string>();
            m_strInterface = "";
            m_strPortCaption = "";
            m_strPortMaxLength = "";
            m_strPort = "";
        }

        /// <summary>
        ///  Called when the dialog is created.
        /// </summary>
        public int InitDialogInstance()
        {
            // The method has no failure path, so it always returns 0.
            int iRV = 0;
            // The template's own setup runs first, before this page's controls are filled.
            this.InitTemplateDialogInstance();

            label_Explanation.Text = m_strExplanation;
            // An empty explanation hides the label rather than leaving an empty gap.
            if (m_strExplanation.Length == 0)
            {
                label_Explanation.Visible = false;
            }

            label_CertOptionsCaption.Text = m_strCertOptionsCaption;

            // Captions are only replaced when non-empty, so an empty field keeps the designer
            // text.
            if (m_strExistingCertOptionCaption.Length > 0)
            {
                radioButton_ExistingCert.Text = m_strExistingCertOptionCaption;
            }

            // The Existing branch does not re-enable the file box and browse button; it relies on
            // them still being enabled, as they are when the form is created.
            if (m_eSelectedOption == SelectedOption.Existing)
            {
                radioButton_ExistingCert.Checked = true;
                textBox_CertPassword.Enabled = true;
            }
            else
            {
                radioButton_ExistingCert.Checked = false;
                textBox_ExistingCert.Enabled = false;
                button_Browse.Enabled = false;
                textBox_CertPassword.Enabled = false;
            }

            // Convert.ToInt32 throws on text such as "abc" or on overflow, and the empty catch
            // ignores it; "260" gives MaxLength 260, while "0" changes nothing.
            if (!string.IsNullOrEmpty(m_strExistingCertTextboxMaxLength))
            {
                try
                {
                    int iMaxLength = Convert.ToInt32(m_strExistingCertTextboxMaxLength);
                    if (iMaxLength > 0)
                    {
                        textBox_ExistingCert.MaxLength = iMaxLength;
                    }
                }
                catch
                {
                }
            }

            textBox_ExistingCert.Text = m_strExistingCertFile;

            if (m_strBrowseButtonCaption.Length > 0)
            {
                button_Browse.Text = m_strBrowseButtonCaption;
            }

            label_CertPassword.Text = m_strExistingCertPasswordCaption;
            textBox_CertPassword.Text = m_strExistingCertPassword;

            if (m_strSelfSignedCertOptionCaption.Length > 0)
            {
                radioButton_SelfSignedCert.Text = m_strSelfSignedCertOptionCaption;
            }
            if (m_eSelectedOption == SelectedOption.SelfSigned)
            {
                radioButton_SelfSignedCert.Checked = true;
            }
            else
            {
                radioButton_SelfSignedCert.Checked = false;
            }
            label_SelfSignedCert.Text = m_strSelfSignedCertOptionDescription;

            // With no caption the third option is hidden, but the Checked state below is still set
            // from m_eSelectedOption.
            if (string.IsNullOrEmpty(m_strNoChangesOptionCaption))
            {
                radioButton_NoChanges.Visible = false;
            }
            else
            {
                radioButton_NoChanges.Text = m_strNoChangesOptionCaption;
            }
            if (m_eSelectedOption == SelectedOption.NoChanges)
            {
                radioButton_NoChanges.Checked = true;
            }
            else
            {
                radioButton_NoChanges.Checked = false;
            }

            label_InterfaceOptionsCaption.Text = m_strInterfaceOptionsCaption;
            label_ListenInterface.Text = m_strInterfaceCaption;
            // Items are appended without clearing, so the list is built once per call.
            foreach (string str in m_listInterfaces)
            {
                if (str.Length > 0)
                {
                    comboBox_ListenInterface.Items.Add(str);
                }
            }
            // If m_strInterface equals no item, no interface is selected, and the close handler
            // then stores "".
            if (m_strInterface.Length > 0)
            {
                comboBox_ListenInterface.SelectedItem = m_strInterface;
            }

            label_ListenPort.Text = m_strPortCaption;
            if (!string.IsNullOrEmpty(m_strPortMaxLength))
            {
                try
                {
                    int iMaxLength = Convert.ToInt32(m_strPortMaxLength);
                    if (iMaxLength > 0)
                    {
                        textBox_ListenPort.MaxLength = iMaxLength;
                    }
                }
                catch
                {
                }
            }
            textBox_ListenPort.Text = m_strPort;

            return iRV;
        }


        /// <summary>
        /// Called when the dialog is closing.
        /// </summary>
        private void DlgGatewayConfiguration_FormClosing(object sender, FormClosingEventArgs e)
        {
            // For SelfSigned or NoChanges the file and password fields keep the values they had
            // before the dialog opened.
            if (m_eSelectedOption == SelectedOption.Existing)
            {
                m_strExistingCertFile = textBox_ExistingCert.Text;
                m_strExistingCertPassword = textBox_CertPassword.Text;
            }

            // SelectedItem is null when nothing was chosen; that case is stored as an empty
            // string.
            if (comboBox_ListenInterface.SelectedItem == null)
            {
                m_strInterface = "";
            }
            else
            {
                m_strInterface = comboBox_ListenInterface.SelectedItem.ToString();
            }

            // The port is returned as raw text; nothing here checks that it is numeric.
            m_strPort = textBox_ListenPort.Text;
        }


        #region Initialize UI

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            // components holds designer-created disposable parts and may be null when none were
            // added.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Builds and places the controls, wires the Click and FormClosing handlers, and brings
        /// each control to the front with SetChildIndex(…, 0).
        /// </summary>
        private void InitializeComponent()
        {
            this.label_Explanation = new IPLabel();
            this.label_CertOptionsCaption = new IPLabel();
            this.radioButton_ExistingCert = new IPRadioButton();
            this.radioButton_SelfSignedCert = new IPRadioButton();
            this.label_SelfSignedCert = new IPLabel();
            this.label_InterfaceOptionsCaption = new IPLabel();
            this.label_ListenInterface = new IPLabel();
            this.label_ListenPort = new IPLabel();
            this.textBox_ListenPort = new IPTextBox();
            this.textBox_ExistingCert = new IPTextBox();
            this.button_Browse = new System.Windows.Forms.Button();
            this.comboBox_ListenInterface = new System.Windows.Forms.ComboBox();
            this.label_CertPassword = new IPLabel();
            this.textBox_CertPassword = new IPTextBox();
            this.radioButton_NoChanges = new IPRadioButton();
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
            // label_Explanation
            // 
            this.label_Explanation.CSSClass = "font12 colormain";
            this.label_Explanation.Location = new System.Drawing.Point(225, 113);
            this.label_Explanation.Name = "label_Explanation";
            this.label_Explanation.Size = new System.Drawing.Size(513, 60);
            this.label_Explanation.TabIndex = 28;
            this.label_Explanation.TabStop = true;
            this.label_Explanation.Text = "Explanation";
            // 
            // label_CertOptionsCaption
            // 
            this.label_CertOptionsCaption.CSSClass = "font14 colormain";
            this.label_CertOptionsCaption.Location = new System.Drawing.Point(225, 180);
            this.label_CertOptionsCaption.Name = "label_CertOptionsCaption";
            this.label_CertOptionsCaption.Size = new System.Drawing.Size(513, 20);
            this.label_CertOptionsCaption.TabIndex = 29;
            this.label_CertOptionsCaption.Text = "Cert Options Caption";
            // 
            // radioButton_ExistingCert
            // 
            this.radioButton_ExistingCert.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel);
            this.radioButton_ExistingCert.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
            this.radioButton_ExistingCert.IPBorderColor = System.Drawing.Color.Empty;
            this.radioButton_ExistingCert.IPOffColor = System.Drawing.Color.Empty;
            this.radioButton_ExistingCert.IPOnColor = System.Drawing.Color.Empty;
            this.radioButton_ExistingCert.IPUseCustom = false;
            this.radioButton_ExistingCert.Location = new System.Drawing.Point(225, 205);
            this.radioButton_ExistingCert.Name = "radioButton_ExistingCert";
            this.radioButton_ExistingCert.Size = new System.Drawing.Size(513, 20);
            this.radioButton_ExistingCert.TabIndex = 4;
            this.radioButton_ExistingCert.TabStop = true;
            this.radioButton_ExistingCert.Text = "Option 1 (existing cert)";
            this.radioButton_ExistingCert.UseVisualStyleBackColor = true;
            this.radioButton_ExistingCert.Click += new System.EventHandler(this.radioButton_ExistingCert_Click);
            // 
            // radioButton_SelfSignedCert
            // 
            this.radioButton_SelfSignedCert.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel);
            this.radioButton_SelfSignedCert.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
            this.radioButton_SelfSignedCert.IPBorderColor = System.Drawing.Color.Empty;
            this.radioButton_SelfSignedCert.IPOffColor = System.Drawing.Color.Empty;
            this.radioButton_SelfSignedCert.IPOnColor = System.Drawing.Color.Empty;
            this.radioButton_SelfSignedCert.IPUseCustom = false;
            this.radioButton_SelfSignedCert.Location = new System.Drawing.Point(225, 317);
            this.radioButton_SelfSignedCert.Name = "radioButton_SelfSignedCert";
            this.radioButton_SelfSignedCert.Size = new System.Drawing.Size(513, 24);
            this.radioButton_SelfSignedCert.TabIndex = 8;
            this.radioButton_SelfSignedCert.TabStop = true;
            this.radioButton_SelfSignedCert.Text = "Option 2 (self-signed cert)";
            this.radioButton_SelfSignedCert.UseVisualStyleBackColor = false;
            this.radioButton_SelfSignedCert.Click += new System.EventHandler(this.radioButton_SelfSignedCert_Click);
            // 
            // label_SelfSignedCert
            // 
            this.label_SelfSignedCert.CSSClass = "font12 colormain";
            this.label_SelfSignedCert.Location = new System.Drawing.Point(225, 341);
            this.label_SelfSignedCert.Name = "label_SelfSignedCert";
            this.label_SelfSignedCert.Size = new System.Drawing.Size(513, 18);
            this.label_SelfSignedCert.TabIndex = 32;
            this.label_SelfSignedCert.Text = "Self-signed cert description";
            // 
            // label_InterfaceOptionsCaption
            // 
            this.label_InterfaceOptionsCaption.CSSClass = "font14 colormain";
            this.label_InterfaceOptionsCaption.Location = new System.Drawing.Point(225, 413);
            this.label_InterfaceOptionsCaption.Name = "label_InterfaceOptionsCaption";
            this.label_InterfaceOptionsCaption.Size = new System.Drawing.Size(513, 20);
            this.label_InterfaceOptionsCaption.TabIndex = 33;
            this.label_InterfaceOptionsCaption.Text = "Interface Options Caption";
            // 
            // label_ListenInterface
            // 
            this.label_ListenInterface.CSSClass = "font12 colormain";
            this.label_ListenInterface.Location = new System.Drawing.Point(225, 437);
            this.label_ListenInterface.Name = "label_ListenInterface";
            this.label_ListenInterface.Size = new System.Drawing.Size(150, 18);
            this.label_ListenInterface.TabIndex = 34;
            this.label_ListenInterface.Text = "Network Interface XXX";
            this.label_ListenInterface.VerticalTextAlign = IPLabel.TextAlign.bottom;
            // 
            // label_ListenPort
            // 
            this.label_ListenPort.CSSClass = "font12 colormain";
            this.label_ListenPort.Location = new System.Drawing.Point(533, 437);
            this.label_ListenPort.Name = "label_ListenPort";
            this.label_ListenPort.Size = new System.Drawing.Size(150, 18);
            this.label_ListenPort.TabIndex = 36;
            this.label_ListenPort.Text = "Port XXX";
            this.label_ListenPort.VerticalTextAlign = IPLabel.TextAlign.bottom;
            // 
            // textBox_ListenPort
            // 
            this.textBox_ListenPort.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
            this.textBox_ListenPort.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
            this.textBox_ListenPort.IPUseCustom = false;
            this.textBox_ListenPort.Location = new System.Drawing.Point(533, 458);
            this.textBox_ListenPort.Name = "textBox_ListenPort";
            this.textBox_ListenPort.Size = new System.Drawing.Size(100, 21);
            this.textBox_ListenPort.TabIndex = 11;
            // 
            // textBox_ExistingCert
            // 
            this.textBox_ExistingCert.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
            this.textBox_ExistingCert.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
            this.textBox_ExistingCert.IPUseCustom = false;
            this.textBox_ExistingCert.Location = new System.Drawing.Point(225, 230);
            this.textBox_ExistingCert.Name = "textBox_ExistingCert";
            this.textBox_ExistingCert.Size = new System.Drawing.Size(408, 21);
            this.textBox_ExistingCert.TabIndex = 5;
            // 
            // button_Browse
            // 
            this.button_Browse.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.button_Browse.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
            this.button_Browse.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
            this.button_Browse.Location = new System.Drawing.Point(638, 229);
            this.button_Browse.Margin = new System.Windows.Forms.Padding(1);
            this.button_Browse.Name = "button_Browse";
            this.button_Browse.Size = new System.Drawing.Size(100, 23);
            this.button_Browse.TabIndex = 6;
            this.button_Browse.Text = "Browse...";
            this.button_Browse.UseVisualStyleBackColor = false;
            this.button_Browse.Click += new System.EventHandler(this.button_Browse_Click);
            // 
            // comboBox_ListenInterface
            // 
            this.comboBox_ListenInterface.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBox_ListenInterface.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
            this.comboBox_ListenInterface.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
            this.comboBox_ListenInterface.FormattingEnabled = true;
            this.comboBox_ListenInterface.Location = new System.Drawing.Point(225, 458);
            this.comboBox_ListenInterface.Name = "comboBox_ListenInterface";
            this.comboBox_ListenInterface.Size = new System.Drawing.Size(170, 23);
            this.comboBox_ListenInterface.TabIndex = 10;
            // 
            // label_CertPassword
            // 
            this.label_CertPassword.CSSClass = "font12 colormain";
            this.label_CertPassword.Location = new System.Drawing.Point(225, 255);
            this.label_CertPassword.Name = "label_CertPassword";
            this.label_CertPassword.Size = new System.Drawing.Size(513, 18);
            this.label_CertPassword.TabIndex = 41;
            this.label_CertPassword.Text = "Cert password XXX";
            this.label_CertPassword.VerticalTextAlign = IPLabel.TextAlign.bottom;
            // 
            // textBox_CertPassword
            // 
            this.textBox_CertPassword.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
            this.textBox_CertPassword.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
            this.textBox_CertPassword.IPUseCustom = false;
            this.textBox_CertPassword.Location = new System.Drawing.Point(225, 275);
            this.textBox_CertPassword.Name = "textBox_CertPassword";
            this.textBox_CertPassword.PasswordChar = '*';
            this.textBox_CertPassword.Size = new System.Drawing.Size(408, 21);
            this.textBox_CertPassword.TabIndex = 7;
            // 
            // radioButton_NoChanges
            // 
            this.radioButton_NoChanges.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel);
            this.radioButton_NoChanges.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
            this.radioButton_NoChanges.Location = new System.Drawing.Point(225, 372);
            this.radioButton_NoChanges.Name = "radioButton_NoChanges";
            this.radioButton_NoChanges.Size = new System.Drawing.Size(513, 24);
            this.radioButton_NoChanges.TabIndex = 9;
            this.radioButton_NoChanges.TabStop = true;
            this.radioButton_NoChanges.Text = "Option 3 (no cert changes)";
            this.radioButton_NoChanges.UseVisualStyleBackColor = false;
            this.radioButton_NoChanges.Click += new System.EventHandler(this.radioButton_NoChanges_Click);
            // 
            // DlgGatewayConfiguration
            // 
            this.ClientSize = new System.Drawing.Size(758, 560);
            this.Controls.Add(this.radioButton_NoChanges);
            this.Controls.Add(this.textBox_CertPassword);
            this.Controls.Add(this.label_CertPassword);
            this.Controls.Add(this.comboBox_ListenInterface);
            this.Controls.Add(this.button_Browse);
            this.Controls.Add(this.textBox_ExistingCert);
            this.Controls.Add(this.textBox_ListenPort);
            this.Controls.Add(this.label_ListenPort);
            this.Controls.Add(this.label_ListenInterface);
            this.Controls.Add(this.label_InterfaceOptionsCaption);
            this.Controls.Add(this.label_SelfSignedCert);
            this.Controls.Add(this.radioButton_SelfSignedCert);
            this.Controls.Add(this.radioButton_ExistingCert);
            this.Controls.Add(this.label_CertOptionsCaption);
            this.Controls.Add(this.label_Explanation);
            this.Name = "DlgGatewayConfiguration";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.DlgGatewayConfiguration_FormClosing);
            this.Controls.SetChildIndex(this.button_Back, 0);
            this.Controls.SetChildIndex(this.button_Next, 0);
            this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
            this.Controls.SetChildIndex(this.label_Explanation, 0);
            this.Controls.SetChildIndex(this.label_CertOptionsCaption, 0);
            this.Controls.SetChildIndex(this.radioButton_ExistingCert, 0);
            this.Controls.SetChildIndex(this.radioButton_SelfSignedCert, 0);
            this.Controls.SetChildIndex(this.label_SelfSignedCert, 0);
            this.Controls.SetChildIndex(this.label_InterfaceOptionsCaption, 0);
            this.Controls.SetChildIndex(this.label_ListenInterface, 0);
            this.Controls.SetChildIndex(this.label_ListenPort, 0);
            this.Controls.SetChildIndex(this.textBox_ListenPort, 0);
            this.Controls.SetChildIndex(this.textBox_ExistingCert, 0);
            this.Controls.SetChildIndex(this.button_Browse, 0);
            this.Controls.SetChildIndex(this.comboBox_ListenInterface, 0);
            this.Controls.SetChildIndex(this.label_CertPassword, 0);
            this.Controls.SetChildIndex(this.textBox_CertPassword, 0);
            this.Controls.SetChildIndex(this.radioButton_NoChanges, 0);
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #endregion


        #region Certificate Option Events

        /// <summary>
        /// Called when the user has pressed the browse button.
        /// </summary>
        private void button_Browse_Click(object sender, EventArgs e)
        {
            try
            {
                // Set up the dialog to select the certificate file
                OpenFileDialog theDialog = new OpenFileDialog();
                // The dialog starts in the folder of the current entry: "C:\certs\gw.pfx" gives
                // "C:\certs", and relative text is resolved against the process's current
                // directory first. A malformed path throws and ends up in the catch below.
                if (textBox_ExistingCert.Text.Length > 0)
                {
                    theDialog.InitialDirectory = Path.GetDirectoryName(Path.GetFullPath(textBox_ExistingCert.Text));
                }
                // Makes the dialog put the process's current directory back after it closes, so
                // later relative paths are unaffected.
                theDialog.RestoreDirectory = true;

                if (m_strExistingCertBrowseFilter.Length == 0)
                {
                    theDialog.Filter = "All files (*.*)|*.*";
                }
                else
                {
                    theDialog.Filter = m_strExistingCertBrowseFilter;
                }

                theDialog.FilterIndex = 1;
                theDialog.Multiselect = false;
                // On Cancel the text box keeps its previous value.
                if (theDialog.ShowDialog() != DialogResult.OK)
                {
                    return;
                }
                
                textBox_ExistingCert.Text = theDialog.FileName;
            }
            catch (Exception ex)
            {
                // Any exception from building or showing the dialog is reported in a message box
                // and otherwise ignored.
                MessageBox.Show("An error occurred while attempting to show browse dialog:\n" + ex.ToString(), "Installation Error", MessageBoxButtons.OK);
            }
        }

        /// <summary>
        /// Each of the three Click handlers records its option and sets the same three inputs,
        /// which must match the enabled states set in InitDialogInstance.
        /// </summary>
        private void radioButton_SelfSignedCert_Click(object sender, EventArgs e)
        {
            m_eSelectedOption = SelectedOption.SelfSigned;
            textBox_ExistingCert.Enabled = false;
            button_Browse.Enabled = false;
            textBox_CertPassword.Enabled = false;
        }

        private void radioButton_ExistingCert_Click(object sender, EventArgs e)
        {
            m_eSelectedOption = SelectedOption.Existing;
            textBox_ExistingCert.Enabled = true;
            button_Browse.Enabled = true;
            textBox_CertPassword.Enabled = true;
        }

        private void radioButton_NoChanges_Click(object sender, EventArgs e)
        {
            m_eSelectedOption = SelectedOption.NoChanges;
            textBox_ExistingCert.Enabled = false;
            button_Browse.Enabled = false;
            textBox_CertPassword.Enabled = false;
        }

        #endregion
    }
}
