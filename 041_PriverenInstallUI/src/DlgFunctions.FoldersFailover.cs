using System;
using System.Collections.Generic;
using System.Windows.Forms;

namespace Priveren.InstallUI
{
    #region Export

    /// <summary>
    /// Each method in this class gets exposed by the DLL
    /// </summary>
    public partial class DlgFunctions
    {
        #region 1 Folder Dialog

        /// <summary>
        /// Shows a dialog that asks for 1 folder
        /// </summary>
        /// <param name="iParentWnd">handle to the parent window</param>
        /// <param name="strConfig">semi-colon delimited list of title=value pairs</param>
        /// <param name="strFolder">ref to received "selected" folder. Empty an empty but non-null pointer to ignore</param>
        /// <param name="strErrorMsg">ref to received error message string if return code is -1</param>
        /// <returns>12 for back, 1 for next, 2 for cancel, -1 for error</returns>
        public int IUCS_ShowDialog1Folder(long iParentWnd, string strConfig, ref string strFolder, ref string strErrorMsg)
        {
            int result;
            // Counts keys that appeared more than once in the config; a non-zero count only sets a
            // message, it never stops the dialog.
            int duplicatesCount = 0;
            DialogResult dialogResult;

            // Fix InstallShield's weird format
            string strProcessedConfig = Helper_FixInstallShieldString(strConfig);
            // Folder and config both pass through the same fix-up, so the value shown in the
            // textbox is the fixed-up form, not the raw string the script sent.
            string strProcessedFolder = Helper_FixInstallShieldString(strFolder);

            #region Create dialog instance

            Dlg1Folder template = null;
            try
            {
                template = new Dlg1Folder();
                // A constructor call yields an object or throws, so this branch cannot run; the
                // catch below is what reports a failed construction.
                if (null == template)
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";

                    return -1;
                }
            }
            catch (Exception exception)
            {
                strErrorMsg = "Exception occurred when creating dialog object: " + exception.ToString();

                return -1;
            }

            #endregion

            #region Init parent window

            // Try converting the parent window handle into an IWin32Window object
            Win32Window win32Wnd = null;
            // Zero or negative handles skip the owner window entirely and the dialog opens without
            // a parent.
            if (iParentWnd > 0)
            {
                try
                {
                    win32Wnd = new Win32Window(new IntPtr(iParentWnd));
                }
                catch
                {
                    // Give up. I received a very odd exception (HRESULT E_FAIL has been returned from a call to a COM component)
                    win32Wnd = null;
                }
            }

            #endregion

            #region Dlg init

            // Initialize template before opening a new dialog
            try
            {
                // The config is parsed inside the try so that a malformed string comes back as -1
                // with the exception text, not as an exception crossing into the script.
                Dictionary<string, string> dlgInitVarsAndStrings = Helper_ProcessDlgInitData(strProcessedConfig, ref duplicatesCount);
                if (duplicatesCount > 0)
                {
                    // This message is written even on success, so the caller can see text in
                    // strErrorMsg while the return code is 1, 2 or 12; only -1 makes the message
                    // an error.
                    strErrorMsg = duplicatesCount + " duplicate config value(s).";
                }

                // Do a quick common task for all dialogs (which is loop through the lists of strings and init member vars for all of them)
                Helper_InitTemplateDlgVars(template, dlgInitVarsAndStrings);

                // The below code, which is inside try block, does all the THIS dialog-specific stuff

                // Do stuff that is specific to THIS dialog
                // Be sure to verify that template var is not null before attempting to set anything!
                // Init the string and strVars that make sense here

                string strValue;

                // Every key is optional; when a key is absent the dialog keeps whatever default
                // its own class sets.
                if (dlgInitVarsAndStrings.TryGetValue(INIT_OPTION_EXPLANATION, out strValue))
                {
                    template.m_strExplanation = strValue;
                }

                if (dlgInitVarsAndStrings.TryGetValue(INIT_OPTION_TEXTBOX1_CAPTION, out strValue))
                {
                    template.m_strTextboxCaption = strValue;
                }

                if (dlgInitVarsAndStrings.TryGetValue(INIT_OPTION_TEXTBOX1_MAX_LENGTH, out strValue))
                {
                    template.m_strTextboxMaxLength = strValue;
                }

                // The folder is set without a key lookup, because it comes from the ref argument,
                // not from the config string.
                template.m_strFolder = strProcessedFolder;

                if (dlgInitVarsAndStrings.TryGetValue(INIT_OPTION_BUTTON1_CAPTION, out strValue))
                {
                    template.m_strBrowseButtonCaption = strValue;
                }

                // We're done, we can now initialize
                result = template.InitDialogInstance();
                // Any non-zero result from InitDialogInstance counts as failure, and the dialog's
                // own message is carried back in strErrorMsg.
                if (0 != result)
                {
                    strErrorMsg = "Dialog initialization failed: " + template.m_strErrorMsg;

                    return -1;
                }
            }
            catch (Exception exception)
            {
                strErrorMsg = "Exception occurred when initializing dialog: " + exception.ToString();

                return -1;
            }

            #endregion

            #region Show dialog

            // Show dialog, and (if exception occurs due to parent window) re-show (in its default position)
            while (true)
            {
                try
                {
                    // The loop runs at most twice: once with the owner window, and, after the one
                    // retry below sets win32Wnd to null, once without it.
                    if (null == win32Wnd)
                    {
                        dialogResult = template.ShowDialog();
                    }
                    else
                    {
                        dialogResult = template.ShowDialog(win32Wnd);
                    }

                    // Breakout of the loop, because call worked.
                    break;
                }
                catch (Exception exception)
                {
                    // If the issue was a win32Wnd issue (odd code 0x80004005)
                    if (null != win32Wnd && (exception.ToString().Contains("0x80004005")))
                    {
                        // null the window and try again
                        win32Wnd = null;
                        continue;
                    }

                    strErrorMsg = "Exception occurred when attempting to show dialog: " + exception.ToString();

                    // Show() failed? This is an unlikely mode of failure, but it does happen..
                    return -1;
                }
            }

            #endregion

            // *** AFTER the dialog has completed, pull out any user-responses that need to go back

            strFolder = template.m_strFolder;

            // Starts at 1 so that any result other than OK, Cancel or Ignore, such as closing the
            // window another way, is reported as next.
            result = INSTALLSHIELD_NEXT;

            if (DialogResult.OK == dialogResult)
            {
                result = INSTALLSHIELD_NEXT;
            }

            if (DialogResult.Cancel == dialogResult)
            {
                result = INSTALLSHIELD_CANCEL;
            }

            // Ignore is what the back button maps to; the returned value is INSTALLSHIELD_BACK,
            // which the summary gives as 12.
            if (DialogResult.Ignore == dialogResult)
            {
                result = INSTALLSHIELD_BACK;
            }

            return result;
        }

        #endregion

        #region 2 Folders Dialog

        /// <summary>
        /// Shows a dialog that asks for 2 folders
        /// </summary>
        /// <param name="iParentWnd">handle to the parent window</param>
        /// <param name="strConfig">semi-colon delimited list of title=value pairs</param>
        /// <param name="strFolder1">ref to received "selected" folder 1. Empty an empty but non-null pointer to ignore</param>
        /// <param name="strFolder2">ref to received "selected" folder 2. Empty an empty but non-null pointer to ignore</param>
        /// <param name="strErrorMsg">ref to received error message string if return code is -1</param>
        /// <returns>12 for back, 1 for next, 2 for cancel, -1 for error</returns>
        public int IUCS_ShowDialog2Folders(long iParentWnd, string strConfig, ref string strFolder1, ref string strFolder2, ref string strErrorMsg)
        {
            int result;
            int duplicatesCount = 0;
            DialogResult dialogResult;

            // Fix InstallShield's weird format
            string strProcessedConfig = Helper_FixInstallShieldString(strConfig);
            // Both folders are fixed up separately and each is set on the dialog apart from the
            // config keys.
            string strProcessedFolder1 = Helper_FixInstallShieldString(strFolder1);
            string strProcessedFolder2 = Helper_FixInstallShieldString(strFolder2);

            #region Create dialog instance

            Dlg2Folders template = null;
            try
            {
                template = new Dlg2Folders();
                if (null == template)
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";

                    return -1;
                }
            }
            catch (Exception exception)
            {
                strErrorMsg = "Exception occurred when creating dialog object: " + exception.ToString();

                return -1;
            }

            #endregion

            #region Init parent window

            // Try converting the parent window handle into an IWin32Window object
            Win32Window win32Wnd = null;
            // Zero or negative handles skip the owner window entirely and the dialog opens without
            // a parent.
            if (iParentWnd > 0)
            {
                try
                {
                    win32Wnd = new Win32Window(new IntPtr(iParentWnd));
                }
                catch
                {
                    // Give up. I received a very odd exception (HRESULT E_FAIL has been returned from a call to a COM component)
                    win32Wnd = null;
                }
            }

            #endregion

            #region Dlg init

            // Initialize template before opening a new dialog
            try
            {
                // The config is parsed inside the try so that a malformed string comes back as -1
                // with the exception text.
                Dictionary<string, string> dlgInitVarsAndStrings = Helper_ProcessDlgInitData(strProcessedConfig, ref duplicatesCount);
                if (duplicatesCount > 0)
                {
                    // Written even on success; only a -1 return makes this an error message.
                    strErrorMsg = duplicatesCount + " duplicate config value(s).";
                }

                // Do a quick common task for all dialogs (which is loop through the lists of strings and init member vars for all of them)
                Helper_InitTemplateDlgVars(template, dlgInitVarsAndStrings);

                // The below code, which is inside try block, does all the THIS dialog-specific stuff

                // Do stuff that is specific to THIS dialog
                // Be sure to verify that template var is not null before attempting to set anything!
                // Init the string and strVars that make sense here

                string strValue;

                if (dlgInitVarsAndStrings.TryGetValue(INIT_OPTION_EXPLANATION, out strValue))
                {
                    template.m_strExplanation = strValue;
                }

                if (dlgInitVarsAndStrings.TryGetValue(INIT_OPTION_TEXTBOX1_CAPTION, out strValue))
                {
                    template.m_strTextbox1Caption = strValue;
                }

                if (dlgInitVarsAndStrings.TryGetValue(INIT_OPTION_TEXTBOX1_MAX_LENGTH, out strValue))
                {
                    template.m_strTextbox1MaxLength = strValue;
                }

                // The first folder comes from the ref argument, not from the config string.
                template.m_strFolder1 = strProcessedFolder1;

                if (dlgInitVarsAndStrings.TryGetValue(INIT_OPTION_BUTTON1_CAPTION, out strValue))
                {
                    template.m_strBrowseButton1Caption = strValue;
                }

                // The second textbox uses its own TEXTBOX2 and BUTTON2 keys; the first uses the
                // TEXTBOX1 and BUTTON1 keys above.
                if (dlgInitVarsAndStrings.TryGetValue(INIT_OPTION_TEXTBOX2_CAPTION, out strValue))
                {
                    template.m_strTextbox2Caption = strValue;
                }

                if (dlgInitVarsAndStrings.TryGetValue(INIT_OPTION_TEXTBOX2_MAX_LENGTH, out strValue))
                {
                    template.m_strTextbox2MaxLength = strValue;
                }

                template.m_strFolder2 = strProcessedFolder2;

                if (dlgInitVarsAndStrings.TryGetValue(INIT_OPTION_BUTTON2_CAPTION, out strValue))
                {
                    template.m_strBrowseButton2Caption = strValue;
                }

                // We're done, we can now initialize
                result = template.InitDialogInstance();
                // Any non-zero result from InitDialogInstance counts as failure.
                if (0 != result)
                {
                    strErrorMsg = "Dialog initialization failed: " + template.m_strErrorMsg;

                    return -1;
                }
            }
            catch (Exception exception)
            {
                strErrorMsg = "Exception occurred when initializing dialog: " + exception.ToString();

                return -1;
            }

            #endregion

            #region Show dialog

            // Show dialog, and (if exception occurs due to parent window) re-show (in its default position)
            while (true)
            {
                try
                {
                    if (null == win32Wnd)
                    {
                        dialogResult = template.ShowDialog();
                    }
                    else
                    {
                        dialogResult = template.ShowDialog(win32Wnd);
                    }

                    // Breakout of the loop, because call worked.
                    break;
                }
                catch (Exception exception)
                {
                    // If the issue was a win32Wnd issue (odd code 0x80004005)
                    if (null != win32Wnd && (exception.ToString().Contains("0x80004005")))
                    {
                        // null the window and try again
                        win32Wnd = null;
                        continue;
                    }

                    strErrorMsg = "Exception occurred when attempting to show dialog: " + exception.ToString();

                    // Show() failed? This is an unlikely mode of failure, but it does happen..
                    return -1;
                }
            }

            #endregion

            // *** AFTER the dialog has completed, pull out any user-responses that need to go back

            strFolder1 = template.m_strFolder1;
            // Both folders are copied back for every outcome, including cancel and back.
            strFolder2 = template.m_strFolder2;

            // Any result other than OK, Cancel or Ignore is reported as next.
            result = INSTALLSHIELD_NEXT;

            if (DialogResult.OK == dialogResult)
            {
                result = INSTALLSHIELD_NEXT;
            }

            if (DialogResult.Cancel == dialogResult)
            {
                result = INSTALLSHIELD_CANCEL;
            }

            if (DialogResult.Ignore == dialogResult)
            {
                result = INSTALLSHIELD_BACK;
            }

            return result;
        }

        #endregion

        #region 1 File Dialog

        /// <summary>
        /// Shows a dialog that asks for 1 file
        /// </summary>
        /// <param name="iParentWnd">handle to the parent window</param>
        /// <param name="strConfig">semi-colon delimited list of title=value pairs</param>
        /// <param name="strFile">ref to received "selected" file. Empty an empty but non-null pointer to ignore</param>
        /// <param name="strErrorMsg">ref to received error message string if return code is -1</param>
        /// <returns>12 for back, 1 for next, 2 for cancel, -1 for error</returns>
        public int IUCS_ShowDialog1File(long iParentWnd, string strConfig, ref string strFile, ref string strErrorMsg)
        {
            int result;
            int duplicatesCount = 0;
            DialogResult dialogResult;

            // Fix InstallShield's weird format
            string strProcessedConfig = Helper_FixInstallShieldString(strConfig);
            // The file path goes through the same fix-up as the config before it is shown.
            string strProcessedFile = Helper_FixInstallShieldString(strFile);

            #region Create dialog instance

            Dlg1File template = null;
            try
            {
                template = new Dlg1File();
                if (null == template)
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";

                    return -1;
                }
            }
            catch (Exception exception)
            {
                strErrorMsg = "Exception occurred when creating dialog object: " + exception.ToString();

                return -1;
            }

            #endregion

            #region Init parent window

            // Try converting the parent window handle into an IWin32Window object
            Win32Window win32Wnd = null;
            // Zero or negative handles skip the owner window entirely.
            if (iParentWnd > 0)
            {
                try
                {
                    win32Wnd = new Win32Window(new IntPtr(iParentWnd));
                }
                catch
                {
                    // Give up. I received a very odd exception (HRESULT E_FAIL has been returned from a call to a COM component)
                    win32Wnd = null;
                }
            }

            #endregion

            #region Dlg init

            // Initialize template before opening a new dialog
            try
            {
                // The config is parsed inside the try so that a malformed string comes back as -1.
                Dictionary<string, string> dlgInitVarsAndStrings = Helper_ProcessDlgInitData(strProcessedConfig, ref duplicatesCount);
                if (duplicatesCount > 0)
                {
                    // Written even on success; only a -1 return makes this an error message.
                    strErrorMsg = duplicatesCount + " duplicate config value(s).";
                }

                // Do a quick common task for all dialogs (which is loop through the lists of strings and init member vars for all of them)
                Helper_InitTemplateDlgVars(template, dlgInitVarsAndStrings);

                // The below code, which is inside try block, does all the THIS dialog-specific stuff

                // Do stuff that is specific to THIS dialog
                // Be sure to verify that template var is not null before attempting to set anything!
                // Init the string and strVars that make sense here

                string strValue;

                if (dlgInitVarsAndStrings.TryGetValue(INIT_OPTION_EXPLANATION, out strValue))
                {
                    template.m_strExplanation = strValue;
                }

                if (dlgInitVarsAndStrings.TryGetValue(INIT_OPTION_TEXTBOX1_CAPTION, out strValue))
                {
                    template.m_strTextboxCaption = strValue;
                }

                if (dlgInitVarsAndStrings.TryGetValue(INIT_OPTION_TEXTBOX1_MAX_LENGTH, out strValue))
                {
                    template.m_strTextboxMaxLength = strValue;
                }

                // The file path comes from the ref argument, not from the config string.
                template.m_strFile = strProcessedFile;

                // The browse filter string is handed to the dialog as given; this code does not
                // check its format.
                if (dlgInitVarsAndStrings.TryGetValue(INIT_OPTION_FILE_BROWSE_FILTER1, out strValue))
                {
                    template.m_strFileBrowseFilter = strValue;
                }

                if (dlgInitVarsAndStrings.TryGetValue(INIT_OPTION_BUTTON1_CAPTION, out strValue))
                {
                    template.m_strBrowseButtonCaption = strValue;
                }

                // We're done, we can now initialize
                result = template.InitDialogInstance();
                // Any non-zero result from InitDialogInstance counts as failure.
                if (0 != result)
                {
                    strErrorMsg = "Dialog initialization failed: " + template.m_strErrorMsg;

                    return -1;
                }
            }
            catch (Exception exception)
            {
                strErrorMsg = "Exception occurred when initializing dialog: " + exception.ToString();

                return -1;
            }

            #endregion

            #region Show dialog

            // Show dialog, and (if exception occurs due to parent window) re-show (in its default position)
            while (true)
            {
                try
                {
                    if (null == win32Wnd)
                    {
                        dialogResult = template.ShowDialog();
                    }
                    else
                    {
                        dialogResult = template.ShowDialog(win32Wnd);
                    }

                    // Breakout of the loop, because call worked.
                    break;
                }
                catch (Exception exception)
                {
                    // If the issue was a win32Wnd issue (odd code 0x80004005)
                    if (null != win32Wnd && (exception.ToString().Contains("0x80004005")))
                    {
                        // null the window and try again
                        win32Wnd = null;
                        continue;
                    }

                    strErrorMsg = "Exception occurred when attempting to show dialog: " + exception.ToString();

                    // Show() failed? This is an unlikely mode of failure, but it does happen..
                    return -1;
                }
            }

            #endregion

            // *** AFTER the dialog has completed, pull out any user-responses that need to go back

            strFile = template.m_strFile;

            // Any result other than OK, Cancel or Ignore is reported as next.
            result = INSTALLSHIELD_NEXT;

            if (DialogResult.OK == dialogResult)
            {
                result = INSTALLSHIELD_NEXT;
            }

            if (DialogResult.Cancel == dialogResult)
            {
                result = INSTALLSHIELD_CANCEL;
            }

            if (DialogResult.Ignore == dialogResult)
            {
                result = INSTALLSHIELD_BACK;
            }

            return result;
        }

        #endregion

        #region Failover Scenario

        /// <summary>
        /// Shows a dialog that asks failover scenario (A or B)
        /// </summary>
        /// <param name="iParentWnd">handle to the parent window</param>
        /// <param name="strConfig">semi-colon delimited list of title=value pairs</param>
        /// <param name="lSelectedOption">ref to selected option. Empty an empty but non-null pointer to ignore
        ///                               1 = option A selected, 2 = option B selected</param>
        /// <param name="strErrorMsg">ref to received error message string if return code is -1</param>
        /// <returns>12 for back, 1 for next, 2 for cancel, -1 for error</returns>
        public int IUCS_ShowDialogFailoverScenario(long iParentWnd, string strConfig, ref long lSelectedOption, ref string strErrorMsg)
        {
            int result;
            int duplicatesCount = 0;
            DialogResult dialogResult;

            // Fix InstallShield's weird format
            string strProcessedConfig = Helper_FixInstallShieldString(strConfig);

            #region Create dialog instance

            DlgFailoverScenario template = null;
            try
            {
                template = new DlgFailoverScenario();
                if (null == template) // sanity check
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";

                    return -1;
                }
            }
            catch (Exception exception)
            {
                strErrorMsg = "Exception occurred when creating dialog object: " + exception.ToString();

                return -1;
            }

            #endregion

            #region Init parent window

            // Try converting the parent window handle into an IWin32Window object
            Win32Window win32Wnd = null;
            // Zero or negative handles skip the owner window entirely.
            if (iParentWnd > 0)
            {
                try
                {
                    win32Wnd = new Win32Window(new IntPtr(iParentWnd));
                }
                catch
                {
                    // Give up. I received a very odd exception (HRESULT E_FAIL has been returned from a call to a COM component)
                    win32Wnd = null;
                }
            }

            #endregion

            #region Dlg init

            // Initialize template before opening a new dialog
            try
            {
                // The config is parsed inside the try so that a malformed string comes back as -1.
                Dictionary<string, string> dlgInitVarsAndStrings = Helper_ProcessDlgInitData(strProcessedConfig, ref duplicatesCount);
                if (duplicatesCount > 0)
                {
                    // Written even on success; only a -1 return makes this an error message.
                    strErrorMsg = duplicatesCount + " duplicate config value(s).";
                }

                // Do a quick common task for all dialogs (which is loop through the lists of strings and init member vars for all of them)
                Helper_InitTemplateDlgVars(template, dlgInitVarsAndStrings);

                // The below code, which is inside try block, does all the THIS dialog-specific stuff

                // Do stuff that is specific to THIS dialog
                // Be sure to verify that template var is not null before attempting to set anything!
                // Init the string and strVars that make sense here

                string strValue;

                if (dlgInitVarsAndStrings.TryGetValue(INIT_OPTION_EXPLANATION, out strValue))
                {
                    template.m_strExplanation = strValue;
                }

                if (dlgInitVarsAndStrings.TryGetValue(INIT_OPTION_RADIO1_CAPTION, out strValue))
                {
                    template.m_strOption1Caption = strValue;
                }

                if (dlgInitVarsAndStrings.TryGetValue(INIT_OPTION_RADIO2_CAPTION, out strValue))
                {
                    template.m_strOption2Caption = strValue;
                }

                // Only 1 selects the first option; 0, 2 or any other value preselects the second,
                // so an unset value from the script defaults to option 2.
                if (1 == lSelectedOption)
                {
                    template.m_eSelectedOption = DlgFailoverScenario.SelectedOption.Option1;
                }
                else
                {
                    template.m_eSelectedOption = DlgFailoverScenario.SelectedOption.Option2;
                }

                // We're done, we can now initialize
                result = template.InitDialogInstance();
                // Any non-zero result from InitDialogInstance counts as failure.
                if (0 != result)
                {
                    strErrorMsg = "Dialog initialization failed: " + template.m_strErrorMsg;

                    return -1;
                }
            }
            catch (Exception exception)
            {
                strErrorMsg = "Exception occurred when initializing dialog: " + exception.ToString();

                return -1;
            }

            #endregion

            #region Show dialog

            // Show dialog, and (if exception occurs due to parent window) re-show (in its default position)
            while (true)
            {
                try
                {
                    if (null == win32Wnd)
                    {
                        dialogResult = template.ShowDialog();
                    }
                    else
                    {
                        dialogResult = template.ShowDialog(win32Wnd);
                    }

                    // Breakout of the loop, because call worked.
                    break;
                }
                catch (Exception exception)
                {
                    // If the issue was a win32Wnd issue (odd code 0x80004005)
                    if (null != win32Wnd && (exception.ToString().Contains("0x80004005")))
                    {
                        // null the window and try again
                        win32Wnd = null;
                        continue;
                    }

                    strErrorMsg = "Exception occurred when attempting to show dialog: " + exception.ToString();

                    // Show() failed? This is an unlikely mode of failure, but it does happen..
                    return -1;
                }
            }

            #endregion

            // *** AFTER the dialog has completed, pull out any user-responses that need to go back

            if (DlgFailoverScenario.SelectedOption.Option1 == template.m_eSelectedOption)
            {
                lSelectedOption = 1;
            }
            else
            {
                lSelectedOption = 2;
            }

            // Any result other than OK, Cancel or Ignore is reported as next.
            result = INSTALLSHIELD_NEXT;

            if (DialogResult.OK == dialogResult)
            {
                result = INSTALLSHIELD_NEXT;
            }

            if (DialogResult.Cancel == dialogResult)
            {
                result = INSTALLSHIELD_CANCEL;
            }

            if (DialogResult.Ignore == dialogResult)
            {
                result = INSTALLSHIELD_BACK;
            }

            return result;
        }

        #endregion

        #region Failover Scenario 1 Role

        /// <summary>
        /// Shows a dialog that asks failover scenario (A or B)
        /// </summary>
        /// <param name="iParentWnd">handle to the parent window</param>
        /// <param name="strConfig">semi-colon delimited list of title=value pairs</param>
        /// <param name="lSelectedOption">ref to selected option. Empty an empty but non-null pointer to ignore
        ///                               1 = option A selected, 2 = option B selected</param>
        /// <param name="strErrorMsg">ref to received error message string if return code is -1</param>
        /// <returns>12 for back, 1 for next, 2 for cancel, -1 for error</returns>
        public int IUCS_ShowDialogFailoverScenario1Role(long iParentWnd, string strConfig, ref long lSelectedOption, ref string strErrorMsg)
        {
            int result;
            int duplicatesCount = 0;
            DialogResult dialogResult;

            // Fix InstallShield's weird format
            string strProcessedConfig = Helper_FixInstallShieldString(strConfig);

            #region Create dialog instance

            DlgFailoverS1Role template = null;
            try
            {
                template = new DlgFailoverS1Role();
                if (null == template) // sanity check
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";

                    return -1;
                }
            }
            catch (Exception exception)
            {
                strErrorMsg = "Exception occurred when creating dialog object: " + exception.ToString();

                return -1;
            }

            #endregion

            #region Init parent window

            // Try converting the parent window handle into an IWin32Window object
            Win32Window win32Wnd = null;
            // Zero or negative handles skip the owner window entirely.
            if (iParentWnd > 0)
            {
                try
                {
                    win32Wnd = new Win32Window(new IntPtr(iParentWnd));
                }
                catch
                {
                    // Give up. I received a very odd exception (HRESULT E_FAIL has been returned from a call to a COM component)
                    win32Wnd = null;
                }
            }

            #endregion

            #region Dlg init

            // Initialize template before opening a new dialog
            try
            {
                // The config is parsed inside the try so that a malformed string comes back as -1.
                Dictionary<string, string> dlgInitVarsAndStrings = Helper_ProcessDlgInitData(strProcessedConfig, ref duplicatesCount);
                if (duplicatesCount > 0)
                {
                    // Written even on success; only a -1 return makes this an error message.
                    strErrorMsg = duplicatesCount + " duplicate config value(s).";
                }

                // Do a quick common task for all dialogs (which is loop through the lists of strings and init member vars for all of them)
                Helper_InitTemplateDlgVars(template, dlgInitVarsAndStrings);

                // The below code, which is inside try block, does all the THIS dialog-specific stuff

                // Do stuff that is specific to THIS dialog
                // Be sure to verify that template var is not null before attempting to set anything!
                // Init the string and strVars that make sense here

                string strValue;

                if (dlgInitVarsAndStrings.TryGetValue(INIT_OPTION_EXPLANATION, out strValue))
                {
                    template.m_strExplanation = strValue;
                }

                if (dlgInitVarsAndStrings.TryGetValue(INIT_OPTION_RADIO1_CAPTION, out strValue))
                {
                    template.m_strOption1Caption = strValue;
                }

                // Unlike the plain failover dialog, each option here also takes a description key.
                if (dlgInitVarsAndStrings.TryGetValue(INIT_OPTION_RADIO1_DESCRIPTION, out strValue))
                {
                    template.m_strOption1Description = strValue;
                }

                if (dlgInitVarsAndStrings.TryGetValue(INIT_OPTION_RADIO2_CAPTION, out strValue))
                {
                    template.m_strOption2Caption = strValue;
                }

                if (dlgInitVarsAndStrings.TryGetValue(INIT_OPTION_RADIO2_DESCRIPTION, out strValue))
                {
                    template.m_strOption2Description = strValue;
                }

                // Only 1 selects the first option; any other value, including 0, preselects the
                // second.
                if (1 == lSelectedOption)
                {
                    template.m_eSelectedOption = DlgFailoverS1Role.SelectedOption.Option1;
                }
                else
                {
                    template.m_eSelectedOption = DlgFailoverS1Role.SelectedOption.Option2;
                }

                // We're done, we can now initialize
                result = template.InitDialogInstance();
                // Any non-zero result from InitDialogInstance counts as failure.
                if (0 != result)
                {
                    strErrorMsg = "Dialog initialization failed: " + template.m_strErrorMsg;

                    return -1;
                }
            }
            catch (Exception exception)
            {
                strErrorMsg = "Exception occurred when initializing dialog: " + exception.ToString();

                return -1;
            }

            #endregion

            #region Show dialog

            // Show dialog, and (if exception occurs due to parent window) re-show (in its default position)
            while (true)
            {
                try
                {
                    if (null == win32Wnd)
                    {
                        dialogResult = template.ShowDialog();
                    }
                    else
                    {
                        dialogResult = template.ShowDialog(win32Wnd);
                    }

                    // Breakout of the loop, because call worked.
                    break;
                }
                catch (Exception exception)
                {
                    // If the issue was a win32Wnd issue (odd code 0x80004005)
                    if (null != win32Wnd && (exception.ToString().Contains("0x80004005")))
                    {
                        // null the window and try again
                        win32Wnd = null;
                        continue;
                    }

                    strErrorMsg = "Exception occurred when attempting to show dialog: " + exception.ToString();

                    // Show() failed? This is an unlikely mode of failure, but it does happen..
                    return -1;
                }
            }

            #endregion

            // *** AFTER the dialog has completed, pull out any user-responses that need to go back

            if (DlgFailoverS1Role.SelectedOption.Option1 == template.m_eSelectedOption)
            {
                lSelectedOption = 1;
            }
            else
            {
                lSelectedOption = 2;
            }

            // Any result other than OK, Cancel or Ignore is reported as next.
            result = INSTALLSHIELD_NEXT;

            if (DialogResult.OK == dialogResult)
            {
                result = INSTALLSHIELD_NEXT;
            }

            if (DialogResult.Cancel == dialogResult)
            {
                result = INSTALLSHIELD_CANCEL;
            }

            if (DialogResult.Ignore == dialogResult)
            {
                result = INSTALLSHIELD_BACK;
            }

            return result;
        }

        #endregion

        #region Failover Scenario 2 Roles

        /// <summary>
        /// Shows a dialog that asks failover scenario (A, B or C)
        /// </summary>
        /// <param name="iParentWnd">handle to the parent window</param>
        /// <param name="strConfig">semi-colon delimited list of title=value pairs</param>
        /// <param name="lSelectedOption">ref to selected option. Empty an empty but non-null pointer to ignore
        ///                               1 = option A selected, 2 = option B selected, any other value = option C selected</param>
        /// <param name="strErrorMsg">ref to received error message string if return code is -1</param>
        /// <returns>12 for back, 1 for next, 2 for cancel, -1 for error</returns>
        public int IUCS_ShowDialogFailoverScenario2Role(long iParentWnd, string strConfig, ref long lSelectedOption, ref string strErrorMsg)
        {
            int result;
            int duplicatesCount = 0;
            DialogResult dialogResult;

            // Fix InstallShield's weird format
            string strProcessedConfig = Helper_FixInstallShieldString(strConfig);

            #region Create dialog instance

            DlgFailoverS2Role template = null;
            try
            {
                template = new DlgFailoverS2Role();
                if (null == template) // sanity check
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";

                    return -1;
                }
            }
            catch (Exception exception)
            {
                strErrorMsg = "Exception occurred when creating dialog object: " + exception.ToString();

                return -1;
            }

            #endregion

            #region Init parent window

            // Try converting the parent window handle into an IWin32Window object
            Win32Window win32Wnd = null;
            // Zero or negative handles skip the owner window entirely.
            if (iParentWnd > 0)
            {
                try
                {
                    win32Wnd = new Win32Window(new IntPtr(iParentWnd));
                }
                catch
                {
                    // Give up. I received a very odd exception (HRESULT E_FAIL has been returned from a call to a COM component)
                    win32Wnd = null;
                }
            }

            #endregion

            #region Dlg init

            // Initialize template before opening a new dialog
            try
            {
                // The config is parsed inside the try so that a malformed string comes back as -1.
                Dictionary<string, string> dlgInitVarsAndStrings = Helper_ProcessDlgInitData(strProcessedConfig, ref duplicatesCount);
                if (duplicatesCount > 0)
                {
                    // Written even on success; only a -1 return makes this an error message.
                    strErrorMsg = duplicatesCount + " duplicate config value(s).";
                }

                // Do a quick common task for all dialogs (which is loop through the lists of strings and init member vars for all of them)
                Helper_InitTemplateDlgVars(template, dlgInitVarsAndStrings);

                // The below code, which is inside try block, does all the THIS dialog-specific stuff

                // Do stuff that is specific to THIS dialog
                // Be sure to verify that template var is not null before attempting to set anything!
                // Init the string and strVars that make sense here

                string strValue;

                if (dlgInitVarsAndStrings.TryGetValue(INIT_OPTION_EXPLANATION, out strValue))
                {
                    template.m_strExplanation = strValue;
                }

                if (dlgInitVarsAndStrings.TryGetValue(INIT_OPTION_RADIO1_CAPTION, out strValue))
                {
                    template.m_strOption1Caption = strValue;
                }

                if (dlgInitVarsAndStrings.TryGetValue(INIT_OPTION_RADIO1_DESCRIPTION, out strValue))
                {
                    template.m_strOption1Description = strValue;
                }

                // An option is disabled only when its value equals "True", ignoring case; "1",
                // "yes" or an absent key leave it enabled.
                if ((dlgInitVarsAndStrings.TryGetValue(INIT_OPTION_DISABLE_RADIO1, out strValue)) && (string.Compare(strValue, "True", true) == 0))
                {
                    template.m_bDisableOption1 = true;
                }

                if (dlgInitVarsAndStrings.TryGetValue(INIT_OPTION_RADIO2_CAPTION, out strValue))
                {
                    template.m_strOption2Caption = strValue;
                }

                if (dlgInitVarsAndStrings.TryGetValue(INIT_OPTION_RADIO2_DESCRIPTION, out strValue))
                {
                    template.m_strOption2Description = strValue;
                }

                if ((dlgInitVarsAndStrings.TryGetValue(INIT_OPTION_DISABLE_RADIO2, out strValue)) && (string.Compare(strValue, "True", true) == 0))
                {
                    template.m_bDisableOption2 = true;
                }

                if (dlgInitVarsAndStrings.TryGetValue(INIT_OPTION_RADIO3_CAPTION, out strValue))
                {
                    template.m_strOption3Caption = strValue;
                }

                if (dlgInitVarsAndStrings.TryGetValue(INIT_OPTION_RADIO3_DESCRIPTION, out strValue))
                {
                    template.m_strOption3Description = strValue;
                }

                if ((dlgInitVarsAndStrings.TryGetValue(INIT_OPTION_DISABLE_RADIO3, out strValue)) && (string.Compare(strValue, "True", true) == 0))
                {
                    template.m_bDisableOption3 = true;
                }

                // 1 and 2 pick the first two options; every other value, including 0 and
                // negatives, preselects the third. Nothing here stops the preselected option from
                // being one that was disabled above.
                if (1 == lSelectedOption)
                {
                    template.m_eSelectedOption = DlgFailoverS2Role.SelectedOption.Option1;
                }
                else if (2 == lSelectedOption)
                {
                    template.m_eSelectedOption = DlgFailoverS2Role.SelectedOption.Option2;
                }
                else
                {
                    template.m_eSelectedOption = DlgFailoverS2Role.SelectedOption.Option3;
                }

                // We're done, we can now initialize
                result = template.InitDialogInstance();
                // Any non-zero result from InitDialogInstance counts as failure.
                if (0 != result)
                {
                    strErrorMsg = "Dialog initialization failed: " + template.m_strErrorMsg;

                    return -1;
                }
            }
            catch (Exception exception)
            {
                strErrorMsg = "Exception occurred when initializing dialog: " + exception.ToString();

                return -1;
            }

            #endregion

            #region Show dialog

            // Show dialog, and (if exception occurs due to parent window) re-show (in its default position)
            while (true)
            {
                try
                {
                    if (null == win32Wnd)
                    {
                        dialogResult = template.ShowDialog();
                    }
                    else
                    {
                        dialogResult = template.ShowDialog(win32Wnd);
                    }

                    // Breakout of the loop, because call worked.
                    break;
                }
                catch (Exception exception)
                {
                    // If the issue was a win32Wnd issue (odd code 0x80004005)
                    if (null != win32Wnd && (exception.ToString().Contains("0x80004005")))
                    {
                        // null the window and try again
                        win32Wnd = null;
                        continue;
                    }

                    strErrorMsg = "Exception occurred when attempting to show dialog: " + exception.ToString();

                    // Show() failed? This is an unlikely mode of failure, but it does happen..
                    return -1;
                }
            }

            #endregion

            // *** AFTER the dialog has completed, pull out any user-responses that need to go back

            if (DlgFailoverS2Role.SelectedOption.Option1 == template.m_eSelectedOption)
            {
                lSelectedOption = 1;
            }
            else if (DlgFailoverS2Role.SelectedOption.Option2 == template.m_eSelectedOption)
            {
                lSelectedOption = 2;
            }
            else
            {
                lSelectedOption = 3;
            }

            // Any result other than OK, Cancel or Ignore is reported as next.
            result = INSTALLSHIELD_NEXT;

            if (DialogResult.OK == dialogResult)
            {
                result = INSTALLSHIELD_NEXT;
            }

            if (DialogResult.Cancel == dialogResult)
            {
                result = INSTALLSHIELD_CANCEL;
            }

            if (DialogResult.Ignore == dialogResult)
            {
                result = INSTALLSHIELD_BACK;
            }

            return result;
        }

        #endregion

        #region 1 Button Dialog

        /// <summary>
        /// Shows a dialog with 1 custom button
        /// </summary>
        /// <param name="iParentWnd">handle to the parent window</param>
        /// <param name="strConfig">semi-colon delimited list of title=value pairs</param>
        /// <param name="strErrorMsg">ref to received error message string if return code is -1</param>
        /// <returns>12 for back, 1 for next, 2 for cancel, 21 for button 1, -1 for error</returns>
        public int IUCS_ShowDialog1Button(long iParentWnd, string strConfig, ref string strErrorMsg)
        {
            int result;
            int duplicatesCount = 0;
            DialogResult dialogResult;

            // Fix InstallShield's weird format
            string strProcessedConfig = Helper_FixInstallShieldString(strConfig);

            #region Create dialog instance

            Dlg1Button template = null;
            try
            {
                template = new Dlg1Button();
                if (null == template)
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";

                    return -1;
                }
            }
            catch (Exception exception)
            {
                strErrorMsg = "Exception occurred when creating dialog object: " + exception.ToString();

                return -1;
            }

            #endregion

            #region Init parent window

            // Try converting the parent window handle into an IWin32Window object
            Win32Window win32Wnd = null;
            // Zero or negative handles skip the owner window entirely.
            if (iParentWnd > 0)
            {
                try
                {
                    win32Wnd = new Win32Window(new IntPtr(iParentWnd));
                }
                catch
                {
                    // Give up. I received a very odd exception (HRESULT E_FAIL has been returned from a call to a COM component)
                    win32Wnd = null;
                }
            }

            #endregion

            #region Dlg init

            // Initialize template before opening a new dialog
            try
            {
                // The config is parsed inside the try so that a malformed string comes back as -1.
                Dictionary<string, string> dlgInitVarsAndStrings = Helper_ProcessDlgInitData(strProcessedConfig, ref duplicatesCount);
                if (duplicatesCount > 0)
                {
                    // Written even on success; only a -1 return makes this an error message.
                    strErrorMsg = duplicatesCount + " duplicate config value(s).";
                }

                // Do a quick common task for all dialogs (which is loop through the lists of strings and init member vars for all of them)
                Helper_InitTemplateDlgVars(template, dlgInitVarsAndStrings);

                // The below code, which is inside try block, does all the THIS dialog-specific stuff

                // Do stuff that is specific to THIS dialog
                // Be sure to verify that template var is not null before attempting to set anything!
                // Init the string and strVars that make sense here

                string strValue;

                if (dlgInitVarsAndStrings.TryGetValue(INIT_OPTION_EXPLANATION, out strValue))
                {
                    template.m_strExplanation = strValue;
                }

                // Here BUTTON1_CAPTION labels the custom button; in the folder and file dialogs
                // the same key labels the browse button.
                if (dlgInitVarsAndStrings.TryGetValue(INIT_OPTION_BUTTON1_CAPTION, out strValue))
                {
                    template.m_strButton1Caption = strValue;
                }

                // We're done, we can now initialize
                result = template.InitDialogInstance();
                // Any non-zero result from InitDialogInstance counts as failure.
                if (0 != result)
                {
                    strErrorMsg = "Dialog initialization failed: " + template.m_strErrorMsg;

                    return -1;
                }
            }
            catch (Exception exception)
            {
                strErrorMsg = "Exception occurred when initializing dialog: " + exception.ToString();

                return -1;
            }

            #endregion

            #region Show dialog

            // Show dialog, and (if exception occurs due to parent window) re-show (in its default position)
            while (true)
            {
                try
                {
                    if (null == win32Wnd)
                    {
                        dialogResult = template.ShowDialog();
                    }
                    else
                    {
                        dialogResult = template.ShowDialog(win32Wnd);
                    }

                    // Breakout of the loop, because call worked.
                    break;
                }
                catch (Exception exception)
                {
                    // If the issue was a win32Wnd issue (odd code 0x80004005)
                    if (null != win32Wnd && (exception.ToString().Contains("0x80004005")))
                    {
                        // null the window and try again
                        win32Wnd = null;
                        continue;
                    }

                    strErrorMsg = "Exception occurred when attempting to show dialog: " + exception.ToString();

                    // Show() failed? This is an unlikely mode of failure, but it does happen..
                    return -1;
                }
            }

            #endregion

            // *** AFTER the dialog has completed, pull out any user-responses that need to go back

            result = INSTALLSHIELD_NEXT;

            // Each check compares against one fixed value, so at most one of them matches; a
            // result not tested here stays at 1.
            if (DialogResult.OK == dialogResult)
            {
                result = INSTALLSHIELD_NEXT;
            }

            if (DialogResult.Cancel == dialogResult)
            {
                result = INSTALLSHIELD_CANCEL;
            }

            if (DialogResult.Ignore == dialogResult)
            {
                result = INSTALLSHIELD_BACK;
            }

            // The custom button closes the dialog with Yes, which is returned as
            // INSTALLSHIELD_BUTTON1, given as 21 in the summary.
            if (DialogResult.Yes == dialogResult)
            {
                result = INSTALLSHIELD_BUTTON1;
            }

            return result;
        }

        #endregion

        #region 2 Buttons Dialog

        /// <summary>
        /// Shows a dialog with 2 custom buttons
        /// </summary>
        /// <param name="iParentWnd">handle to the parent window</param>
        /// <param name="strConfig">semi-colon delimited list of title=value pairs</param>
        /// <param name="strErrorMsg">ref to received error message string if return code is -1</param>
        /// <returns>12 for back, 1 for next, 2 for cancel, 21 for button 1, 22 for button 2, -1 for error</returns>
        public int IUCS_ShowDialog2Buttons(long iParentWnd, string strConfig, ref string strErrorMsg)
        {
            int result;
            int duplicatesCount = 0;
            DialogResult dialogResult;

            // Fix InstallShield's weird format
            string strProcessedConfig = Helper_FixInstallShieldString(strConfig);

            #region Create dialog instance

            Dlg2Buttons template = null;
            try
            {
                template = new Dlg2Buttons();
                if (null == template)
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";

                    return -1;
                }
            }
            catch (Exception exception)
            {
                strErrorMsg = "Exception occurred when creating dialog object: " + exception.ToString();

                return -1;
            }

            #endregion

            #region Init parent window

            // Try converting the parent window handle into an IWin32Window object
            Win32Window win32Wnd = null;
            // Zero or negative handles skip the owner window entirely.
            if (iParentWnd > 0)
            {
                try
                {
                    win32Wnd = new Win32Window(new IntPtr(iParentWnd));
                }
                catch
                {
                    // Give up. I received a very odd exception (HRESULT E_FAIL has been returned from a call to a COM component)
                    win32Wnd = null;
                }
            }

            #endregion

            #region Dlg init

            // Initialize template before opening a new dialog
            try
            {
                // The config is parsed inside the try so that a malformed string comes back as -1.
                Dictionary<string, string> dlgInitVarsAndStrings = Helper_ProcessDlgInitData(strProcessedConfig, ref duplicatesCount);
                if (duplicatesCount > 0)
                {
                    // Written even on success; only a -1 return makes this an error message.
                    strErrorMsg = duplicatesCount + " duplicate config value(s).";
                }

                // Do a quick common task for all dialogs (which is loop through the lists of strings and init member vars for all of them)
                Helper_InitTemplateDlgVars(template, dlgInitVarsAndStrings);

                // The below code, which is inside try block, does all the THIS dialog-specific stuff

                // Do stuff that is specific to THIS dialog
                // Be sure to verify that template var is not null before attempting to set anything!
                // Init the string and strVars that make sense here

                string strValue;

                if (dlgInitVarsAndStrings.TryGetValue(INIT_OPTION_EXPLANATION, out strValue))
                {
                    template.m_strExplanation = strValue;
                }

                if (dlgInitVarsAndStrings.TryGetValue(INIT_OPTION_BUTTON1_CAPTION, out strValue))
                {
                    template.m_strButton1Caption = strValue;
                }

                if (dlgInitVarsAndStrings.TryGetValue(INIT_OPTION_BUTTON2_CAPTION, out strValue))
                {
                    template.m_strButton2Caption = strValue;
                }

                // We're done, we can now initialize
                result = template.InitDialogInstance();
                // Any non-zero result from InitDialogInstance counts as failure.
                if (0 != result)
                {
                    strErrorMsg = "Dialog initialization failed: " + template.m_strErrorMsg;

                    return -1;
                }
            }
            catch (Exception exception)
            {
                strErrorMsg = "Exception occurred when initializing dialog: " + exception.ToString();

                return -1;
            }

            #endregion

            #region Show dialog

            // Show dialog, and (if exception occurs due to parent window) re-show (in its default position)
            while (true)
            {
                try
                {
                    if (null == win32Wnd)
                    {
                        dialogResult = template.ShowDialog();
                    }
                    else
                    {
                        dialogResult = template.ShowDialog(win32Wnd);
                    }

                    // Breakout of the loop, because call worked.
                    break;
                }
                catch (Exception exception)
                {
                    // If the issue was a win32Wnd issue (odd code 0x80004005)
                    if (null != win32Wnd && (exception.ToString().Contains("0x80004005")))
                    {
                        // null the window and try again
                        win32Wnd = null;
                        continue;
                    }

                    strErrorMsg = "Exception occurred when attempting to show dialog: " + exception.ToString();

                    // Show() failed? This is an unlikely mode of failure, but it does happen..
                    return -1;
                }
            }

            #endregion

            // *** AFTER the dialog has completed, pull out any user-responses that need to go back

            result = INSTALLSHIELD_NEXT;

            // Each check compares against one fixed value, so at most one of them matches; a
            // result not tested here stays at 1.
            if (DialogResult.OK == dialogResult)
            {
                result = INSTALLSHIELD_NEXT;
            }

            if (DialogResult.Cancel == dialogResult)
            {
                result = INSTALLSHIELD_CANCEL;
            }

            if (DialogResult.Ignore == dialogResult)
            {
                result = INSTALLSHIELD_BACK;
            }

            // Button 1 closes with Yes and button 2 with No; these map to INSTALLSHIELD_BUTTON1
            // and INSTALLSHIELD_BUTTON2, given as 21 and 22 in the summary.
            if (DialogResult.Yes == dialogResult)
            {
                result = INSTALLSHIELD_BUTTON1;
            }

            if (DialogResult.No == dialogResult)
            {
                result = INSTALLSHIELD_BUTTON2;
            }

            return result;
        }

        #endregion

        #region 2 Checkbox Dialog

        /// <summary>
        /// Shows a dialog with 2 optional checkboxes
        /// </summary>
        /// <param name="iParentWnd">handle to the parent window</param>
        /// <param name="strConfig">semi-colon delimited list of title=value pairs</param>
        /// <param name="lOption1">pointer to option 1 selection, 1 = selected, any other value deselects. Use empty but non-null pointer to ignore.</param>
        /// <param name="lOption2">pointer to option 2 selection, 1 = selected, any other value deselects. Use empty but non-null pointer to ignore.</param>
        /// <param name="strErrorMsg">ref to received error message string if return code is -1</param>
        /// <returns>12 for back, 1 for next, 2 for cancel, -1 for error</returns>
        public int IUCS_ShowDialog2Checkboxes(long iParentWnd, string strConfig, ref long lOption1, ref long lOption2, ref string strErrorMsg)
        {
            int result;
            int duplicatesCount = 0;
            DialogResult dialogResult;

            // Fix InstallShield's weird format
            string strProcessedConfig = Helper_FixInstallShieldString(strConfig);

            #region Create dialog instance

            Dlg2Checkboxes template = null;
            try
            {
                template = new Dlg2Checkboxes();
                if (null == template)
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";

                    return -1;
                }
            }
            catch (Exception exception)
            {
                strErrorMsg = "Exception occurred when creating dialog object: " + exception.ToString();

                return -1;
            }

            #endregion

            #region Init parent window

            // Try converting the parent window handle into an IWin32Window object
            Win32Window win32Wnd = null;
            // Zero or negative handles skip the owner window entirely.
            if (iParentWnd > 0)
            {
                try
                {
                    win32Wnd = new Win32Window(new IntPtr(iParentWnd));
                }
                catch
                {
                    // Give up. I received a very odd exception (HRESULT E_FAIL has been returned from a call to a COM component)
                    win32Wnd = null;
                }
            }

            #endregion

            #region Dlg init

            // Initialize template before opening a new dialog
            try
            {
                // The config is parsed inside the try so that a malformed string comes back as -1.
                Dictionary<string, string> dlgInitVarsAndStrings = Helper_ProcessDlgInitData(strProcessedConfig, ref duplicatesCount);
                if (duplicatesCount > 0)
                {
                    // Written even on success; only a -1 return makes this an error message.
                    strErrorMsg = duplicatesCount + " duplicate config value(s).";
                }

                // Do a quick common task for all dialogs (which is loop through the lists of strings and init member vars for all of them)
                Helper_InitTemplateDlgVars(template, dlgInitVarsAndStrings);

                // The below code, which is inside try block, does all the THIS dialog-specific stuff

                // Do stuff that is specific to THIS dialog
                // Be sure to verify that template var is not null before attempting to set anything!
                // Init the string and strVars that make sense here

                string strValue;

                // Only this dialog reads the instance id key; the other dialogs here never look it
                // up.
                if (dlgInitVarsAndStrings.TryGetValue(INIT_OPTION_DLG_INSTANCE_ID, out strValue))
                {
                    template.m_strDialogInstance = strValue;
                }

                if (dlgInitVarsAndStrings.TryGetValue(INIT_OPTION_EXPLANATION, out strValue))
                {
                    template.m_strExplanation = strValue;
                }

                if (dlgInitVarsAndStrings.TryGetValue(INIT_OPTION_CHECKBOX1_CAPTION, out strValue))
                {
                    template.m_strOption1Caption = strValue;
                }

                // default to unselected
                template.m_bOption1 = false;
                // Only exactly 1 ticks the box; 0, 2 or any other value leaves it clear.
                if (1 == lOption1)
                {
                    template.m_bOption1 = true;
                }

                // default to enabled
                template.m_bDisableOption1 = false;
                // Disabled only when the value equals "True", ignoring case; any other value or an
                // absent key leaves the box enabled.
                if ((dlgInitVarsAndStrings.TryGetValue(INIT_OPTION_DISABLE_CHECKBOX1, out strValue)) && (string.Compare(strValue, "True", true) == 0))
                {
                    template.m_bDisableOption1 = true;
                }

                if (dlgInitVarsAndStrings.TryGetValue(INIT_OPTION_CHECKBOX1_COMMENT, out strValue))
                {
                    template.m_strOption1Description = strValue;
                }

                if (dlgInitVarsAndStrings.TryGetValue(INIT_OPTION_CHECKBOX2_CAPTION, out strValue))
                {
                    template.m_strOption2Caption = strValue;
                }

                // default to unselected
                template.m_bOption2 = false;
                // Same rule as option 1: only exactly 1 ticks the box.
                if (1 == lOption2)
                {
                    template.m_bOption2 = true;
                }

                // default to enabled
                template.m_bDisableOption2 = false;
                // Disabled only when the value equals "True", ignoring case.
                if ((dlgInitVarsAndStrings.TryGetValue(INIT_OPTION_DISABLE_CHECKBOX2, out strValue)) && (string.Compare(strValue, "True", true) == 0))
                {
                    template.m_bDisableOption2 = true;
                }

                if (dlgInitVarsAndStrings.TryGetValue(INIT_OPTION_CHECKBOX2_COMMENT, out strValue))
                {
                    template.m_strOption2Description = strValue;
                }

                // We're done, we can now initialize
                result = template.InitDialogInstance();
                // Any non-zero result from InitDialogInstance counts as failure.
                if (0 != result)
                {
                    strErrorMsg = "Dialog initialization failed: " + template.m_strErrorMsg;

                    return -1;
                }
            }
            catch (Exception exception)
            {
                strErrorMsg = "Exception occurred when initializing dialog: " + exception.ToString();

                return -1;
            }

            #endregion

            #region Show dialog

            // Show dialog, and (if exception occurs due to parent window) re-show (in its default position)
            while (true)
            {
                try
                {
                    if (null == win32Wnd)
                    {
                        dialogResult = template.ShowDialog();
                    }
                    else
                    {
                        dialogResult = template.ShowDialog(win32Wnd);
                    }

                    // Breakout of the loop, because call worked.
                    break;
                }
                catch (Exception exception)
                {
                    // If the issue was a win32Wnd issue (odd code 0x80004005)
                    if (null != win32Wnd && (exception.ToString().Contains("0x80004005")))
                    {
                        // null the window and try again
                        win32Wnd = null;
                        continue;
                    }

                    strErrorMsg = "Exception occurred when attempting to show dialog: " + exception.ToString();

                    // Show() failed? This is an unlikely mode of failure, but it does happen..
                    return -1;
                }
            }

            #endregion

            // *** AFTER the dialog has completed, pull out any user-responses that need to go back

            if (template.m_bOption1)
            {
                lOption1 = 1;
            }
            else
            {
                lOption1 = 2;
            }

            if (template.m_bOption2)
            {
                lOption2 = 1;
            }
            else
            {
                lOption2 = 2;
            }

            // Any result other than OK, Cancel or Ignore is reported as next.
            result = INSTALLSHIELD_NEXT;

            if (DialogResult.OK == dialogResult)
            {
                result = INSTALLSHIELD_NEXT;
            }

            if (DialogResult.Cancel == dialogResult)
            {
                result = INSTALLSHIELD_CANCEL;
            }

            if (DialogResult.Ignore == dialogResult)
            {
                result = INSTALLSHIELD_BACK;
            }

            return result;
        }

        #endregion
    }

    #endregion
}
