/*
 * Shows an installer progress page whose bar and status line are driven by other processes through
 * WM_COPYDATA messages. Callers fill the explanation and status fields, then call
 * InitDialogInstance to copy them onto the labels. After that, WndProc parses each tagged message
 * into a 0–100 bar value and a status text. Every message, handled or not, still reaches the base
 * window procedure.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using Priveren.InstallUI;
using System.Runtime.InteropServices;

namespace Priveren.InstallUI
{
    public class Dlg1ProgressBar : Dlg_Template 
    {
        private const int WM_MOUSEMOVE = 0x200;
        private const int WM_COPYDATA = 0x4A;
        private const int WM_CLOSE = 0x0010;
        private const int WM_QUIT = 0x0012;
        /// <summary>
        /// Only WM_COPYDATA messages whose dwData equals this tag change the bar or status. Any
        /// other tag is passed on untouched.
        /// </summary>
        private const int COPYDATA_MSG_ID = 9;

        /// <summary>
        /// Read only by InitDialogInstance, so assign these before calling it. Later changes do not
        /// reach the labels.
        /// </summary>
        public string m_strExplanation;
        public string m_strStatus;

        public Dlg1ProgressBar()
        {
            this.InitializeComponent();

            m_strExplanation = "";
            m_strStatus = "";
        }

        /// <summary>
        /// Perform display initialization
        /// </summary>
        /// <returns>function return status</returns>
        public int InitDialogInstance()
        {
            // Always returns 0. Nothing in the method sets a failure code.
            int iRC = 0;

            this.InitTemplateDialogInstance();

            // Update buttons
            if (m_bHideCancelButton || m_bDisableCancelButton)
                this.ControlBox = false;
            
            // Next and Back are hidden on every call. The window control box is removed only when
            // either cancel flag from the base template is set.
            this.button_Next.Visible = false;
            this.button_Back.Visible = false;

            // Update label with intro text
            this.label_Explanation.Text = m_strExplanation;
            this.label_Status.Text = m_strStatus;

            return iRC;
        }

        private void Dlg1ProgressBar_FormClosing(object sender, FormClosingEventArgs e)
        {
        }

        private void Dlg1ProgressBar_Shown(object sender, EventArgs e)
        {
        }

        // This structure is sent when the WM_COPYDATA message is sent
        public struct CopyDataStruct
        {
            /// <summary>
            /// The field order matches the Win32 COPYDATASTRUCT layout that PtrToStructure maps
            /// onto: tag, byte count, data pointer.
            /// </summary>
            public IntPtr dwData;
            public int cbData;
            public IntPtr lpData;
        }
            
        /// <summary>
        /// Catch the window messages
        /// </summary>
        /// <param name="mWndMsg"></param>
        protected override void WndProc(ref System.Windows.Forms.Message mWndMsg)
        {
            try
            {
                if (WM_COPYDATA == mWndMsg.Msg)
                {
                    // This is the copy data message, lParam points to our CopyDataStruct
                    CopyDataStruct cdsMsg = (CopyDataStruct)System.Runtime.InteropServices.Marshal.PtrToStructure(mWndMsg.LParam, typeof(CopyDataStruct));

                    // IntPtr to long, so the tag compares the same on 32- and 64-bit processes.
                    long lCopyDataId = (long)cdsMsg.dwData;
                    if (lCopyDataId == COPYDATA_MSG_ID)
                    {
                        Int32 nNewValue = 0;
                        String strNewStatus = "";

                        // Retrieve the sent string
                        String strSentString = Marshal.PtrToStringAuto(cdsMsg.lpData);

                        // An empty payload clears the status line but leaves the bar at its last
                        // value.
                        if (string.IsNullOrEmpty(strSentString))
                        {
                            // Update status text with empty string
                            label_Status.Text = "";
                        }
                        else
                        {
                            // The only situations that are appropriate to updating the progress bar are:
                            //    1 – If we have a 1-digit number (like “4”) - i.e. the progress bar value is a 1-digit number and the separator is located at index position 1
                            //    2 – if we have a 2-digit number (like "42") the separator is located at index position 2
                            //    3 – We can also have “100"
                            if ((strSentString.Length >= 2 && strSentString.IndexOf('|') == 1) ||
                                (strSentString.Length >= 3 && strSentString.IndexOf('|') == 2) ||
                                (strSentString.Length >= 4 && strSentString.IndexOf('|') == 3))
                            {
                                // The bar updates only when the first '|' sits at index 1, 2 or 3.
                                // Otherwise, as with "|x" or "Copying", the whole string becomes
                                // the status and the bar is unchanged.
                                String[] tokens = strSentString.Split('|');

                                // A non-numeric prefix such as "ab|x" makes Convert.ToInt32 throw.
                                // The catch below then shows that exception text in the status
                                // label.
                                nNewValue = Convert.ToInt32(tokens[0]);
                                // make sure we are in 0-100 range
                                if (nNewValue < 0)
                                    nNewValue = 0;
                                else if (nNewValue > 100)
                                    nNewValue = 100;

                                // Update progress bar
                                progressBar_Progress1.Value = nNewValue;

                                // Update status text
                                strNewStatus = strSentString.Substring(strSentString.IndexOf('|') + 1);
                            }
                            else
                            {
                                // Update status text
                                strNewStatus = strSentString;
                            }
							// The status is everything after the first '|'. For example, "42|a|b"
							// sets the bar to 42 and shows "a|b", and "-5|x" clamps the bar to 0.
							label_Status.Text = strNewStatus;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                string strException = ex.ToString();
                // The full exception text replaces the status. Processing still falls through to
                // base.WndProc.
                label_Status.Text = strException;
            }

            // Pass the message to the base object
            base.WndProc(ref mWndMsg);
        }  

        #region Windows Form Designer generated code

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            // The designer container is released only on explicit disposal, not from a finalizer.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

		/// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        private IPLabel label_Explanation;
        private IPLabel label_Status;
        /// <summary>
        /// Continuous style with a default range, so the clamped 0–100 value maps straight onto it.
        /// </summary>
        private System.Windows.Forms.ProgressBar progressBar_Progress1;

		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
            this.label_Explanation = new IPLabel();
            this.label_Status = new IPLabel();
            this.progressBar_Progress1 = new System.Windows.Forms.ProgressBar();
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
            this.label_Explanation.CSSClass = "font12 colormain";
            this.label_Explanation.Location = new System.Drawing.Point(225, 113);
            this.label_Explanation.Name = "label_Explanation";
            this.label_Explanation.Size = new System.Drawing.Size(513, 110);
            this.label_Explanation.TabIndex = 28;
            this.label_Explanation.Text = "Explanation";
            // 
            // label_Status
            // 
            this.label_Status.CSSClass = "font12 colormain";
            this.label_Status.Location = new System.Drawing.Point(225, 220);
            this.label_Status.Name = "label_Status";
            this.label_Status.Size = new System.Drawing.Size(513, 55);
            this.label_Status.TabIndex = 29;
            this.label_Status.Text = "Status";
            this.label_Status.VerticalTextAlign = IPLabel.TextAlign.bottom;
            // 
            // progressBar_Progress1
            // 
            this.progressBar_Progress1.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(239)))), ((int)(((byte)(242)))), ((int)(((byte)(242)))));
            this.progressBar_Progress1.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(8)))), ((int)(((byte)(163)))), ((int)(((byte)(188)))));
            this.progressBar_Progress1.Location = new System.Drawing.Point(225, 280);
            this.progressBar_Progress1.Name = "progressBar_Progress1";
            this.progressBar_Progress1.Size = new System.Drawing.Size(513, 20);
            this.progressBar_Progress1.Style = System.Windows.Forms.ProgressBarStyle.Continuous;
            this.progressBar_Progress1.TabIndex = 30;
            // 
            // Dlg1ProgressBar
            // 
            this.ClientSize = new System.Drawing.Size(758, 560);
            this.Controls.Add(this.progressBar_Progress1);
            this.Controls.Add(this.label_Status);
            this.Controls.Add(this.label_Explanation);
            this.Name = "Dlg1ProgressBar";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.Dlg1ProgressBar_FormClosing);
            this.Shown += new System.EventHandler(this.Dlg1ProgressBar_Shown);
            this.Controls.SetChildIndex(this.button_Back, 0);
            this.Controls.SetChildIndex(this.button_Next, 0);
            this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
            this.Controls.SetChildIndex(this.label_Explanation, 0);
            this.Controls.SetChildIndex(this.label_Status, 0);
            this.Controls.SetChildIndex(this.progressBar_Progress1, 0);
            this.ResumeLayout(false);
            this.PerformLayout();

		}
        #endregion
	}
}
