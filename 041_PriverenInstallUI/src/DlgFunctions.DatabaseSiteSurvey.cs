/*
 * Shows one modal Windows Forms dialog per public method and passes the entered values back to the
 * calling installer through ref parameters. Every method runs the same steps: it runs its input
 * strings through a string fix-up helper, creates the dialog, and wraps the parent handle as an
 * owner window when it can. It then parses the config string into a key/value dictionary, copies
 * known keys and input values into dialog fields, and calls InitDialogInstance. After that it
 * shows the dialog, retrying once without the owner on one specific failure, copies results back
 * and turns the DialogResult into a navigation code. Setup and display failures return -1 with the
 * reason in strErrorMsg.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using Priveren.InstallUI;

namespace Priveren.InstallUI
{
    public partial class DlgFunctions
    {
        /// <summary>
        /// Shows the database settings dialog. The six ref strings carry the database name, folder,
        /// admin user and password, and user and password in both directions. Returns -1 on
        /// failure, otherwise a navigation code taken from how the dialog closed.
        /// </summary>
        public int IUCS_ShowDialogMySQL(long iParentWnd,
                                        string strConfig,
                                        ref string strDBName,
                                        ref string strDBFolder, 
                                        ref string strDBAdmin,
                                        ref string strDBAdminPass,
                                        ref string strDBUser,
                                        ref string strDBUserPass,
                                        ref string strErrorMsg)
        {
            // iRet holds two different things: first the InitDialogInstance status, where 0 means
            // success, and later the navigation code handed back to the caller.
            int iRet;
            // Starts at zero and is filled through ref by Helper_ProcessDlgInitData, so after that
            // call it counts only the duplicates found in this config string.
            int iDups = 0;
            DialogResult res;

            // Copy passed changeable strings into local vars for FixInstallShieldString processing
            string strInitString = Helper_FixInstallShieldString(strConfig);
            // Only the normalized local copies go to the dialog. The ref parameters themselves are
            // not assigned until the dialog has closed, so every early -1 return leaves the
            // caller's values exactly as they were passed in.
            string strInDBName = Helper_FixInstallShieldString(strDBName);
            string strInDBFolder = Helper_FixInstallShieldString(strDBFolder);
            string strInDBAdmin = Helper_FixInstallShieldString(strDBAdmin);
            string strInDBAdminPass = Helper_FixInstallShieldString(strDBAdminPass);
            string strInDBUser = Helper_FixInstallShieldString(strDBUser);
            string strInDBUserPass = Helper_FixInstallShieldString(strDBUserPass);

            // Create an instance of the dialog object
            DlgMySQL dlg = null;
            // If construction throws, the method returns before any owner window or config work is
            // done, and the full exception text, stack included, goes into strErrorMsg.
            try
            {
                dlg = new DlgMySQL();
                if (dlg == null)
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";
                    return (int)-1;
                }
            }
            catch (Exception e)
            {
                strErrorMsg = "Exception occurred when creating dialog object: " + e.ToString();
                return (int)-1;
            }

            // Create an instance of the IWin32Window object for parent form
            Win32Window iw = null;
            // Only a positive handle value gets an owner wrapper, so 0 or a negative value shows
            // the dialog with no owner. If building the wrapper throws, iw stays null and the
            // dialog is still shown, just unowned.
            if (iParentWnd > 0)
            {
                try
                {
                    iw = new Win32Window(new IntPtr(iParentWnd));
                }
                catch
                {
                    iw = null;
                }
            }

            // Prepare Dialog "init" string data so we can initialize dialog instance
            try
            {
                string strOption;
                // Parses the normalized config into keys and values and reports duplicate keys
                // through iDups instead of failing.
                Dictionary<string, string> dicInitData = Helper_ProcessDlgInitData(strInitString, ref iDups);

                // Duplicates do not stop the method. The message is written now and is overwritten
                // if a later step fails. If everything succeeds, the caller gets this message
                // along with a normal navigation code. If there are no duplicates and no failure,
                // strErrorMsg keeps whatever the caller passed in.
                if (iDups > 0)
                {
                    strErrorMsg = iDups.ToString() + " duplicate config value(s).";
                }

                // The shared template settings are applied before the dialog-specific keys below,
                // so those later assignments work on a dialog that already has its common fields
                // set.
                Helper_InitTemplateDlgVars(dlg, dicInitData);

                // Each option is assigned only when its key is present. A missing key leaves the
                // dialog's own default in place.
                if (dicInitData.TryGetValue(INIT_OPTION_EXPLANATION, out strOption))
                {
                    dlg.m_strExplanation = strOption;
                }
                if (dicInitData.TryGetValue(INIT_OPTION_HIDE_TEXTBOX1, out strOption))
                {
                    // The comparison ignores case, so "True", "true" and "TRUE" all hide the first
                    // box. Values such as "1", "yes" or "False" leave the field alone, and no path
                    // here sets it to false.
                    if (String.Compare(strOption, "True", true) == 0)
                    {
                        dlg.m_bHideEdit1 = true;
                    }
                }
                if (dicInitData.TryGetValue(INIT_OPTION_TEXTBOX1_CAPTION, out strOption))
                {
                    dlg.m_strDBNameCaption = strOption;
                }
                if (dicInitData.TryGetValue(INIT_OPTION_TEXTBOX2_CAPTION, out strOption))
                {
                    dlg.m_strDBFolderCaption = strOption;
                }
                if (dicInitData.TryGetValue(INIT_OPTION_BUTTON1_CAPTION, out strOption))
                {
                    dlg.m_strDBFolderButtonCaption = strOption;
                }
                if (dicInitData.TryGetValue(INIT_OPTION_STATIC_TEXT1, out strOption))
                {
                    dlg.m_strMYSQLSectionCaption = strOption;
                }
                if (dicInitData.TryGetValue(INIT_OPTION_TEXTBOX3_CAPTION, out strOption))
                {
                    dlg.m_strMYSQLAdminCaption = strOption;
                }
                if (dicInitData.TryGetValue(INIT_OPTION_TEXTBOX4_CAPTION, out strOption))
                {
                    dlg.m_strMYSQLUserCaption = strOption;
                }

                // Now set local in/out vars into the dialog
                dlg.m_strDBName = strInDBName;
                // The input values are set after the captions and before InitDialogInstance, so
                // the dialog's own initialization sees both the captions and the values.
                dlg.m_strDBFolder = strInDBFolder;
                dlg.m_strMYSQLAdminUser = strInDBAdmin;
                dlg.m_strMYSQLAdminPass = strInDBAdminPass;
                dlg.m_strMYSQLUser = strInDBUser;
                dlg.m_strMYSQLPass = strInDBUserPass;

                // Now let dialog perform its own initialization
                iRet = dlg.InitDialogInstance();

                // A nonzero status means the dialog rejected its setup. The dialog's own
                // m_strErrorMsg is passed on with a prefix and nothing is shown.
                if (iRet != 0)
                {
                    strErrorMsg = "Dialog initialization failed: " + dlg.m_strErrorMsg;
                    return (int)-1;
                }
            }
            catch (Exception e)
            {
                // This catch covers config parsing, the option copies and InitDialogInstance, so
                // an exception in any of them becomes a -1 return with the exception text.
                strErrorMsg = "Exception occurred when initializing dialog: " + e.ToString();
                return (int)-1;
            }

            // Try to display dialog. First attempt handles exceptions in the case when
            // an IWin32Window object is passed in but no window handle is associated with it
            // (which sometimes happens for some reason).
            while (true)
            {
                // The loop runs at most twice. If the first attempt has an owner and throws an
                // exception whose text contains the checked code, the owner is dropped and the
                // dialog is shown again without one. Any other exception, or any exception on the
                // unowned attempt, ends the method with -1.
                try
                {
                    if (iw == null)
                    {
                        res = dlg.ShowDialog();
                    }
                    else
                    {
                        res = dlg.ShowDialog(iw);
                    }
                }
                catch (Exception e)
                {
                    // The test searches the whole ToString output, which includes the message, any
                    // inner exceptions and the stack. It also requires iw to be non-null, so after
                    // one retry it can never match again, and this is what bounds the loop.
                    if (iw != null && e.ToString().Contains("0x80004005"))
                    {
                        // Clear handle and re-display dialog
                        iw = null;
                        continue;
                    }

                    // Exception on second attempt to display dialog. Fail.
                    strErrorMsg = "Exception occurred when attempting to show dialog: " + e.ToString();
                    return (int)-1;
                }

                // Everything went well - break out of "while (true)"
                break;
            }

            // Return output strings to caller
            strDBName = dlg.m_strDBName;
            // The values are copied back whenever the dialog closes normally, whether by OK or by
            // Cancel. A Back result therefore still returns whatever the user had typed.
            strDBFolder = dlg.m_strDBFolder;
            strDBAdmin = dlg.m_strMYSQLAdminUser;
            strDBAdminPass = dlg.m_strMYSQLAdminPass;
            strDBUser = dlg.m_strMYSQLUser;
            strDBUserPass = dlg.m_strMYSQLPass;

            // NEXT is preset so that any result other than Cancel or Ignore, such as OK, Abort or
            // Yes, counts as Next. Cancel gives the enum's back code, and Ignore gives the
            // separate INSTALLSHIELD_BACK constant.
            iRet = (int)IUCS_DIALOG_RET_VALUES.IUCS_DIALOG_NEXT;
            if (res == DialogResult.OK)
            {
                iRet = (int)IUCS_DIALOG_RET_VALUES.IUCS_DIALOG_NEXT;
            }
            if (res == DialogResult.Cancel)
            {
                iRet = (int)IUCS_DIALOG_RET_VALUES.IUCS_DIALOG_BACK;
            }
            if (res == DialogResult.Ignore)
            {
                iRet = INSTALLSHIELD_BACK;
            }

            // Return results back to installshield
            return iRet;
        }

        /// <summary>
        /// Shows a summary dialog that has an extra button. It takes only config text and passes no
        /// data back besides strErrorMsg, so the caller learns only the navigation code or -1.
        /// </summary>
        public int IUCS_ShowDialogSummaryWithButton(long iParentWnd,
                                                        string strConfig,
                                                        ref string strErrorMsg)
        {
            int iRet;
            int iDups = 0;
            DialogResult res;

            // The config string is the only input, so it is the only value run through the fix-up
            // helper.
            string strInitString = Helper_FixInstallShieldString(strConfig);

            // Create an instance of the dialog object
            DlgSummaryWithButton dlg = null;
            try
            {
                dlg = new DlgSummaryWithButton();
                if (dlg == null)
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";
                    return (int)-1;
                }
            }
            catch (Exception e)
            {
                strErrorMsg = "Exception occurred when creating dialog object: " + e.ToString();
                return (int)-1;
            }

            // Create an instance of the IWin32Window object for parent form
            Win32Window iw = null;
            // Same owner handling as the other methods: a positive handle gets a wrapper, anything
            // else, or a failed wrapper, means an unowned dialog.
            if (iParentWnd > 0)
            {
                try
                {
                    iw = new Win32Window(new IntPtr(iParentWnd));
                }
                catch
                {
                    iw = null;
                }
            }

            // Prepare Dialog "init" string data so we can initialize dialog instance
            try
            {
                string strOption;
                Dictionary<string, string> dicInitData = Helper_ProcessDlgInitData(strInitString, ref iDups);

                // A duplicate-key message is kept but is not an error. The method carries on and,
                // if nothing later fails, returns a normal code with this text in strErrorMsg.
                if (iDups > 0)
                {
                    strErrorMsg = iDups.ToString() + " duplicate config value(s).";
                }

                Helper_InitTemplateDlgVars(dlg, dicInitData);

                if (dicInitData.TryGetValue(INIT_OPTION_EXPLANATION, out strOption))
                {
                    dlg.m_strExplanation = strOption;
                }
                // This dialog has a second explanation line, filled from its own key. When the key
                // is absent, the dialog's default stays.
                if (dicInitData.TryGetValue(INIT_OPTION_EXPLANATION2, out strOption))
                {
                    dlg.m_strExplanation2 = strOption;
                }
                // The generic first-button caption key is used for the save-as button caption.
                if (dicInitData.TryGetValue(INIT_OPTION_BUTTON1_CAPTION, out strOption))
                {
                    dlg.m_strSaveAsButtonCaption = strOption;
                }
                // The first static text key supplies the summary body, so the whole summary
                // arrives already built inside the config string.
                if (dicInitData.TryGetValue(INIT_OPTION_STATIC_TEXT1, out strOption))
                {
                    dlg.m_strSummary = strOption;
                }

                // Let dialog perform its own initialization
                iRet = dlg.InitDialogInstance();

                // A failed InitDialogInstance stops the method before the dialog is shown and
                // passes on the dialog's own error message.
                if (iRet != 0)
                {
                    strErrorMsg = "Dialog initialization failed: " + dlg.m_strErrorMsg;
                    return (int)-1;
                }
            }
            catch (Exception e)
            {
                strErrorMsg = "Exception occurred when initializing dialog: " + e.ToString();
                return (int)-1;
            }

            // Try to display dialog. First attempt handles exceptions in the case when
            // an IWin32Window object is passed in but no window handle is associated with it
            // (which sometimes happens for some reason).
            while (true)
            {
                try
                {
                    if (iw == null)
                    {
                        res = dlg.ShowDialog();
                    }
                    else
                    {
                        res = dlg.ShowDialog(iw);
                    }
                }
                catch (Exception e)
                {
                    // Only an owned first attempt whose exception text contains the checked code
                    // gets a retry without an owner. Every other exception returns -1 at once.
                    if (iw != null && e.ToString().Contains("0x80004005"))
                    {
                        // Clear handle and re-display dialog
                        iw = null;
                        continue;
                    }

                    // Exception on second attempt to display dialog. Fail.
                    strErrorMsg = "Exception occurred when attempting to show dialog: " + e.ToString();
                    return (int)-1;
                }

                // Everything went well - break out of "while (true)"
                break;
            }

            // No fields are copied back. Only the close result matters: Cancel gives back, Ignore
            // gives INSTALLSHIELD_BACK, and anything else gives next.
            iRet = (int)IUCS_DIALOG_RET_VALUES.IUCS_DIALOG_NEXT;
            if (res == DialogResult.OK)
            {
                iRet = (int)IUCS_DIALOG_RET_VALUES.IUCS_DIALOG_NEXT;
            }
            if (res == DialogResult.Cancel)
            {
                iRet = (int)IUCS_DIALOG_RET_VALUES.IUCS_DIALOG_BACK;
            }
            if (res == DialogResult.Ignore)
            {
                iRet = INSTALLSHIELD_BACK;
            }

            // Return results back to installshield
            return iRet;
        }

        /// <summary>
        /// Shows the product selection dialog. The raw product data string goes in, and the
        /// dialog's m_strReturnData goes out through strReturnData once the dialog closes without
        /// an exception.
        /// </summary>
        public int IUCS_ShowDialogProductSelection3(long iParentWnd,
                                                        string strConfig,
                                                        string strProductData,
                                                        ref string strReturnData,
                                                        ref string strErrorMsg)
        {
            int iRet;
            int iDups = 0;
            DialogResult res = DialogResult.Ignore;

            // Copy passed changeable strings into local vars for FixInstallShieldString processing
            string strInitString = Helper_FixInstallShieldString(strConfig);
            // The product data is normalized here and then passed on unparsed. Reading its format
            // is left entirely to the dialog.
            string strInProductsInfo = Helper_FixInstallShieldString(strProductData);

            // Create an instance of the dialog object
            DlgSelectProducts3 dlg = null;
            try
            {
                dlg = new DlgSelectProducts3();
                if (dlg == null)
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";
                    return (int)-1;
                }
            }
            catch (Exception e)
            {
                strErrorMsg = "Exception occurred when creating dialog object: " + e.ToString();
                return (int)-1;
            }

            // Create an instance of the IWin32Window object for parent form
            Win32Window iw = null;
            if (iParentWnd > 0)
            {
                try
                {
                    // Same owner wrapping as elsewhere. A bad handle never fails the method; it
                    // only leaves the dialog unowned.
                    iw = new Win32Window(new IntPtr(iParentWnd));
                }
                catch
                {
                    iw = null;
                }
            }

            // Prepare Dialog "init" string data so we can initialize dialog instance
            try
            {
                string strOption;
                Dictionary<string, string> dicInitData = Helper_ProcessDlgInitData(strInitString, ref iDups);

                if (iDups > 0)
                {
                    // Duplicate keys give a warning message but initialization continues.
                    strErrorMsg = iDups.ToString() + " duplicate config value(s).";
                }

                Helper_InitTemplateDlgVars(dlg, dicInitData);

                // The product data is set right after the template variables and before the option
                // keys, so it is in place when InitDialogInstance runs.
                dlg.m_strProductsInfo = strInProductsInfo;

                if (dicInitData.TryGetValue(INIT_OPTION_EXPLANATION, out strOption))
                {
                    dlg.m_strExplanation = strOption;
                }
                if (dicInitData.TryGetValue(INIT_OPTION_EXPLANATION2, out strOption))
                {
                    dlg.m_strExplanation2 = strOption;
                }
                if (dicInitData.TryGetValue(INIT_OPTION_OPTIONSSTR, out strOption))
                {
                    // This is a substring match on the whole options string, so other settings may
                    // sit beside it. For example, "X=1;SelectionType=2" selects Type2. The Type1
                    // test runs first, so a value containing "SelectionType=12" also matches
                    // Type1. If neither text is found, the dialog keeps its default selection
                    // type.
                    if (strOption.Contains(@"SelectionType=1"))
                    {
                        dlg.TreeSelectionType = DlgSelectProducts3.SelectionType.Type1;
                    }
                    else if (strOption.Contains(@"SelectionType=2"))
                    {
                        dlg.TreeSelectionType = DlgSelectProducts3.SelectionType.Type2;
                    }
                }

                // Let dialog perform its own initialization
                iRet = dlg.InitDialogInstance();

                // A nonzero status returns -1 before the dialog is shown, and strReturnData is
                // left as the caller passed it.
                if (iRet != 0)
                {
                    strErrorMsg = "Dialog initialization failed: " + dlg.m_strErrorMsg;
                    return (int)-1;
                }
            }
            catch (Exception e)
            {
                strErrorMsg = "Exception occurred when initializing dialog: " + e.ToString();
                return (int)-1;
            }

            // Try to display dialog. First attempt handles exceptions in the case when
            // an IWin32Window object is passed in but no window handle is associated with it
            // (which sometimes happens for some reason).
            while (true)
            {
                try
                {
                    if (iw == null)
                    {
                        res = dlg.ShowDialog();
                    }
                    else
                    {
                        res = dlg.ShowDialog(iw);
                    }
                }
                catch (Exception e)
                {
                    // The condition can only be true while an owner is still set, so one retry
                    // without the owner is the most that can happen.
                    if (iw != null && e.ToString().Contains("0x80004005"))
                    {
                        // Clear handle and re-display dialog
                        iw = null;
                        continue;
                    }

                    // Exception on second attempt to display dialog. Fail.
                    strErrorMsg = "Exception occurred when attempting to show dialog: " + e.ToString();
                    return (int)-1;
                }

                // Everything went well - break out of "while (true)"
                break;
            }

            // Return output strings to caller
            strReturnData = dlg.m_strReturnData;

            // strReturnData has already been set from the dialog on the line above, for any close
            // result. Here only the close result is turned into a navigation code.
            iRet = (int)IUCS_DIALOG_RET_VALUES.IUCS_DIALOG_NEXT;
            if (res == DialogResult.OK)
            {
                iRet = (int)IUCS_DIALOG_RET_VALUES.IUCS_DIALOG_NEXT;
            }
            if (res == DialogResult.Cancel)
            {
                iRet = (int)IUCS_DIALOG_RET_VALUES.IUCS_DIALOG_BACK;
            }
            if (res == DialogResult.Ignore)
            {
                iRet = INSTALLSHIELD_BACK;
            }

            // Return results back to installshield
            return iRet;
        }

        /// <summary>
        /// Shows the site identity dialog with six text values and three checkboxes. Each checkbox
        /// state travels as a long: 1 means checked on the way in, and on the way out the code is 1
        /// for checked and 2 for unchecked.
        /// </summary>
        public int IUCS_ShowDialogSiteIdentity(long iParentWnd,
                                        string strConfig,
                                        ref string strEdit1,
                                        ref string strEdit2,
                                        ref string strEdit3,
                                        ref string strEdit4,
                                        ref string strEdit5,
                                        ref string strEdit6,
                                        ref long lCheck1,
                                        ref long lCheck2,
                                        ref long lCheck3,
                                        ref string strErrorMsg)
        {
            int iRet;
            int iDups = 0;
            DialogResult res;

            // Copy passed changeable strings into local vars for FixInstallShieldString processing
            string strInitString = Helper_FixInstallShieldString(strConfig);
            // All six edit values are normalized up front, and the ref parameters are not touched
            // until the dialog closes.
            string strInEdit1 = Helper_FixInstallShieldString(strEdit1);
            string strInEdit2 = Helper_FixInstallShieldString(strEdit2);
            string strInEdit3 = Helper_FixInstallShieldString(strEdit3);
            string strInEdit4 = Helper_FixInstallShieldString(strEdit4);
            string strInEdit5 = Helper_FixInstallShieldString(strEdit5);
            string strInEdit6 = Helper_FixInstallShieldString(strEdit6);

            // Create an instance of the dialog object
            DlgSiteIdentity dlg = null;
            try
            {
                dlg = new DlgSiteIdentity();
                if (dlg == null)
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";
                    return (int)-1;
                }
            }
            catch (Exception e)
            {
                strErrorMsg = "Exception occurred when creating dialog object: " + e.ToString();
                return (int)-1;
            }

            // Create an instance of the IWin32Window object for parent form
            Win32Window iw = null;
            if (iParentWnd > 0)
            {
                try
                {
                    // If wrapping the parent handle throws, the method does not fail. The dialog
                    // is simply shown without an owner.
                    iw = new Win32Window(new IntPtr(iParentWnd));
                }
                catch
                {
                    iw = null;
                }
            }

            // Prepare Dialog "init" string data so we can initialize dialog instance
            try
            {
                string strOption;
                Dictionary<string, string> dicInitData = Helper_ProcessDlgInitData(strInitString, ref iDups);

                if (iDups > 0)
                {
                    // The duplicate warning is kept unless a later step fails and replaces it.
                    strErrorMsg = iDups.ToString() + " duplicate config value(s).";
                }

                Helper_InitTemplateDlgVars(dlg, dicInitData);

                if (dicInitData.TryGetValue(INIT_OPTION_EXPLANATION, out strOption))
                {
                    dlg.m_strExplanation = strOption;
                }
                // The HEADING2 and HEADING3 keys feed the dialog's m_strHeading1 and
                // m_strHeading2, so the key numbers run one higher than the field numbers.
                if (dicInitData.TryGetValue(INIT_OPTION_HEADING2, out strOption))
                {
                    dlg.m_strHeading1 = strOption;
                }
                if (dicInitData.TryGetValue(INIT_OPTION_HEADING3, out strOption))
                {
                    dlg.m_strHeading2 = strOption;
                }
                if (dicInitData.TryGetValue(INIT_OPTION_CHECKBOX1_CAPTION, out strOption))
                {
                    dlg.m_strCheckbox1Caption = strOption;
                }
                // Only an input of exactly 1 checks the box. 0, 2 or any other value leaves it
                // unchecked.
                if (lCheck1 == 1)
                {
                    dlg.m_bCheckbox1 = true;
                }
                else
                {
                    dlg.m_bCheckbox1 = false;
                }
                if (dicInitData.TryGetValue(INIT_OPTION_CHECKBOX2_CAPTION, out strOption))
                {
                    dlg.m_strCheckbox2Caption = strOption;
                }
                if (lCheck2 == 1)
                {
                    dlg.m_bCheckbox2 = true;
                }
                else
                {
                    dlg.m_bCheckbox2 = false;
                }
                if (dicInitData.TryGetValue(INIT_OPTION_CHECKBOX3_CAPTION, out strOption))
                {
                    dlg.m_strCheckbox3Caption = strOption;
                }
                if (lCheck3 == 1)
                {
                    dlg.m_bCheckbox3 = true;
                }
                else
                {
                    dlg.m_bCheckbox3 = false;
                }
                if (dicInitData.TryGetValue(INIT_OPTION_TEXTBOX1_CAPTION, out strOption))
                {
                    dlg.m_strTextbox1Caption = strOption;
                }
                if (dicInitData.TryGetValue(INIT_OPTION_TEXTBOX2_CAPTION, out strOption))
                {
                    dlg.m_strTextbox2Caption = strOption;
                }
                if (dicInitData.TryGetValue(INIT_OPTION_TEXTBOX3_CAPTION, out strOption))
                {
                    dlg.m_strTextbox3Caption = strOption;
                }
                if (dicInitData.TryGetValue(INIT_OPTION_TEXTBOX4_CAPTION, out strOption))
                {
                    dlg.m_strTextbox4Caption = strOption;
                }
                if (dicInitData.TryGetValue(INIT_OPTION_TEXTBOX5_CAPTION, out strOption))
                {
                    dlg.m_strTextbox5Caption = strOption;
                }
                if (dicInitData.TryGetValue(INIT_OPTION_TEXTBOX6_CAPTION, out strOption))
                {
                    dlg.m_strTextbox6Caption = strOption;
                }
                // Maximum lengths are passed on as raw strings. Any conversion to numbers, and any
                // handling of non-numeric text, happens inside the dialog.
                if (dicInitData.TryGetValue(INIT_OPTION_TEXTBOX1_MAX_LENGTH, out strOption))
                {
                    dlg.m_strTextbox1MaxLength = strOption;
                }
                if (dicInitData.TryGetValue(INIT_OPTION_TEXTBOX2_MAX_LENGTH, out strOption))
                {
                    dlg.m_strTextbox2MaxLength = strOption;
                }
                if (dicInitData.TryGetValue(INIT_OPTION_TEXTBOX3_MAX_LENGTH, out strOption))
                {
                    dlg.m_strTextbox3MaxLength = strOption;
                }
                if (dicInitData.TryGetValue(INIT_OPTION_TEXTBOX4_MAX_LENGTH, out strOption))
                {
                    dlg.m_strTextbox4MaxLength = strOption;
                }
                if (dicInitData.TryGetValue(INIT_OPTION_TEXTBOX5_MAX_LENGTH, out strOption))
                {
                    dlg.m_strTextbox5MaxLength = strOption;
                }
                if (dicInitData.TryGetValue(INIT_OPTION_TEXTBOX6_MAX_LENGTH, out strOption))
                {
                    dlg.m_strTextbox6MaxLength = strOption;
                }

                // Now set local in/out vars into the dialog
                dlg.m_strEdit1 = strInEdit1;
                dlg.m_strEdit2 = strInEdit2;
                dlg.m_strEdit3 = strInEdit3;
                dlg.m_strEdit4 = strInEdit4;
                dlg.m_strEdit5 = strInEdit5;
                dlg.m_strEdit6 = strInEdit6;
                if (lCheck1 == 1)
                {
                    dlg.m_bCheckbox1 = true;
                }
                else
                {
                    dlg.m_bCheckbox1 = false;
                }
                if (lCheck2 == 1)
                {
                    dlg.m_bCheckbox2 = true;
                }
                else
                {
                    dlg.m_bCheckbox2 = false;
                }
                if (lCheck3 == 1)
                {
                    dlg.m_bCheckbox3 = true;
                }
                else
                {
                    dlg.m_bCheckbox3 = false;
                }

                // Let dialog perform its own initialization
                iRet = dlg.InitDialogInstance();

                // On failure the dialog's own message is returned and none of the ref values
                // change.
                if (iRet != 0)
                {
                    strErrorMsg = "Dialog initialization failed: " + dlg.m_strErrorMsg;
                    return (int)-1;
                }
            }
            catch (Exception e)
            {
                strErrorMsg = "Exception occurred when initializing dialog: " + e.ToString();
                return (int)-1;
            }

            // Try to display dialog. First attempt handles exceptions in the case when
            // an IWin32Window object is passed in but no window handle is associated with it
            // (which sometimes happens for some reason).
            while (true)
            {
                try
                {
                    if (iw == null)
                    {
                        res = dlg.ShowDialog();
                    }
                    else
                    {
                        res = dlg.ShowDialog(iw);
                    }
                }
                catch (Exception e)
                {
                    // A retry happens only for an owned attempt whose exception text holds the
                    // checked code, so the second pass, which has no owner, always fails with -1
                    // if it throws.
                    if (iw != null && e.ToString().Contains("0x80004005"))
                    {
                        // Clear handle and re-display dialog
                        iw = null;
                        continue;
                    }

                    // Exception on second attempt to display dialog. Fail.
                    strErrorMsg = "Exception occurred when attempting to show dialog: " + e.ToString();
                    return (int)-1;
                }

                // Everything went well - break out of "while (true)"
                break;
            }

            // Return output strings to caller
            strEdit1 = dlg.m_strEdit1;
            // The text values are copied back after any normal close, including Cancel.
            strEdit2 = dlg.m_strEdit2;
            strEdit3 = dlg.m_strEdit3;
            strEdit4 = dlg.m_strEdit4;
            strEdit5 = dlg.m_strEdit5;
            strEdit6 = dlg.m_strEdit6;
            // The output uses 1 for checked and 2 for unchecked, not 0. For example, a caller that
            // passes 0 for a box the user never touches gets 2 back, so callers should test for 1,
            // not for nonzero.
            if (dlg.m_bCheckbox1)
            {
                lCheck1 = 1;
            }
            else
            {
                lCheck1 = 2;
            }
            if (dlg.m_bCheckbox2)
            {
                lCheck2 = 1;
            }
            else
            {
                lCheck2 = 2;
            }
            if (dlg.m_bCheckbox3)
            {
                lCheck3 = 1;
            }
            else
            {
                lCheck3 = 2;
            }

            // NEXT is the default, so only Cancel and Ignore change the code, to the enum's back
            // value and INSTALLSHIELD_BACK respectively.
            iRet = (int)IUCS_DIALOG_RET_VALUES.IUCS_DIALOG_NEXT;
            if (res == DialogResult.OK)
            {
                iRet = (int)IUCS_DIALOG_RET_VALUES.IUCS_DIALOG_NEXT;
            }
            if (res == DialogResult.Cancel)
            {
                iRet = (int)IUCS_DIALOG_RET_VALUES.IUCS_DIALOG_BACK;
            }
            if (res == DialogResult.Ignore)
            {
                iRet = INSTALLSHIELD_BACK;
            }

            // Return results back to installshield
            return iRet;
        }

        /// <summary>
        /// Shows a user name and password dialog with one checkbox whose state is carried in
        /// lWinAuth. The input value 1 checks the box, and the output is 1 for checked and 2 for
        /// unchecked.
        /// </summary>
        public int IUCS_ShowDialogUserPasswordCheckbox(long iParentWnd,
                string strConfig,
                ref string strUser,
                ref string strPassword,
                ref long lWinAuth,
                ref string strErrorMsg)
        {
            int iRet;
            int iDups = 0;
            DialogResult res;

            // Copy passed changeable strings into local vars for FixInstallShieldString processing
            string strInitString = Helper_FixInstallShieldString(strConfig);
            // The user name and password are normalized copies. The ref values are written only
            // after the dialog closes without an exception.
            string strInUser = Helper_FixInstallShieldString(strUser);
            string strInPassword = Helper_FixInstallShieldString(strPassword);

            // Create an instance of the dialog object
            DlgUserPasswordCheckbox dlg = null;

            try
            {
                dlg = new DlgUserPasswordCheckbox();
                if (dlg == null)
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";
                    return (int)-1;
                }
            }
            catch (Exception e)
            {
                strErrorMsg = "Exception occurred when creating dialog object: " + e.ToString();
                return (int)-1;
            }

            // Create an instance of the IWin32Window object for parent form
            Win32Window iw = null;
            if (iParentWnd > 0)
            {
                try
                {
                    iw = new Win32Window(new IntPtr(iParentWnd));
                }
                catch
                {
                    iw = null;
                }
            }

            // Prepare Dialog "init" string data so we can initialize dialog instance
            try
            {
                string strOption;
                Dictionary<string, string> dicInitData = Helper_ProcessDlgInitData(strInitString, ref iDups);

                // The duplicate-key message does not stop the method and survives to the caller if
                // nothing later fails.
                if (iDups > 0)
                {
                    strErrorMsg = iDups.ToString() + " duplicate config value(s).";
                }

                Helper_InitTemplateDlgVars(dlg, dicInitData);

                if (dicInitData.TryGetValue(INIT_OPTION_EXPLANATION, out strOption))
                {
                    dlg.m_strExplanation = strOption;
                }
                if (dicInitData.TryGetValue(INIT_OPTION_CHECKBOX1_CAPTION, out strOption))
                {
                    dlg.m_strCheckboxCaption = strOption;
                }
                // Only exactly 1 checks the box. 0, 2 or any other value leaves it unchecked.
                if (lWinAuth == 1)
                {
                    dlg.m_bUseWinAuth = true;
                }
                else
                {
                    dlg.m_bUseWinAuth = false;
                }
                if (dicInitData.TryGetValue(INIT_OPTION_TEXTBOX1_CAPTION, out strOption))
                {
                    dlg.m_strTextbox1Caption = strOption;
                }
                if (dicInitData.TryGetValue(INIT_OPTION_TEXTBOX2_CAPTION, out strOption))
                {
                    dlg.m_strTextbox2Caption = strOption;
                }

                // Now set local in/out vars into the dialog
                dlg.m_strUser = strInUser;
                // The credentials are set before the read-only flag and before InitDialogInstance,
                // so the dialog starts with the caller's values already in its fields.
                dlg.m_strPassword = strInPassword;
                if (dicInitData.TryGetValue(INIT_OPTION_TEXTBOX1_READONLY, out strOption))
                {
                    // The first box is made read-only only when the value is "True", in any letter
                    // case. Any other value leaves the dialog's default.
                    if (String.Compare(strOption, "True", true) == 0)
                    {
                        dlg.m_bTextbox1ReadOnly = true;
                    }
                }

                // Let dialog perform its own initialization
                iRet = dlg.InitDialogInstance();

                if (iRet != 0)
                {
                    strErrorMsg = "Dialog initialization failed: " + dlg.m_strErrorMsg;
                    return (int)-1;
                }
            }
            catch (Exception e)
            {
                strErrorMsg = "Exception occurred when initializing dialog: " + e.ToString();
                return (int)-1;
            }

            // Try to display dialog. First attempt handles exceptions in the case when
            // an IWin32Window object is passed in but no window handle is associated with it
            // (which sometimes happens for some reason).
            while (true)
            {
                try
                {
                    if (iw == null)
                    {
                        res = dlg.ShowDialog();
                    }
                    else
                    {
                        res = dlg.ShowDialog(iw);
                    }
                }
                catch (Exception e)
                {
                    // One retry without the owner is allowed, and only when the exception text
                    // contains the checked code.
                    if (iw != null && e.ToString().Contains("0x80004005"))
                    {
                        // Clear handle and re-display dialog
                        iw = null;
                        continue;
                    }

                    // Exception on second attempt to display dialog. Fail.
                    strErrorMsg = "Exception occurred when attempting to show dialog: " + e.ToString();
                    return (int)-1;
                }

                // Everything went well - break out of "while (true)"
                break;
            }

            // Return output strings to caller
            if (dlg.m_bUseWinAuth)
            {
                // After any normal close, the checkbox state is turned back into the 1/2 code. An
                // input of 0 therefore comes back as 2 if the box stays unchecked.
                lWinAuth = 1;
            }
            else
            {
                lWinAuth = 2;
            }
            // The user name and password are returned after both OK and Cancel, so a Back
            // navigation still carries the edited values.
            strUser = dlg.m_strUser;
            strPassword = dlg.m_strPassword;

            iRet = (int)IUCS_DIALOG_RET_VALUES.IUCS_DIALOG_NEXT;
            if (res == DialogResult.OK)
            {
                iRet = (int)IUCS_DIALOG_RET_VALUES.IUCS_DIALOG_NEXT;
            }
            if (res == DialogResult.Cancel)
            {
                iRet = (int)IUCS_DIALOG_RET_VALUES.IUCS_DIALOG_BACK;
            }
            if (res == DialogResult.Ignore)
            {
                iRet = INSTALLSHIELD_BACK;
            }

            // Return results back to installshield
            return iRet;
        }

        /// <summary>
        /// Shows the uninstall survey dialog. The selected reason IDs and a free-text comment pass
        /// in both directions as strings, and the survey content comes from the config string.
        /// </summary>
        public int IUCS_ShowDialogUninstallSurvey(long iParentWnd,
                                        string strConfig,
                                        ref string strUninstReasonIDs,
                                        ref string strComment,
                                        ref string strErrorMsg)
        {
            int iRet;
            int iDups = 0;
            DialogResult res;

            // Copy passed changeable strings into local vars for FixInstallShieldString processing
            string strInitString = Helper_FixInstallShieldString(strConfig);
            // The reason ID string is normalized and passed on as it is. Splitting it into
            // separate IDs is left to the dialog.
            string strInUninstReasonIDsString = Helper_FixInstallShieldString(strUninstReasonIDs);
            string strInCommentString = Helper_FixInstallShieldString(strComment);
            

            // Create an instance of the dialog object
            DlgUninstallSurvey dlg = null;
            try
            {
                dlg = new DlgUninstallSurvey();
                if (dlg == null)
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";
                    return (int)-1;
                }
            }
            catch (Exception e)
            {
                strErrorMsg = "Exception occurred when creating dialog object: " + e.ToString();
                return (int)-1;
            }

            // Create an instance of the IWin32Window object for parent form
            Win32Window iw = null;
            if (iParentWnd > 0)
            {
                try
                {
                    iw = new Win32Window(new IntPtr(iParentWnd));
                }
                catch
                {
                    iw = null;
                }
            }

            // Prepare Dialog "init" string data so we can initialize dialog instance
            try
            {
                string strOption;
                Dictionary<string, string> dicInitData = Helper_ProcessDlgInitData(strInitString, ref iDups);

                if (iDups > 0)
                {
                    strErrorMsg = iDups.ToString() + " duplicate config value(s).";
                }
                // The template variables are applied first, then the survey-specific keys below.
                Helper_InitTemplateDlgVars(dlg, dicInitData);

                // The FILE1 key supplies m_strSurveyXml. This code does not read or check the
                // value; it passes it to the dialog as given.
                if (dicInitData.TryGetValue(INIT_OPTION_FILE1, out strOption))
                {
                    dlg.m_strSurveyXml = strOption;
                }

                // Now set local in/out vars into the dialog
                dlg.m_strSelectedReasonIDs = strInUninstReasonIDsString;
                dlg.m_strGeneralComment = strInCommentString;

                if (dicInitData.TryGetValue(INIT_OPTION_MSG_BOX_TITLE1, out strOption))
                {
                    // An empty title value is ignored, so a config entry with an empty value keeps
                    // the dialog's own default title instead of blanking it.
                    if (strOption.Length > 0)
                    {
                        dlg.m_strMsgBoxTitle = strOption;
                    }
                }
                if (dicInitData.TryGetValue(INIT_OPTION_MSG_BOX_MSG1, out strOption))
                {
                    // The same rule applies to the comment message: only a non-empty value
                    // replaces the dialog's default.
                    if (strOption.Length > 0)
                    {
                        dlg.m_strErrMsgNonLatinCharsInComment = strOption;
                    }
                }

                // Let dialog perform its own initialization
                iRet = dlg.InitDialogInstance();

                // A nonzero status returns -1 with the dialog's error text, and the reason IDs and
                // comment are left unchanged.
                if (iRet != 0)
                {
                    strErrorMsg = "Dialog initialization failed: " + dlg.m_strErrorMsg;
                    return (int)-1;
                }
                // After a successful initialization, strErrorMsg is replaced with whatever the
                // dialog left in m_strErrorMsg. This drops any duplicate-key message written
                // earlier in this method.
                strErrorMsg = dlg.m_strErrorMsg;
            }
            catch (Exception e)
            {
                strErrorMsg = "Exception occurred when initializing dialog: " + e.ToString();
                return (int)-1;
            }

            // Try to display dialog. First attempt handles exceptions in the case when
            // an IWin32Window object is passed in but no window handle is associated with it
            // (which sometimes happens for some reason).
            while (true)
            {
                try
                {
                    if (iw == null)
                    {
                        res = dlg.ShowDialog();
                    }
                    else
                    {
                        res = dlg.ShowDialog(iw);
                    }
                }
                catch (Exception e)
                {
                    // As in the other methods, only an owned first attempt whose exception text
                    // contains the checked code is retried, so the loop ends after two passes at
                    // most.
                    if (iw != null && e.ToString().Contains("0x80004005"))
                    {
                        // Clear handle and re-display dialog
                        iw = null;
                        continue;
                    }

                    // Exception on second attempt to display dialog. Fail.
                    strErrorMsg = "Exception occurred when attempting to show dialog: " + e.ToString();
                    return (int)-1;
                }

                // Everything went well - break out of "while (true)"
                break;
            }

            // Return output strings to caller
            strUninstReasonIDs = dlg.m_strSelectedReasonIDs;
            // The reason IDs and comment are copied back after any normal close, Cancel included.
            strComment = dlg.m_strGeneralComment;

            // NEXT is preset, Cancel changes it to the enum's back code, and Ignore changes it to
            // INSTALLSHIELD_BACK.
            iRet = (int)IUCS_DIALOG_RET_VALUES.IUCS_DIALOG_NEXT;
            if (res == DialogResult.OK)
            {
                iRet = (int)IUCS_DIALOG_RET_VALUES.IUCS_DIALOG_NEXT;
            }
            if (res == DialogResult.Cancel)
            {
                iRet = (int)IUCS_DIALOG_RET_VALUES.IUCS_DIALOG_BACK;
            }
            if (res == DialogResult.Ignore)
            {
                iRet = INSTALLSHIELD_BACK;
            }

            // Return results back to installshield
            return iRet;
        }

        /// <summary>
        /// Shows a two-field credentials dialog. strEdit1 and strEdit2 pass in both directions, and
        /// config keys can set captions, maximum lengths, button captions, and hidden or disabled
        /// fields.
        /// </summary>
        public int IUCS_ShowDialogSimpleCreds(long iParentWnd,
                                                string strConfig,
                                                ref string strEdit1,
                                                ref string strEdit2,
                                                ref string strErrorMsg)
        {
            int iRet;
            int iDups = 0;
            DialogResult res;

            // Copy passed changeable strings into local vars for FixInstallShieldString processing
            string strInitString = Helper_FixInstallShieldString(strConfig);
            // Both edit values are normalized copies, so an early -1 return leaves the caller's
            // ref strings untouched.
            string strInEdit1 = Helper_FixInstallShieldString(strEdit1);
            string strInEdit2 = Helper_FixInstallShieldString(strEdit2);

            // Create an instance of the dialog object
            DlgSimpleCreds dlg = null;
            try
            {
                dlg = new DlgSimpleCreds();
                if (dlg == null)
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";
                    return (int)-1;
                }
            }
            catch (Exception e)
            {
                strErrorMsg = "Exception occurred when creating dialog object: " + e.ToString();
                return (int)-1;
            }

            // Create an instance of the IWin32Window object for parent form
            Win32Window iw = null;
            if (iParentWnd > 0)
            {
                try
                {
                    // A failed owner wrapper leaves iw null, and the dialog is then shown unowned.
                    iw = new Win32Window(new IntPtr(iParentWnd));
                }
                catch
                {
                    iw = null;
                }
            }

            // Prepare Dialog "init" string data so we can initialize dialog instance
            try
            {
                string strOption;
                Dictionary<string, string> dicInitData = Helper_ProcessDlgInitData(strInitString, ref iDups);

                if (iDups > 0)
                {
                    // A duplicate-key warning is kept and the method continues.
                    strErrorMsg = iDups.ToString() + " duplicate config value(s).";
                }

                // Helper_InitTemplateDlgVars is not called in this method, so only the keys read
                // below reach this dialog.
                if (dicInitData.TryGetValue(INIT_OPTION_EXPLANATION, out strOption))
                {
                    dlg.m_strExplanation = strOption;
                }
                // The next-button and cancel-button keys set the dialog's OK and Cancel button
                // captions.
                if (dicInitData.TryGetValue(INIT_OPTION_NEXT_BUTTON_CAPTION, out strOption))
                {
                    dlg.m_strOKButtonCaption = strOption;
                }
                if (dicInitData.TryGetValue(INIT_OPTION_CANCEL_BUTTON_CAPTION, out strOption))
                {
                    dlg.m_strCancelButtonCaption = strOption;
                }
                if (dicInitData.TryGetValue(INIT_OPTION_TEXTBOX1_CAPTION, out strOption))
                {
                    dlg.m_strTextbox1Caption = strOption;
                }
                if (dicInitData.TryGetValue(INIT_OPTION_TEXTBOX2_CAPTION, out strOption))
                {
                    dlg.m_strTextbox2Caption = strOption;
                }
                // Maximum lengths are passed as raw strings. This code does no number conversion.
                if (dicInitData.TryGetValue(INIT_OPTION_TEXTBOX1_MAX_LENGTH, out strOption))
                {
                    dlg.m_strTextbox1MaxLength = strOption;
                }
                if (dicInitData.TryGetValue(INIT_OPTION_TEXTBOX2_MAX_LENGTH, out strOption))
                {
                    dlg.m_strTextbox2MaxLength = strOption;
                }
                if (dicInitData.TryGetValue(INIT_OPTION_HIDE_TEXTBOX1, out strOption))
                {
                    // Each of the four flags uses the same case-insensitive "True" test and is set
                    // independently. For example, "true" for both the hide key and the disable key
                    // of the first box sets both flags.
                    if (String.Compare(strOption, "True", true) == 0)
                    {
                        dlg.m_bHideEdit1 = true;
                    }
                }
                if (dicInitData.TryGetValue(INIT_OPTION_HIDE_TEXTBOX2, out strOption))
                {
                    if (String.Compare(strOption, "True", true) == 0)
                    {
                        dlg.m_bHideEdit2 = true;
                    }
                }
                if (dicInitData.TryGetValue(INIT_OPTION_DISABLE_TEXTBOX1, out strOption))
                {
                    if (String.Compare(strOption, "True", true) == 0)
                    {
                        dlg.m_bDisableEdit1 = true;
                    }
                }
                if (dicInitData.TryGetValue(INIT_OPTION_DISABLE_TEXTBOX2, out strOption))
                {
                    if (String.Compare(strOption, "True", true) == 0)
                    {
                        dlg.m_bDisableEdit2 = true;
                    }
                }

                // Now set local in/out vars into the dialog
                dlg.m_strEdit1 = strInEdit1;
                dlg.m_strEdit2 = strInEdit2;

                // Let dialog perform its own initialization
                iRet = dlg.InitDialogInstance();

                // A nonzero status returns -1 with the dialog's message before anything is shown.
                if (iRet != 0)
                {
                    strErrorMsg = "Dialog initialization failed: " + dlg.m_strErrorMsg;
                    return (int)-1;
                }
            }
            catch (Exception e)
            {
                strErrorMsg = "Exception occurred when initializing dialog: " + e.ToString();
                return (int)-1;
            }

            // Try to display dialog. First attempt handles exceptions in the case when
            // an IWin32Window object is passed in but no window handle is associated with it
            // (which sometimes happens for some reason).
            while (true)
            {
                try
                {
                    if (iw == null)
                    {
                        res = dlg.ShowDialog();
                    }
                    else
                    {
                        res = dlg.ShowDialog(iw);
                    }
                }
                catch (Exception e)
                {
                    // Only an owned attempt whose exception text contains the checked code gets a
                    // second, unowned try.
                    if (iw != null && e.ToString().Contains("0x80004005"))
                    {
                        // Clear handle and re-display dialog
                        iw = null;
                        continue;
                    }

                    // Exception on second attempt to display dialog. Fail.
                    strErrorMsg = "Exception occurred when attempting to show dialog: " + e.ToString();
                    return (int)-1;
                }

                // Everything went well - break out of "while (true)"
                break;
            }

            // Return output strings to caller
            strEdit1 = dlg.m_strEdit1;
            // Both edit values are returned after any normal close, whether the user pressed OK or
            // Cancel.
            strEdit2 = dlg.m_strEdit2;

            // Any close result other than Cancel or Ignore counts as Next. Cancel gives the enum's
            // back code, and Ignore gives INSTALLSHIELD_BACK.
            iRet = (int)IUCS_DIALOG_RET_VALUES.IUCS_DIALOG_NEXT;
            if (res == DialogResult.OK)
            {
                iRet = (int)IUCS_DIALOG_RET_VALUES.IUCS_DIALOG_NEXT;
            }
            if (res == DialogResult.Cancel)
            {
                iRet = (int)IUCS_DIALOG_RET_VALUES.IUCS_DIALOG_BACK;
            }
            if (res == DialogResult.Ignore)
            {
                iRet = INSTALLSHIELD_BACK;
            }

            // Return results back to installshield
            return iRet;
        }
    }
}
