/*
 * Shows a local HTML file in an embedded browser, with an optional caption for the Revalidate
 * button. The caller sets m_strHTMLFile and m_strRevalidateButtonCaption, then calls
 * InitDialogInstance, which starts navigation and reports a load failure by appending to
 * m_strErrorMsg and returning 1. When a page finishes loading, each anchor element gets a mouse-up
 * handler that opens http, https or mailto links through the shell.
 */
using System;
using System.Windows.Forms;

namespace Priveren.InstallUI
{
  // This dialog shows an HTML file in a web browser control with a revalidate button.
  public partial class Dlg1HTML : Dlg_Template
  {
    #region Class members
    public string m_strHTMLFile;
    public string m_strRevalidateButtonCaption;
    #endregion

    #region Public Interface
    // Constructor
    public Dlg1HTML()
    {
      InitializeComponent();

      m_strHTMLFile = "";
      m_strRevalidateButtonCaption = "";
    }

    // Initialize the dialog with data sent from...
    // Returns 1 if error; 0 if success
    public int InitDialogInstance()
    {
      // Initialize the template portion of the dialog first. This will
      // resize the form only if needed.
      InitTemplateDialogInstance();

      // Load the web control with the HTML file specified.
      if ((!String.IsNullOrEmpty(m_strHTMLFile)) && (System.IO.File.Exists(m_strHTMLFile)))
      {
        // An empty or nonexistent path skips loading and still returns 0; a path the Uri
        // constructor rejects, such as a relative one, lands in the catch.
        try
        {
          System.Uri uri = new System.Uri(m_strHTMLFile);
          webBrowser_HTML.Navigate(uri);
        }
        catch (Exception e)
        {
          m_strErrorMsg += "Exception occurred while attempting to load HTML file: " + e.ToString();
          return (1);
        }
      }

      // An empty caption keeps the designer text "Revalidate".
      if (m_strRevalidateButtonCaption.Length > 0)
      {
        button_Revalidate.Text = m_strRevalidateButtonCaption;
      }

      return (0);
    }
    #endregion

    #region Other methods
    private void Dlg1HTML_Shown(object sender, EventArgs e)
    {
    }

    private void Dlg1HTML_FormClosing(object sender, FormClosingEventArgs e)
    {
    }
    #endregion

    #region Control events
    private void panel_WebBrowser_MouseEnter(object sender, EventArgs e)
    {
      webBrowser_HTML.Focus();
    }

    private void panel_WebBrowser_MouseLeave(object sender, EventArgs e)
    {
      button_Next.Focus();
    }

    private void button_Revalidate_Click(object sender, EventArgs e)
    {
      // The designer gives this button DialogResult Retry, so the click also closes the form; the
      // flag is cleared before that close.
      m_bConfirmDlgClosing = false;
    }

    private void webBrowser_HTML_DocumentCompleted(object sender, WebBrowserDocumentCompletedEventArgs e)
    {
      try
      {
        // Tag names are uppercased so "a" and "A" both match; any failure, such as a null
        // Document, is swallowed.
        foreach (System.Windows.Forms.HtmlElement item in (sender as WebBrowser).Document.All)
        {
          if ("A" == item.TagName.ToUpper())
            item.MouseUp += new System.Windows.Forms.HtmlElementEventHandler(webBrowserDetails_hyperlinkMouseUp);
        }
      }
      catch
      {}
    }

    private void webBrowserDetails_hyperlinkMouseUp(object sender, HtmlElementEventArgs e)
    {
      try
      {
        System.Text.RegularExpressions.Regex regex =
          new System.Text.RegularExpressions.Regex("href=\\\"(.+?)\\\"");
        string strLink = regex.Match((sender as HtmlElement).OuterHtml).Groups[1].Value;
        System.Uri linkUri;
        if (!String.IsNullOrEmpty(strLink) &&
            System.Uri.TryCreate(strLink, System.UriKind.Absolute, out linkUri) &&
            (linkUri.Scheme == System.Uri.UriSchemeHttp ||
             linkUri.Scheme == System.Uri.UriSchemeHttps ||
             linkUri.Scheme == System.Uri.UriSchemeMailto))
        {
          try
          {
            System.Diagnostics.Process.Start(linkUri.AbsoluteUri);
          }
          catch (Exception ex)
          {
            MessageBox.Show("An error occurred while attempting to open '" + strLink + "':\r\n" + ex.ToString());
          }
        }
      }
      catch (Exception ex)
      {
        MessageBox.Show("An error occurred while attempting to open web browser:\r\n" + ex.ToString());
      }
    }
    #endregion
  }
}
