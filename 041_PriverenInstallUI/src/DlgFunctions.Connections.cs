/*
 * Each public method here shows one modal Windows Forms dialog for an InstallShield script and
 * hands the user's entries back through ref parameters. All but IUCS_ShowDialogPrerequisites_Old
 * follow the same order: incoming strings go through Helper_FixInstallShieldString, the dialog
 * object is built, the parent handle is wrapped in a Win32Window, the config string becomes a
 * key/value dictionary via Helper_ProcessDlgInitData, Helper_InitTemplateDlgVars and
 * dialog-specific fields are set, and InitDialogInstance must return 0 before ShowDialog is
 * called. After the dialog closes, its fields are copied out and the DialogResult is mapped to an
 * INSTALLSHIELD_* code. A failure before or while showing the dialog returns -1 with a message in
 * strErrorMsg.
 */
using System;
using System.Text;
using System.Windows.Forms;
using System.Collections.Generic;

namespace Priveren.InstallUI
{
    public partial class DlgFunctions
    {
        /// <summary>
        /// Shows a list box dialog whose items and preselected entries arrive as '|'-separated
        /// strings, and writes the final selection back the same way in strSelectedItems.
        /// lSelectionMode 1 means no selection, 2 a single selection and any other value multiple
        /// selection. Returns -1 if creating, initializing or showing the dialog fails, otherwise
        /// an INSTALLSHIELD_* code that depends on the button that closed it.
        /// </summary>
        public int IUCS_ShowDialog1Listbox(
            long iParentWnd, string strConfig, long lSelectionMode, string strItems,
            ref string strSelectedItems, ref string strErrorMsg)
        {
            // Holds the InitDialogInstance status first, where 0 means success, and later the
            // installer code returned to the caller.
            int iRetVal;

            // Helper_ProcessDlgInitData sets this to the number of duplicate keys it found in the
            // config string.
            int iNumDups = 0;

            // ShowDialog only sets this when it returns normally, and every other path leaves the
            // method. So the value is always set by the time the mapping at the end reads it.
            DialogResult dlgRetVal;


            //////////////////////////////////////////////////////////////////////////////////////


            //replace special characters with ascii values in InstallShield dialog
            string strConfigFixed = Helper_FixInstallShieldString(strConfig);
            // From here on only the converted copies are read. strSelectedItems serves as the
            // preselection on the way in and is overwritten with the result on the way out.
            string strItemsFixed = Helper_FixInstallShieldString(strItems);
            string strSelectedItemsFixed = Helper_FixInstallShieldString(strSelectedItems);


            //create the dialog
            Dlg1Listbox dlg = null;

            // Exceptions from construction become -1 plus a message, so nothing is thrown back
            // into the installer script from this step.
            try
            {
                dlg = new Dlg1Listbox();
                if (dlg == null)
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";
                    return -1;
                }
            }
            catch (System.Exception ex)
            {
                // ex.ToString() includes the exception type, message and stack trace, so the
                // caller receives the full detail text.
                strErrorMsg = "Exception occurred when creating dialog object: " + ex.ToString();

                return -1;
            }


            //create a windows forms window for the installshield handle for the parent window
            Win32Window win32Wnd = null;

            // A zero or negative handle means there is no owner window, and the parameterless
            // ShowDialog is used later.
            if (iParentWnd > 0)
            {
                try
                {
                    // If the cast or the constructor throws, the catch below leaves win32Wnd null.
                    // The only effect is that the dialog is shown without an owner.
                    win32Wnd = new Win32Window((IntPtr)iParentWnd);
                }
                catch
                {
                    //doesn't really matter if this fails
                    win32Wnd = null;
                }
            }


            //////////////////////////////////////////////////////////////////////////////////////

            //set up / initialize the dialog now
            try
            {

                //process the initialization string, returns empty dictionary if the param is empty
                Dictionary<string, string> dictInitData = Helper_ProcessDlgInitData(strConfigFixed, ref iNumDups);
                // A duplicate count is reported in strErrorMsg but does not stop the dialog. If
                // everything after this succeeds, the message stays in strErrorMsg next to a
                // normal return code.
                if (iNumDups > 0)
                {
                    strErrorMsg = iNumDups.ToString() + " duplicate config value(s).";
                }


                //process standard template config values
                Helper_InitTemplateDlgVars(dlg, dictInitData);


                //these have no access functions
                string strValue;
                // When the key is absent, TryGetValue leaves the field untouched and the dialog
                // keeps its own value. A key that is present with an empty value does assign an
                // empty string.
                if (dictInitData.TryGetValue(INIT_OPTION_EXPLANATION, out strValue))
                {
                    dlg.m_strExplanation = strValue;
                }


                //set selection mode
                if (lSelectionMode == 1)
                {
                    // With mode 1, strSelectedItems is returned empty on exit, whatever the
                    // dialog's selection list holds.
                    dlg.m_eSelectionMode = Dlg1Listbox.SelectionModes.None;
                }
                else if (lSelectionMode == 2)
                {
                    dlg.m_eSelectionMode = Dlg1Listbox.SelectionModes.Single;
                }
                else
                {
                    // Any value other than 1 or 2 selects multiple selection; for example 0, 3 or
                    // -1 all do.
                    dlg.m_eSelectionMode = Dlg1Listbox.SelectionModes.Multiple;
                }


                //process the list of items
                if (strItemsFixed.Length > 0)
                {
                    // Pieces are split on '|' and empty ones are skipped, so doubled or trailing
                    // separators drop out: "Red||Blue|" yields the two items Red and Blue.
                    // Repeated names are added as many times as they appear.
                    string[] splitPieces = strItemsFixed.Split(new char[] { '|' });
                    foreach (string strPiece in splitPieces)
                    {
                        if (strPiece.Length > 0)
                        {
                            dlg.m_listItems.Add(strPiece);
                        }
                    }
                }



                //process the list of selections
                if (strSelectedItemsFixed.Length > 0)
                {
                    // Preselections are split the same way. How a name that is not in the item
                    // list is treated is decided by the dialog's own initialization.
                    string[] splitPieces = strSelectedItemsFixed.Split(new char[] { '|' });
                    foreach (string strPiece in splitPieces)
                    {
                        if (strPiece.Length > 0)
                        {
                            dlg.m_listSelections.Add(strPiece);
                        }
                    }
                }


                //perform init step
                iRetVal = dlg.InitDialogInstance();
                // InitDialogInstance runs only after every field above is set, because it works
                // from them. A non-zero result aborts with the dialog's own m_strErrorMsg appended
                // to the message.
                if (iRetVal != 0)
                {
                    strErrorMsg = "Dialog initialization failed: " + dlg.m_strErrorMsg;
                    return -1;
                }

            }
            catch (System.Exception ex)
            {
                // This catch also covers exceptions thrown by the helpers and by the field
                // assignments above, not just by InitDialogInstance.
                strErrorMsg = "Exception occurred when initializing dialog: " + ex.ToString();
                return -1;
            }

            //////////////////////////////////////////////////////////////////////////////////////


            while (true)
            {
                // The loop runs at most twice. A matching failure while owned clears win32Wnd and
                // retries without an owner. A failure on that ownerless attempt cannot pass the
                // check below, so it returns -1.
                try
                {
                    if (win32Wnd == null)
                    {
                        dlgRetVal = dlg.ShowDialog();
                    }
                    else
                    {
                        dlgRetVal = dlg.ShowDialog(win32Wnd);
                    }
                }
                catch (System.Exception ex)
                {
                    // The exception's full text, inner exceptions included, is searched for this
                    // code string. If the code appears anywhere in it and an owner was used, the
                    // show is retried.
                    if (win32Wnd != null && ex.ToString().Contains("0x80004005"))
                    {
                        //illegal handles operation might happen here but we don't care,
                        //if that happens recreate the dialog with null so its parent will be null
                        win32Wnd = null;
                        continue; // try again in this while loop
                    }

                    strErrorMsg = "Exception occurred when attempting to show dialog: " + ex.ToString();
                    return -1;
                }
                // This is reached only after ShowDialog returned normally, so dlgRetVal holds the
                // result of the last attempt.
                break; //out of while loop
            }


            //filter selections
            if(dlg.m_eSelectionMode == Dlg1Listbox.SelectionModes.None)
            {
                // The mode is read back from the dialog rather than from lSelectionMode, so a
                // change the dialog makes to m_eSelectionMode is respected here.
                strSelectedItems = "";
            }
            else
            {
                // Selections are joined with '|' and no leading separator. For example, selections
                // A and C produce "A|C", and an empty list produces "".
                StringBuilder strbSelections = new StringBuilder("");
                foreach(string strSelection in dlg.m_listSelections)
                {
                    if(strbSelections.Length == 0)
                    {
                        strbSelections.Append(strSelection);
                    }
                    else
                    {
                        strbSelections.Append("|" + strSelection);
                    }
                }
                strSelectedItems = strbSelections.ToString();
            }


            //return the proper int value for this dialog CS_NEXT
            iRetVal = INSTALLSHIELD_NEXT;
            // The cases are tested in turn. Any DialogResult not listed, such as Retry, Abort or
            // None, keeps the INSTALLSHIELD_NEXT set just above, and Ignore is the result that
            // maps to INSTALLSHIELD_BACK.
            if (dlgRetVal == DialogResult.OK) 
            {
                iRetVal = INSTALLSHIELD_NEXT;
            }
            if (dlgRetVal == DialogResult.Cancel) 
            {
                iRetVal = INSTALLSHIELD_CANCEL;
            }
            if (dlgRetVal == DialogResult.Ignore) 
            {
                iRetVal = INSTALLSHIELD_BACK;
            }


            return iRetVal;
        }





        /// <summary>
        /// Shows a dialog for a host name, a localhost flag, a port, a second option flag, and a
        /// login name and password; all are passed in as current values and written back on return.
        /// Both flags use 1 for true. On input any other value counts as false, and on output false
        /// is written as 2, so a 0 passed in comes back as 2.
        /// </summary>
        public int IUCS_ShowDialogHostPortLogin(
            long iParentWnd, string strConfig,
            ref string strHostname, ref Int64 lIsLocalhost, ref string strPort, ref Int64 lOption2,
            ref string strUser, ref string strPassword,
            ref string strErrorMsg)
        {
            int iRetVal;

            int iNumDups = 0;

            DialogResult dlgRetVal;


            //////////////////////////////////////////////////////////////////////////////////////


            //replace special characters with ascii values in InstallShield dialog
            string strConfigFixed = Helper_FixInstallShieldString(strConfig);
            string strHostnameFixed = Helper_FixInstallShieldString(strHostname);
            string strPortFixed = Helper_FixInstallShieldString(strPort);
            string strUserFixed = Helper_FixInstallShieldString(strUser);
            // The password is converted like the other inputs. After the dialog closes it is
            // handed back exactly as the dialog holds it.
            string strPasswordFixed = Helper_FixInstallShieldString(strPassword);


            //create the dialog
            DlgHostPortAndLogin dlg = null;

            // Creation is handled as in IUCS_ShowDialog1Listbox: a thrown exception becomes -1
            // with its full text in strErrorMsg.
            try
            {
                dlg = new DlgHostPortAndLogin();
                if (dlg == null)
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";
                    return -1;
                }
            }
            catch (System.Exception ex)
            {
                strErrorMsg = "Exception occurred when creating dialog object: " + ex.ToString();
                return -1;
            }


            //create a windows forms window for the installshield handle for the parent window
            Win32Window win32Wnd = null;

            // As in the other methods, only a positive handle is wrapped, and a failed wrap just
            // means the dialog has no owner.
            if (iParentWnd > 0)
            {
                try
                {
                    win32Wnd = new Win32Window((IntPtr)iParentWnd);
                }
                catch
                {
                    //doesn't really matter if this fails
                    win32Wnd = null;
                }
            }


            //////////////////////////////////////////////////////////////////////////////////////

            //set up / initialize the dialog now
            try
            {

                //process the initialization string, returns empty dictionary if the param is empty
                Dictionary<string, string> dictInitData = Helper_ProcessDlgInitData(strConfigFixed, ref iNumDups);
                // The duplicate message does not stop the method and may still be in strErrorMsg
                // on a successful return.
                if (iNumDups > 0)
                {
                    strErrorMsg = iNumDups.ToString() + " duplicate config value(s).";
                }


                //process standard template config values
                Helper_InitTemplateDlgVars(dlg, dictInitData);


                //these have no access functions
                string strValue;
                // Each caption is set only when its key is present. The generic TEXTBOX, CHECKBOX
                // and GROUPBOX keys map here to the hostname, localhost, option, port, login
                // group, login name and password labels.
                if (dictInitData.TryGetValue(INIT_OPTION_EXPLANATION, out strValue))
                {
                    dlg.m_strExplanation = strValue;
                }
                if (dictInitData.TryGetValue(INIT_OPTION_TEXTBOX1_CAPTION, out strValue))
                {
                    dlg.m_strHostnameLabel = strValue;
                }
                if (dictInitData.TryGetValue(INIT_OPTION_CHECKBOX1_CAPTION, out strValue))
                {
                    dlg.m_strLocalhostCheckboxCaption = strValue;
                }
                if (dictInitData.TryGetValue(INIT_OPTION_CHECKBOX2_CAPTION, out strValue))
                {
                    dlg.m_strOption2Caption = strValue;
                }
                if (dictInitData.TryGetValue(INIT_OPTION_TEXTBOX2_CAPTION, out strValue))
                {
                    dlg.m_strPortLabel = strValue;
                }
                if (dictInitData.TryGetValue(INIT_OPTION_GROUPBOX1_CAPTION, out strValue))
                {
                    dlg.m_strGroupboxTitle = strValue;
                }
                if (dictInitData.TryGetValue(INIT_OPTION_TEXTBOX3_CAPTION, out strValue))
                {
                    dlg.m_strLoginNameLabel = strValue;
                }
                if (dictInitData.TryGetValue(INIT_OPTION_TEXTBOX4_CAPTION, out strValue))
                {
                    dlg.m_strPasswordLabel = strValue;
                }


                // Current values are loaded after the captions and before the disable/hide
                // switches. All of them must be set before InitDialogInstance runs.
                dlg.m_strHostname = strHostnameFixed;


                // Only exactly 1 checks the box. 0, 2 or any other number leaves it unchecked.
                if (lIsLocalhost == 1)
                {
                    dlg.m_bLocalhost = true;
                }
                else
                {
                    dlg.m_bLocalhost = false;
                }

                if (lOption2 == 1)
                {
                    dlg.m_bOption2 = true;
                }
                else
                {
                    dlg.m_bOption2 = false;
                }

                dlg.m_strPort = strPortFixed;
                dlg.m_strLoginName = strUserFixed;
                dlg.m_strPassword = strPasswordFixed;


                // Each switch is compared to "True" ignoring case, so "true" or "TRUE" apply it
                // while "1", "yes" or an empty value do not. These keys can only disable or hide a
                // control; none of them enables or shows one.
                if (dictInitData.TryGetValue(INIT_OPTION_DISABLE_CHECKBOX1, out strValue) &&
                    string.Compare(strValue, "True", true) == 0)
                {
                    dlg.m_bEnableLocalhostCheckbox = false;
                }
                if (dictInitData.TryGetValue(INIT_OPTION_HIDE_CHECKBOX1, out strValue) &&
                    string.Compare(strValue, "True", true) == 0)
                {
                    dlg.m_ShowLocalhostCheckbox = false;
                }
                if (dictInitData.TryGetValue(INIT_OPTION_DISABLE_TEXTBOX2, out strValue) &&
                    string.Compare(strValue, "True", true) == 0)
                {
                    dlg.m_bEnablePortTextbox = false;
                }
                if (dictInitData.TryGetValue(INIT_OPTION_HIDE_TEXTBOX2, out strValue) &&
                    string.Compare(strValue, "True", true) == 0)
                {
                    dlg.m_bShowPortTextbox = false;
                }
                // Hiding the login group box does not clear the login name and password fields,
                // which are still copied back after the dialog closes.
                if (dictInitData.TryGetValue(INIT_OPTION_HIDE_GROUPBOX1, out strValue) &&
                    string.Compare(strValue, "True", true) == 0)
                {
                    dlg.m_bShowLoginGroupbox = false;
                }


                //perform init step
                iRetVal = dlg.InitDialogInstance();
                // A non-zero status returns -1 with the dialog's own message appended, before the
                // dialog is ever shown.
                if (iRetVal != 0)
                {
                    strErrorMsg = "Dialog initialization failed: " + dlg.m_strErrorMsg;
                    return -1;
                }

            }
            catch (System.Exception ex)
            {
                strErrorMsg = "Exception occurred when initializing dialog: " + ex.ToString();
                return -1;
            }

            //////////////////////////////////////////////////////////////////////////////////////


            while (true)
            {
                // The show/retry logic is the same as in IUCS_ShowDialog1Listbox: one matching
                // failure while owned clears the owner and retries, and any other failure returns
                // -1.
                try
                {
                    if (win32Wnd == null)
                    {
                        dlgRetVal = dlg.ShowDialog();
                    }
                    else
                    {
                        dlgRetVal = dlg.ShowDialog(win32Wnd);
                    }
                }
                catch (System.Exception ex)
                {
                    if (win32Wnd != null && ex.ToString().Contains("0x80004005"))
                    {
                        //illegal handles operation might happen here but we don't care,
                        //if that happens recreate the dialog with null so its parent will be null
                        win32Wnd = null;
                        continue; // try again in this while loop
                    }

                    strErrorMsg = "Exception occurred when attempting to show dialog: " + ex.ToString();
                    return -1;
                }
                break; //out of while loop
            }


            //have to manually set these values unless we set then as references
            strHostname = dlg.m_strHostname;
            
            // Outputs are copied whatever button closed the dialog, so Cancel still returns the
            // edited values. None of them go back through Helper_FixInstallShieldString.
            if (dlg.m_bLocalhost)
            {
                lIsLocalhost = 1;
            }
            else
            {
                lIsLocalhost = 2;
            }
           
            if (dlg.m_bOption2)
            {
                lOption2 = 1;
            }
            else
            {
                lOption2 = 2;
            }

            // The port goes back as the string the dialog holds; no numeric check happens in this
            // method.
            strPort = dlg.m_strPort;
            strUser = dlg.m_strLoginName;
            strPassword = dlg.m_strPassword;


            //return the proper int value for this dialog CS_NEXT
            iRetVal = INSTALLSHIELD_NEXT;
            // The mapping is the same as in the list box method: Cancel and Ignore override the
            // default INSTALLSHIELD_NEXT, and every other result keeps it.
            if (dlgRetVal == DialogResult.OK)
            {
                iRetVal = INSTALLSHIELD_NEXT;
            }
            if (dlgRetVal == DialogResult.Cancel)
            {
                iRetVal = INSTALLSHIELD_CANCEL;
            }
            if (dlgRetVal == DialogResult.Ignore)
            {
                iRetVal = INSTALLSHIELD_BACK;
            }


            return iRetVal;
        }





        /// <summary>
        /// Shows a dialog for a SQL Server name and the authentication to use with it.
        /// lAllowedAuthModes is input only: 1 allows Windows authentication only, 2 SQL logins
        /// only, and anything else allows both. lWinAuth goes in as 1 for Windows authentication
        /// and comes back as 1 or 2.
        /// </summary>
        public int IUCS_ShowDialogSQLServerCnxInfo(
            long iParentWnd, string strConfig,
            ref string strSQLServer,
            Int64 lAllowedAuthModes, ref Int64 lWinAuth, ref string strUser, ref string strPassword,
            ref string strErrorMsg)
        {
            int iRetVal;

            int iNumDups = 0;

            DialogResult dlgRetVal;


            //////////////////////////////////////////////////////////////////////////////////////


            //replace special characters with ascii values in InstallShield dialog
            string strConfigFixed = Helper_FixInstallShieldString(strConfig);
            string strSQLServerFixed = Helper_FixInstallShieldString(strSQLServer);
            string strUserFixed = Helper_FixInstallShieldString(strUser);
            // The server name, login and password are converted here. The allowed-modes number is
            // used as passed.
            string strPasswordFixed = Helper_FixInstallShieldString(strPassword);


            //create the dialog
            DlgSQLServerCnx dlg = null;

            // Dialog creation is guarded the same way as in the methods above.
            try
            {
                dlg = new DlgSQLServerCnx();
                if (dlg == null)
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";
                    return -1;
                }
            }
            catch (System.Exception ex)
            {
                strErrorMsg = "Exception occurred when creating dialog object: " + ex.ToString();

                return -1;
            }


            //create a windows forms window for the installshield handle for the parent window
            Win32Window win32Wnd = null;

            if (iParentWnd > 0)
            {
                try
                {
                    win32Wnd = new Win32Window((IntPtr)iParentWnd);
                }
                catch
                {
                    //doesn't really matter if this fails
                    win32Wnd = null;
                }
            }


            //////////////////////////////////////////////////////////////////////////////////////

            //set up / initialize the dialog now
            try
            {

                //process the initialization string, returns empty dictionary if the param is empty
                Dictionary<string, string> dictInitData = Helper_ProcessDlgInitData(strConfigFixed, ref iNumDups);
                if (iNumDups > 0)
                {
                    strErrorMsg = iNumDups.ToString() + " duplicate config value(s).";
                }


                //process standard template config values
                Helper_InitTemplateDlgVars(dlg, dictInitData);


                //these have no access functions
                string strValue;
                // These lines map the generic caption keys onto the dialog's generic caption
                // fields. Which label each field ends up on is decided inside the dialog.
                if (dictInitData.TryGetValue(INIT_OPTION_EXPLANATION, out strValue))
                {
                    dlg.m_strExplanation = strValue;
                }
                if (dictInitData.TryGetValue(INIT_OPTION_TEXTBOX1_CAPTION, out strValue))
                {
                    dlg.m_strTextbox1Caption = strValue;
                }
                if (dictInitData.TryGetValue(INIT_OPTION_CHECKBOX1_CAPTION, out strValue))
                {
                    dlg.m_strCheckbox1Caption = strValue;
                }
                if (dictInitData.TryGetValue(INIT_OPTION_GROUPBOX1_CAPTION, out strValue))
                {
                    dlg.m_strGroupbox1Caption = strValue;
                }
                if (dictInitData.TryGetValue(INIT_OPTION_TEXTBOX2_CAPTION, out strValue))
                {
                    dlg.m_strTextbox2Caption = strValue;
                }
                if (dictInitData.TryGetValue(INIT_OPTION_TEXTBOX3_CAPTION, out strValue))
                {
                    dlg.m_strTextbox3Caption = strValue;
                }


                // For example, a value of 0 or 3 selects WindowsAndSQL, the same as any value
                // other than 1 or 2.
                if (lAllowedAuthModes == 1)
                {
                    dlg.m_eAllowedAuthModes = DlgSQLServerCnx.AllowedAuthModes.WindowsOnly;
                }
                else if (lAllowedAuthModes == 2)
                {
                    dlg.m_eAllowedAuthModes = DlgSQLServerCnx.AllowedAuthModes.SQLOnly;
                }
                else
                {
                    dlg.m_eAllowedAuthModes = DlgSQLServerCnx.AllowedAuthModes.WindowsAndSQL;
                }


                dlg.m_strSQLServer = strSQLServerFixed;


                // The requested mode is set independently of the allowed modes. lWinAuth 1 with
                // lAllowedAuthModes 2 still sets m_bUseWinAuth true, and the dialog's
                // initialization decides what to do with that combination.
                if (lWinAuth == 1)
                {
                    dlg.m_bUseWinAuth = true;
                }
                else
                {
                    dlg.m_bUseWinAuth = false;
                }
                // Login and password are loaded even when Windows authentication is requested, so
                // the dialog keeps them available.
                dlg.m_strSQLLoginName = strUserFixed;
                dlg.m_strPassword = strPasswordFixed;



                //perform init step
                iRetVal = dlg.InitDialogInstance();
                // InitDialogInstance sees the allowed modes, the chosen mode and the values all
                // together, because it runs after all of them are set.
                if (iRetVal != 0)
                {
                    strErrorMsg = "Dialog initialization failed: " + dlg.m_strErrorMsg;
                    return -1;
                }

            }
            catch (System.Exception ex)
            {
                strErrorMsg = "Exception occurred when initializing dialog: " + ex.ToString();
                return -1;
            }

            //////////////////////////////////////////////////////////////////////////////////////


            while (true)
            {
                try
                {
                    // Showing and retrying without an owner works as described in
                    // IUCS_ShowDialog1Listbox.
                    if (win32Wnd == null)
                    {
                        dlgRetVal = dlg.ShowDialog();
                    }
                    else
                    {
                        dlgRetVal = dlg.ShowDialog(win32Wnd);
                    }
                }
                catch (System.Exception ex)
                {
                    if (win32Wnd != null && ex.ToString().Contains("0x80004005"))
                    {
                        //illegal handles operation might happen here but we don't care,
                        //if that happens recreate the dialog with null so its parent will be null
                        win32Wnd = null;
                        continue; // try again in this while loop
                    }

                    strErrorMsg = "Exception occurred when attempting to show dialog: " + ex.ToString();
                    return -1;
                }
                break; //out of while loop
            }


            //have to manually set these values unless we set then as references
            strSQLServer = dlg.m_strSQLServer;

            // The login name and password are copied back even when m_bUseWinAuth is true, exactly
            // as the dialog holds them.
            if (dlg.m_bUseWinAuth)
            {
                lWinAuth = 1;
            }
            else
            {
                lWinAuth = 2;
            }

            strUser = dlg.m_strSQLLoginName;
            strPassword = dlg.m_strPassword;


            //return the proper int value for this dialog CS_NEXT
            iRetVal = INSTALLSHIELD_NEXT;
            // Retry and any other unlisted result keep INSTALLSHIELD_NEXT here.
            if (dlgRetVal == DialogResult.OK) 
            {
                iRetVal = INSTALLSHIELD_NEXT;
            }
            if (dlgRetVal == DialogResult.Cancel) 
            {
                iRetVal = INSTALLSHIELD_CANCEL;
            }
            if (dlgRetVal == DialogResult.Ignore) 
            {
                iRetVal = INSTALLSHIELD_BACK;
            }


            return iRetVal;
        }





        /// <summary>
        /// Shows a dialog for a port, a user name and a password, with two explanation texts and
        /// four textbox captions taken from the config. The three values are passed in and written
        /// back whatever button closes the dialog.
        /// </summary>
        public int IUCS_ShowDialogCentralSiteConfig(
            long iParentWnd, string strConfig,
            ref string strPort, ref string strUser, ref string strPassword,
            ref string strErrorMsg)
        {
            int iRetVal;

            int iNumDups = 0;

            DialogResult dlgRetVal;


            //////////////////////////////////////////////////////////////////////////////////////


            //replace special characters with ascii values in InstallShield dialog
            string strConfigFixed = Helper_FixInstallShieldString(strConfig);
            string strPortFixed = Helper_FixInstallShieldString(strPort);
            string strUserFixed = Helper_FixInstallShieldString(strUser);
            // Only the config and the three values are converted. There are no flags or numeric
            // parameters in this method.
            string strPasswordFixed = Helper_FixInstallShieldString(strPassword);


            //create the dialog
            DlgCentralSiteConfig dlg = null;

            try
            {
                dlg = new DlgCentralSiteConfig();
                if (dlg == null)
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";
                    return -1;
                }
            }
            catch (System.Exception ex)
            {
                strErrorMsg = "Exception occurred when creating dialog object: " + ex.ToString();
                return -1;
            }


            //create a windows forms window for the installshield handle for the parent window
            Win32Window win32Wnd = null;

            if (iParentWnd > 0)
            {
                try
                {
                    win32Wnd = new Win32Window((IntPtr)iParentWnd);
                }
                catch
                {
                    //doesn't really matter if this fails
                    win32Wnd = null;
                }
            }


            //////////////////////////////////////////////////////////////////////////////////////

            //set up / initialize the dialog now
            try
            {

                //process the initialization string, returns empty dictionary if the param is empty
                Dictionary<string, string> dictInitData = Helper_ProcessDlgInitData(strConfigFixed, ref iNumDups);
                if (iNumDups > 0)
                {
                    strErrorMsg = iNumDups.ToString() + " duplicate config value(s).";
                }


                //process standard template config values
                Helper_InitTemplateDlgVars(dlg, dictInitData);


                //these have no access functions
                string strValue;
                if (dictInitData.TryGetValue(INIT_OPTION_EXPLANATION, out strValue))
                {
                    dlg.m_strExplanation = strValue;
                }
                // INIT_OPTION_EXPLANATION2 supplies the second explanation text. Among the methods
                // here, only this one and the central site connection dialog read it.
                if (dictInitData.TryGetValue(INIT_OPTION_EXPLANATION2, out strValue))
                {
                    dlg.m_strExplanation2 = strValue;
                }
                if (dictInitData.TryGetValue(INIT_OPTION_TEXTBOX1_CAPTION, out strValue))
                {
                    dlg.m_strTextbox1Caption = strValue;
                }
                if (dictInitData.TryGetValue(INIT_OPTION_TEXTBOX2_CAPTION, out strValue))
                {
                    dlg.m_strTextbox2Caption = strValue;
                }
                if (dictInitData.TryGetValue(INIT_OPTION_TEXTBOX3_CAPTION, out strValue))
                {
                    dlg.m_strTextbox3Caption = strValue;
                }
                if (dictInitData.TryGetValue(INIT_OPTION_TEXTBOX4_CAPTION, out strValue))
                {
                    dlg.m_strTextbox4Caption = strValue;
                }


                // The values are loaded after the captions and before the message overrides. All
                // of them are in place before InitDialogInstance.
                dlg.m_strPort = strPortFixed;
                dlg.m_strUser = strUserFixed;
                dlg.m_strPassword = strPasswordFixed;


                // Unlike the captions, the message box title and text are applied only when
                // present and non-empty, so an empty config value keeps whatever the dialog
                // already holds in m_strMismatchMsgBoxTitle and m_strMismatchErrMsg.
                if (dictInitData.TryGetValue(INIT_OPTION_MSG_BOX_TITLE1, out strValue) &&
                    strValue.Length > 0)
                {
                    dlg.m_strMismatchMsgBoxTitle = strValue;
                }

                if (dictInitData.TryGetValue(INIT_OPTION_MSG_BOX_MSG1, out strValue) &&
                    strValue.Length > 0)
                {
                    dlg.m_strMismatchErrMsg = strValue;
                }


                //perform init step
                iRetVal = dlg.InitDialogInstance();
                // A non-zero init status prevents the dialog from being shown at all.
                if (iRetVal != 0)
                {
                    strErrorMsg = "Dialog initialization failed: " + dlg.m_strErrorMsg;
                    return -1;
                }

            }
            catch (System.Exception ex)
            {
                strErrorMsg = "Exception occurred when initializing dialog: " + ex.ToString();
                return -1;
            }

            //////////////////////////////////////////////////////////////////////////////////////


            while (true)
            {
                try
                {
                    if (win32Wnd == null)
                    {
                        dlgRetVal = dlg.ShowDialog();
                    }
                    else
                    {
                        dlgRetVal = dlg.ShowDialog(win32Wnd);
                    }
                }
                catch (System.Exception ex)
                {
                    // A failure that does not match, or a second failure after the owner was
                    // dropped, ends with -1 here.
                    if (win32Wnd != null && ex.ToString().Contains("0x80004005"))
                    {
                        //illegal handles operation might happen here but we don't care,
                        //if that happens recreate the dialog with null so its parent will be null
                        win32Wnd = null;
                        continue; // try again in this while loop
                    }

                    strErrorMsg = "Exception occurred when attempting to show dialog: " + ex.ToString();
                    return -1;
                }
                break; //out of while loop
            }


            //have to manually set these values unless we set then as references
            strPort = dlg.m_strPort;
            // The user and password are returned unconverted, in the form the dialog holds them.
            strUser = dlg.m_strUser;
            strPassword = dlg.m_strPassword;


            //return the proper int value for this dialog CS_NEXT
            iRetVal = INSTALLSHIELD_NEXT;
            // Cancel and Ignore are the only results that change the default INSTALLSHIELD_NEXT.
            if (dlgRetVal == DialogResult.OK) 
            {
                iRetVal = INSTALLSHIELD_NEXT;
            }
            if (dlgRetVal == DialogResult.Cancel) 
            {
                iRetVal = INSTALLSHIELD_CANCEL;
            }
            if (dlgRetVal == DialogResult.Ignore) 
            {
                iRetVal = INSTALLSHIELD_BACK;
            }


            return iRetVal;
        }






        /// <summary>
        /// Shows a dialog for an address, port, user name and password, with captions for five
        /// textboxes and one button plus a title and seven message texts from the config. The four
        /// values are passed in and written back on return.
        /// </summary>
        public int IUCS_ShowDialogCentralSiteCnxInfo(
            long iParentWnd, string strConfig,
            ref string strAddress, ref string strPort, ref string strUser, ref string strPassword,
            ref string strErrorMsg)
        {
            int iRetVal;

            int iNumDups = 0;

            DialogResult dlgRetVal;


            //////////////////////////////////////////////////////////////////////////////////////


            //replace special characters with ascii values in InstallShield dialog
            string strConfigFixed = Helper_FixInstallShieldString(strConfig);
            string strAddressFixed = Helper_FixInstallShieldString(strAddress);
            string strPortFixed = Helper_FixInstallShieldString(strPort);
            string strUserFixed = Helper_FixInstallShieldString(strUser);
            // All four values are converted before being loaded into the dialog.
            string strPasswordFixed = Helper_FixInstallShieldString(strPassword);


            //create the dialog
            DlgCentralSiteCnx dlg = null;

            try
            {
                dlg = new DlgCentralSiteCnx();
                if (dlg == null)
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";
                    return -1;
                }
            }
            catch (System.Exception ex)
            {
                strErrorMsg = "Exception occurred when creating dialog object: " + ex.ToString();
                return -1;
            }


            //create a windows forms window for the installshield handle for the parent window
            Win32Window win32Wnd = null;

            if (iParentWnd > 0)
            {
                try
                {
                    win32Wnd = new Win32Window((IntPtr)iParentWnd);
                }
                catch
                {
                    //doesn't really matter if this fails
                    win32Wnd = null;
                }
            }


            //////////////////////////////////////////////////////////////////////////////////////

            //set up / initialize the dialog now
            try
            {

                //process the initialization string, returns empty dictionary if the param is empty
                Dictionary<string, string> dictInitData = Helper_ProcessDlgInitData(strConfigFixed, ref iNumDups);
                if (iNumDups > 0)
                {
                    strErrorMsg = iNumDups.ToString() + " duplicate config value(s).";
                }


                //process standard template config values
                Helper_InitTemplateDlgVars(dlg, dictInitData);


                //these have no access functions
                string strValue;
                if (dictInitData.TryGetValue(INIT_OPTION_EXPLANATION, out strValue))
                {
                    dlg.m_strExplanation = strValue;
                }
                if (dictInitData.TryGetValue(INIT_OPTION_EXPLANATION2, out strValue))
                {
                    dlg.m_strExplanation2 = strValue;
                }
                if (dictInitData.TryGetValue(INIT_OPTION_TEXTBOX1_CAPTION, out strValue))
                {
                    dlg.m_strTextbox1Caption = strValue;
                }
                if (dictInitData.TryGetValue(INIT_OPTION_TEXTBOX2_CAPTION, out strValue))
                {
                    dlg.m_strTextbox2Caption = strValue;
                }
                if (dictInitData.TryGetValue(INIT_OPTION_TEXTBOX3_CAPTION, out strValue))
                {
                    dlg.m_strTextbox3Caption = strValue;
                }
                if (dictInitData.TryGetValue(INIT_OPTION_TEXTBOX4_CAPTION, out strValue))
                {
                    dlg.m_strTextbox4Caption = strValue;
                }
                if (dictInitData.TryGetValue(INIT_OPTION_TEXTBOX5_CAPTION, out strValue))
                {
                    dlg.m_strTextbox5Caption = strValue;
                }
                // INIT_OPTION_BUTTON1_CAPTION is the same key that IUCS_ShowDialogPrerequisites
                // maps to its revalidate button caption.
                if (dictInitData.TryGetValue(INIT_OPTION_BUTTON1_CAPTION, out strValue))
                {
                    dlg.m_strButton1Caption = strValue;
                }


                // The address and port are loaded as strings. This method does not parse or
                // validate them.
                dlg.m_strAddress = strAddressFixed;
                dlg.m_strPort = strPortFixed;
                dlg.m_strUser = strUserFixed;
                dlg.m_strPassword = strPasswordFixed;


                // MSG_BOX_TITLE1 and MSG_BOX_MSG1 through MSG_BOX_MSG7 each override one dialog
                // text, and only when present and non-empty. An empty value keeps the dialog's
                // existing text, unlike the captions above, which accept empty strings.
                if(dictInitData.TryGetValue(INIT_OPTION_MSG_BOX_TITLE1, out strValue) && 
                    strValue.Length > 0)
                {
                    dlg.m_strMsgBoxTitle = strValue;
                }

                if(dictInitData.TryGetValue(INIT_OPTION_MSG_BOX_MSG1, out strValue) && 
                    strValue.Length > 0)
                {
                    dlg.m_strMsgWaitForTest = strValue;
                }

                if(dictInitData.TryGetValue(INIT_OPTION_MSG_BOX_MSG2, out strValue) && 
                    strValue.Length > 0)
                {
                    dlg.m_strMsgEnterAddress = strValue;
                }

                if(dictInitData.TryGetValue(INIT_OPTION_MSG_BOX_MSG3, out strValue) && 
                    strValue.Length > 0)
                {
                    dlg.m_strMsgEnterPort = strValue;
                }

                if(dictInitData.TryGetValue(INIT_OPTION_MSG_BOX_MSG4, out strValue) && 
                    strValue.Length > 0)
                {
                    dlg.m_strMsgResolvingHostname = strValue;
                }

                if(dictInitData.TryGetValue(INIT_OPTION_MSG_BOX_MSG5, out strValue) && 
                    strValue.Length > 0)
                {
                    dlg.m_strMsgConnecting = strValue;
                }

                if(dictInitData.TryGetValue(INIT_OPTION_MSG_BOX_MSG6, out strValue) && 
                    strValue.Length > 0)
                {
                    dlg.m_strMsgCnxSuccess = strValue;
                }

                if(dictInitData.TryGetValue(INIT_OPTION_MSG_BOX_MSG7, out strValue) && 
                    strValue.Length > 0)
                {
                    dlg.m_strMsgCnxFailed = strValue;
                }


                //perform init step
                iRetVal = dlg.InitDialogInstance();
                // The message texts have to be set before this call so that initialization sees
                // the overrides.
                if (iRetVal != 0)
                {
                    strErrorMsg = "Dialog initialization failed: " + dlg.m_strErrorMsg;
                    return -1;
                }

            }
            catch (System.Exception ex)
            {
                strErrorMsg = "Exception occurred when initializing dialog: " + ex.ToString();
                return -1;
            }

            //////////////////////////////////////////////////////////////////////////////////////


            while (true)
            {
                try
                {
                    if (win32Wnd == null)
                    {
                        dlgRetVal = dlg.ShowDialog();
                    }
                    else
                    {
                        dlgRetVal = dlg.ShowDialog(win32Wnd);
                    }
                }
                catch (System.Exception ex)
                {
                    // Same retry rule as the other methods: the owner is dropped once on a
                    // matching failure and the show is tried again.
                    if (win32Wnd != null && ex.ToString().Contains("0x80004005"))
                    {
                        //illegal handles operation might happen here but we don't care,
                        //if that happens recreate the dialog with null so its parent will be null
                        win32Wnd = null;
                        continue; // try again in this while loop
                    }

                    strErrorMsg = "Exception occurred when attempting to show dialog: " + ex.ToString();
                    return -1;
                }
                break; //out of while loop
            }


            //have to manually set these values unless we set then as references
            strAddress = dlg.m_strAddress;
            // Whatever the dialog holds when it closes is returned, including after Cancel.
            strPort = dlg.m_strPort;
            strUser = dlg.m_strUser;
            strPassword = dlg.m_strPassword;


            //return the proper int value for this dialog CS_NEXT
            iRetVal = INSTALLSHIELD_NEXT;
            // The DialogResult maps to installer codes as in the other connection dialogs.
            if (dlgRetVal == DialogResult.OK) 
            {
                iRetVal = INSTALLSHIELD_NEXT;
            }
            if (dlgRetVal == DialogResult.Cancel) 
            {
                iRetVal = INSTALLSHIELD_CANCEL;
            }
            if (dlgRetVal == DialogResult.Ignore) 
            {
                iRetVal = INSTALLSHIELD_BACK;
            }


            return iRetVal;
        }




        /// <param name="iOverallStatus"> 1=success, 2=info, 3=warning, 4=error</param>
        public int IUCS_ShowDialogPrerequisites(
            long iParentWnd, string strConfig,
            string strPrereqInfo, int iOverallStatus,
            ref string strErrorMsg)
        {
            // Shows the prerequisites dialog with the report text from strPrereqInfo and an
            // overall status. It returns 20 when the dialog closes with Retry, so the caller can
            // run its checks and call again. Nothing is written back except strErrorMsg. Here
            // iRetVal first holds the InitDialogInstance status.
            int iRetVal;

            int iNumDups = 0;

            DialogResult dlgRetVal;



            //////////////////////////////////////////////////////////////////////////////////////


            //replace special characters with ascii values in InstallShield dialog
            string strConfigFixed = Helper_FixInstallShieldString(strConfig);
            // The report text is converted the same way as the config string and is the only data
            // value this dialog receives.
            string strPrereqInfoFixed = Helper_FixInstallShieldString(strPrereqInfo);


            //create the dialog
            DlgPrerequisites dlg = null;

            try
            {
                // Construction is guarded the same way as in the connection dialogs above.
                dlg = new DlgPrerequisites();
                if (dlg == null)
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";
                    return -1;
                }
            }
            catch (System.Exception ex)
            {
                strErrorMsg = "Exception occurred when creating dialog object: " + ex.ToString();
                return -1;
            }


            //create a windows forms window for the installshield handle for the parent window
            Win32Window win32Wnd = null;

            if (iParentWnd > 0)
            {
                try
                {
                    win32Wnd = new Win32Window((IntPtr)iParentWnd);
                }
                catch
                {
                    //doesn't really matter if this fails
                    win32Wnd = null;
                }
            }


            //////////////////////////////////////////////////////////////////////////////////////

            //set up / initialize the dialog now
            try
            {

                //process the initialization string, returns empty dictionary if the param is empty
                Dictionary<string, string> dictInitData = Helper_ProcessDlgInitData(strConfigFixed, ref iNumDups);
                if (iNumDups > 0)
                {
                    strErrorMsg = iNumDups.ToString() + " duplicate config value(s).";
                }


                //process standard template config values
                Helper_InitTemplateDlgVars(dlg, dictInitData);


                // Status codes outside 1 to 4, such as 0 or 5, fall through to Error, the same as
                // 4.
                if (iOverallStatus == 1)
                {
                    dlg.m_eOverallStatus = DlgPrerequisites.OverallStatus.Success;
                }
                else if (iOverallStatus == 2)
                {
                    dlg.m_eOverallStatus = DlgPrerequisites.OverallStatus.Info;
                }
                else if (iOverallStatus == 3)
                {
                    dlg.m_eOverallStatus = DlgPrerequisites.OverallStatus.Warning;
                }
                else if (iOverallStatus == 4)
                {
                    dlg.m_eOverallStatus = DlgPrerequisites.OverallStatus.Error;
                }
                else
                {
                    dlg.m_eOverallStatus = DlgPrerequisites.OverallStatus.Error;
                }



                //these have no access functions
                string strValue;
                // This runs after Helper_InitTemplateDlgVars, so if that helper also writes
                // m_strHeading, the INIT_OPTION_HEADING2 value set here wins.
                if (dictInitData.TryGetValue(INIT_OPTION_HEADING2, out strValue))
                {
                    dlg.m_strHeading = strValue;
                }
                if (dictInitData.TryGetValue(INIT_OPTION_EXPLANATION, out strValue))
                {
                    dlg.m_strExplanation = strValue;
                }


                //this dlg only gets this param
                dlg.m_strPrereqInfo = strPrereqInfoFixed;
                

                //button style modifications
                if (dictInitData.TryGetValue(INIT_OPTION_BUTTON1_CAPTION, out strValue))
                {
                    // Only the revalidate button's caption can be set from the config; its result
                    // is handled through DialogResult.Retry below.
                    dlg.m_strRevalidateButtonCaption = strValue;
                }


                
                //perform init step
                iRetVal = dlg.InitDialogInstance();
                // A non-zero status returns -1 before the dialog is shown.
                if (iRetVal != 0)
                {
                    strErrorMsg = "Dialog initialization failed: " + dlg.m_strErrorMsg;
                    return -1;
                }

            }
            catch (System.Exception ex)
            {
                strErrorMsg = "Exception occurred when initializing dialog: " + ex.ToString();
                return -1;
            }

            //////////////////////////////////////////////////////////////////////////////////////


            while (true)
            {
                try
                {
                    if (win32Wnd == null)
                    {
                        dlgRetVal = dlg.ShowDialog();
                    }
                    else
                    {
                        dlgRetVal = dlg.ShowDialog(win32Wnd);
                    }
                }
                catch (System.Exception ex)
                {
                    // Showing with and without an owner follows the same at-most-two-attempts loop
                    // as the other methods.
                    if (win32Wnd != null && ex.ToString().Contains("0x80004005"))
                    {
                        //illegal handles operation might happen here but we don't care,
                        //if that happens recreate the dialog with null so its parent will be null
                        win32Wnd = null;
                        continue; // try again in this while loop
                    }

                    strErrorMsg = "Exception occurred when attempting to show dialog: " + ex.ToString();
                    return -1;
                }
                break; //out of while loop
            }


            // The dialog can leave a message in m_strErrorMsg while still closing normally. A
            // non-empty message replaces strErrorMsg, including any duplicate-count message set
            // earlier, but does not change the return code.
            if (!string.IsNullOrEmpty(dlg.m_strErrorMsg))
            {
                strErrorMsg = dlg.m_strErrorMsg;
            }



            //return the proper int value for this dialog CS_NEXT
            iRetVal = INSTALLSHIELD_NEXT;
            if (dlgRetVal == DialogResult.OK)
            {
                iRetVal = INSTALLSHIELD_NEXT;
            }
            if (dlgRetVal == DialogResult.Cancel)
            {
                iRetVal = INSTALLSHIELD_CANCEL;
            }
            if (dlgRetVal == DialogResult.Ignore)
            {
                iRetVal = INSTALLSHIELD_BACK;
            }
            // Retry is checked last and returns 20 instead of an INSTALLSHIELD_* constant. The
            // list box and connection dialogs have no such case and treat Retry as
            // INSTALLSHIELD_NEXT.
            if (dlgRetVal == DialogResult.Retry)    //run the checks again
            {
                iRetVal = 20;
            }


            return iRetVal;
        }







        /// <param name="iOverallStatus"> 1=success, 2=info, 3=warning, 4=error</param>
        public int IUCS_ShowDialogPrerequisites_Old(
            long iParentWnd, string strWndTitle, string strDlgTitle, int iOverallStatus, 
            string strHeader, string strExplanation, string strPrereqInfo, 
            ref string strErrorMsg)
        {
            // Shows the older prerequisites dialog. It takes its window title, header and
            // explanation as separate parameters instead of a config string, so there is no
            // duplicate counting, template setup or caption lookup.
            int iRetVal;

            DialogResult dlgRetVal;


            //////////////////////////////////////////////////////////////////////////////////////


            //replace special chars with ascii values in InstallShield dialog
            string strWndTitleFixed = Helper_FixInstallShieldString(strWndTitle);
            // The converted strDlgTitle is stored below in m_strDlgInstanceID.
            string strDlgTitleFixed = Helper_FixInstallShieldString(strDlgTitle);
            string strHeaderFixed = Helper_FixInstallShieldString(strHeader);
            string strExplanationFixed = Helper_FixInstallShieldString(strExplanation);
            string strPrereqInfoFixed = Helper_FixInstallShieldString(strPrereqInfo);


            //create the dialog
            DlgPrereq_Old dlg = null;

            try
            {
                dlg = new DlgPrereq_Old();
                if (dlg == null)
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";
                    return -1;
                }
            }
            catch (System.Exception ex)
            {
                strErrorMsg = "Exception occurred when creating dialog object: " + ex.ToString();
                // Only construction is guarded in this method; the setup below has no try block of
                // its own.
                return -1;
            }


            //create a windows forms window for the installshield handle for the parent window
            Win32Window win32Wnd = null;

            if (iParentWnd > 0)
            {
                try
                {
                    win32Wnd = new Win32Window((IntPtr)iParentWnd);
                }
                catch
                {
                    //doesn't really matter if this fails
                    win32Wnd = null;
                }
            }

            //set up / initialize the dialog now
            dlg.m_strWindowTitle = strWndTitleFixed;
            // The window title and instance ID are set directly from the parameters, before the
            // status and texts.
            dlg.m_strDlgInstanceID = strDlgTitleFixed;

            // Status is passed as lowercase text rather than an enum. 1 to 4 map to "success",
            // "info", "warning" and "error", and any other value also gives "error".
            if (iOverallStatus == 1)
            {
                dlg.m_strOverallStatus = "success";
            }
            else if (iOverallStatus == 2)
            {
                dlg.m_strOverallStatus = "info";
            }
            else if (iOverallStatus == 3)
            {
                dlg.m_strOverallStatus = "warning";
            }
            else if (iOverallStatus == 4)
            {
                dlg.m_strOverallStatus = "error";
            }
            else
            {
                dlg.m_strOverallStatus = "error";
            }

            dlg.m_strHeader = strHeaderFixed;
            dlg.m_strExplanation = strExplanationFixed;
            // The header, explanation and report text are all converted strings taken straight
            // from the parameters.
            dlg.m_strPrereqInfo = strPrereqInfoFixed;



            // Setup and InitDialogInstance are not inside a try block here, so an exception from
            // them propagates to the caller instead of becoming -1. A non-zero status returns -1
            // with the dialog's message alone, without the prefix the newer methods add.
            iRetVal = dlg.InitDialogInstance();
            if (iRetVal != 0)
            {
                strErrorMsg = dlg.m_strErrorMsg;
                return -1;
            }

            //////////////////////////////////////////////////////////////////////////////////////


            while (true)
            {
                try
                {
                    if (win32Wnd == null)
                    {
                        dlgRetVal = dlg.ShowDialog();
                    }
                    else
                    {
                        dlgRetVal = dlg.ShowDialog(win32Wnd);
                    }
                }
                catch (System.Exception ex)
                {
                    // The show/retry handling is identical to the newer prerequisites method.
                    if (win32Wnd != null && ex.ToString().Contains("0x80004005"))
                    {
                        //illegal handles operation might happen here but we don't care,
                        //if that happens recreate the dialog with null so its parent will be null
                        win32Wnd = null;
                        continue; // try again in this while loop
                    }

                    strErrorMsg = "Exception occurred when attempting to show dialog: " + ex.ToString();
                    return -1;
                }
                break; //out of while loop
            }


            // As in the newer version, a non-empty dialog message is passed back without changing
            // the return code.
            if (!string.IsNullOrEmpty(dlg.m_strErrorMsg))
            {
                strErrorMsg = dlg.m_strErrorMsg;
            }



            //return the proper int value for this dialog CS_NEXT
            iRetVal = INSTALLSHIELD_NEXT;
            if (dlgRetVal == DialogResult.OK)
            {
                iRetVal = INSTALLSHIELD_NEXT;
            }
            if (dlgRetVal == DialogResult.Cancel)
            {
                iRetVal = INSTALLSHIELD_CANCEL;
            }
            if (dlgRetVal == DialogResult.Ignore)
            {
                iRetVal = INSTALLSHIELD_BACK;
            }
            // Retry again maps to 20, so callers can treat both prerequisites methods alike.
            if (dlgRetVal == DialogResult.Retry)    //run the checks again
            {
                iRetVal = 20;
            }


            return iRetVal;
        }
    }
}
