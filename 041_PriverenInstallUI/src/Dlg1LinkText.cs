using System;
using System.Windows.Forms;

namespace Priveren.InstallUI
{
  // This dialog includes an explanation text with links.
  public partial class Dlg1LinkText : Dlg_Template
  {
    #region Class members
    public string m_strExplanation;
    #endregion

    #region Public Interface
    // Constructor
    public Dlg1LinkText()
    {
      InitializeComponent();

      m_strExplanation = "";
    }

    // Initialize the dialog with data sent from...
    // Returns 1 if error; 0 if success
    public int InitDialogInstance()
    {
      // Initialize the template portion of the dialog first. This will
      // resize the form only if needed.
      InitTemplateDialogInstance();

      // Fill in controls that have gurantee to exist.
      linkLabel_Explanation.Text = m_strExplanation;

      return (0);
    }
    #endregion

    #region Other methods
    private void Dlg1LinkText_Shown(object sender, EventArgs e)
    {
    }

    private void Dlg1LinkText_FormClosing(object sender, FormClosingEventArgs e)
    {
    }
    #endregion
  }
}
