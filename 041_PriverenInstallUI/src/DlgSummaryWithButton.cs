/*
 * Shows an installer summary page with two explanation texts, a summary label and a Save As button
 * that writes the summary to a text file. Callers set the four public strings, then call
 * InitDialogInstance. It runs the template setup, copies the strings into the controls and grows
 * the button to fit its caption. The click handler rereads m_strSummary, so changing it after
 * initialization alters what is saved but not what is shown.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace Priveren
{
    namespace InstallUI
    {

        public class DlgSummaryWithButton : Dlg_Template
        {
            /// <summary>
            /// These texts are read only by InitDialogInstance and the save handler, so set them
            /// before calling InitDialogInstance.
            /// </summary>
            public string m_strExplanation;
            public string m_strExplanation2;
            public string m_strSaveAsButtonCaption;
            public string m_strSummary;

            private System.ComponentModel.IContainer components;
            private IPLabel label_Explanation;
            private System.Windows.Forms.Panel panel_Explanation2;
            private System.Windows.Forms.Button button_SaveAs;
            private IPLabel label_Explanation2;
            private System.Windows.Forms.Panel panel_Summary;
            private IPLabel label_Summary;

            #region Constructor, Destructor

            public DlgSummaryWithButton()
            {
                InitializeComponent();

                // Empty defaults keep the caption length check and the Replace calls off null when
                // a caller leaves a text unset.
                this.m_strExplanation = "";
                this.m_strExplanation2 = "";
                this.m_strSaveAsButtonCaption = "";
                this.m_strSummary = "";
            }

            protected override void Dispose(bool disposing)
            {
                if (disposing && (components != null))
                {
                    components.Dispose();
                }
                base.Dispose(disposing);
            }

            #endregion Constructor, Destructor

            #region public member functions

            public int InitDialogInstance()
            {
                int iRetVal = 0;

                // Template setup runs first, then this page's own controls are filled.
                InitTemplateDialogInstance();

                label_Explanation.Text = this.m_strExplanation;
                label_Explanation2.Text = this.m_strExplanation2;

                button_SaveAs.Text = this.m_strSaveAsButtonCaption;
                // An empty caption skips the resize, so the button keeps its designed height.
                if (button_SaveAs.Text.Length > 0)
                {
                    try
                    {
                        // Measures the caption wrapped to the button's maximum width less its
                        // margins and both borders, then adds margins, borders and 2. With max
                        // width 200, margins 3 and border 1, the wrap width is 192, and a 30-pixel
                        // text gives 30+6+2+2 = 40.
                        int buttonHeight = (int)System.Drawing.Graphics.FromImage(new System.Drawing.Bitmap(1, 1)).MeasureString(button_SaveAs.Text, button_SaveAs.Font, button_SaveAs.MaximumSize.Width - button_SaveAs.Margin.Left - button_SaveAs.Margin.Right - 2 * button_SaveAs.FlatAppearance.BorderSize, new StringFormat(StringFormatFlags.DirectionRightToLeft)).Height + button_SaveAs.Margin.Top + button_SaveAs.Margin.Bottom + 2 * button_SaveAs.FlatAppearance.BorderSize + 2;
                        // Only grows the button; a shorter caption never shrinks it.
                        if (buttonHeight > button_SaveAs.Height)
                        {
                            button_SaveAs.Height = buttonHeight;
                        }
                    }
                    catch { }
                }

                label_Summary.Text = this.m_strSummary;

                return iRetVal;
            }

            #endregion public member functions

            private void button_SaveAs_MouseClick(object sender, MouseEventArgs e)
            {
                try
                {
                    System.Windows.Forms.SaveFileDialog saveFileDialog = new System.Windows.Forms.SaveFileDialog();
                    saveFileDialog.Filter = "Text files (*.txt)|*.txt|All files (*.*)|*.*";
                    saveFileDialog.FilterIndex = 1;
                    saveFileDialog.InitialDirectory = @"C:\";
                    saveFileDialog.ShowDialog();
                    // A cancelled dialog leaves FileName empty, so nothing is written.
                    if (saveFileDialog.FileName != "")
                    {
                        // Turns the markup into plain text: each <br> becomes a line break,
                        // closing span tags are dropped, and each opening span tag is cut through
                        // its '>'. For example, "<span class=a>Done</span><br>" becomes "Done"
                        // plus a newline.
                        string strAllTheText = m_strSummary.Replace("<br>", Environment.NewLine);
                        strAllTheText = strAllTheText.Replace("</span>", "");
                        while (strAllTheText.Contains("<span"))
                        {
                            int strIndex = strAllTheText.IndexOf("<span");
                            int strIndex2 = strAllTheText.IndexOf(">", strIndex);
                            strAllTheText = strAllTheText.Remove(strIndex, strIndex2 - strIndex + 1);
                        }

                        System.IO.File.WriteAllText(saveFileDialog.FileName, strAllTheText);
                    }
                }
                catch (Exception ex)
                {
                    // Any failure, including the file write, is reported here instead of leaving
                    // the click handler.
                    MessageBox.Show("An error occurred while attempting to show save dialog:\n" + ex.ToString(), "Installation Error", MessageBoxButtons.OK);
                }
            }

            #region Component Designer generated code

            /// <summary>
            /// The closing SetChildIndex calls each move a control to the front in turn, so
            /// panel_Summary ends frontmost.
            /// </summary>
            private void InitializeComponent()
            {
                System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(DlgSummaryWithButton));
                this.label_Explanation = new IPLabel();
                this.panel_Explanation2 = new System.Windows.Forms.Panel();
                this.button_SaveAs = new System.Windows.Forms.Button();
                this.label_Explanation2 = new IPLabel();
                this.panel_Summary = new System.Windows.Forms.Panel();
                this.label_Summary = new IPLabel();
                this.panel_Explanation2.SuspendLayout();
                this.panel_Summary.SuspendLayout();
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
                this.label_Explanation.AllowWebBrowserDrop = false;
                this.label_Explanation.CSSClass = "font12 colormain";
                this.label_Explanation.CSSDivClass = "";
                resources.ApplyResources(this.label_Explanation, "label_Explanation");
                this.label_Explanation.Name = "label_Explanation";
                this.label_Explanation.ScriptErrorsSuppressed = true;
                this.label_Explanation.ScrollBarsEnabled = false;
                this.label_Explanation.VerticalTextAlign = IPLabel.TextAlign.top;
                // 
                // panel_Explanation2
                // 
                this.panel_Explanation2.BackColor = System.Drawing.Color.FromArgb(255, 247, 210);
                this.panel_Explanation2.Controls.Add(this.button_SaveAs);
                this.panel_Explanation2.Controls.Add(this.label_Explanation2);
                resources.ApplyResources(this.panel_Explanation2, "panel_Explanation2");
                this.panel_Explanation2.Name = "panel_Explanation2";
                // 
                // button_SaveAs
                // 
                resources.ApplyResources(this.button_SaveAs, "button_SaveAs");
                this.button_SaveAs.BackColor = System.Drawing.Color.White;
                this.button_SaveAs.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(175, 184, 188);
                this.button_SaveAs.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(226, 231, 232);
                this.button_SaveAs.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(226, 231, 232);
                this.button_SaveAs.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
                this.button_SaveAs.Name = "button_SaveAs";
                this.button_SaveAs.UseVisualStyleBackColor = false;
                this.button_SaveAs.MouseClick += new System.Windows.Forms.MouseEventHandler(this.button_SaveAs_MouseClick);
                // 
                // label_Explanation2
                // 
                this.label_Explanation2.AllowWebBrowserDrop = false;
                this.label_Explanation2.CSSClass = "font12 colormain";
                this.label_Explanation2.CSSDivClass = "colorhighlightbackground";
                resources.ApplyResources(this.label_Explanation2, "label_Explanation2");
                this.label_Explanation2.Name = "label_Explanation2";
                this.label_Explanation2.ScriptErrorsSuppressed = true;
                this.label_Explanation2.ScrollBarsEnabled = false;
                this.label_Explanation2.VerticalTextAlign = IPLabel.TextAlign.top;
                // 
                // panel_Summary
                // 
                resources.ApplyResources(this.panel_Summary, "panel_Summary");
                this.panel_Summary.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
                this.panel_Summary.Controls.Add(this.label_Summary);
                this.panel_Summary.Name = "panel_Summary";
                // 
                // label_Summary
                // 
                this.label_Summary.AllowWebBrowserDrop = false;
                this.label_Summary.CSSClass = "font12 colormain";
                this.label_Summary.CSSDivClass = "";
                resources.ApplyResources(this.label_Summary, "label_Summary");
                this.label_Summary.Name = "label_Summary";
                this.label_Summary.ScriptErrorsSuppressed = true;
                this.label_Summary.ScrollBarsEnabled = false;
                this.label_Summary.VerticalTextAlign = IPLabel.TextAlign.top;
                // 
                // DlgSummaryWithButton
                // 
                resources.ApplyResources(this, "$this");
                this.Controls.Add(this.panel_Summary);
                this.Controls.Add(this.panel_Explanation2);
                this.Controls.Add(this.label_Explanation);
                this.Name = "DlgSummaryWithButton";
                this.Controls.SetChildIndex(this.button_Back, 0);
                this.Controls.SetChildIndex(this.button_Next, 0);
                this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
                this.Controls.SetChildIndex(this.label_Explanation, 0);
                this.Controls.SetChildIndex(this.panel_Explanation2, 0);
                this.Controls.SetChildIndex(this.panel_Summary, 0);
                this.panel_Explanation2.ResumeLayout(false);
                this.panel_Explanation2.PerformLayout();
                this.panel_Summary.ResumeLayout(false);
                this.ResumeLayout(false);
                this.PerformLayout();
            }

            #endregion Component Designer generated code
        }
    }
}
