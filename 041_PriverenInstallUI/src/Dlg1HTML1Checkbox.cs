/*
 * Installer dialog page that shows an explanation label, an optional HTML file in an embedded
 * browser and one checkbox whose state is mirrored into a public field. Callers set the public
 * fields, then call InitDialogInstance to push them into the controls. If loading the HTML throws,
 * it appends to the template's error message and returns 1. After the page loads, anchor elements
 * get a mouse-up handler that opens http, https or mailto targets outside the dialog.
 */
using System;
using System.Windows.Forms;

namespace Priveren.InstallUI
{
    public partial class Dlg1HTML1Checkbox : Dlg_Template
    {
        /// <summary>
        /// Copied into the checkbox by InitDialogInstance and written back on each click, so
        /// callers read the user's choice from here afterwards.
        /// </summary>
        public bool m_bOption1;
        public String m_strExplanation;
        public String m_strHTMLFile;
        public String m_strOption1Caption;

        public Dlg1HTML1Checkbox()
        {
            InitializeComponent();
            // Empty defaults let InitDialogInstance call Length on the explanation without a null
            // check, unless a caller assigns null.
            m_strExplanation = "";
            m_strHTMLFile = "";
            m_strOption1Caption = "";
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
            ipCheckBox_Option1.Checked = m_bOption1;
            // A missing or nonexistent file is skipped without error: the browser stays blank and
            // the method still returns 0.
            if (String.IsNullOrEmpty(m_strHTMLFile) == false)
            {
                if (System.IO.File.Exists(m_strHTMLFile) == true)
                {
                    try
                    {
                        // An absolute path becomes a file URI; a relative path makes the Uri
                        // constructor throw, which lands in the catch below and returns 1.
                        System.Uri myUri = new System.Uri(m_strHTMLFile);
                        webBrowser_HTML.Navigate(myUri);
                    }
                    catch (Exception exc)
                    {
                        m_strErrorMsg += "Exception occurred while attempting to load HTML file: " + exc.ToString();
                        nReturnValue = 1;
                    }
                }
            }

            return nReturnValue;
        }

        private void Dlg1HTML1Checkbox_Shown(object sender, EventArgs e)
        {   
        }

        private void Dlg1HTML1Checkbox_FormClosing(object sender, FormClosingEventArgs e)
        {
        }

        private void panel_WebBrowser_MouseEnter(object sender, EventArgs e)
        {
            webBrowser_HTML.Focus();
        }

        private void panel_WebBrowser_MouseLeave(object sender, EventArgs e)
        {
            button_Next.Focus();
        }

        private void webBrowser_HTML_DocumentCompleted(object sender, System.Windows.Forms.WebBrowserDocumentCompletedEventArgs e)
        {
            try
            {
                // Any failure here, such as a null Document, is swallowed, leaving links without
                // the handler.
                foreach (HtmlElement arrow in (sender as System.Windows.Forms.WebBrowser).Document.All)
                {
                    if ("A" == arrow.TagName.ToUpper())
                    {
                        arrow.MouseUp += new HtmlElementEventHandler(webBrowserDetails_hyperlinkMouseUp);
                    }
                }
            }
            catch
            {
            }
        }

        private void webBrowserDetails_hyperlinkMouseUp(object sender, HtmlElementEventArgs e)
        {
            try
            {
                System.Text.RegularExpressions.Regex link = new System.Text.RegularExpressions.Regex("href=\\\"(.+?)\\\"");
                String strHref = link.Match((sender as System.Windows.Forms.HtmlElement).OuterHtml).Groups[1].Value;
                if (String.IsNullOrEmpty(strHref) == false && IsWebOrMailLink(strHref))
                {
                    try
                    {
                        System.Diagnostics.Process.Start(strHref);
                    }
                    catch (Exception exc)
                    {
                        MessageBox.Show("An error occurred while attempting to open '" + strHref + "':\r\n" + exc.ToString());
                    }
                }
            }
            catch (Exception exc)
            {
                MessageBox.Show("An error occurred while attempting to open web browser:\r\n" + exc.ToString());
            }
        }

        private static bool IsWebOrMailLink(String strHref)
        {
            Uri uri;
            if (Uri.TryCreate(strHref, UriKind.Absolute, out uri) == false)
            {
                return false;
            }
            return uri.Scheme == Uri.UriSchemeHttp || uri.Scheme == Uri.UriSchemeHttps || uri.Scheme == Uri.UriSchemeMailto;
        }

        private void ipCheckBox_Option1_Click(object sender, EventArgs e)
        {
            // Click is raised after Checked has toggled, so this captures the new state.
            m_bOption1 = ipCheckBox_Option1.Checked;
        }
    }
}
