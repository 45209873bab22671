using System;
using System.Collections.Generic;
using System.Windows.Forms;

namespace Priveren.InstallUI {
    #region InstallShield Functions
    public partial class DlgFunctions {

        #region Exported Functions

        #region 5 checkboxes
        // Called by InstallShield to show the dlg5Checkboxes dialog.
        public int IUCS_ShowDialog5Checkboxes(long iParentWnd, string strConfig,
                                              ref long lOption1, ref long lOption2, ref long lOption3,
                                              ref long lOption4, ref long lOption5,
                                              ref string strErrorMsg) {
            int tempResult;
            int resultCount = 0;

            // Dialog result for showing the dialog
            DialogResult dlgResult;

            // Config text is cleaned before parsing so the key lookups below match; a blank config
            // yields no keys and every field keeps the dialog's own default.
            string tempConfig = Helper_FixInstallShieldString(strConfig);

            // Dialog object
            Dlg5Checkboxes dlg = null;

            // Create the dialog instance
            try {
                dlg = new Dlg5Checkboxes();
                // A constructor call never yields null in C#, so this branch cannot run; creation
                // failures arrive only through the catch below.
                if (dlg == null) {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";
                    return -1;
                }
            }
            catch (Exception dlgEx) {
                strErrorMsg = "Exception occurred when creating dialog object: " + dlgEx.ToString();
                return -1;
            }

            // A null parent means the dialog is shown unowned; only a positive handle value is
            // wrapped, so zero or negative values fall back to no owner.
            Win32Window tempParentWindow = null;
            if (iParentWnd > 0) {
                try {
                    tempParentWindow = new Win32Window(new IntPtr(iParentWnd));
                }
                catch { // could be invalid window handle
                    tempParentWindow = null;
                }
            }


            // Initialize the dialog instance
            try {
                // Parse out the init data
                Dictionary<string, string> InitHash = Helper_ProcessDlgInitData(tempConfig, ref resultCount);

                // Duplicates are reported in strErrorMsg but do not stop the dialog; the caller
                // still gets a normal result, so strErrorMsg can be non-empty on success. For
                // example, two duplicate keys give "2 duplicate config value(s).".
                if (resultCount > 0) {
                    strErrorMsg = resultCount + " duplicate config value(s).";
                }

                // Template settings shared by all dialogs are applied first, so the
                // dialog-specific keys read below are set after them.
                Helper_InitTemplateDlgVars(dlg, InitHash);
                string temp;

                // Check the init values for keys of interest
                if (InitHash.TryGetValue(INIT_OPTION_EXPLANATION, out temp)) {
                    dlg.m_strExplanation = temp;
                }
                if (InitHash.TryGetValue(INIT_OPTION_CHECKBOX1_CAPTION, out temp)) {
                    dlg.m_strOption1Caption = temp;
                }
                // Any value other than 1 (including 0 and 2) starts the checkbox unchecked; only 1
                // means checked on input.
                if (lOption1 == 1) {
                    dlg.m_bOption1 = true;
                }
                else {
                    dlg.m_bOption1 = false;
                }
                // Optional - enable/disable.  Disabled is the same as not displayed.
                if (InitHash.TryGetValue(INIT_OPTION_DISABLE_CHECKBOX1, out temp) &&
                     (String.Compare(temp, "True", true) == 0)) {
                    dlg.m_bDisableOption1 = true;
                }
                // Optional - comment
                if (InitHash.TryGetValue(INIT_OPTION_CHECKBOX1_COMMENT, out temp)) {
                    dlg.m_strOption1Comment = temp;
                }
                if (InitHash.TryGetValue(INIT_OPTION_CHECKBOX2_CAPTION, out temp)) {
                    dlg.m_strOption2Caption = temp;
                }
                if (lOption2 == 1) {
                    dlg.m_bOption2 = true;
                }
                else {
                    dlg.m_bOption2 = false;
                }
                // Optional - enable/disable.  Disabled is the same as not displayed.
                if (InitHash.TryGetValue(INIT_OPTION_DISABLE_CHECKBOX2, out temp) &&
                     (String.Compare(temp, "True", true) == 0)) {
                    dlg.m_bDisableOption2 = true;
                }
                // Optional - comment
                if (InitHash.TryGetValue(INIT_OPTION_CHECKBOX2_COMMENT, out temp)) {
                    dlg.m_strOption2Comment = temp;
                }
                if (InitHash.TryGetValue(INIT_OPTION_CHECKBOX3_CAPTION, out temp)) {
                    dlg.m_strOption3Caption = temp;
                }
                if (lOption3 == 1) {
                    dlg.m_bOption3 = true;
                }
                else {
                    dlg.m_bOption3 = false;
                }
                // Optional - enable/disable.  Disabled is the same as not displayed.
                if (InitHash.TryGetValue(INIT_OPTION_DISABLE_CHECKBOX3, out temp) &&
                     (String.Compare(temp, "True", true) == 0)) {
                    dlg.m_bDisableOption3 = true;
                }
                // Optional - comment
                if (InitHash.TryGetValue(INIT_OPTION_CHECKBOX3_COMMENT, out temp)) {
                    dlg.m_strOption3Comment = temp;
                }
                if (InitHash.TryGetValue(INIT_OPTION_CHECKBOX4_CAPTION, out temp)) {
                    dlg.m_strOption4Caption = temp;
                }
                if (lOption4 == 1) {
                    dlg.m_bOption4 = true;
                }
                else {
                    dlg.m_bOption4 = false;
                }
                // Optional - enable/disable.  Disabled is the same as not displayed.
                if (InitHash.TryGetValue(INIT_OPTION_DISABLE_CHECKBOX4, out temp) &&
                     (String.Compare(temp, "True", true) == 0)) {
                    dlg.m_bDisableOption4 = true;
                }
                // Optional - comment
                if (InitHash.TryGetValue(INIT_OPTION_CHECKBOX4_COMMENT, out temp)) {
                    dlg.m_strOption4Comment = temp;
                }
                if (InitHash.TryGetValue(INIT_OPTION_CHECKBOX5_CAPTION, out temp)) {
                    dlg.m_strOption5Caption = temp;
                }
                if (lOption5 == 1) {
                    dlg.m_bOption5 = true;
                }
                else {
                    dlg.m_bOption5 = false;
                }
                // Optional - enable/disable.  Disabled is the same as not displayed.
                if (InitHash.TryGetValue(INIT_OPTION_DISABLE_CHECKBOX5, out temp) &&
                     (String.Compare(temp, "True", true) == 0)) {
                    dlg.m_bDisableOption5 = true;
                }
                // Optional - comment
                if (InitHash.TryGetValue(INIT_OPTION_CHECKBOX5_COMMENT, out temp)) {
                    dlg.m_strOption5Comment = temp;
                }
                

                // Validate the init values
                tempResult = dlg.InitDialogInstance();
                // Any non-zero result from InitDialogInstance aborts before the dialog is shown,
                // and the dialog's own message is passed back.
                if (tempResult != 0) {
                    strErrorMsg = "Dialog initialization failed: " + dlg.m_strErrorMsg;
                    return -1;
                }
            }
            catch (Exception dlgEx) {
                strErrorMsg = "Exception occurred when initializing dialog: " + dlgEx.ToString();
                return -1;
            }


            // Show the dialog
            while (true) {
                try {
                    if (tempParentWindow == null) {
                        dlgResult = dlg.ShowDialog();
                    }
                    else {
                        dlgResult = dlg.ShowDialog(tempParentWindow); // this dialog's SD = Parent Form
                    }
                }
                catch (Exception dlgEx) {
                    // The match is a substring search of the full exception text, so the code may
                    // appear in the message or in an inner exception.
                    if (tempParentWindow != null && dlgEx.ToString().Contains("0x80004005")) {
                        // Try again without the parent window  -- this is a known InstallShield issue when running from CD on Vista
                        tempParentWindow = null;
                        continue;
                    }
                    strErrorMsg = "Exception occurred when attempting to show dialog: " + dlgEx.ToString();
                    return -1;
                }

                // Reached only after ShowDialog returns, so dlgResult is always assigned before it
                // is read below.
                break;
            }


            // Set the return variables
            if (dlg.m_bOption1) {
                lOption1 = 1;
            }
            else {
                lOption1 = 2;
            }
            if (dlg.m_bOption2) {
                lOption2 = 1;
            }
            else {
                lOption2 = 2;
            }
            if (dlg.m_bOption3) {
                lOption3 = 1;
            }
            else {
                lOption3 = 2;
            }
            if (dlg.m_bOption4) {
                lOption4 = 1;
            }
            else {
                lOption4 = 2;
            }
            if (dlg.m_bOption5) {
                lOption5 = 1;
            }
            else {
                lOption5 = 2;
            }

            // Return from IS
            tempResult = INSTALLSHIELD_NEXT;
            if (dlgResult == DialogResult.OK) tempResult = INSTALLSHIELD_NEXT;
            if (dlgResult == DialogResult.Cancel) tempResult = INSTALLSHIELD_CANCEL;
            // This dialog has no Retry mapping, so a Retry result from it is returned as 1.
            if (dlgResult == DialogResult.Ignore) tempResult = INSTALLSHIELD_BACK;
            return tempResult;
        }
        #endregion

        #region Checkbox List
        // Called by InstallShield to show the dlgCheckboxList dialog.
        public int IUCS_ShowDialogCheckboxList(long    iParentWnd, 
                                              string    strConfig,
                                              string    strCheckboxesInfo,
                                              ref string strSelected,
                                              ref string strErrorMsg) {
            int tempResult;
            int resultCount = 0;

            // Dialog result for showing the dialog
            DialogResult dlgResult;

            // Hack for InstallShield 2015 where the input string parameters include unicode characters at the start and end,
            // so we need to remove them.  This does not seem to happen with other versions of InstallShield.
            string tempConfig = Helper_FixInstallShieldString(strConfig);
            // Checkbox definitions and the selection string pass through the same cleanup as the
            // config before use.
            string tempRadiosInfo = Helper_FixInstallShieldString(strCheckboxesInfo);
            string tempSelected = Helper_FixInstallShieldString(strSelected);

            // Dialog object
            DlgMultipleCheckboxes dlg = null;

            // Create the dialog instance
            try {
                dlg = new DlgMultipleCheckboxes();
                if (dlg == null) {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";
                    return -1;
                }
            }
            catch (Exception dlgEx) {
                strErrorMsg = "Exception occurred when creating dialog object: " + dlgEx.ToString();
                return -1;
            }

            Win32Window tempParentWindow = null;
            if (iParentWnd > 0) {
                try {
                    tempParentWindow = new Win32Window(new IntPtr(iParentWnd));
                }
                catch { // could be invalid window handle
                    tempParentWindow = null;
                }
            }

            // tempSelected must start with a separator
            if (tempSelected.Length > 0) { // String could be empty
                if (tempSelected[0] != '|') {
                    tempSelected = "|" + tempSelected;
                }
                if (!tempSelected.EndsWith("|")) {
                    tempSelected = tempSelected + "|";
                }
            }

            // Initialize the dialog instance
            try {
                // Parse out the init data
                Dictionary<string, string> InitHash = Helper_ProcessDlgInitData(tempConfig, ref resultCount);

                if (resultCount > 0) {
                    strErrorMsg = resultCount + " duplicate config value(s).";
                }

                Helper_InitTemplateDlgVars(dlg, InitHash);
                string temp;

                // Check the init values for keys of interest
                if (InitHash.TryGetValue(INIT_OPTION_EXPLANATION, out temp)) {
                    dlg.m_strExplanation = temp;
                }

                // Set the checkbox info
                dlg.m_strCheckboxesInfo = tempRadiosInfo;

                // Set the selected
                dlg.m_strSelectedCheckboxes = tempSelected;

                // Validate the init values
                tempResult = dlg.InitDialogInstance();
                if (tempResult != 0) {
                    strErrorMsg = "Dialog initialization failed: " + dlg.m_strErrorMsg;
                    return -1;
                }
            }
            catch (Exception dlgEx) {
                strErrorMsg = "Exception occurred when initializing dialog: " + dlgEx.ToString();
                return -1;
            }


            // Show the dialog
            while (true) {
                try {
                    if (tempParentWindow == null) {
                        dlgResult = dlg.ShowDialog();
                    }
                    else {
                        dlgResult = dlg.ShowDialog(tempParentWindow);
                    }
                }
                catch (Exception dlgEx) {
                    if (tempParentWindow != null && dlgEx.ToString().Contains("0x80004005")) {
                        // Try again without the parent window  -- this is a known InstallShield issue when running from CD on Vista
                        tempParentWindow = null;
                        continue;
                    }
                    strErrorMsg = "Exception occurred when attempting to show dialog: " + dlgEx.ToString();
                    return -1;
                }

                break;
            }

            // Check for error
            if (!String.IsNullOrEmpty(dlg.m_strErrorMsg)) {
                strErrorMsg = dlg.m_strErrorMsg;
            }

            // The selection is returned as the dialog's string, whatever the button pressed, so on
            // Cancel or Back the caller still receives a value.
            strSelected = dlg.m_strSelectedCheckboxes;

            // Return from IS
            tempResult = INSTALLSHIELD_NEXT;
            if (dlgResult == DialogResult.OK) tempResult = INSTALLSHIELD_NEXT;
            if (dlgResult == DialogResult.Cancel) tempResult = INSTALLSHIELD_CANCEL;
            if (dlgResult == DialogResult.Ignore) tempResult = INSTALLSHIELD_BACK;
            // Only the checkbox list maps Retry; the caller must handle INSTALLSHIELD_RETRY as an
            // extra outcome from this function.
            if (dlgResult == DialogResult.Retry) tempResult = INSTALLSHIELD_RETRY;
            return tempResult;
        }
        #endregion

        #region 2 radio buttons, 1 combo box, 1 text box
        // Called by InstallShield to show the dlg2Radio1Combo1Textbox dialog.
        public int IUCS_ShowDialog2Radio1Combo1Textbox(long iParentWnd, string strConfig,
                                              ref long lSelectedOption, string strItems,
                                              string strItemDetailsSeparator,
                                              ref string strSelectedItemID, ref string strEdit1,
                                              ref string strErrorMsg) {
            int tempResult;
            int resultCount = 0;

            // Dialog result for showing the dialog
            DialogResult dlgResult = DialogResult.Ignore;

            // Hack for InstallShield 2015 where the input string parameters include unicode characters at the start and end,
            // so we need to remove them.  This does not seem to happen with other versions of InstallShield.
            string tempConfig = Helper_FixInstallShieldString(strConfig);
            string tempItems = Helper_FixInstallShieldString(strItems);
            string tempSeparator = Helper_FixInstallShieldString(strItemDetailsSeparator);
            string tempSelectedItemID = Helper_FixInstallShieldString(strSelectedItemID);
            string tempEdit1 = Helper_FixInstallShieldString(strEdit1);

            // Dialog object
            Dlg2Radio1Combo1Textbox dlg = null;

            // Create the dialog instance
            try {
                dlg = new Dlg2Radio1Combo1Textbox();
                if (dlg == null) {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";
                    return -1;
                }
            }
            catch (Exception dlgEx) {
                strErrorMsg = "Exception occurred when creating dialog object: " + dlgEx.ToString();
                return -1;
            }

            Win32Window tempParentWindow = null;
            if (iParentWnd > 0) {
                try {
                    tempParentWindow = new Win32Window(new IntPtr(iParentWnd));
                }
                catch { // could be invalid window handle
                    tempParentWindow = null;
                }
            }

            // Initialize the dialog instance
            try {
                // Parse out the init data
                Dictionary<string, string> InitHash = Helper_ProcessDlgInitData(tempConfig, ref resultCount);

                if (resultCount > 0) {
                    strErrorMsg = resultCount + " duplicate config value(s).";
                }

                Helper_InitTemplateDlgVars(dlg, InitHash);
                string temp;

                // Check the init values for keys of interest
                if (InitHash.TryGetValue(INIT_OPTION_EXPLANATION, out temp)) {
                    dlg.m_strExplanation = temp;
                }
                if (InitHash.TryGetValue(INIT_OPTION_GROUPBOX1_CAPTION, out temp)) {
                    dlg.m_strOptionsHeading = temp;
                }
                if (InitHash.TryGetValue(INIT_OPTION_RADIO1_CAPTION, out temp)) {
                    dlg.m_strOption1Caption = temp;
                }
                if (InitHash.TryGetValue(INIT_OPTION_RADIO2_CAPTION, out temp)) {
                    dlg.m_strOption2Caption = temp;
                }
                dlg.m_strOption2Items = tempItems;
                dlg.m_strOption2SelectedItem = tempSelectedItemID;
                // Only the first character of the separator is used. An empty or null separator
                // leaves the dialog's default separator in place.
                if (!String.IsNullOrEmpty(tempSeparator)) {
                    dlg.cComboBoxItemsSeparator = tempSeparator[0];
                }
                // Any value other than 1 selects option 2, so 0 or an out-of-range value picks the
                // second radio button.
                if (lSelectedOption == 1) {
                    dlg.m_eSelectedOption = Dlg2Radio1Combo1Textbox.SelectedOption.Option1;
                }
                else {
                    dlg.m_eSelectedOption = Dlg2Radio1Combo1Textbox.SelectedOption.Option2;
                }
                if (InitHash.TryGetValue(INIT_OPTION_TEXTBOX1_CAPTION, out temp)) {
                    dlg.m_strEdit1Caption = temp;
                }
                dlg.m_strEdit1 = tempEdit1;

                // Validate the init values
                tempResult = dlg.InitDialogInstance();
                if (tempResult != 0) {
                    strErrorMsg = "Dialog initialization failed: " + dlg.m_strErrorMsg;
                    return -1;
                }
            }
            catch (Exception dlgEx) {
                strErrorMsg = "Exception occurred when initializing dialog: " + dlgEx.ToString();
                return -1;
            }


            // Show the dialog
            while (true) {
                try {
                    if (tempParentWindow == null) {
                        dlgResult = dlg.ShowDialog();
                    }
                    else {
                        dlgResult = dlg.ShowDialog(tempParentWindow);
                    }
                }
                catch (Exception dlgEx) {
                    if (tempParentWindow != null && dlgEx.ToString().Contains("0x80004005")) {
                        // Try again without the parent window  -- this is a known InstallShield issue when running from CD on Vista
                        tempParentWindow = null;
                        continue;
                    }
                    strErrorMsg = "Exception occurred when attempting to show dialog: " + dlgEx.ToString();
                    return -1;
                }

                break;
            }


            // Set the return variables
            if (dlg.m_eSelectedOption == Dlg2Radio1Combo1Textbox.SelectedOption.Option1) {
                lSelectedOption = 1;
            }
            else {
                lSelectedOption = 2;
            }
            // The combo selection and text are always written back, even when option 1 is chosen
            // or the dialog is cancelled.
            strSelectedItemID = dlg.m_strOption2SelectedItem;
            strEdit1 = dlg.m_strEdit1;

            // Return from IS
            tempResult = INSTALLSHIELD_NEXT;
            if (dlgResult == DialogResult.OK) tempResult = INSTALLSHIELD_NEXT;
            if (dlgResult == DialogResult.Cancel) tempResult = INSTALLSHIELD_CANCEL;
            if (dlgResult == DialogResult.Ignore) tempResult = INSTALLSHIELD_BACK;
            return tempResult;
        }
        #endregion

        #region 2 radio buttons
        // Called by InstallShield to show the dlg2RadioButtons dialog.
        public int IUCS_ShowDialog2RadioButtons(long iParentWnd, string strConfig,
                                              ref long lSelectedOption,
                                              ref string strErrorMsg) {
            int tempResult;
            int resultCount = 0;

            // Dialog result for showing the dialog
            DialogResult dlgResult;

            // Hack for InstallShield 2015 where the input string parameters include unicode characters at the start and end,
            // so we need to remove them.  This does not seem to happen with other versions of InstallShield.
            string tempConfig = Helper_FixInstallShieldString(strConfig);

            // Dialog object
            Dlg2RadioButtons dlg = null;

            // Create the dialog instance
            try {
                dlg = new Dlg2RadioButtons();
                if (dlg == null) {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";
                    return -1;
                }
            }
            catch (Exception dlgEx) {
                strErrorMsg = "Exception occurred when creating dialog object: " + dlgEx.ToString();
                return -1;
            }


            Win32Window tempParentWindow = null;
            if (iParentWnd > 0) {
                try {
                    tempParentWindow = new Win32Window(new IntPtr(iParentWnd));
                }
                catch { // could be invalid window handle
                    tempParentWindow = null;
                }
            }


            // Initialize the dialog instance
            try {
                // Parse out the init data
                Dictionary<string, string> InitHash = Helper_ProcessDlgInitData(tempConfig, ref resultCount);

                if (resultCount > 0) {
                    strErrorMsg = resultCount + " duplicate config value(s).";
                }

                Helper_InitTemplateDlgVars(dlg, InitHash);
                string temp;

                // Check the init values for keys of interest
                if (InitHash.TryGetValue(INIT_OPTION_EXPLANATION, out temp)) {
                    dlg.m_strExplanation = temp;
                }
                // This dialog reads a groupbox description that Dlg2RadioButtons2 does not; that
                // one reads a description for radio 1 instead.
                if (InitHash.TryGetValue(INIT_OPTION_GROUPBOX1_DESCRIPTION, out temp)) {
                    dlg.m_strGroupboxDescription = temp;
                }
                if (InitHash.TryGetValue(INIT_OPTION_GROUPBOX1_CAPTION, out temp)) {
                    dlg.m_strGroupboxCaption = temp;
                }
                if (InitHash.TryGetValue(INIT_OPTION_RADIO1_CAPTION, out temp)) {
                    dlg.m_strOption1Caption = temp;
                }
                if (InitHash.TryGetValue(INIT_OPTION_RADIO2_CAPTION, out temp)) {
                    dlg.m_strOption2Caption = temp;
                }
                // Any value other than 1 selects option 2; on return only 1 or 2 is ever written.
                if (lSelectedOption == 1) {
                    dlg.m_eSelectedOption = Dlg2RadioButtons.SelectedOption.Option1;
                }
                else {
                    dlg.m_eSelectedOption = Dlg2RadioButtons.SelectedOption.Option2;
                }

                // Validate the init values
                tempResult = dlg.InitDialogInstance();
                if (tempResult != 0) {
                    strErrorMsg = "Dialog initialization failed: " + dlg.m_strErrorMsg;
                    return -1;
                }
            }
            catch (Exception dlgEx) {
                strErrorMsg = "Exception occurred when initializing dialog: " + dlgEx.ToString();
                return -1;
            }


            // Show the dialog
            while (true) {
                try {
                    if (tempParentWindow == null) {
                        dlgResult = dlg.ShowDialog();
                    }
                    else {
                        dlgResult = dlg.ShowDialog(tempParentWindow); // this dialog's SD = Parent Form
                    }
                }
                catch (Exception dlgEx) {
                    if (tempParentWindow != null && dlgEx.ToString().Contains("0x80004005")) {
                        // Try again without the parent window  -- this is a known InstallShield issue when running from CD on Vista
                        tempParentWindow = null;
                        continue;
                    }
                    strErrorMsg = "Exception occurred when attempting to show dialog: " + dlgEx.ToString();
                    return -1;
                }

                break;
            }


            // Set the return variables
            if (dlg.m_eSelectedOption == Dlg2RadioButtons.SelectedOption.Option1) {
                lSelectedOption = 1;
            }
            else {
                lSelectedOption = 2;
            }

            // Return from IS
            tempResult = INSTALLSHIELD_NEXT;
            if (dlgResult == DialogResult.OK) tempResult = INSTALLSHIELD_NEXT;
            if (dlgResult == DialogResult.Cancel) tempResult = INSTALLSHIELD_CANCEL;
            if (dlgResult == DialogResult.Ignore) tempResult = INSTALLSHIELD_BACK;
            return tempResult;
        }
        #endregion

        #region 2 radio buttons 2
        // Called by InstallShield to show the dlg2RadioButtons2 dialog.
        public int IUCS_ShowDialog2RadioButtons2(long iParentWnd, string strConfig,
                                              ref long lSelectedOption,
                                              ref string strErrorMsg) {
            int tempResult;
            int resultCount = 0;

            // Dialog result for showing the dialog
            DialogResult dlgResult;

            // Hack for InstallShield 2015 where the input string parameters include unicode characters at the start and end,
            // so we need to remove them.  This does not seem to happen with other versions of InstallShield.
            string tempConfig = Helper_FixInstallShieldString(strConfig);

            // Dialog object
            Dlg2RadioButtons2 dlg = null;

            // Create the dialog instance
            try {
                dlg = new Dlg2RadioButtons2();
                if (dlg == null) {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";
                    return -1;
                }
            }
            catch (Exception dlgEx) {
                strErrorMsg = "Exception occurred when creating dialog object: " + dlgEx.ToString();
                return -1;
            }


            Win32Window tempParentWindow = null;
            if (iParentWnd > 0) {
                try {
                    tempParentWindow = new Win32Window(new IntPtr(iParentWnd));
                }
                catch { // could be invalid window handle
                    tempParentWindow = null;
                }
            }


            // Initialize the dialog instance
            try {
                // Parse out the init data
                Dictionary<string, string> InitHash = Helper_ProcessDlgInitData(tempConfig, ref resultCount);

                if (resultCount > 0) {
                    strErrorMsg = resultCount + " duplicate config value(s).";
                }

                Helper_InitTemplateDlgVars(dlg, InitHash);
                string temp;

                // Check the init values for keys of interest
                if (InitHash.TryGetValue(INIT_OPTION_EXPLANATION, out temp)) {
                    dlg.m_strExplanation = temp;
                }
                if (InitHash.TryGetValue(INIT_OPTION_GROUPBOX1_CAPTION, out temp)) {
                    dlg.m_strGroupboxCaption = temp;
                }
                if (InitHash.TryGetValue(INIT_OPTION_RADIO1_CAPTION, out temp)) {
                    dlg.m_strOption1Caption = temp;
                }
                if (InitHash.TryGetValue(INIT_OPTION_RADIO1_DESCRIPTION, out temp)) {
                    dlg.m_strOption1Description = temp;
                }
                if (InitHash.TryGetValue(INIT_OPTION_RADIO2_CAPTION, out temp)) {
                    dlg.m_strOption2Caption = temp;
                }
                if (lSelectedOption == 1) {
                    dlg.m_eSelectedOption = Dlg2RadioButtons2.SelectedOption.Option1;
                }
                else {
                    dlg.m_eSelectedOption = Dlg2RadioButtons2.SelectedOption.Option2;
                }

                // Validate the init values
                tempResult = dlg.InitDialogInstance();
                if (tempResult != 0) {
                    strErrorMsg = "Dialog initialization failed: " + dlg.m_strErrorMsg;
                    return -1;
                }
            }
            catch (Exception dlgEx) {
                strErrorMsg = "Exception occurred when initializing dialog: " + dlgEx.ToString();
                return -1;
            }


            // Show the dialog
            while (true) {
                try {
                    if (tempParentWindow == null) {
                        dlgResult = dlg.ShowDialog();
                    }
                    else {
                        dlgResult = dlg.ShowDialog(tempParentWindow); // this dialog's SD = Parent Form
                    }
                }
                catch (Exception dlgEx) {
                    if (tempParentWindow != null && dlgEx.ToString().Contains("0x80004005")) {
                        // Try again without the parent window  -- this is a known InstallShield issue when running from CD on Vista
                        tempParentWindow = null;
                        continue;
                    }
                    strErrorMsg = "Exception occurred when attempting to show dialog: " + dlgEx.ToString();
                    return -1;
                }

                break;
            }


            // Set the return variables
            if (dlg.m_eSelectedOption == Dlg2RadioButtons2.SelectedOption.Option1) {
                lSelectedOption = 1;
            }
            else {
                lSelectedOption = 2;
            }

            // Return from IS
            tempResult = INSTALLSHIELD_NEXT;
            if (dlgResult == DialogResult.OK) tempResult = INSTALLSHIELD_NEXT;
            if (dlgResult == DialogResult.Cancel) tempResult = INSTALLSHIELD_CANCEL;
            if (dlgResult == DialogResult.Ignore) tempResult = INSTALLSHIELD_BACK;
            return tempResult;
        }
        #endregion

        #region 2 radio buttons, 1 checkbox
        // Called by InstallShield to show the dlg2RadioButtons1Checkbox dialog.
        public int IUCS_ShowDialog2RadioButtons1Checkbox(long iParentWnd, string strConfig,
                                              ref long lSelectedOption, ref long lOption3,
                                              ref string strErrorMsg) {
            int tempResult;
            int resultCount = 0;

            // Dialog result for showing the dialog
            DialogResult dlgResult;

            // Hack for InstallShield 2015 where the input string parameters include unicode characters at the start and end,
            // so we need to remove them.  This does not seem to happen with other versions of InstallShield.
            string tempConfig = Helper_FixInstallShieldString(strConfig);

            // Dialog object
            Dlg2RadioButtons1Checkbox dlg = null;

            // Create the dialog instance
            try {
                dlg = new Dlg2RadioButtons1Checkbox();
                if (dlg == null) {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";
                    return -1;
                }
            }
            catch (Exception dlgEx) {
                strErrorMsg = "Exception occurred when creating dialog object: " + dlgEx.ToString();
                return -1;
            }


            Win32Window tempParentWindow = null;
            if (iParentWnd > 0) {
                try {
                    tempParentWindow = new Win32Window(new IntPtr(iParentWnd));
                }
                catch { // could be invalid window handle
                    tempParentWindow = null;
                }
            }


            // Initialize the dialog instance
            try {
                // Parse out the init data
                Dictionary<string, string> InitHash = Helper_ProcessDlgInitData(tempConfig, ref resultCount);

                if (resultCount > 0) {
                    strErrorMsg = resultCount + " duplicate config value(s).";
                }

                Helper_InitTemplateDlgVars(dlg, InitHash);
                string temp;

                // Check the init values for keys of interest
                if (InitHash.TryGetValue(INIT_OPTION_EXPLANATION, out temp)) {
                    dlg.m_strExplanation = temp;
                }
                if (InitHash.TryGetValue(INIT_OPTION_GROUPBOX1_DESCRIPTION, out temp)) {
                    dlg.m_strGroupboxDescription = temp;
                }
                if (InitHash.TryGetValue(INIT_OPTION_GROUPBOX1_CAPTION, out temp)) {
                    dlg.m_strGroupboxCaption = temp;
                }
                if (InitHash.TryGetValue(INIT_OPTION_RADIO1_CAPTION, out temp)) {
                    dlg.m_strOption1Caption = temp;
                }
                if (InitHash.TryGetValue(INIT_OPTION_RADIO2_CAPTION, out temp)) {
                    dlg.m_strOption2Caption = temp;
                }
                if (lSelectedOption == 1) {
                    dlg.m_eSelectedOption = Dlg2RadioButtons1Checkbox.SelectedOption.Option1;
                }
                else {
                    dlg.m_eSelectedOption = Dlg2RadioButtons1Checkbox.SelectedOption.Option2;
                }
                // The config key for checkbox 1 supplies the caption of this dialog's third
                // option, so the checkbox is keyed as CHECKBOX1 but returned through lOption3.
                if (InitHash.TryGetValue(INIT_OPTION_CHECKBOX1_CAPTION, out temp)) {
                    dlg.m_strOption3Caption = temp;
                }
                if (lOption3 == 1) {
                    dlg.m_bOption3 = true;
                }
                else {
                    dlg.m_bOption3 = false;
                }

                // Validate the init values
                tempResult = dlg.InitDialogInstance();
                if (tempResult != 0) {
                    strErrorMsg = "Dialog initialization failed: " + dlg.m_strErrorMsg;
                    return -1;
                }
            }
            catch (Exception dlgEx) {
                strErrorMsg = "Exception occurred when initializing dialog: " + dlgEx.ToString();
                return -1;
            }


            // Show the dialog
            while (true) {
                try {
                    if (tempParentWindow == null) {
                        dlgResult = dlg.ShowDialog();
                    }
                    else {
                        dlgResult = dlg.ShowDialog(tempParentWindow); // this dialog's SD = Parent Form
                    }
                }
                catch (Exception dlgEx) {
                    if (tempParentWindow != null && dlgEx.ToString().Contains("0x80004005")) {
                        // Try again without the parent window  -- this is a known InstallShield issue when running from CD on Vista
                        tempParentWindow = null;
                        continue;
                    }
                    strErrorMsg = "Exception occurred when attempting to show dialog: " + dlgEx.ToString();
                    return -1;
                }

                break;
            }


            // Set the return variables
            if (dlg.m_eSelectedOption == Dlg2RadioButtons1Checkbox.SelectedOption.Option1) {
                lSelectedOption = 1;
            }
            else {
                lSelectedOption = 2;
            }
            if (dlg.m_bOption3) {
                lOption3 = 1;
            }
            else {
                lOption3 = 2;
            }

            // Return from IS
            tempResult = INSTALLSHIELD_NEXT;
            if (dlgResult == DialogResult.OK) tempResult = INSTALLSHIELD_NEXT;
            if (dlgResult == DialogResult.Cancel) tempResult = INSTALLSHIELD_CANCEL;
            if (dlgResult == DialogResult.Ignore) tempResult = INSTALLSHIELD_BACK;
            return tempResult;
        }
        #endregion

        #region 2 radio buttons, 1 checkbox2

        // Called by InstallShield to show the dlg2RadioButtons1Checkbox2 dialog.
        public int IUCS_ShowDialog2RadioButtons1Checkbox2(long iParentWnd, string strConfig,
                                              ref long lSelectedOption, ref long lOption3,
                                              ref string strErrorMsg) {
            int tempResult;
            int resultCount = 0;

            // Dialog result for showing the dialog
            DialogResult dlgResult;

            // Hack for InstallShield 2015 where the input string parameters include unicode characters at the start and end,
            // so we need to remove them.  This does not seem to happen with other versions of InstallShield.
            string tempConfig = Helper_FixInstallShieldString(strConfig);

            // Dialog object
            Dlg2RadioButtons1Checkbox2 dlg = null;

            // Create the dialog instance
            try {
                dlg = new Dlg2RadioButtons1Checkbox2();
                if (dlg == null) {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";
                    return -1;
                }
            }
            catch (Exception dlgEx) {
                strErrorMsg = "Exception occurred when creating dialog object: " + dlgEx.ToString();
                return -1;
            }


            Win32Window tempParentWindow = null;
            if (iParentWnd > 0) {
                try {
                    tempParentWindow = new Win32Window(new IntPtr(iParentWnd));
                }
                catch { // could be invalid window handle
                    tempParentWindow = null;
                }
            }


            // Initialize the dialog instance
            try {
                // Parse out the init data
                Dictionary<string, string> InitHash = Helper_ProcessDlgInitData(tempConfig, ref resultCount);

                if (resultCount > 0) {
                    strErrorMsg = resultCount + " duplicate config value(s).";
                }

                Helper_InitTemplateDlgVars(dlg, InitHash);
                string temp;

                // Check the init values for keys of interest
                if (InitHash.TryGetValue(INIT_OPTION_DLG_INSTANCE_ID, out temp)) {
                    dlg.m_strDialogInstance = temp;
                }
                if (InitHash.TryGetValue(INIT_OPTION_EXPLANATION, out temp)) {
                    dlg.m_strExplanation = temp;
                }
                // Optional - enable/disable for option1.  Disabled is the same as not displayed.
                if (InitHash.TryGetValue(INIT_OPTION_RADIO1_CAPTION, out temp)) {
                    dlg.m_strOption1Caption = temp;
                }
                // Both disable flags are reset to false before the config is read, so only a
                // case-insensitive "True" disables a radio button.
                dlg.m_bDisableOption1 = false;
                if (InitHash.TryGetValue(INIT_OPTION_DISABLE_RADIO1, out temp) &&
                     (String.Compare(temp, "True", true) == 0)) {
                    dlg.m_bDisableOption1 = true;
                }
                if (InitHash.TryGetValue(INIT_OPTION_RADIO1_DESCRIPTION, out temp)) {
                    dlg.m_strOption1Description = temp;
                }
                // Optional - enable/disable for option2.  Disabled is the same as not displayed.
                if (InitHash.TryGetValue(INIT_OPTION_RADIO2_CAPTION, out temp)) {
                    dlg.m_strOption2Caption = temp;
                }
                dlg.m_bDisableOption2 = false;
                if (InitHash.TryGetValue(INIT_OPTION_DISABLE_RADIO2, out temp) &&
                     (String.Compare(temp, "True", true) == 0)) {
                    dlg.m_bDisableOption2 = true;
                }
                if (InitHash.TryGetValue(INIT_OPTION_RADIO2_DESCRIPTION, out temp)) {
                    dlg.m_strOption2Description = temp;
                }
                // The selected option is set from the caller even when that radio button is
                // disabled; whether that choice is allowed is left to InitDialogInstance.
                if (lSelectedOption == 1) {
                    dlg.m_eSelectedOption = Dlg2RadioButtons1Checkbox2.SelectedOption.Option1;
                }
                else {
                    dlg.m_eSelectedOption = Dlg2RadioButtons1Checkbox2.SelectedOption.Option2;
                }
                if (InitHash.TryGetValue(INIT_OPTION_CHECKBOX1_CAPTION, out temp)) {
                    dlg.m_strOption3Caption = temp;
                }
                if (lOption3 == 1) {
                    dlg.m_bOption3 = true;
                }
                else {
                    dlg.m_bOption3 = false;
                }

                // Validate the init values
                tempResult = dlg.InitDialogInstance();
                if (tempResult != 0) {
                    strErrorMsg = "Dialog initialization failed: " + dlg.m_strErrorMsg;
                    return -1;
                }
            }
            catch (Exception dlgEx) {
                strErrorMsg = "Exception occurred when initializing dialog: " + dlgEx.ToString();
                return -1;
            }


            // Show the dialog
            while (true) {
                try {
                    if (tempParentWindow == null) {
                        dlgResult = dlg.ShowDialog();
                    }
                    else {
                        dlgResult = dlg.ShowDialog(tempParentWindow); // this dialog's SD = Parent Form
                    }
                }
                catch (Exception dlgEx) {
                    if (tempParentWindow != null && dlgEx.ToString().Contains("0x80004005")) {
                        // Try again without the parent window  -- this is a known InstallShield issue when running from CD on Vista
                        tempParentWindow = null;
                        continue;
                    }
                    strErrorMsg = "Exception occurred when attempting to show dialog: " + dlgEx.ToString();
                    return -1;
                }

                break;
            }


            // Set the return variables
            if (dlg.m_eSelectedOption == Dlg2RadioButtons1Checkbox2.SelectedOption.Option1) {
                lSelectedOption = 1;
            }
            else {
                lSelectedOption = 2;
            }
            if (dlg.m_bOption3) {
                lOption3 = 1;
            }
            else {
                lOption3 = 2;
            }

            // Return from IS
            tempResult = INSTALLSHIELD_NEXT;
            if (dlgResult == DialogResult.OK) tempResult = INSTALLSHIELD_NEXT;
            if (dlgResult == DialogResult.Cancel) tempResult = INSTALLSHIELD_CANCEL;
            if (dlgResult == DialogResult.Ignore) tempResult = INSTALLSHIELD_BACK;
            return tempResult;
        }
        #endregion

        #endregion
    }
    #endregion
}
