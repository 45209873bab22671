using System;
using System.Windows.Forms;
using System.Collections.Generic;

namespace Priveren.InstallUI
{
  // This dialog includes an explanation, 1 list box with multiple selection
  //  or possibly no selections allowed.
  public partial class Dlg1Listbox : Dlg_Template
  {
    public enum SelectionModes
    {
      None = 0,
      Single = 1,
      Multiple = 2
    }

    #region Class members
    public string m_strExplanation;
    public SelectionModes m_eSelectionMode;

    public List<string> m_listItems;
    public List<string> m_listSelections;
    #endregion

    #region Public Interface
    // Constructor
    public Dlg1Listbox()
    {
      InitializeComponent();

      listBox_List1.Sorted = false;
      m_strExplanation = "";
      m_listItems = new List<string>();
      m_listSelections = new List<string>();
      m_eSelectionMode = SelectionModes.None;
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

      // Fill in controls that need creating if we are to use them...
      try
      {
        foreach (string strInserting in m_listItems)
        {
          listBox_List1.Items.Add(strInserting);
        }

        // None maps to SelectionMode.None and ignores m_listSelections, so the list is display
        // only.
        if (m_eSelectionMode == SelectionModes.None)
        {
          listBox_List1.SelectionMode = SelectionMode.None;
        }
        else if (m_eSelectionMode == SelectionModes.Single)
        {
          listBox_List1.SelectionMode = SelectionMode.One;

          // Expecting only 1 to be selected.
          if (m_listSelections.Count > 0)
          {
            string strSelection = m_listSelections[0];

            // Single mode uses only the first requested selection and matches it
            // case-insensitively; if it is not listed nothing is selected.
            for (int i = 0; i < listBox_List1.Items.Count; i++)
            {
              if (0 == String.Compare((string)listBox_List1.Items[i], strSelection, true))
              {
                listBox_List1.SetSelected(i, true);
                break;
              }
            }
          }
        }
        else
        {
          // MultiExtended replaces the designer's MultiSimple, giving Shift and Ctrl range
          // selection.
          listBox_List1.SelectionMode = SelectionMode.MultiExtended;

          // Select all listed items
          foreach (string strItem in m_listSelections)
          {
            // In multiple mode every list entry equal to a requested string, ignoring case, is
            // selected, so duplicate items are all selected.
            for (int i = 0; i < listBox_List1.Items.Count; i++)
            {
              if (0 == String.Compare((string)listBox_List1.Items[i], strItem, true))
              {
                listBox_List1.SetSelected(i, true);
              }
            }
          }
        }
      }
      catch (Exception Ex)
      {
        // The error is appended with a trailing line break so several messages stay separate;
        // items added before the failure remain.
        m_strErrorMsg += "Exception occurred while loading data into listbox control:\r\n" + Ex.ToString() + "\r\n";
        nResult = 1;
      }

      return nResult;
    }
    #endregion

    #region Other methods
    private void Dlg1Listbox_FormClosing(object sender, FormClosingEventArgs e)
    {
      // Save the selection value.
      m_listSelections.Clear();
      // The list is cleared first so a None list returns no selections; otherwise the selected
      // texts are returned in list order, not request order.
      if (listBox_List1.SelectionMode != SelectionMode.None)
      {
        foreach (string strItem in listBox_List1.SelectedItems)
        {
          m_listSelections.Add(strItem);
        }
      }
    }

    private void Dlg1Listbox_Shown(object sender, EventArgs e)
    {
      // Set focus to list box, if nothing is currently selected and we are allowing some selection.
      if ((listBox_List1.SelectionMode != SelectionMode.None) && (m_listSelections.Count == 0))
        listBox_List1.Focus();
    }
    #endregion
  }
}
