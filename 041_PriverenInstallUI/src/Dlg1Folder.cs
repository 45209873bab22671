using System;
using System.Windows.Forms;

namespace Priveren.InstallUI
{
  // This dialog includes an explanation and a folder text box with a browse button.
  public partial class Dlg1Folder : Dlg_Template
  {
    #region Class members
    public string m_strExplanation;
    public string m_strTextboxCaption;
    public string m_strTextboxMaxLength;
    public string m_strBrowseButtonCaption;

    #region Output members
    public string m_strFolder;
    #endregion
    #endregion

    #region Public Interface
    // Constructor
    public Dlg1Folder()
    {
      InitializeComponent();

      m_strExplanation = "";
      m_strTextboxCaption = "";
      m_strTextboxMaxLength = "";
      m_strBrowseButtonCaption = "";

      m_strFolder = "";
    }

    // Initialize the dialog with data sent from...
    // Returns 1 if error; 0 if success
    public int InitDialogInstance()
    {
      int nResult = 0;

      // Initialize the template portion of the dialog first. This will
      // resize the form only if needed.
      InitTemplateDialogInstance();

      // Fill in controls that have gurantee to exist.
      label_Explanation.Text = m_strExplanation;
      label_TextboxCaption.Text = m_strTextboxCaption;
      // With no caption the folder icon beside it is hidden, so the icon never appears without
      // text.
      if (label_TextboxCaption.Text.Length == 0)
      {
        pictureBox_TextboxGraphic.Visible = false;
      }

      // Set MaxLength for text box - only if valid
      if (!String.IsNullOrEmpty(m_strTextboxMaxLength))
      {
        try
        {
          // Convert.ToInt32 throws on non-numeric or out-of-range text; the empty catch keeps the
          // designer default of 1024 in that case, and zero or negative values are ignored too.
          int nMaxLength = Convert.ToInt32(m_strTextboxMaxLength);
          if (nMaxLength > 0)
            this.textBox_Folder.MaxLength = nMaxLength;
        }
        catch
        {}
      }

      // Fill in controls that need creating if we are to use them...
      textBox_Folder.Text = m_strFolder;
      // An empty caption leaves the designer text "Browse..." in place.
      if (m_strBrowseButtonCaption.Length > 0)
      {
        button_Browse.Text = m_strBrowseButtonCaption;
      }

      return nResult;
    }
    #endregion

    #region ControlEvents
    private void button_Browse_Click(object sender, EventArgs e)
    {
      FolderBrowserDialog browser = new FolderBrowserDialog();
      // A cancelled browse leaves whatever the text box already held.
      if (browser.ShowDialog() != DialogResult.OK)
        return;
      textBox_Folder.Text = browser.SelectedPath;
    }
    #endregion

    #region Other methods
    /// <summary>
    /// The typed or browsed folder is copied out only here, so m_strFolder holds the user's value
    /// only after the form closes.
    /// </summary>
    private void Dlg1Folder_FormClosing(object sender, FormClosingEventArgs e)
    {
      // Save the folder value.
      m_strFolder = textBox_Folder.Text;
    }

    /// <summary>
    /// Focus goes to the text box only when no folder was preset, so an existing default is not
    /// disturbed.
    /// </summary>
    private void Dlg1Folder_Shown(object sender, EventArgs e)
    {
      // Set focus to the textbox, if it is empty.
      if (textBox_Folder.Text.Length == 0)
        textBox_Folder.Focus();
    }
    #endregion
  }
}
