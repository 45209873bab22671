using System;
using System.Drawing;
using System.IO;
using System.Text.RegularExpressions;
using System.Windows.Forms;

namespace Priveren.InstallUI
{
    /// <summary>
    /// Dialog to display product error details.  This is different from all the dialogs in that it does not use the Dlg_Template class,
    /// and therefore does not inherit the form next and back buttons.
    /// UI for this dialog is defined by a UX designer.
    /// </summary>
    public partial class DlgErrorDetails_NoTemplate : Form
    {
        // public class variables
        public string m_strDlgInstanceID;
        public string m_strWindowTitle;
        public string m_strTitle;
        public string m_strSourceFile_Message;
        public string m_strSourceFile_Details;

        // constructor
        public DlgErrorDetails_NoTemplate()
        {
            InitializeComponent();
            // initialize class variables
            m_strDlgInstanceID = "";
            m_strTitle = "";
            m_strSourceFile_Message = "";
            m_strSourceFile_Details = "";
            // Drag state starts cleared so a MouseMove before any left press never moves the
            // window.
            isMouseDown = false;
        }

        /// <summary>
        /// Reads and returns any string contained in a text file.
        /// </summary>
        private string GetFileContents(string strFile)
        {
            // Never returns null: an empty path gives "", and a read failure returns the error
            // text so it is shown in place of the content.
            string contents = "";

            if (String.IsNullOrEmpty(strFile))
            {
                return "";
            }

            try
            {
                // The true argument lets the reader detect encoding from a byte order mark.
                StreamReader sr = new StreamReader(strFile, true);
                contents = sr.ReadToEnd();
                sr.Close();
            }
            catch (Exception ex)
            {
                contents = "Error occurred while attempting to read file '" + strFile + "': " + ex.ToString();
            }

            return contents;
        }

        /// <summary>
        /// This function is called when the dlg is displayed.
        /// </summary>
        public int InitDialogInstance()
        {
            int iRet = 0;

            // After this point the dlg has been initialized to default values and can act based on parameters passed in from
            // the XML file.
            
            // Dialog automation identifier for unit tests
            label_DlgID.Text = m_strDlgInstanceID;
            // Shrunk to zero size so the automation identifier stays in the control tree but is
            // not visible.
            label_DlgID.Size = new System.Drawing.Size(0, 0);

            // Window title for title bar
            TitleText.Text = m_strWindowTitle;

            // Title of detail blurb
            label_Title.Text = m_strTitle;

            // Load detail blurb
            if (!String.IsNullOrEmpty(m_strSourceFile_Message) && File.Exists(m_strSourceFile_Message))
            {
                // Setting Rtf will throw an invalid argument exception if the string does not contain valid rtf.
                // For this reason, we set Text as a backup.
                string contents = GetFileContents(m_strSourceFile_Message);
                // Rtf throws on non-RTF input, so plain text or the read-error message from
                // GetFileContents falls back to Text.
                try
                {
                    richTextBox_Message.Rtf = contents;
                }
                catch
                {
                    // Clears any partial state before the raw text is shown.
                    richTextBox_Message.Rtf = "";
                    richTextBox_Message.Text = contents;
                }
            }

            // Load detailed error log
            if (!String.IsNullOrEmpty(m_strSourceFile_Details) && File.Exists(m_strSourceFile_Details))
            {
                // Uri requires an absolute path, so a relative path is resolved against the working directory first.
                Uri uri = new Uri(Path.GetFullPath(m_strSourceFile_Details));
                webBrowser_Details.Navigate(uri);
            }

            return iRet;
        }

        /// <summary>
        /// This event is called when dialog is displayed
        /// </summary>
        private void DlgErrorDetails_NoTemplate_Shown(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// This event is called when dialog is being closed
        /// </summary>
        private void DlgErrorDetails_NoTemplate_FormClosing(object sender, FormClosingEventArgs e)
        {
        }

        /// <summary>
        /// This event is called when close button is pressed
        /// </summary>
        private void button_Close_Click(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// This event is called when mouse is placed inside of detailed error log panel zone.
        /// </summary>
        private void panel_Details_MouseEnter(object sender, EventArgs e)
        {
            // Moving focus into the browser when the pointer enters the panel lets the mouse wheel
            // scroll the log without clicking first.
            webBrowser_Details.Focus();
        }

        /// Some functions below allow user to drag the window.
        private Point _MouseOffset;
        private bool isMouseDown;

        /// <summary>
        /// This event is triggered when mouse is pressed and swiped around
        /// </summary>
        private void TitlePanel_MouseDown(object sender, MouseEventArgs e)
        {
            if (e.Button == MouseButtons.Left)
            {
                // Stores the press point relative to the clicked control, so the window keeps the
                // same grab point while dragging.
                _MouseOffset = new Point(e.X, e.Y);
                isMouseDown = true;
            }
        }

        /// <summary>
        /// This event is triggered when mouse is pressed and swiped around
        /// </summary>
        private void TitlePanel_MouseMove(object sender, MouseEventArgs e)
        {
            if (isMouseDown)
            {
                // Screen position minus the grab offset gives the new form location, e.g. a cursor
                // at (500, 300) grabbed at (40, 12) puts the form at (460, 288). This matches
                // exactly only while the grabbed control sits at the form's top left, as the title
                // bar pieces do here.
                Point mousePositionNow = Control.MousePosition;
                mousePositionNow.X -= _MouseOffset.X;
                mousePositionNow.Y -= _MouseOffset.Y;
                this.Location = mousePositionNow;
            }
        }

        /// <summary>
        /// This event is triggered when mouse is released and stops being pressed
        /// </summary>
        private void TitlePanel_MouseUp(object sender, MouseEventArgs e)
        {
            if (e.Button == MouseButtons.Left)
            {
                isMouseDown = false;
            }
        }

        /// <summary>
        /// This event is triggered when close button is pressed
        /// </summary>
        private void TitlePanel_CloseButton(object sender, System.EventArgs e)
        {
            // The title close button reports Cancel, while button_Close reports OK through its
            // DialogResult.
            DialogResult = DialogResult.Cancel;
            Close();
        }

        /// <summary>
        /// These methods in this parenthesis are responsible for changing color of the close button when hovered over and clicked.
        /// </summary>
        private void TitleClose_OnMouseHover(object sender, EventArgs e)
        {
            TitleClose.Image = Properties.Resources.I_Close_16px_hover;
        }
        private void TitleClose_OnMousePress(object sender, MouseEventArgs e)
        {
            TitleClose.Image = Properties.Resources.I_Close_16px_press;
        }
        private void TitleClose_OnMouseUp(object sender, MouseEventArgs e)
        {
            TitleClose.Image = Properties.Resources.I_Close_16px_normal;
        }

        /// <summary>
        /// This event occurs when web browser has finished loading a file
        /// </summary>
        private void webBrowser_Details_DocumentCompleted(object sender, WebBrowserDocumentCompletedEventArgs e)
        {
            // Search for all html elements that are <a>
            // http://stackoverflow.com/questions/3184196/how-to-handle-anchor-tag-on-webbrowser
            try
            {
                // Handlers are attached after every document load; the catch covers a null
                // Document or a sender that is not a WebBrowser.
                foreach (HtmlElement item in (sender as WebBrowser).Document.All)
                {
                    if ("A" == item.TagName.ToUpper())
                    {
                        //for each tag found, add hyperlinkMouseUp
                        item.MouseUp += new HtmlElementEventHandler(webBrowserDetails_hyperlinkMouseUp);
                    }
                }
            }
            catch
            {
                // ignore
            }
        }

        /// <summary>
        /// This event is called when a hyperlink is clicked.  Launch a browser and link to the URL.
        /// </summary>
        private void webBrowserDetails_hyperlinkMouseUp(object sender, HtmlElementEventArgs e)
        {
            try
            {
                // Navigate to URL
                Regex targetRegex = new Regex("href=\\\"(.+?)\\\"");
                // The link is pulled from the element's outer HTML with a double-quoted href
                // pattern; single-quoted or unquoted hrefs yield an empty group and nothing is
                // opened.
                string strURL = targetRegex.Match((sender as HtmlElement).OuterHtml).Groups[1].Value;
                if (!String.IsNullOrEmpty(strURL))
                {
                    try
                    {
                        // Process.Start hands the string to the shell, so the link opens in the
                        // system's default handler outside this dialog.
                        System.Diagnostics.Process.Start(strURL);
                    }
                    catch (Exception ex)
                    {
                        MessageBox.Show("An error occurred while attempting to open '" + strURL + "':\r\n" + ex.ToString());
                    }
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show("An error occurred while attempting to open web browser:\r\n" + ex.ToString());
            }
        }
    }
}
