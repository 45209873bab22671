/*
 * A label that shows its text by generating a whole HTML page and writing it into the WebBrowser
 * it inherits from, styled by "InstallUI.css" beside the executing assembly. Each setter for text,
 * CSS class, div class or vertical alignment rebuilds the page through SetHTML. If no Document
 * exists yet, the write is deferred by a pending flag until DocumentCompleted fires, and after a
 * write the next completion forces one complete refresh. Link clicks are caught in Navigating,
 * launched as a process and cancelled, so the label never leaves its own page.
 */
using System;
using System.Reflection;
using System.IO;
using System.Windows.Forms;
using System.ComponentModel;

namespace Priveren.InstallUI
{
    public class IPLabel : WebBrowser
    {
        #region Enum/Const/Member Variables
        public enum TextAlign
        {
            top,
            center,
            bottom
        }

        private string m_Text = ""; // Mono's WebBrowser makes its window, reading Text, inside the base constructor
        private string m_CSSClass;
        private string m_CSSDivClass;
        private string m_CSSFile;
        private string m_SupportDir;
        private TextAlign m_VerticalTextAlign;
        /// <summary>
        /// Set after each document write; the next DocumentCompleted does one complete refresh and
        /// clears it.
        /// </summary>
        private bool cacheisstale;
        /// <summary>
        /// Set when SetHTML runs before a Document exists; DocumentCompleted then repeats the
        /// write.
        /// </summary>
        private bool htmlpending;

        #endregion

        #region Public member functions

        public IPLabel()
            : base()
        {
            Init();
            Navigating += OnLink;
        }

        /// <summary>
        /// Every exception is swallowed, so a failure while resolving the assembly path skips all
        /// later setup, including the DocumentCompleted subscription.
        /// </summary>
        private void Init()
        {
            try
            {
                //get support directory
                m_SupportDir = Path.GetDirectoryName(new Uri(Assembly.GetExecutingAssembly().CodeBase).LocalPath);
                cacheisstale = false;
                SetStyle(ControlStyles.ResizeRedraw, true);
                m_CSSFile = Path.Combine(m_SupportDir, "InstallUI.css");
                m_Text = "empty";
                m_CSSClass = "font12 colormain";
                m_CSSDivClass = "";
                m_VerticalTextAlign = TextAlign.top;
                ScrollBarsEnabled = false;
                Padding = new Padding(0);
                Margin = new Padding(0);

                AllowWebBrowserDrop = false;
                ScriptErrorsSuppressed = true;
                AllowNavigation = true;
                this.DoubleBuffered = true;
                this.DocumentCompleted += OnWebBrowserDocumentCompleted;
                // Loading about:blank creates the Document that SetHTML writes into; OnLink
                // ignores this URL, so it is not launched.
                Navigate("about:blank");//workaround
            }
            catch (Exception)
            {

            }
        }

        #endregion

        #region IPLabel Properties
        public override string Text
        {
            get
            {
                return m_Text;
            }
            set
            {
                try
                {
                    m_Text = value;
                    // Line breaks become <br>, replacing "\r\n" first so no stray "\r" is left:
                    // "a\r\nb" becomes "a<br>b". The getter returns this converted text, and any
                    // other markup in the value is written into the page as HTML.
                    if(m_Text.Contains("\n"))
                    {
                        m_Text = m_Text.Replace("\r\n", "<br>");
                        m_Text = m_Text.Replace("\n", "<br>");
                    }
                    LogString("Set Text : " + m_Text);
                    SetHTML();
                }
                catch (Exception)
                {

                }
            }
        }

        public string CSSClass
        {
            get
            {
                return m_CSSClass;
            }
            set
            {
                m_CSSClass = value;
                LogString("Set Class : " + m_CSSClass);
                if (!string.IsNullOrEmpty(m_Text))
                {
                    SetHTML();
                }
            }
        }

        public string CSSDivClass
        {
            get
            {
                return m_CSSDivClass;
            }
            set
            {
                m_CSSDivClass = value;
                LogString("Set Div Class : " + m_CSSDivClass);
                if (!string.IsNullOrEmpty(m_Text))
                {
                    SetHTML();
                }
            }
        }

        public TextAlign VerticalTextAlign
        {
            get
            {
                return m_VerticalTextAlign;
            }
            set
            {
                m_VerticalTextAlign = value;
                if (!string.IsNullOrEmpty(m_Text))
                {
                    SetHTML();
                }
            }
        }

        /// <summary>
        /// Removing and re-adding OnLink puts the custom handler before it, so the custom handler
        /// can set e.Cancel and stop OnLink from launching the URL. Each call adds one more
        /// handler.
        /// </summary>
        public void SetCustomLinkHandler(WebBrowserNavigatingEventHandler CustomLink)
        {
            this.Navigating -= this.OnLink;
            this.Navigating += CustomLink.Invoke;
            this.Navigating += this.OnLink;
        }

        #endregion

        #region IPLabel Private functions

        [Browsable(false)]
        [EditorBrowsable(EditorBrowsableState.Never)]
        [DefaultValue("")]
        private void CSSFile(string file)
        {

            m_CSSFile = file;
            if (!string.IsNullOrEmpty(m_Text))
            {
                SetHTML();
            }
        }

        private void SetHTML()
        {
            try
            {
                LogString("Set HTML");
                // The div size comes from the client size at the moment of the call.
                int height = this.ClientRectangle.Height;
                int width = this.ClientRectangle.Width;
                string cssdivclass = "";
                if (!string.IsNullOrEmpty(m_CSSDivClass))
                {
                    cssdivclass = string.Format("class=\"{0}\"", m_CSSDivClass);
                    // The check matches anything containing "border" in the attribute, e.g. class
                    // "boxborder" on a 200x50 control gives a 197x47 div.
                    if (cssdivclass.Contains("border"))
                    {
                        height -= 3;
                        width -= 3;
                    }
                }
                string divlayout = "";
                // For center and bottom, line-height equals the div height, making one line box as
                // tall as the div, so the inline-block paragraph can align to its middle or
                // bottom; with height 40 the line box is 40px.
                if (m_VerticalTextAlign == TextAlign.top)
                {
                    divlayout = string.Format("div {{position: absolute; left: 0px; top: 0px; "
                        + "height: {0}px; width: {1}px;}}", height.ToString(), width.ToString());
                }
                else
                {
                    divlayout = string.Format("div {{position: absolute; left: 0px; top: 0px; "
                        + "height: {0}px; width: {1}px; line-height: {0}px;}}", height.ToString(), width.ToString());
                }
                string vertalign = "";
                if (m_VerticalTextAlign == TextAlign.center)
                {
                    vertalign = "p {line-height: 1.5; display: inline-block; vertical-align: middle;}";
                }
                else if (m_VerticalTextAlign == TextAlign.bottom)
                {
                    vertalign = "p {line-height: 1.5; display: inline-block; vertical-align: bottom;}";
                }
                else
                {
                    vertalign = "p {line-height: 1.5; display: inline-block; vertical-align: top;}";
                }

                // Doubled braces are literal CSS braces under string.Format.
                string style = string.Format("<Style>* {{margin: 0; padding: 0; overflow: hidden;}} {0} {1}</Style>", divlayout, vertalign);
                string head = string.Format("<link href=\"{0}\" rel=\"stylesheet\" type=\"text/css\">"
                    + "<meta http-equiv=\"X-UA-Compatible\" content=\"IE=8,9,10\" >", m_CSSFile);
                string htmldoc = string.Format("<!DOCTYPE html><html><head>{0}{1}</head>"
                    + "<body><div {2}><p class=\"{3}\">{4}</p></div></body></html>", style, head, cssdivclass, m_CSSClass, m_Text);
                // The built page is discarded here; OnWebBrowserDocumentCompleted calls SetHTML
                // again, using the state current at that time.
                if (this.Document == null)
                {
                    htmlpending = true;
                    return;
                }
                // OpenNew(true) replaces the current document instead of appending to it.
                this.Document.OpenNew(true).Write(htmldoc);
                cacheisstale = true;
                LogString("HTML : " + htmldoc);
                LogString("Set HTML Complete");
            }
            catch (Exception)
            {

            }
        }

        private void LogString(string msg)
        {
        }

        private void OnWebBrowserDocumentCompleted(object sender, WebBrowserDocumentCompletedEventArgs e)
        {
            LogString("Document Complete");
            // A deferred write is handled first and returns; that write sets cacheisstale, so the
            // following completion does the refresh.
            if (htmlpending)
            {
                htmlpending = false;
                SetHTML();
                return;
            }
            if (cacheisstale)
            {
                LogString("Refresh Cache");
                this.Refresh(WebBrowserRefreshOption.Completely);
                // Cleared after the refresh so that later completions do not refresh again.
                cacheisstale = false;
            }
        }

        protected void OnLink(object sender, WebBrowserNavigatingEventArgs e)
        {
            // Empty URLs, the about:blank used by Init and navigations already cancelled, e.g. by
            // a custom handler, are left alone.
            if (e.Url.ToString().Length > 0
                && !e.Url.ToString().Equals("about:blank")
                && !e.Cancel)
            {
                string url = e.Url.ToString();
                if (url.Contains("#file:"))
                {
                    // Keeps what follows the first "file:", e.g.
                    // "page#file:[SUPPORTDIR]/readme.txt" yields "[SUPPORTDIR]/readme.txt", and
                    // the placeholder then becomes the support directory with forward slashes.
                    string file = url.Substring(url.IndexOf("file:") + 5);
                    if (file.Contains("[SUPPORTDIR]"))
                    {
                        file = file.Replace("[SUPPORTDIR]", m_SupportDir.Replace("\\", "/"));
                    }
                    url = file;
                }
                try
                {
                    System.Diagnostics.Process.Start(url);
                }
                catch (Exception ex)
                {
                    MessageBox.Show("An error occurred while attempting to open '" + url + "':\r\n" + ex.ToString());
                }

                // Cancelled even when launching failed, so the label keeps its own page.
                e.Cancel = true;
            }
        }
        #endregion
    }
}
