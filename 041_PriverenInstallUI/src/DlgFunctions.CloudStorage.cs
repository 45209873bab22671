/*
 * Shows a cloud-storage settings dialog for an installer script and hands the user's entries back
 * through ref parameters. Incoming strings go through Helper_FixInstallShieldString, and the
 * config string becomes a key/value dictionary whose recognised keys are copied onto the dialog's
 * fields. InitDialogInstance must succeed before the dialog is shown modally. Afterwards the
 * edits, the selected index and the checkbox state are written back, and the DialogResult becomes
 * a navigation code. Failures caught while creating, initializing or showing the dialog return -1
 * with text in strErrorMsg.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Xml.XPath;

namespace Priveren.InstallUI
{
    public partial class DlgFunctions
    {
        /// <summary>
        /// Returns -1 on a caught failure, otherwise INSTALLSHIELD_NEXT, INSTALLSHIELD_CANCEL or
        /// INSTALLSHIELD_BACK. The ref values are both input and output: lOption1 comes in as 1 for
        /// checked and goes out as 1 for checked or 2 for unchecked.
        /// </summary>
        public int IUCS_ShowDialogValvoVexCloudStorage(
            long iParentWnd,
            string strConfig,
            ref int Index,
            ref string strEdit1,
            ref string strEdit2,
            ref string strEdit3,
            ref long lOption1,
            ref string strErrorMsg )
        {
            int iRet;
            int iTempVal = 0;
            DialogResult result;
            string strCheckedConfig = Helper_FixInstallShieldString(strConfig);
            string strCheckedEdit1 = Helper_FixInstallShieldString(strEdit1);
            string strCheckedEdit2 = Helper_FixInstallShieldString(strEdit2);
            string strCheckedEdit3 = Helper_FixInstallShieldString(strEdit3);
            DlgValvoVexCloudStorage dlg = null;
            Win32Window iwin = null;
            try
            {
                dlg = new DlgValvoVexCloudStorage();
                if (dlg == null)
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";
                    return ( -1 );
                }
            }
            catch (Exception e)
            {
                strErrorMsg = "Exception occurred when creating dialog object: " + e.ToString();
                return ( -1 );
            }
            iwin = null;
            // Only a positive handle is wrapped as the owner window; zero or a negative value
            // leaves the dialog without an owner.
            if (iParentWnd > 0)
            {
                try
                {
                    iwin = new Win32Window((IntPtr)iParentWnd);
                }
                catch
                {
                    // If the handle cannot be wrapped, the dialog is still shown, just without an
                    // owner.
                    iwin = null;
                }
            }
            try
            {
                // get the data that was initialized for this dialog
                Dictionary<string, string> initData = Helper_ProcessDlgInitData(strCheckedConfig, ref iTempVal);
                // Duplicate keys do not stop the dialog. The note stays in strErrorMsg even when
                // the method later returns a normal navigation code, unless a later failure
                // overwrites it.
                if (iTempVal > 0)
                {
                    strErrorMsg = iTempVal + " duplicate config value(s).";
                }

                // initialize the stock template vars
                Helper_InitTemplateDlgVars(dlg, initData);

                string strInitString;
                if (initData.TryGetValue(INIT_OPTION_EXPLANATION, out strInitString) == true)
                {
                    dlg.m_strExplanation = strInitString;
                }
                if (initData.TryGetValue(INIT_OPTION_STATIC_TEXT1, out strInitString) == true)
                {
                    dlg.m_strOption0Text = strInitString;
                }
                if (initData.TryGetValue(INIT_OPTION_COMBOBOX1_CAPTION, out strInitString) == true)
                {
                    dlg.m_strListBox1Caption = strInitString;
                }
                string strOptionsStr = "";
                if (initData.TryGetValue(INIT_OPTION_OPTIONSSTR, out strInitString) == true)
                {
                    strOptionsStr = strInitString;
                }
                // The option list is '#'-separated and empty pieces are dropped; for example
                // "A##B#" adds just "A" and "B" to m_listOptions.
                if (strOptionsStr.Length > 0)
                {
                    string[] strSplitStr = strOptionsStr.Split(new char[] { '#' });
                    foreach (string strTemp in strSplitStr)
                    {
                        if (strTemp.Length > 0)
                        {
                            dlg.m_listOptions.Add(strTemp);
                        }
                    }
                }

                if (initData.TryGetValue(INIT_OPTION_NEXT_BUTTON_CAPTION, out strInitString) == true)
                {
                    dlg.m_strNextButtonCaption = strInitString;
                }
                if (initData.TryGetValue(INIT_OPTION_CANCEL_BUTTON_CAPTION, out strInitString) == true)
                {
                    dlg.m_strCancelButtonCaption = strInitString;
                }
                if (initData.TryGetValue(INIT_OPTION_TEXTBOX1_CAPTION, out strInitString) == true)
                {
                    dlg.m_strTextbox1Caption = strInitString;
                }
                if (initData.TryGetValue(INIT_OPTION_TEXTBOX2_CAPTION, out strInitString) == true)
                {
                    dlg.m_strTextbox2Caption = strInitString;
                }
                if (initData.TryGetValue(INIT_OPTION_TEXTBOX3_CAPTION, out strInitString) == true)
                {
                    dlg.m_strTextbox3Caption = strInitString;
                }
                if (initData.TryGetValue(INIT_OPTION_TEXTBOX1_MAX_LENGTH, out strInitString) == true)
                {
                    dlg.m_strTextbox1MaxLength = strInitString;
                }
                if (initData.TryGetValue(INIT_OPTION_TEXTBOX2_MAX_LENGTH, out strInitString) == true)
                {
                    dlg.m_strTextbox2MaxLength = strInitString;
                }
                if (initData.TryGetValue(INIT_OPTION_TEXTBOX3_MAX_LENGTH, out strInitString) == true)
                {
                    dlg.m_strTextbox3MaxLength = strInitString;
                }
                if (initData.TryGetValue(INIT_OPTION_CHECKBOX1_CAPTION, out strInitString) == true)
                {
                    dlg.m_strCheckbox1Caption = strInitString;
                }
                // Only exactly 1 checks the box; 0, 2 or any other value leaves it unchecked.
                if (lOption1 == 1)
                {
                    dlg.m_bCheckBox1 = true;
                }
                else
                {
                    dlg.m_bCheckBox1 = false;
                }
                dlg.m_strEdit1 = strCheckedEdit1;
                dlg.m_strEdit2 = strCheckedEdit2;
                dlg.m_strEdit3 = strCheckedEdit3;
                // The incoming index is passed through unchanged; no range check against
                // m_listOptions happens here.
                dlg.m_Index = Index;

                // Runs after every field is assigned, so the dialog builds its controls from the
                // values set above. A nonzero result returns -1 and reports the dialog's own
                // m_strErrorMsg.
                iRet = dlg.InitDialogInstance();
                if (iRet != 0)
                {
                    strErrorMsg = "Dialog initialization failed: " + dlg.m_strErrorMsg;
                    return ( -1 );
                }
            }
            catch (Exception e)
            {
                strErrorMsg = "Exception occurred when initializing dialog: " + e.ToString();
                return ( -1 );
            }
            // Showing the dialog with an owner can throw. If the exception text contains this
            // error code, the loop drops the owner and retries once without one, because iwin is
            // then null and a second failure falls through to the error return.
            while (true)
            {
                try
                {
                    if (iwin == null)
                    {
                        result = dlg.ShowDialog();
                    }
                    else
                    {
                        result = dlg.ShowDialog(iwin);
                    }
                }
                catch (Exception e)
                {
                    if ((iwin != null) && (e.ToString().Contains("0x80004005")))
                    {
                        iwin = null;
                        continue;
                    }
                    strErrorMsg = "Exception occurred when attempting to show dialog: " + e.ToString();
                    return ( -1 );
                }
                break;
            }
            // Values are copied back whatever button closed the dialog, so even on Cancel the
            // caller receives whatever the user typed.
            strEdit1 = dlg.m_strEdit1;
            strEdit2 = dlg.m_strEdit2;
            strEdit3 = dlg.m_strEdit3;
            Index = dlg.m_Index;
            if (dlg.m_bCheckBox1)
            {
                lOption1 = 1;
            }
            else
            {
                // The unchecked state is reported as 2, not 0, so the caller can tell it apart
                // from an unset value.
                lOption1 = 2;
            }
            // Results other than OK, Cancel and Ignore fall back to NEXT. For example, Ignore,
            // which the dialog uses for its back action, maps to INSTALLSHIELD_BACK.
            iRet = INSTALLSHIELD_NEXT;
            if (result == DialogResult.OK)
            {
                iRet = INSTALLSHIELD_NEXT;
            }
            else if (result == DialogResult.Cancel)
            {
                iRet = INSTALLSHIELD_CANCEL;
            }
            else if (result == DialogResult.Ignore)
            {
                iRet = INSTALLSHIELD_BACK;
            }
            return ( iRet );
        }
    }
}
