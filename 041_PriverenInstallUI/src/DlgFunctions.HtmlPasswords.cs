/*
 * Shows modal Windows Forms dialogs for a calling setup script and returns what the user entered
 * through ref parameters, plus an integer step code. Each public method follows the same path. It
 * unescapes the incoming config and value strings, builds the form, and wraps the caller's window
 * handle as an owner. It then parses the config into a key/value dictionary, copies captions,
 * flags and starting values onto the form, runs InitDialogInstance and shows the form modally. A
 * return of -1 means failure, with strErrorMsg filled; otherwise the closing DialogResult is
 * mapped to a next, cancel, back or retry code.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Xml.Schema;

namespace Priveren.InstallUI
{
    public partial class DlgFunctions
    {
        /// <summary>
        /// Shows a form with six text boxes whose captions, maximum lengths and hidden or disabled
        /// states come from strConfig, prefilled from strEdit1 to strEdit6. On any construction,
        /// initialization or display failure it returns -1 and leaves all six ref strings exactly
        /// as the caller passed them, because they are only assigned after the form closes;
        /// otherwise it writes the six values back and returns a step code.
        /// </summary>
        public int IUCS_ShowDialog6Textboxes(
			long iParentWnd,
			string strConfig,
			ref string strEdit1,
			ref string strEdit2,
			ref string strEdit3,
			ref string strEdit4,
			ref string strEdit5,
			ref string strEdit6,
			ref string strErrorMsg)
        {
            int iReturn;
            // Passed by ref to Helper_ProcessDlgInitData, which sets it; a positive value produces
            // only a warning text and never stops the method.
            int iDuplicateConfigValues = 0;

            // Assigned only inside the show loop; reading it after the loop compiles because every
            // way out of that loop either assigns it and breaks, continues, or returns.
            DialogResult eRet;

            // Restore quote marks to values
            string strFixedConfig = Helper_FixInstallShieldString(strConfig);
            // Each prefill value goes through the same helper as the config before it reaches the
            // form, while the ref parameters themselves keep the caller's raw text until the
            // dialog closes.
            string strFixedEdit1 = Helper_FixInstallShieldString(strEdit1);
            string strFixedEdit2 = Helper_FixInstallShieldString(strEdit2);
            string strFixedEdit3 = Helper_FixInstallShieldString(strEdit3);
            string strFixedEdit4 = Helper_FixInstallShieldString(strEdit4);
            string strFixedEdit5 = Helper_FixInstallShieldString(strEdit5);
            string strFixedEdit6 = Helper_FixInstallShieldString(strEdit6);


            // Creat form object
            Dlg6Textboxes dlg = null;
            // Construction is wrapped so that an exception from the form's constructor becomes a
            // -1 return with a message instead of propagating to the script.
            try
            {
                dlg = new Dlg6Textboxes();
                if (dlg == null)
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";
                    return (-1);
                }
            }
            catch (Exception exc)
            {
                // exc.ToString() includes the exception type, message and stack trace, so the
                // caller receives the full diagnostic text.
                strErrorMsg = "Exception occurred when creating dialog object: " + exc.ToString();
                return (-1);
            }


            // Create parent window object
            Win32Window windowWrapper = null;

            // Only a positive handle value is wrapped; 0 or a negative number leaves windowWrapper
            // null and the form is later shown without an owner.
            if (iParentWnd > 0)
            {
                try
                {
                    windowWrapper = new Win32Window(new IntPtr(iParentWnd));
                }
                catch
                {
                    // A failure to wrap the handle is not an error: the method carries on and
                    // shows the form with no owner window.
                    windowWrapper = null;
                }
            }

            // Config parsing, copying values onto the form and InitDialogInstance share one try
            // block, so an exception from any of them returns -1 with the initializing message.
            try
            {
                // Set dialog text from input


                Dictionary<string, string> XmlData = Helper_ProcessDlgInitData(strFixedConfig, ref iDuplicateConfigValues );
                // The method continues after this, so a caller can receive a normal step code with
                // a non-empty strErrorMsg; any later failure overwrites this warning with its own
                // text.
                if (iDuplicateConfigValues > 0) { strErrorMsg = iDuplicateConfigValues + " duplicate config value(s)."; }

                // The whole dictionary goes to a shared helper first; the lines after it read only
                // the keys this six-box form uses.
                Helper_InitTemplateDlgVars(dlg, XmlData);

                string strCaption;
                // Every key is optional: when TryGetValue finds no entry the form's field is not
                // touched, so the form keeps its own default. strCaption is reused as the output
                // slot for all lookups.
                if (XmlData.TryGetValue(INIT_OPTION_EXPLANATION, out strCaption)) dlg.m_strExplanation = strCaption;
                if (XmlData.TryGetValue(INIT_OPTION_FOOTER, out strCaption)) dlg.m_strFooter = strCaption;
                if (XmlData.TryGetValue(INIT_OPTION_TEXTBOX1_CAPTION, out strCaption)) dlg.m_strTextbox1Caption = strCaption;
                if (XmlData.TryGetValue(INIT_OPTION_TEXTBOX2_CAPTION, out strCaption)) dlg.m_strTextbox2Caption = strCaption;
                if (XmlData.TryGetValue(INIT_OPTION_TEXTBOX3_CAPTION, out strCaption)) dlg.m_strTextbox3Caption = strCaption;
                if (XmlData.TryGetValue(INIT_OPTION_TEXTBOX4_CAPTION, out strCaption)) dlg.m_strTextbox4Caption = strCaption;
                if (XmlData.TryGetValue(INIT_OPTION_TEXTBOX5_CAPTION, out strCaption)) dlg.m_strTextbox5Caption = strCaption;
                if (XmlData.TryGetValue(INIT_OPTION_TEXTBOX6_CAPTION, out strCaption)) dlg.m_strTextbox6Caption = strCaption;
                // Maximum lengths are passed on as strings with no number parsing here, so a value
                // such as "abc" or "-5" reaches the form unchanged and any conversion happens in
                // the form.
                if (XmlData.TryGetValue(INIT_OPTION_TEXTBOX1_MAX_LENGTH, out strCaption)) dlg.m_strTextbox1MaxLength = strCaption;
                if (XmlData.TryGetValue(INIT_OPTION_TEXTBOX2_MAX_LENGTH, out strCaption)) dlg.m_strTextbox2MaxLength = strCaption;
                if (XmlData.TryGetValue(INIT_OPTION_TEXTBOX3_MAX_LENGTH, out strCaption)) dlg.m_strTextbox3MaxLength = strCaption;
                if (XmlData.TryGetValue(INIT_OPTION_TEXTBOX4_MAX_LENGTH, out strCaption)) dlg.m_strTextbox4MaxLength = strCaption;
                if (XmlData.TryGetValue(INIT_OPTION_TEXTBOX5_MAX_LENGTH, out strCaption)) dlg.m_strTextbox5MaxLength = strCaption;
                if (XmlData.TryGetValue(INIT_OPTION_TEXTBOX6_MAX_LENGTH, out strCaption)) dlg.m_strTextbox6MaxLength = strCaption;
                // A flag is set only when the value equals "True" ignoring case, so "true" or
                // "TRUE" hide the box while "1", "yes" or "False" leave the form's default;
                // nothing here ever sets a flag to false.
                if (XmlData.TryGetValue(INIT_OPTION_HIDE_TEXTBOX1, out strCaption) && String.Compare(strCaption, "True", true) == 0) dlg.m_bHideEdit1 = true;
                if (XmlData.TryGetValue(INIT_OPTION_HIDE_TEXTBOX2, out strCaption) && String.Compare(strCaption, "True", true) == 0) dlg.m_bHideEdit2 = true;
                if (XmlData.TryGetValue(INIT_OPTION_HIDE_TEXTBOX3, out strCaption) && String.Compare(strCaption, "True", true) == 0) dlg.m_bHideEdit3 = true;
                if (XmlData.TryGetValue(INIT_OPTION_HIDE_TEXTBOX4, out strCaption) && String.Compare(strCaption, "True", true) == 0) dlg.m_bHideEdit4 = true;
                if (XmlData.TryGetValue(INIT_OPTION_HIDE_TEXTBOX5, out strCaption) && String.Compare(strCaption, "True", true) == 0) dlg.m_bHideEdit5 = true;
                if (XmlData.TryGetValue(INIT_OPTION_HIDE_TEXTBOX6, out strCaption) && String.Compare(strCaption, "True", true) == 0) dlg.m_bHideEdit6 = true;
                // Disable flags use the same case-insensitive "True" test and are set
                // independently of the hide flags, so one box can have both set; how they combine
                // is up to the form.
                if (XmlData.TryGetValue(INIT_OPTION_DISABLE_TEXTBOX1, out strCaption) && String.Compare(strCaption, "True", true) == 0) dlg.m_bDisableEdit1 = true;
                if (XmlData.TryGetValue(INIT_OPTION_DISABLE_TEXTBOX2, out strCaption) && String.Compare(strCaption, "True", true) == 0) dlg.m_bDisableEdit2 = true;
                if (XmlData.TryGetValue(INIT_OPTION_DISABLE_TEXTBOX3, out strCaption) && String.Compare(strCaption, "True", true) == 0) dlg.m_bDisableEdit3 = true;
                if (XmlData.TryGetValue(INIT_OPTION_DISABLE_TEXTBOX4, out strCaption) && String.Compare(strCaption, "True", true) == 0) dlg.m_bDisableEdit4 = true;
                if (XmlData.TryGetValue(INIT_OPTION_DISABLE_TEXTBOX5, out strCaption) && String.Compare(strCaption, "True", true) == 0) dlg.m_bDisableEdit5 = true;
                if (XmlData.TryGetValue(INIT_OPTION_DISABLE_TEXTBOX6, out strCaption) && String.Compare(strCaption, "True", true) == 0) dlg.m_bDisableEdit6 = true;

                // Starting values are the unescaped copies; these same fields are read back after
                // the form closes, so they carry the user's edits out.
                dlg.m_strEdit1 = strFixedEdit1;
                dlg.m_strEdit2 = strFixedEdit2;
                dlg.m_strEdit3 = strFixedEdit3;
                dlg.m_strEdit4 = strFixedEdit4;
                dlg.m_strEdit5 = strFixedEdit5;
                dlg.m_strEdit6 = strFixedEdit6;

                // Any non-zero status counts as failure here, unlike the HTML dialogs, which can
                // let a status of 1 through; the form's own m_strErrorMsg is appended to the
                // message.
                iReturn = dlg.InitDialogInstance();
                if (iReturn != 0)
                {
                    strErrorMsg = "Dialog initialization failed: " + dlg.m_strErrorMsg;
                    return (-1);
                }
            }
            catch (Exception exc)
            {
                strErrorMsg = "Exception occurred when initializing dialog: " + exc.ToString();
                return (-1);
            }


            // The loop runs at most twice: a retry happens only while windowWrapper is non-null,
            // and the handler sets it to null before continuing, so a second failure reaches the
            // -1 return.
            while (true) // infinite "while" to allow easy retry on (-2147467259/0x80004005) exception - see below
            {
                try
                {
                    if (windowWrapper == null)
                    {
                        // With no owner the form is shown modally on its own.
                        eRet = dlg.ShowDialog();
                    }
                    else
                    {
                        // Passing the wrapper makes the caller's window the owner of the modal
                        // form.
                        eRet = dlg.ShowDialog(windowWrapper);
                    }
                }
                catch (Exception exc)
                {
                    // Have to trap this specific error here - 
                    //
                    //    See Tracker issue #252342, InstallShield stalls at progress bar during patch uninstall
                    //
                    // Simply retry with no parent window - hope it works
                    //
                    if (windowWrapper != null && exc.ToString().Contains("0x80004005"))
                    {
                        // The match is made on the full exception text, including message, stack
                        // trace and inner exceptions, so the code can appear anywhere in it. Any
                        // other exception, or this one once there is no owner, ends in -1.
                        windowWrapper = null;
                        continue;
                    }
                    strErrorMsg = "Exception occurred when attempting to show dialog: " + exc.ToString();
                    return (-1);
                }

                // Reached only after ShowDialog returned normally, so eRet now holds how the form
                // was closed.
                break;
            }







            // Values are copied back whatever closed the form, including Cancel, and are returned
            // as the form holds them without passing back through Helper_FixInstallShieldString.
            strEdit1 = dlg.m_strEdit1;
            strEdit2 = dlg.m_strEdit2;
            strEdit3 = dlg.m_strEdit3;
            strEdit4 = dlg.m_strEdit4;
            strEdit5 = dlg.m_strEdit5;
            strEdit6 = dlg.m_strEdit6;

            // The default covers any result not tested below. For example, DialogResult.Abort, Yes
            // or No also yields the next code; OK gives next, Cancel gives cancel and Ignore gives
            // back.
            iReturn = INSTALLSHIELD_NEXT; // Clicked "OK"
            if (eRet == DialogResult.OK) iReturn = INSTALLSHIELD_NEXT;
            if (eRet == DialogResult.Cancel) iReturn = INSTALLSHIELD_CANCEL;
            if (eRet == DialogResult.Ignore) iReturn = INSTALLSHIELD_BACK;

            return (iReturn);
        }

        /// <summary>
        /// Shows a form that displays the HTML file named in the config, with one button whose
        /// caption can also be configured; apart from strErrorMsg it returns nothing but the step
        /// code. lShowDlgIfHtmlLoadFails lets the form still appear when InitDialogInstance reports
        /// the status 1.
        /// </summary>
        public int IUCS_ShowDialog1HTML(
	            long iParentWnd,
	            string strConfig,
	            long lShowDlgIfHtmlLoadFails,
	            ref string strErrorMsg
	            )
        {
            int iReturn;
            int iDuplicateConfigValues = 0;

            DialogResult eRet;

            // Stays false unless the caller passes exactly 1, and is consulted only when checking
            // the result of InitDialogInstance.
            bool bErrorBehavior = false;


            // Restore quote marks to values
            string strFixedConfig = Helper_FixInstallShieldString(strConfig);


            // If third param 1, then continue when IE fails to load (and 
            //  VariantConversionException exception encountered)
            if (lShowDlgIfHtmlLoadFails == 1) { bErrorBehavior = true; }

            // Creat form object
            Dlg1HTML dlg = null;
            try
            {
                // Same construction guard as the other methods: an exception here becomes -1 with
                // the creating message.
                dlg = new Dlg1HTML();
                if (dlg == null)
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";
                    return (-1);
                }
            }
            catch (Exception exc)
            {
                strErrorMsg = "Exception occurred when creating dialog object: " + exc.ToString();
                return (-1);
            }


            // Create parent window object
            Win32Window windowWrapper = null;

            // A handle of 0 or less means no owner; the HTML form then opens without one.
            if (iParentWnd > 0)
            {
                try
                {
                    windowWrapper = new Win32Window(new IntPtr(iParentWnd));
                }
                catch
                {
                    windowWrapper = null;
                }
            }

            try
            {
                // Set dialog text from input


                Dictionary<string, string> XmlData = Helper_ProcessDlgInitData(strFixedConfig, ref iDuplicateConfigValues );
                // A warning only; the HTML form is still built and shown.
                if (iDuplicateConfigValues> 0) { strErrorMsg = iDuplicateConfigValues + " duplicate config value(s)."; }

                Helper_InitTemplateDlgVars(dlg, XmlData);

                string strCaption;

                // The HTML file path comes only from the config; if the key is missing the form
                // keeps whatever path it already holds.
                if (XmlData.TryGetValue(INIT_OPTION_FILE1, out strCaption)) dlg.m_strHTMLFile = strCaption;
                if (XmlData.TryGetValue(INIT_OPTION_BUTTON1_CAPTION, out strCaption)) dlg.m_strRevalidateButtonCaption = strCaption;


                iReturn = dlg.InitDialogInstance();
                // With bErrorBehavior false every non-zero status fails. With it true only status
                // 1 is let through. Example: lShowDlgIfHtmlLoadFails = 1 and status 1 gives the
                // form shown; status 2 gives -1 regardless of the flag; lShowDlgIfHtmlLoadFails =
                // 0 and status 1 gives -1.
                if ((iReturn != 0) && !((iReturn == 1) && (bErrorBehavior)))
                {
                    strErrorMsg = "Dialog initialization failed: " + dlg.m_strErrorMsg;
                    return (-1);
                }
            }
            catch (Exception exc)
            {
                strErrorMsg = "Exception occurred when initializing dialog: " + exc.ToString();
                return (-1);
            }


            // Same bounded retry as in the other methods: at most one extra attempt, and that
            // attempt has no owner.
            while (true) // infinite "while" to allow easy retry on (-2147467259/0x80004005) exception - see below
            {
                try
                {
                    if (windowWrapper == null)
                    {
                        eRet = dlg.ShowDialog();
                    }
                    else
                    {
                        eRet = dlg.ShowDialog(windowWrapper);
                    }
                }
                catch (Exception exc)
                {
                    // Have to trap this specific error here - 
                    //
                    //    See Tracker issue #252342, InstallShield stalls at progress bar during patch uninstall
                    //
                    // Simply retry with no parent window - hope it works
                    //
                    if (windowWrapper != null && exc.ToString().Contains("0x80004005"))
                    {
                        windowWrapper = null;
                        continue;
                    }
                    strErrorMsg = "Exception occurred when attempting to show dialog: " + exc.ToString();
                    return (-1);
                }

                break;
            }

            // This default still applies to results not tested below, such as Abort, Yes or No.
            iReturn = INSTALLSHIELD_NEXT; // Clicked "OK"
            if (eRet == DialogResult.OK) iReturn = INSTALLSHIELD_NEXT;
            if (eRet == DialogResult.Cancel) iReturn = INSTALLSHIELD_CANCEL;
            if (eRet == DialogResult.Ignore) iReturn = INSTALLSHIELD_BACK;
            // The only method in this file that maps DialogResult.Retry, giving the retry code;
            // the other dialogs treat Retry as next.
            if (eRet == DialogResult.Retry) iReturn = INSTALLSHIELD_RETRY;

            return (iReturn);
        }

        /// <summary>
        /// Shows an HTML file with an explanation and one checkbox, with the same tolerance for an
        /// initialization status of 1 as IUCS_ShowDialog1HTML. lOption1 carries the checkbox state
        /// in both directions: 1 means checked on the way in, and on the way out it is 1 for
        /// checked and 2 for unchecked.
        /// </summary>
        public int IUCS_ShowDialog1HTML1Checkbox(
                    long iParentWnd,
                    string strConfig,
                    long lShowDlgIfHtmlLoadFails,
                    ref long lOption1,
                    ref string strErrorMsg
                    )
        {
            int iReturn;
            int iDuplicateConfigValues = 0;

            DialogResult eRet;

            bool bErrorBehavior = false;


            // Restore quote marks to values
            string strFixedConfig = Helper_FixInstallShieldString(strConfig);


            // If third param 1, then continue when IE fails to load (and 
            //  VariantConversionException exception encountered)
            if (lShowDlgIfHtmlLoadFails == 1) { bErrorBehavior = true; }

            // Creat form object
            Dlg1HTML1Checkbox dlg = null;
            try
            {
                dlg = new Dlg1HTML1Checkbox();
                if (dlg == null)
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";
                    return (-1);
                }
            }
            catch (Exception exc)
            {
                strErrorMsg = "Exception occurred when creating dialog object: " + exc.ToString();
                return (-1);
            }


            // Create parent window object
            Win32Window windowWrapper = null;

            if (iParentWnd > 0)
            {
                try
                {
                    windowWrapper = new Win32Window(new IntPtr(iParentWnd));
                }
                catch
                {
                    windowWrapper = null;
                }
            }

            try
            {
                // Set dialog text from input

                Dictionary<string, string> XmlData = Helper_ProcessDlgInitData(strFixedConfig,ref iDuplicateConfigValues);
                // A warning only; strErrorMsg may be non-empty even when a normal step code is
                // returned.
                if (iDuplicateConfigValues > 0) { strErrorMsg = iDuplicateConfigValues + " duplicate config value(s)."; }

                Helper_InitTemplateDlgVars(dlg, XmlData);

                string strCaption;

                // Explanation, file path and checkbox caption are each optional; missing keys keep
                // the form's defaults.
                if (XmlData.TryGetValue(INIT_OPTION_EXPLANATION, out strCaption)) dlg.m_strExplanation = strCaption;
                if (XmlData.TryGetValue(INIT_OPTION_FILE1, out strCaption)) dlg.m_strHTMLFile = strCaption;
                if (XmlData.TryGetValue(INIT_OPTION_CHECKBOX1_CAPTION, out strCaption)) dlg.m_strOption1Caption = strCaption;

                // Only an input of exactly 1 checks the box; 0, 2 or any other number leave it
                // unchecked.
                dlg.m_bOption1 = false;
                if (lOption1 == 1)
                {
                    dlg.m_bOption1 = true;
                }
                iReturn = dlg.InitDialogInstance();
                // Same rule as the plain HTML dialog: status 1 passes only when the caller asked
                // for it with lShowDlgIfHtmlLoadFails = 1.
                if ((iReturn != 0) && !((iReturn == 1) && (bErrorBehavior)))
                {
                    strErrorMsg = "Dialog initialization failed: " + dlg.m_strErrorMsg;
                    return (-1);
                }
            }
            catch (Exception exc)
            {
                strErrorMsg = "Exception occurred when initializing dialog: " + exc.ToString();
                return (-1);
            }


            // At most two attempts to show the form, the second one without an owner.
            while (true) // infinite "while" to allow easy retry on (-2147467259/0x80004005) exception - see below
            {
                try
                {
                    if (windowWrapper == null)
                    {
                        eRet = dlg.ShowDialog();
                    }
                    else
                    {
                        eRet = dlg.ShowDialog(windowWrapper);
                    }
                }
                catch (Exception exc)
                {
                    // Have to trap this specific error here - 
                    //
                    //    See Tracker issue #252342, InstallShield stalls at progress bar during patch uninstall
                    //
                    // Simply retry with no parent window - hope it works
                    //
                    if (windowWrapper != null && exc.ToString().Contains("0x80004005"))
                    {
                        windowWrapper = null;
                        continue;
                    }
                    strErrorMsg = "Exception occurred when attempting to show dialog: " + exc.ToString();
                    return (-1);
                }

                break;
            }

            // The checkbox state is written back even on Cancel. Because unchecked comes back as
            // 2, a caller that passed 0 gets 2 if the user leaves the box alone, and lOption1 is
            // never 0 after a successful call.
            if (dlg.m_bOption1)
            {
                lOption1 = 1;
            }
            else
            {
                lOption1 = 2;
            }

            // Retry is not mapped in this method, so a form closed with Retry yields the next
            // code.
            iReturn = INSTALLSHIELD_NEXT; // Clicked "OK"
            if (eRet == DialogResult.OK) iReturn = INSTALLSHIELD_NEXT;
            if (eRet == DialogResult.Cancel) iReturn = INSTALLSHIELD_CANCEL;
            if (eRet == DialogResult.Ignore) iReturn = INSTALLSHIELD_BACK;

            return (iReturn);
        }

        /// <summary>
        /// Shows a password form with two captioned text boxes and two radio options, prefilled
        /// with strPassword, and returns the password and the selected option. lOption1 = 1
        /// preselects the first option; on return it is 1 when the first option is selected and 2
        /// otherwise.
        /// </summary>
        public int IUCS_ShowDialogPasswordConfirm(
                    long iParentWnd,
                    string strConfig,
                    ref string strPassword,
                    ref long lOption1,
                    ref string strErrorMsg
                    )
        {
            int iReturn;
            int iDuplicateConfigValues = 0;

            DialogResult eRet;


            // Restore quote marks to values
            string strFixedConfig = Helper_FixInstallShieldString(strConfig);
            // The incoming password is unescaped like the config before it is placed on the form.
            string strFixedPassword = Helper_FixInstallShieldString(strPassword);


            // Creat form object
            DlgPasswordConfirm dlg = null;
            try
            {
                dlg = new DlgPasswordConfirm();
                if (dlg == null)
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";
                    return (-1);
                }
            }
            catch (Exception exc)
            {
                strErrorMsg = "Exception occurred when creating dialog object: " + exc.ToString();
                return (-1);
            }

            // Create parent window object
            Win32Window windowWrapper = null;

            if (iParentWnd > 0)
            {
                try
                {
                    // The same owner wrapping as elsewhere; a wrapping failure falls back to no
                    // owner instead of failing.
                    windowWrapper = new Win32Window(new IntPtr(iParentWnd));
                }
                catch
                {
                    windowWrapper = null;
                }
            }

            try
            {
                // Set dialog text from input

                Dictionary<string, string> XmlData = Helper_ProcessDlgInitData(strFixedConfig,ref iDuplicateConfigValues);
                // A warning only; the password form is still shown.
                if (iDuplicateConfigValues > 0) { strErrorMsg = iDuplicateConfigValues + " duplicate config value(s)."; }

                Helper_InitTemplateDlgVars(dlg, XmlData);

                string strCaption;

                // Both text box captions are optional; only one password value is given to the
                // form and read back from it.
                if (XmlData.TryGetValue(INIT_OPTION_EXPLANATION, out strCaption)) dlg.m_strExplanation = strCaption;
                if (XmlData.TryGetValue(INIT_OPTION_TEXTBOX1_CAPTION, out strCaption)) dlg.m_strTextbox1Caption = strCaption;
                if (XmlData.TryGetValue(INIT_OPTION_TEXTBOX2_CAPTION, out strCaption)) dlg.m_strTextbox2Caption = strCaption;
                dlg.m_strPassword = strFixedPassword;

                if (XmlData.TryGetValue(INIT_OPTION_RADIO1_CAPTION, out strCaption)) dlg.m_strOption1Caption = strCaption;
                // The first option is preselected only for an input of 1; 0, 2 or any other value
                // start with m_bOption1 false.
                if (lOption1 == 1)
                    dlg.m_bOption1 = true;
                else
                    dlg.m_bOption1 = false;
                // Only the first option has a description key; the second option takes a caption
                // only.
                if (XmlData.TryGetValue(INIT_OPTION_RADIO1_DESCRIPTION, out strCaption)) dlg.m_strOption1Description = strCaption;
                if (XmlData.TryGetValue(INIT_OPTION_RADIO2_CAPTION, out strCaption)) dlg.m_strOption2Caption = strCaption;


                iReturn = dlg.InitDialogInstance();
                // No tolerance for status 1 here: any non-zero status returns -1.
                if (iReturn != 0)
                {
                    strErrorMsg = "Dialog initialization failed: " + dlg.m_strErrorMsg;
                    return (-1);
                }
            }
            catch (Exception exc)
            {
                strErrorMsg = "Exception occurred when initializing dialog: " + exc.ToString();
                return (-1);
            }


            // The retry loop ends after the second attempt, because the handler only retries while
            // an owner is still set.
            while (true) // infinite "while" to allow easy retry on (-2147467259/0x80004005) exception - see below
            {
                try
                {
                    if (windowWrapper == null)
                    {
                        eRet = dlg.ShowDialog();
                    }
                    else
                    {
                        eRet = dlg.ShowDialog(windowWrapper);
                    }
                }
                catch (Exception exc)
                {
                    // Have to trap this specific error here - 
                    //
                    //    See Tracker issue #252342, InstallShield stalls at progress bar during patch uninstall
                    //
                    // Simply retry with no parent window - hope it works
                    //
                    if (windowWrapper != null && exc.ToString().Contains("0x80004005"))
                    {
                        windowWrapper = null;
                        continue;
                    }
                    strErrorMsg = "Exception occurred when attempting to show dialog: " + exc.ToString();
                    return (-1);
                }

                break;
            }

            // Password and option are copied back regardless of the closing button, and the
            // password is returned as the form holds it. Callers should check the return code
            // before using either value.
            strPassword = dlg.m_strPassword;
            if (dlg.m_bOption1)
            {
                lOption1 = 1;
            }
            else
            {
                lOption1 = 2;
            }

            // Results other than OK, Cancel or Ignore, including Retry, fall through to the next
            // code.
            iReturn = INSTALLSHIELD_NEXT; // Clicked "OK"
            if (eRet == DialogResult.OK) iReturn = INSTALLSHIELD_NEXT;
            if (eRet == DialogResult.Cancel) iReturn = INSTALLSHIELD_CANCEL;
            if (eRet == DialogResult.Ignore) iReturn = INSTALLSHIELD_BACK;

            return (iReturn);
        }

        /// <summary>
        /// Shows a form for a user name and a password, both prefilled from the ref parameters, and
        /// returns both. A read-only setting for the first text box comes from the config.
        /// </summary>
        public int IUCS_ShowDialogUserPassword(
                    long iParentWnd,
                    string strConfig,
                    ref string strUser,
                    ref string strPassword,
                    ref string strErrorMsg
                    )
        {
            int iReturn;
            int iDuplicateConfigValues = 0;

            DialogResult eRet;


            // Restore quote marks to values
            string strFixedConfig = Helper_FixInstallShieldString(strConfig);
            // User name and password are unescaped separately, and the caller's strings stay
            // untouched until the form closes without error.
            string strFixedUser = Helper_FixInstallShieldString(strUser);
            string strFixedPassword = Helper_FixInstallShieldString(strPassword);


            // Creat form object
            DlgUserPassword dlg = null;
            try
            {
                dlg = new DlgUserPassword();
                if (dlg == null)
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";
                    return (-1);
                }
            }
            catch (Exception exc)
            {
                strErrorMsg = "Exception occurred when creating dialog object: " + exc.ToString();
                return (-1);
            }

            // Create parent window object
            Win32Window windowWrapper = null;

            if (iParentWnd > 0)
            {
                try
                {
                    windowWrapper = new Win32Window(new IntPtr(iParentWnd));
                }
                catch
                {
                    windowWrapper = null;
                }
            }

            try
            {
                // Set dialog text from input

                Dictionary<string, string> XmlData = Helper_ProcessDlgInitData(strFixedConfig,ref iDuplicateConfigValues);
                // A warning only; construction and display continue.
                if (iDuplicateConfigValues > 0) { strErrorMsg = iDuplicateConfigValues + " duplicate config value(s)."; }

                Helper_InitTemplateDlgVars(dlg, XmlData);

                string strCaption;

                // Explanation and both box captions are optional keys; missing ones keep the
                // form's defaults.
                if (XmlData.TryGetValue(INIT_OPTION_EXPLANATION, out strCaption)) dlg.m_strExplanation = strCaption;
                if (XmlData.TryGetValue(INIT_OPTION_TEXTBOX1_CAPTION, out strCaption)) dlg.m_strTextbox1Caption = strCaption;
                if (XmlData.TryGetValue(INIT_OPTION_TEXTBOX2_CAPTION, out strCaption)) dlg.m_strTextbox2Caption = strCaption;
                dlg.m_strUser = strFixedUser;
                dlg.m_strPassword = strFixedPassword;

                // Read-only is set only for a case-insensitive "True"; any other value, or no key,
                // leaves the form's default.
                if (XmlData.TryGetValue(INIT_OPTION_TEXTBOX1_READONLY, out strCaption) && String.Compare(strCaption, "True", true) == 0) dlg.m_bTextbox1ReadOnly = true;

                iReturn = dlg.InitDialogInstance();
                // Any non-zero status fails this dialog; the form's m_strErrorMsg explains the
                // cause.
                if (iReturn != 0)
                {
                    strErrorMsg = "Dialog initialization failed: " + dlg.m_strErrorMsg;
                    return (-1);
                }
            }
            catch (Exception exc)
            {
                strErrorMsg = "Exception occurred when initializing dialog: " + exc.ToString();
                return (-1);
            }


            // Bounded retry: the owner is dropped once, and a second failure returns -1.
            while (true) // infinite "while" to allow easy retry on (-2147467259/0x80004005) exception - see below
            {
                try
                {
                    if (windowWrapper == null)
                    {
                        eRet = dlg.ShowDialog();
                    }
                    else
                    {
                        eRet = dlg.ShowDialog(windowWrapper);
                    }
                }
                catch (Exception exc)
                {
                    // Have to trap this specific error here - 
                    //
                    //    See Tracker issue #252342, InstallShield stalls at progress bar during patch uninstall
                    //
                    // Simply retry with no parent window - hope it works
                    //
                    if (windowWrapper != null && exc.ToString().Contains("0x80004005"))
                    {
                        windowWrapper = null;
                        continue;
                    }
                    strErrorMsg = "Exception occurred when attempting to show dialog: " + exc.ToString();
                    return (-1);
                }

                break;
            }

            // Both values are written back even when the form was cancelled or closed as back.
            strUser = dlg.m_strUser;
            strPassword = dlg.m_strPassword;
            iReturn = INSTALLSHIELD_NEXT; // Clicked "OK"
            if (eRet == DialogResult.OK) iReturn = INSTALLSHIELD_NEXT;
            if (eRet == DialogResult.Cancel) iReturn = INSTALLSHIELD_CANCEL;
            if (eRet == DialogResult.Ignore) iReturn = INSTALLSHIELD_BACK;

            return (iReturn);
        }

        /// <summary>
        /// Like IUCS_ShowDialogUserPassword, but with a third captioned text box and a footnote
        /// taken from the footer key. Still only one user name and one password pass in and out.
        /// </summary>
        public int IUCS_ShowDialogUserPasswordConfirm(
            long iParentWnd,
            string strConfig,
            ref string strUser,
            ref string strPassword,
            ref string strErrorMsg
            )
        {
            int iReturn;
            int iDuplicateConfigValues = 0;

            DialogResult eRet;


            // Restore quote marks to values
            string strFixedConfig = Helper_FixInstallShieldString(strConfig);
            string strFixedUser = Helper_FixInstallShieldString(strUser);
            // The password is unescaped the same way as the user name and config.
            string strFixedPassword = Helper_FixInstallShieldString(strPassword);


            // Creat form object
            DlgUserPasswordConfirm dlg = null;
            try
            {
                dlg = new DlgUserPasswordConfirm();
                if (dlg == null)
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";
                    return (-1);
                }
            }
            catch (Exception exc)
            {
                strErrorMsg = "Exception occurred when creating dialog object: " + exc.ToString();
                return (-1);
            }

            // Create parent window object
            Win32Window windowWrapper = null;

            if (iParentWnd > 0)
            {
                try
                {
                    windowWrapper = new Win32Window(new IntPtr(iParentWnd));
                }
                catch
                {
                    windowWrapper = null;
                }
            }

            try
            {
                // Set dialog text from input

                Dictionary<string, string> XmlData = Helper_ProcessDlgInitData(strFixedConfig,ref iDuplicateConfigValues);
                // A warning only; the form is still shown.
                if (iDuplicateConfigValues > 0) { strErrorMsg = iDuplicateConfigValues + " duplicate config value(s)."; }

                Helper_InitTemplateDlgVars(dlg, XmlData);

                string strCaption;

                if (XmlData.TryGetValue(INIT_OPTION_EXPLANATION, out strCaption)) dlg.m_strExplanation = strCaption;
                if (XmlData.TryGetValue(INIT_OPTION_TEXTBOX1_CAPTION, out strCaption)) dlg.m_strTextbox1Caption = strCaption;
                if (XmlData.TryGetValue(INIT_OPTION_TEXTBOX2_CAPTION, out strCaption)) dlg.m_strTextbox2Caption = strCaption;
                // The third caption labels an extra box; no third value is passed to or read from
                // the form here.
                if (XmlData.TryGetValue(INIT_OPTION_TEXTBOX3_CAPTION, out strCaption)) dlg.m_strTextbox3Caption = strCaption;
                dlg.m_strUser = strFixedUser;
                dlg.m_strPassword = strFixedPassword;

                // Same case-insensitive "True" test as the other flags, and only for the first
                // box.
                if (XmlData.TryGetValue(INIT_OPTION_TEXTBOX1_READONLY, out strCaption) && String.Compare(strCaption, "True", true) == 0) dlg.m_bTextbox1ReadOnly = true;
                // The footer key feeds m_strFootnote here, whereas the six-box form stores the
                // same key in m_strFooter.
                if (XmlData.TryGetValue(INIT_OPTION_FOOTER, out strCaption)) dlg.m_strFootnote = strCaption;

                iReturn = dlg.InitDialogInstance();
                // Any non-zero status fails; there is no status-1 tolerance in this method.
                if (iReturn != 0)
                {
                    strErrorMsg = "Dialog initialization failed: " + dlg.m_strErrorMsg;
                    return (-1);
                }
            }
            catch (Exception exc)
            {
                strErrorMsg = "Exception occurred when initializing dialog: " + exc.ToString();
                return (-1);
            }


            // At most one retry, and that retry has no owner window.
            while (true) // infinite "while" to allow easy retry on (-2147467259/0x80004005) exception - see below
            {
                try
                {
                    if (windowWrapper == null)
                    {
                        eRet = dlg.ShowDialog();
                    }
                    else
                    {
                        eRet = dlg.ShowDialog(windowWrapper);
                    }
                }
                catch (Exception exc)
                {
                    // Have to trap this specific error here - 
                    //
                    //    See Tracker issue #252342, InstallShield stalls at progress bar during patch uninstall
                    //
                    // Simply retry with no parent window - hope it works
                    //
                    if (windowWrapper != null && exc.ToString().Contains("0x80004005"))
                    {
                        windowWrapper = null;
                        continue;
                    }
                    strErrorMsg = "Exception occurred when attempting to show dialog: " + exc.ToString();
                    return (-1);
                }

                break;
            }

            // User name and password come back whatever button closed the form, in the form's own
            // text.
            strUser = dlg.m_strUser;
            strPassword = dlg.m_strPassword;
            iReturn = INSTALLSHIELD_NEXT; // Clicked "OK"
            if (eRet == DialogResult.OK) iReturn = INSTALLSHIELD_NEXT;
            if (eRet == DialogResult.Cancel) iReturn = INSTALLSHIELD_CANCEL;
            if (eRet == DialogResult.Ignore) iReturn = INSTALLSHIELD_BACK;

            return (iReturn);
        }


        /// <summary>
        /// Shows two user and password sets on one form and returns all four values. Text box keys
        /// 1 to 6 name, in order, user name 1, password 1, confirmation 1, user name 2, password 2
        /// and confirmation 2 for captions.
        /// </summary>
        public int IUCS_ShowDialogUserPasswordConfirmX2(
            long iParentWnd,
            string strConfig,
            ref string strUser1,
            ref string strPassword1,
            ref string strUser2,
            ref string strPassword2,
            ref string strErrorMsg
            )
        {
            int iReturn;
            int iDuplicateConfigValues = 0;

            DialogResult eRet;


            // Restore quote marks to values
            string strFixedConfig = Helper_FixInstallShieldString(strConfig);
            string strFixedUser1 = Helper_FixInstallShieldString(strUser1);
            string strFixedPassword1 = Helper_FixInstallShieldString(strPassword1);
            string strFixedUser2 = Helper_FixInstallShieldString(strUser2);
            // All four prefill values are unescaped before use; the ref parameters stay unchanged
            // unless the form is shown successfully.
            string strFixedPassword2 = Helper_FixInstallShieldString(strPassword2);

            // Creat form object
            DlgUserPasswordConfirmX2 dlg = null;
            try
            {
                dlg = new DlgUserPasswordConfirmX2();
                if (dlg == null)
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";
                    return (-1);
                }
            }
            catch (Exception exc)
            {
                strErrorMsg = "Exception occurred when creating dialog object: " + exc.ToString();
                return (-1);
            }

            // Create parent window object
            Win32Window windowWrapper = null;

            if (iParentWnd > 0)
            {
                try
                {
                    windowWrapper = new Win32Window(new IntPtr(iParentWnd));
                }
                catch
                {
                    windowWrapper = null;
                }
            }

            try
            {
                // Set dialog text from input


                Dictionary<string, string> XmlData = Helper_ProcessDlgInitData(strFixedConfig,ref iDuplicateConfigValues);
                // A warning only; the two-set form is still built.
                if (iDuplicateConfigValues > 0) { strErrorMsg = iDuplicateConfigValues + " duplicate config value(s)."; }

                Helper_InitTemplateDlgVars(dlg, XmlData);

                string strCaption;

                if (XmlData.TryGetValue(INIT_OPTION_EXPLANATION, out strCaption)) dlg.m_strExplanation = strCaption;
                // Captions map by position: keys TEXTBOX1 to TEXTBOX3 label the first set and
                // TEXTBOX4 to TEXTBOX6 the second.
                if (XmlData.TryGetValue(INIT_OPTION_TEXTBOX1_CAPTION, out strCaption)) dlg.m_strUsername1Caption = strCaption;
                if (XmlData.TryGetValue(INIT_OPTION_TEXTBOX2_CAPTION, out strCaption)) dlg.m_strPassword1Caption = strCaption;
                if (XmlData.TryGetValue(INIT_OPTION_TEXTBOX3_CAPTION, out strCaption)) dlg.m_strConfirm1Caption = strCaption;
                if (XmlData.TryGetValue(INIT_OPTION_TEXTBOX4_CAPTION, out strCaption)) dlg.m_strUsername2Caption = strCaption;
                if (XmlData.TryGetValue(INIT_OPTION_TEXTBOX5_CAPTION, out strCaption)) dlg.m_strPassword2Caption = strCaption;
                if (XmlData.TryGetValue(INIT_OPTION_TEXTBOX6_CAPTION, out strCaption)) dlg.m_strConfirm2Caption = strCaption;

                // Only user names and passwords are prefilled; the confirmation boxes get captions
                // but no starting values here.
                dlg.m_strUsername1 = strFixedUser1;
                dlg.m_strPassword1 = strFixedPassword1;
                dlg.m_strUsername2 = strFixedUser2;
                dlg.m_strPassword2 = strFixedPassword2;

                // Disable flags use the case-insensitive "True" test and are only ever set to
                // true.
                if (XmlData.TryGetValue(INIT_OPTION_DISABLE_TEXTBOX1, out strCaption) && String.Compare(strCaption, "True", true) == 0) dlg.m_bDisableUsername1 = true;
                if (XmlData.TryGetValue(INIT_OPTION_DISABLE_TEXTBOX2, out strCaption) && String.Compare(strCaption, "True", true) == 0) dlg.m_bDisablePassword1 = true;
                if (XmlData.TryGetValue(INIT_OPTION_DISABLE_TEXTBOX3, out strCaption) && String.Compare(strCaption, "True", true) == 0) dlg.m_bDisablePassword1 = true;
                if (XmlData.TryGetValue(INIT_OPTION_DISABLE_TEXTBOX4, out strCaption) && String.Compare(strCaption, "True", true) == 0) dlg.m_bDisableUsername2 = true;
                if (XmlData.TryGetValue(INIT_OPTION_DISABLE_TEXTBOX5, out strCaption) && String.Compare(strCaption, "True", true) == 0) dlg.m_bDisablePassword2 = true;
                if (XmlData.TryGetValue(INIT_OPTION_DISABLE_TEXTBOX6, out strCaption) && String.Compare(strCaption, "True", true) == 0) dlg.m_bDisablePassword2 = true;
                // Read-only applies only to the two user name boxes, through keys
                // TEXTBOX1_READONLY and TEXTBOX4_READONLY.
                if (XmlData.TryGetValue(INIT_OPTION_TEXTBOX1_READONLY, out strCaption) && String.Compare(strCaption, "True", true) == 0) dlg.m_bUsername1ReadOnly = true;
                if (XmlData.TryGetValue(INIT_OPTION_TEXTBOX4_READONLY, out strCaption) && String.Compare(strCaption, "True", true) == 0) dlg.m_bUsername2ReadOnly = true;

                // Any non-zero status from InitDialogInstance returns -1 with the form's message.
                iReturn = dlg.InitDialogInstance();
                if (iReturn != 0)
                {
                    strErrorMsg = "Dialog initialization failed: " + dlg.m_strErrorMsg;
                    return (-1);
                }
            }
            catch (Exception exc)
            {
                strErrorMsg = "Exception occurred when initializing dialog: " + exc.ToString();
                return (-1);
            }


            // Bounded retry as in the other methods: a second failure, or any other exception,
            // returns -1.
            while (true) // infinite "while" to allow easy retry on (-2147467259/0x80004005) exception - see below
            {
                try
                {
                    if (windowWrapper == null)
                    {
                        eRet = dlg.ShowDialog();
                    }
                    else
                    {
                        eRet = dlg.ShowDialog(windowWrapper);
                    }
                }
                catch (Exception exc)
                {
                    // Have to trap this specific error here - 
                    //
                    //    See Tracker issue #252342, InstallShield stalls at progress bar during patch uninstall
                    //
                    // Simply retry with no parent window - hope it works
                    //
                    if (windowWrapper != null && exc.ToString().Contains("0x80004005"))
                    {
                        windowWrapper = null;
                        continue;
                    }
                    strErrorMsg = "Exception occurred when attempting to show dialog: " + exc.ToString();
                    return (-1);
                }

                break;
            }

            // All four values are copied back whatever closed the form; they are not re-escaped
            // for the script.
            strUser1 = dlg.m_strUsername1;
            strPassword1 = dlg.m_strPassword1;
            strUser2 = dlg.m_strUsername2;
            strPassword2 = dlg.m_strPassword2;
            // Results other than OK, Cancel or Ignore, including Retry, yield the next code.
            iReturn = INSTALLSHIELD_NEXT; // Clicked "OK"
            if (eRet == DialogResult.OK) iReturn = INSTALLSHIELD_NEXT;
            if (eRet == DialogResult.Cancel) iReturn = INSTALLSHIELD_CANCEL;
            if (eRet == DialogResult.Ignore) iReturn = INSTALLSHIELD_BACK;

            return (iReturn);
        }

    }
}
