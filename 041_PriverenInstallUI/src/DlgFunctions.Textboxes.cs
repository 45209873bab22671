/*
 * Each public method here shows one modal Windows Forms dialog for an installer script and hands
 * the user's input back through ref parameters. Every method follows the same sequence. It
 * unescapes the config string and any incoming edit values, builds the dialog, and wraps a
 * positive parent handle as an owner window. It then parses the config into key/value pairs,
 * applies shared and then dialog-specific settings, calls InitDialogInstance, shows the dialog,
 * copies the dialog's fields back out and maps its DialogResult to an installer navigation code.
 * Any failure before or during display returns -1 with a description in strErrorMsg; the methods
 * share no state and each uses its own dialog object.
 */
using System;
using System.Windows.Forms;
using System.Collections.Generic;


namespace Priveren.InstallUI
{
    public partial class DlgFunctions
    {
        /// <summary>
        /// Shows a dialog of three radio buttons; lSelectedOption carries the initial choice in and
        /// the user's choice out. The int result is -1 on any failure, or otherwise a navigation
        /// code taken from how the dialog closed. On a -1 return lSelectedOption is left exactly as
        /// the caller passed it, because it is only written after the dialog has been shown.
        /// </summary>
        public int IUCS_ShowDialog3RadioButtons(long iParentWnd,
                                                string strConfig,
                                                ref long lSelectedOption,
                                                ref string strErrorMsg)
        {
            int return_value;
            // Starts at zero and is passed by ref so Helper_ProcessDlgInitData can raise it while
            // parsing; only a value above zero is reported.
            int num_init_failures = 0;
            // Assigned only inside the show loop, and the loop reaches the output section only
            // after a ShowDialog call returns normally, so it is always set when read below.
            DialogResult result;

            // Unescape any quotes
            string strConfigParsed = Helper_FixInstallShieldString(strConfig);

            // Create dialog
            Dlg3RadioButtons dlg = null;
            // Construction is wrapped so any exception from building the form becomes a -1 return
            // with the full exception text, instead of propagating to the installer caller.
            try
            {
                dlg = new Dlg3RadioButtons();
                if (dlg == null)
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";
                    return -1;
                }
            }
            catch (Exception e)
            {
                strErrorMsg = "Exception occurred when creating dialog object: " + e.ToString();
                return -1;
            }

            // Initialize window handle
            Win32Window _window = null;
            // Only a positive handle value is treated as an owner; 0 or a negative value leaves
            // _window null, so the dialog is shown unowned.
            if (iParentWnd > 0)
            {
                // Any failure while wrapping the handle is swallowed and the dialog falls back to
                // being unowned rather than aborting; in a 32-bit process IntPtr(long) throws
                // OverflowException for values outside the Int32 range, which also lands here.
                try
                {
                    IntPtr wnd_hwnd = new IntPtr(iParentWnd);
                    _window = new Win32Window(wnd_hwnd);
                }
                catch
                {
                    _window = null;
                }
            }

            // Initialize dialog
            try
            {
                // Parses the unescaped config into key/value pairs; keys this method never reads
                // are ignored.
                Dictionary<string, string> WScmdPairs = Helper_ProcessDlgInitData(strConfigParsed, ref num_init_failures);
                // A nonzero count is recorded but not fatal: setup continues, and if nothing later
                // fails the text stays in strErrorMsg while the method still returns a navigation
                // code. Callers therefore cannot treat a non-empty strErrorMsg alone as failure;
                // for example, two repeated keys give "2 duplicate config value(s)." alongside a
                // normal result.
                if (num_init_failures > 0)
                {
                    strErrorMsg = num_init_failures + " duplicate config value(s).";
                }

                // Shared settings are applied before the keys specific to this dialog, which are
                // read next.
                Helper_InitTemplateDlgVars(dlg, WScmdPairs);

                // Each lookup below assigns only when its key is present, so an absent key leaves
                // that dialog field at the value it already had.
                string tmp;
                if (WScmdPairs.TryGetValue(INIT_OPTION_EXPLANATION, out tmp)) { dlg.m_strExplanation = tmp; } // Explanation
                if (WScmdPairs.TryGetValue(INIT_OPTION_GROUPBOX1_DESCRIPTION, out tmp)) { dlg.m_strGroupboxDescription = tmp; } // Groupbox 1 description
                if (WScmdPairs.TryGetValue(INIT_OPTION_GROUPBOX1_CAPTION, out tmp)) { dlg.m_strGroupboxCaption = tmp; } // Groupbox 1 caption

                if (WScmdPairs.TryGetValue(INIT_OPTION_RADIO1_CAPTION, out tmp)) { dlg.m_strOption1Caption = tmp; } // Radio1 caption
                // The disabled flag is reset to false before the config is read, so only an
                // explicit value disables the button. The hidden flags are not reset; they keep
                // whatever value the dialog object already had unless the config sets them.
                dlg.m_bOption1Disabled = false;
                // string.Compare with ignoreCase true makes "True", "TRUE" and "true" all match;
                // any other text, such as "1" or "yes", leaves the flag unchanged.
                if (WScmdPairs.TryGetValue(INIT_OPTION_DISABLE_RADIO1, out tmp)) { if (string.Compare(tmp, "True", true) == 0) { dlg.m_bOption1Disabled = true; } } // Disable radio1?
                if (WScmdPairs.TryGetValue(INIT_OPTION_HIDE_RADIO1, out tmp)) { if (string.Compare(tmp, "True", true) == 0) { dlg.m_bOption1Hidden = true; } } // Hide radio1?

                if (WScmdPairs.TryGetValue(INIT_OPTION_RADIO2_CAPTION, out tmp)) { dlg.m_strOption2Caption = tmp; } // Radio2 caption
                dlg.m_bOption2Disabled = false;  
                if (WScmdPairs.TryGetValue(INIT_OPTION_DISABLE_RADIO2, out tmp)) { if (string.Compare(tmp, "True", true) == 0) { dlg.m_bOption2Disabled = true; } } // Disable radio2?
                if (WScmdPairs.TryGetValue(INIT_OPTION_HIDE_RADIO2, out tmp)) { if (string.Compare(tmp, "True", true) == 0) { dlg.m_bOption2Hidden = true; } } // Hide radio2?
  
                if (WScmdPairs.TryGetValue(INIT_OPTION_RADIO3_CAPTION, out tmp)) { dlg.m_strOption3Caption = tmp; } // Radio3 caption
                dlg.m_bOption3Disabled = false; 
                if (WScmdPairs.TryGetValue(INIT_OPTION_DISABLE_RADIO3, out tmp)) { if (string.Compare(tmp, "True", true) == 0) { dlg.m_bOption3Disabled = true; } } // Disable radio3?
                if (WScmdPairs.TryGetValue(INIT_OPTION_HIDE_RADIO3, out tmp)) { if (string.Compare(tmp, "True", true) == 0) { dlg.m_bOption3Hidden = true; } } // Hide radio3?

                // Maps the caller's number to the enum: 1 selects Option1, 2 selects Option2, and
                // every other value, including 0, 3 or a negative number, selects Option3. For
                // example, passing 7 preselects the third button.
                if (lSelectedOption == 1)
                    dlg.m_eSelectedOption = Dlg3RadioButtons.SelectedOption.Option1;
                else if (lSelectedOption == 2)
                    dlg.m_eSelectedOption = Dlg3RadioButtons.SelectedOption.Option2;
                else
                    dlg.m_eSelectedOption = Dlg3RadioButtons.SelectedOption.Option3;

                // Runs after every field above is set, as the last step before display; a nonzero
                // result aborts with the dialog's own error text appended.
                return_value = dlg.InitDialogInstance();

                if (return_value != 0)
                {
                    strErrorMsg = "Dialog initialization failed: " + dlg.m_strErrorMsg;
                    return -1;
                }
            }
            catch (Exception e)
            {
                // Covers exceptions from parsing, the shared helper or InitDialogInstance; this
                // overwrites any duplicate-count message written earlier.
                strErrorMsg = "Exception occurred when initializing dialog: " + e.ToString();
                return -1;
            }

            // Show dialog
            while (true)
            {
                // With an owner, ShowDialog(_window) ties the dialog to the installer window;
                // without one the plain overload is used.
                try
                {
                    if (_window == null)
                        result = dlg.ShowDialog();
                    else
                        result = dlg.ShowDialog(_window);
                }
                catch (Exception e)
                {
                    // The search runs over the whole exception text, including stack trace and
                    // inner exceptions. Because _window is null before the retry, a second failure
                    // cannot enter this branch, so the dialog is attempted at most twice.
                    if ((_window != null) && e.ToString().Contains("0x80004005"))
                    {
                        // Error 0x80004005 is "Unspecified error" and we assume it is because the
                        // parent window handle is no longer valid, so try again without the parent
                        // window handle
                        _window = null;
                        continue;
                    }

                    strErrorMsg = "Exception occurred when attempting to show dialog: " + e.ToString();
                    return -1;
                }

                // Reached only after ShowDialog returned without throwing, which ends the retry
                // loop.
                break;
            }

            ///////// COLLECT OUTPUT //////////
            // Put the selected radio button back into our InOut parameter
            if(dlg.m_eSelectedOption == Dlg3RadioButtons.SelectedOption.Option1)
                lSelectedOption = 1;
            else if(dlg.m_eSelectedOption == Dlg3RadioButtons.SelectedOption.Option2)
                lSelectedOption = 2;
            else
                lSelectedOption = 3;


            // Starts from the Next code, so any close reason other than OK, Cancel or Ignore, such
            // as Abort, No or None, also yields Next; OK just sets the same value again.
            return_value = INSTALLSHIELD_NEXT;
            if (result == DialogResult.OK)
                return_value = INSTALLSHIELD_NEXT;
            // Cancel is the only result that produces the cancel code; the output values were
            // still copied back above.
            if (result == DialogResult.Cancel)
                return_value = INSTALLSHIELD_CANCEL;
            // Ignore is the DialogResult that stands for the Back action, so the dialog must close
            // with Ignore for the installer to step backwards.
            if (result == DialogResult.Ignore)
                return_value = INSTALLSHIELD_BACK;

            // lSelectedOption was rewritten before this return even if the user cancelled: 1 or 2
            // for the first two options and 3 for anything else, so an input of 7 comes back as 3
            // when the user changes nothing.
            return return_value;
        }

        /// <summary>
        /// Shows a dialog with one text box whose starting text comes from strEdit1 and whose final
        /// text is written back to strEdit1. It returns -1 with strErrorMsg on failure and
        /// otherwise a navigation code from how the dialog closed.
        /// </summary>
        public int IUCS_ShowDialog1Textbox(long iParentWnd,
                                           string strConfig,
                                           ref string strEdit1,
                                           ref string strErrorMsg)
        {
            int return_value;
            // Filled by the config parser through its ref parameter; read once, right after
            // parsing.
            int num_init_failures = 0;
            DialogResult result;

            // Unescape any quotes
            string strConfigParsed = Helper_FixInstallShieldString(strConfig);
            // The incoming text is unescaped the same way as the config. The value copied back
            // after display is the dialog's text as it stands, with no re-escaping.
            string strEdit1Parsed = Helper_FixInstallShieldString(strEdit1);

            // Create dialog
            Dlg1Textbox dlg = null;
            // Any exception from the constructor becomes a -1 return. strEdit1 is untouched on
            // this path and on every other -1 path, because it is only assigned after display.
            try
            {
                dlg = new Dlg1Textbox();
                if (dlg == null)
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";
                    return -1;
                }
            }
            catch (Exception e)
            {
                strErrorMsg = "Exception occurred when creating dialog object: " + e.ToString();
                return -1;
            }

            // Initialize window handle
            Win32Window _window = null;
            // A handle that cannot be wrapped is dropped, so a bad parent value only costs
            // ownership, not the dialog.
            if (iParentWnd > 0)
            {
                try
                {
                    IntPtr wnd_hwnd = new IntPtr(iParentWnd);
                    _window = new Win32Window(wnd_hwnd);
                }
                catch
                {
                    _window = null;
                }
            }

            // Initialize dialog
            try
            {
                // Parsing problems are counted, not fatal; the message written here survives to a
                // normal return unless a later error replaces it.
                Dictionary<string, string> WScmdPairs = Helper_ProcessDlgInitData(strConfigParsed, ref num_init_failures);
                if (num_init_failures > 0)
                {
                    strErrorMsg = num_init_failures + " duplicate config value(s).";
                }

                // Shared settings first; the explanation, caption and length keys below then set
                // this dialog's own fields.
                Helper_InitTemplateDlgVars(dlg, WScmdPairs);

                string tmp;
                if (WScmdPairs.TryGetValue(INIT_OPTION_EXPLANATION, out tmp)) { dlg.m_strExplanation = tmp; } // Explanation
                if (WScmdPairs.TryGetValue(INIT_OPTION_TEXTBOX1_CAPTION, out tmp)) { dlg.m_strTextboxCaption = tmp; } // Textbox caption
                // The maximum length is handed to the dialog as the raw config string; this method
                // does no conversion or range check on it.
                if (WScmdPairs.TryGetValue(INIT_OPTION_TEXTBOX1_MAX_LENGTH, out tmp)) { dlg.m_strTextboxMaxLength = tmp; } // Textbox max length
                
                // Set from the unescaped copy, not the caller's original string, after the config
                // keys have been applied.
                dlg.m_strEdit1 = strEdit1Parsed;

                // The dialog is shown only if this returns 0; otherwise the dialog's own
                // m_strErrorMsg is appended to the failure text.
                return_value = dlg.InitDialogInstance();

                if (return_value != 0)
                {
                    strErrorMsg = "Dialog initialization failed: " + dlg.m_strErrorMsg;
                    return -1;
                }
            }
            catch (Exception e)
            {
                strErrorMsg = "Exception occurred when initializing dialog: " + e.ToString();
                return -1;
            }

            // Show dialog
            while (true)
            {
                try
                {
                    if (_window == null)
                        result = dlg.ShowDialog();
                    else
                        result = dlg.ShowDialog(_window);
                }
                catch (Exception e)
                {
                    // A retry without the owner happens at most once, since the second attempt
                    // runs with _window null and any exception then goes to the error return.
                    if ((_window != null) && e.ToString().Contains("0x80004005"))
                    {
                        // Error 0x80004005 is "Unspecified error" and we assume it is because the
                        // parent window handle is no longer valid, so try again without the parent
                        // window handle
                        _window = null;
                        continue;
                    }

                    strErrorMsg = "Exception occurred when attempting to show dialog: " + e.ToString();
                    return -1;
                }

                // Leaves the loop after a normal ShowDialog return; an exception either retried
                // via continue or already returned -1.
                break;
            }

            ///////// COLLECT OUTPUT //////////
            
            // Copy textbox text back to the ref parameter we were passed
            strEdit1 = dlg.m_strEdit1;


            // The text was copied back for every close reason, including Cancel, so the caller
            // receives whatever was typed even when backing out; only Cancel and Ignore change the
            // code from Next.
            return_value = INSTALLSHIELD_NEXT;
            if (result == DialogResult.OK)
                return_value = INSTALLSHIELD_NEXT;
            if (result == DialogResult.Cancel)
                return_value = INSTALLSHIELD_CANCEL;
            if (result == DialogResult.Ignore)
                return_value = INSTALLSHIELD_BACK;

            return return_value;
        }

        /// <summary>
        /// Same flow as the single text box method but for Dlg1Textbox2, which also receives a
        /// footnote from the config. strEdit1 is unescaped on input, sent to the dialog, and
        /// overwritten with the dialog's text after display; a -1 return leaves it untouched.
        /// </summary>
        public int IUCS_ShowDialog1Textbox2(long iParentWnd,
                                           string strConfig,
                                           ref string strEdit1,
                                           ref string strErrorMsg)
        {
            int return_value;
            int num_init_failures = 0;
            DialogResult result;

            // Unescape any quotes
            string strConfigParsed = Helper_FixInstallShieldString(strConfig);
            // Unescaped copy of the starting text; the caller's string is only replaced after the
            // dialog closes.
            string strEdit1Parsed = Helper_FixInstallShieldString(strEdit1);

            // Create dialog
            Dlg1Textbox2 dlg = null;
            try
            {
                dlg = new Dlg1Textbox2();
                if (dlg == null)
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";
                    return -1;
                }
            }
            catch (Exception e)
            {
                strErrorMsg = "Exception occurred when creating dialog object: " + e.ToString();
                return -1;
            }

            // Initialize window handle
            Win32Window _window = null;
            // The owner is optional: handles of zero or less, or ones whose wrapping throws, leave
            // the dialog unowned.
            if (iParentWnd > 0)
            {
                try
                {
                    IntPtr wnd_hwnd = new IntPtr(iParentWnd);
                    _window = new Win32Window(wnd_hwnd);
                }
                catch
                {
                    _window = null;
                }
            }

            // Initialize dialog
            try
            {
                // Config keys are parsed once here and every setting below reads from this
                // dictionary.
                Dictionary<string, string> WScmdPairs = Helper_ProcessDlgInitData(strConfigParsed, ref num_init_failures);
                // Non-fatal: the count is reported but initialization still continues.
                if (num_init_failures > 0)
                {
                    strErrorMsg = num_init_failures + " duplicate config value(s).";
                }

                // Shared settings run before the dialog-specific keys, including the footnote read
                // further down.
                Helper_InitTemplateDlgVars(dlg, WScmdPairs);

                string tmp;
                if (WScmdPairs.TryGetValue(INIT_OPTION_EXPLANATION, out tmp)) { dlg.m_strExplanation = tmp; } // Explanation
                if (WScmdPairs.TryGetValue(INIT_OPTION_TEXTBOX1_CAPTION, out tmp)) { dlg.m_strTextboxCaption = tmp; } // Textbox caption
                // Stored as a string; interpreting it is left to the dialog.
                if (WScmdPairs.TryGetValue(INIT_OPTION_TEXTBOX1_MAX_LENGTH, out tmp)) { dlg.m_strTextboxMaxLength = tmp; } // Textbox max length

                dlg.m_strEdit1 = strEdit1Parsed;

                // The footnote is read after the edit text is assigned; nothing set here is used
                // until InitDialogInstance, so these assignments can be reordered among themselves
                // but must all precede that call.
                if (WScmdPairs.TryGetValue(INIT_OPTION_FOOTER, out tmp)) { dlg.m_strFootnote = tmp; } // Footnote

                // Nonzero aborts with -1 before anything is shown, and strEdit1 keeps the caller's
                // value.
                return_value = dlg.InitDialogInstance();

                if (return_value != 0)
                {
                    strErrorMsg = "Dialog initialization failed: " + dlg.m_strErrorMsg;
                    return -1;
                }
            }
            catch (Exception e)
            {
                // Replaces any duplicate-count message, because this error is returned instead.
                strErrorMsg = "Exception occurred when initializing dialog: " + e.ToString();
                return -1;
            }

            // Show dialog
            while (true)
            {
                try
                {
                    if (_window == null)
                        result = dlg.ShowDialog();
                    else
                        result = dlg.ShowDialog(_window);
                }
                catch (Exception e)
                {
                    // Only a failure while an owner is set can trigger the ownerless retry; an
                    // unowned failure returns -1 immediately.
                    if ((_window != null) && e.ToString().Contains("0x80004005"))
                    {
                        // Error 0x80004005 is "Unspecified error" and we assume it is because the
                        // parent window handle is no longer valid, so try again without the parent
                        // window handle
                        _window = null;
                        continue;
                    }

                    strErrorMsg = "Exception occurred when attempting to show dialog: " + e.ToString();
                    return -1;
                }

                break;
            }

            ///////// COLLECT OUTPUT //////////

            // Copy textbox text back to the ref parameter we were passed
            strEdit1 = dlg.m_strEdit1;

            // Cancel maps to the cancel code and Ignore to Back; OK and every other close reason
            // give Next, and strEdit1 was already overwritten in each case.
            return_value = INSTALLSHIELD_NEXT;
            if (result == DialogResult.OK)
                return_value = INSTALLSHIELD_NEXT;
            if (result == DialogResult.Cancel)
                return_value = INSTALLSHIELD_CANCEL;
            if (result == DialogResult.Ignore)
                return_value = INSTALLSHIELD_BACK;

            return return_value;
        }

        /// <summary>
        /// Two-text-box variant of the same flow: strEdit1 and strEdit2 are unescaped, placed in
        /// the dialog, and overwritten with the dialog's text after it closes. Both stay unchanged
        /// if the method returns -1.
        /// </summary>
        public int IUCS_ShowDialog2Textboxes(long iParentWnd,
                                             string strConfig,
                                             ref string strEdit1,
                                             ref string strEdit2,
                                             ref string strErrorMsg)
        {
            int return_value;
            int num_init_failures = 0;
            // Always assigned by the show loop before use, since that loop only exits normally
            // after ShowDialog returns.
            DialogResult result;

            // Unescape any quotes.
            string strConfigParsed = Helper_FixInstallShieldString(strConfig);
            // Each incoming edit value is unescaped separately; the copies feed the dialog and the
            // originals are only replaced after display.
            string strEdit1Parsed = Helper_FixInstallShieldString(strEdit1);
            string strEdit2Parsed = Helper_FixInstallShieldString(strEdit2);

            // Create dialog
            Dlg2Textboxes dlg = null;
            try
            {
                // A constructor exception is converted into a -1 return carrying the exception
                // text.
                dlg = new Dlg2Textboxes();
                if (dlg == null)
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";
                    return -1;
                }
            }
            catch (Exception e)
            {
                strErrorMsg = "Exception occurred when creating dialog object: " + e.ToString();
                return -1;
            }

            // Initialize window handle
            Win32Window window = null;
            // Positive values only; any other value, or an exception while wrapping, means no
            // owner.
            if (iParentWnd > 0)
            {
                try
                {
                    IntPtr wnd_hwnd = new IntPtr(iParentWnd);
                    window = new Win32Window(wnd_hwnd);
                }
                catch
                {
                    window = null;
                }
            }

            // Initialize dialog
            try
            {
                // One parse feeds all lookups below; repeated keys only raise the failure count.
                Dictionary<string, string> WScmdPairs = Helper_ProcessDlgInitData(strConfigParsed, ref num_init_failures);
                if (num_init_failures > 0)
                {
                    // The message stays in place on a normal return unless a later error replaces
                    // it.
                    strErrorMsg = num_init_failures + " duplicate config value(s).";
                }

                // Runs before the per-box captions and lengths, which are read from the same
                // dictionary.
                Helper_InitTemplateDlgVars(dlg, WScmdPairs);

                string tmp;
                if (WScmdPairs.TryGetValue(INIT_OPTION_EXPLANATION, out tmp)) { dlg.m_strExplanation = tmp; } // Explanation
                // Each caption and length is optional; a missing key leaves that box's field at
                // the dialog's own value.
                if (WScmdPairs.TryGetValue(INIT_OPTION_TEXTBOX1_CAPTION, out tmp)) { dlg.m_strTextbox1Caption = tmp; } // Textbox1 caption
                if (WScmdPairs.TryGetValue(INIT_OPTION_TEXTBOX2_CAPTION, out tmp)) { dlg.m_strTextbox2Caption = tmp; } // Textbox2 caption
                if (WScmdPairs.TryGetValue(INIT_OPTION_TEXTBOX1_MAX_LENGTH, out tmp)) { dlg.m_strTextbox1MaxLength = tmp; } // Textbox1 max length
                if (WScmdPairs.TryGetValue(INIT_OPTION_TEXTBOX2_MAX_LENGTH, out tmp)) { dlg.m_strTextbox2MaxLength = tmp; } // Textbox2 max length

                // The two edit values are assigned after the config keys and before
                // InitDialogInstance, which needs them in place.
                dlg.m_strEdit1 = strEdit1Parsed;
                dlg.m_strEdit2 = strEdit2Parsed;

                // A nonzero result stops the method with the dialog's error text; nothing is
                // shown.
                return_value = dlg.InitDialogInstance();

                if (return_value != 0)
                {
                    strErrorMsg = "Dialog initialization failed: " + dlg.m_strErrorMsg;
                    return -1;
                }
            }
            catch (Exception e)
            {
                strErrorMsg = "Exception occurred when initializing dialog: " + e.ToString();
                return -1;
            }

            // Show dialog
            while (true)
            {
                try
                {
                    if (window == null)
                        result = dlg.ShowDialog();
                    else
                        result = dlg.ShowDialog(window);
                }
                catch (Exception e)
                {
                    // If the owned display throws with this code in its text, the loop tries once
                    // more unowned; any other exception, or a second failure, returns -1.
                    if ((window != null) && e.ToString().Contains("0x80004005"))
                    {
                        // Error 0x80004005 is "Unspecified error" and we assume it is because the
                        // parent window handle is no longer valid, so try again without the parent
                        // window handle
                        window = null;
                        continue;
                    }

                    strErrorMsg = "Exception occurred when attempting to show dialog: " + e.ToString();
                    return -1;
                }

                break;
            }

            ///////// COLLECT OUTPUT //////////
            
            // Copy textbox text back to the ref parameters we were passed
            strEdit1 = dlg.m_strEdit1;
            // Both boxes are copied back unconditionally, whatever button closed the dialog; the
            // method does not check whether either value changed.
            strEdit2 = dlg.m_strEdit2;

            // Navigation code: Cancel gives cancel, Ignore gives Back, and OK or any other result
            // gives Next.
            return_value = INSTALLSHIELD_NEXT;
            if (result == DialogResult.OK)
                return_value = INSTALLSHIELD_NEXT;
            if (result == DialogResult.Cancel)
                return_value = INSTALLSHIELD_CANCEL;
            if (result == DialogResult.Ignore)
                return_value = INSTALLSHIELD_BACK;

            return return_value;
        }

        /// <summary>
        /// Two-text-box flow for Dlg2Textboxes_2, which differs from the plain two-box method only
        /// by also reading a second explanation key. Edit values go in unescaped and come back as
        /// the dialog's raw text, and a -1 return leaves them unchanged.
        /// </summary>
        public int IUCS_ShowDialog2Textboxes_2(long iParentWnd,
                                             string strConfig,
                                             ref string strEdit1,
                                             ref string strEdit2,
                                             ref string strErrorMsg)
        {
            int return_value;
            int num_init_failures = 0;
            DialogResult result;

            // Unescape any quotes.
            string strConfigParsed = Helper_FixInstallShieldString(strConfig);
            // Unescaped inputs for the two boxes; the caller's strings are replaced only after the
            // dialog closes.
            string strEdit1Parsed = Helper_FixInstallShieldString(strEdit1);
            string strEdit2Parsed = Helper_FixInstallShieldString(strEdit2);

            // Create dialog
            Dlg2Textboxes_2 dlg = null;
            try
            {
                // Any exception while building this form is reported as a -1 return.
                dlg = new Dlg2Textboxes_2();
                if (dlg == null)
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";
                    return -1;
                }
            }
            catch (Exception e)
            {
                strErrorMsg = "Exception occurred when creating dialog object: " + e.ToString();
                return -1;
            }

            // Initialize window handle
            Win32Window window = null;
            // A positive handle becomes the owner; zero, negative or unwrappable values give an
            // unowned dialog.
            if (iParentWnd > 0)
            {
                try
                {
                    IntPtr wnd_hwnd = new IntPtr(iParentWnd);
                    window = new Win32Window(wnd_hwnd);
                }
                catch
                {
                    window = null;
                }
            }

            // Initialize dialog
            try
            {
                // Parsed key/value pairs drive every setting below; repeated keys are counted, not
                // rejected.
                Dictionary<string, string> WScmdPairs = Helper_ProcessDlgInitData(strConfigParsed, ref num_init_failures);
                if (num_init_failures > 0)
                {
                    strErrorMsg = num_init_failures + " duplicate config value(s).";
                }

                // Shared settings first, then the explanation, caption and length keys of this
                // dialog.
                Helper_InitTemplateDlgVars(dlg, WScmdPairs);

                string tmp;
                if (WScmdPairs.TryGetValue(INIT_OPTION_EXPLANATION, out tmp)) { dlg.m_strExplanation = tmp; } // Explanation
                // The second explanation is the key that distinguishes this method's config from
                // the plain two-box dialog; if absent, the dialog's field keeps its own value.
                if (WScmdPairs.TryGetValue(INIT_OPTION_EXPLANATION2, out tmp)) { dlg.m_strExplanation2 = tmp; } // Explanation 2
                if (WScmdPairs.TryGetValue(INIT_OPTION_TEXTBOX1_CAPTION, out tmp)) { dlg.m_strTextbox1Caption = tmp; } // Textbox1 caption
                if (WScmdPairs.TryGetValue(INIT_OPTION_TEXTBOX2_CAPTION, out tmp)) { dlg.m_strTextbox2Caption = tmp; } // Textbox2 caption
                if (WScmdPairs.TryGetValue(INIT_OPTION_TEXTBOX1_MAX_LENGTH, out tmp)) { dlg.m_strTextbox1MaxLength = tmp; } // Textbox1 max length
                if (WScmdPairs.TryGetValue(INIT_OPTION_TEXTBOX2_MAX_LENGTH, out tmp)) { dlg.m_strTextbox2MaxLength = tmp; } // Textbox2 max length

                // Starting text for both boxes, assigned before initialization so the dialog can
                // use it.
                dlg.m_strEdit1 = strEdit1Parsed;
                dlg.m_strEdit2 = strEdit2Parsed;

                // Must come after all settings above; a nonzero result returns -1 with the
                // dialog's error text.
                return_value = dlg.InitDialogInstance();

                if (return_value != 0)
                {
                    strErrorMsg = "Dialog initialization failed: " + dlg.m_strErrorMsg;
                    return -1;
                }
            }
            catch (Exception e)
            {
                // Any exception during setup, including from the helpers, ends the method with -1.
                strErrorMsg = "Exception occurred when initializing dialog: " + e.ToString();
                return -1;
            }

            // Show dialog
            while (true)
            {
                try
                {
                    if (window == null)
                        result = dlg.ShowDialog();
                    else
                        result = dlg.ShowDialog(window);
                }
                catch (Exception e)
                {
                    // A retry without the owner happens at most once, since window is null
                    // afterwards.
                    if ((window != null) && e.ToString().Contains("0x80004005"))
                    {
                        // Error 0x80004005 is "Unspecified error" and we assume it is because the
                        // parent window handle is no longer valid, so try again without the parent
                        // window handle
                        window = null;
                        continue;
                    }

                    strErrorMsg = "Exception occurred when attempting to show dialog: " + e.ToString();
                    return -1;
                }

                break;
            }

            ///////// COLLECT OUTPUT //////////

            // Copy textbox text back to the ref parameters we were passed
            strEdit1 = dlg.m_strEdit1;
            // Copied for every close reason, so a cancelled dialog still overwrites both ref
            // strings.
            strEdit2 = dlg.m_strEdit2;

            // Next is the default, so only Cancel and Ignore produce a different code.
            return_value = INSTALLSHIELD_NEXT;
            if (result == DialogResult.OK)
                return_value = INSTALLSHIELD_NEXT;
            if (result == DialogResult.Cancel)
                return_value = INSTALLSHIELD_CANCEL;
            if (result == DialogResult.Ignore)
                return_value = INSTALLSHIELD_BACK;

            return return_value;
        }

        /// <summary>
        /// Two-text-box flow for Dlg2Textboxes3, reading the same config keys as the plain two-box
        /// method and handling the ref strings the same way. Only the dialog class differs, so a
        /// key this dialog needs must be added here explicitly.
        /// </summary>
        public int IUCS_ShowDialog2Textboxes3(long iParentWnd,
                                                     string strConfig,
                                                     ref string strEdit1,
                                                     ref string strEdit2,
                                                     ref string strErrorMsg)
        {
            int return_value;
            int num_init_failures = 0;
            DialogResult result;

            // Unescape any quotes.
            string strConfigParsed = Helper_FixInstallShieldString(strConfig);
            string strEdit1Parsed = Helper_FixInstallShieldString(strEdit1);
            // Both incoming values are unescaped before use; output is not re-escaped.
            string strEdit2Parsed = Helper_FixInstallShieldString(strEdit2);

            // Create dialog
            Dlg2Textboxes3 dlg = null;
            try
            {
                // Construction exceptions become a -1 return with full exception text.
                dlg = new Dlg2Textboxes3();
                if (dlg == null)
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";
                    return -1;
                }
            }
            catch (Exception e)
            {
                strErrorMsg = "Exception occurred when creating dialog object: " + e.ToString();
                return -1;
            }

            // Initialize window handle
            Win32Window window = null;
            // Only a positive handle is used as the owner; a failure while wrapping it falls back
            // to no owner.
            if (iParentWnd > 0)
            {
                try
                {
                    IntPtr wnd_hwnd = new IntPtr(iParentWnd);
                    window = new Win32Window(wnd_hwnd);
                }
                catch
                {
                    window = null;
                }
            }

            // Initialize dialog
            try
            {
                // One parse feeds every lookup; the failure count is reported but not fatal.
                Dictionary<string, string> WScmdPairs = Helper_ProcessDlgInitData(strConfigParsed, ref num_init_failures);
                if (num_init_failures > 0)
                {
                    strErrorMsg = num_init_failures + " duplicate config value(s).";
                }

                // Shared settings are applied before the two captions and two lengths.
                Helper_InitTemplateDlgVars(dlg, WScmdPairs);

                string tmp;
                if (WScmdPairs.TryGetValue(INIT_OPTION_EXPLANATION, out tmp)) { dlg.m_strExplanation = tmp; } // Explanation
                if (WScmdPairs.TryGetValue(INIT_OPTION_TEXTBOX1_CAPTION, out tmp)) { dlg.m_strTextbox1Caption = tmp; } // Textbox1 caption
                if (WScmdPairs.TryGetValue(INIT_OPTION_TEXTBOX2_CAPTION, out tmp)) { dlg.m_strTextbox2Caption = tmp; } // Textbox2 caption
                // Lengths are passed on as strings without validation here.
                if (WScmdPairs.TryGetValue(INIT_OPTION_TEXTBOX1_MAX_LENGTH, out tmp)) { dlg.m_strTextbox1MaxLength = tmp; } // Textbox1 max length
                if (WScmdPairs.TryGetValue(INIT_OPTION_TEXTBOX2_MAX_LENGTH, out tmp)) { dlg.m_strTextbox2MaxLength = tmp; } // Textbox2 max length

                // Edit values are set last before initialization so they are in place when
                // InitDialogInstance runs.
                dlg.m_strEdit1 = strEdit1Parsed;
                dlg.m_strEdit2 = strEdit2Parsed;

                // Nonzero aborts before display; the ref strings stay as passed.
                return_value = dlg.InitDialogInstance();

                if (return_value != 0)
                {
                    strErrorMsg = "Dialog initialization failed: " + dlg.m_strErrorMsg;
                    return -1;
                }
            }
            catch (Exception e)
            {
                strErrorMsg = "Exception occurred when initializing dialog: " + e.ToString();
                return -1;
            }

            // Show dialog
            while (true)
            {
                try
                {
                    if (window == null)
                        result = dlg.ShowDialog();
                    else
                        result = dlg.ShowDialog(window);
                }
                catch (Exception e)
                {
                    // Same single unowned retry as the other methods; the second attempt cannot
                    // match because window is already null.
                    if ((window != null) && e.ToString().Contains("0x80004005"))
                    {
                        // Error 0x80004005 is "Unspecified error" and we assume it is because the
                        // parent window handle is no longer valid, so try again without the parent
                        // window handle
                        window = null;
                        continue;
                    }

                    strErrorMsg = "Exception occurred when attempting to show dialog: " + e.ToString();
                    return -1;
                }

                break;
            }

            ///////// COLLECT OUTPUT //////////

            // Copy textbox text back to the ref parameters we were passed
            strEdit1 = dlg.m_strEdit1;
            // Written back whatever the close reason, so the caller always gets the dialog's final
            // text.
            strEdit2 = dlg.m_strEdit2;

            // Cancel and Ignore map to cancel and Back; all other results, OK included, give Next.
            return_value = INSTALLSHIELD_NEXT;
            if (result == DialogResult.OK)
                return_value = INSTALLSHIELD_NEXT;
            if (result == DialogResult.Cancel)
                return_value = INSTALLSHIELD_CANCEL;
            if (result == DialogResult.Ignore)
                return_value = INSTALLSHIELD_BACK;

            return return_value;
        }

        /// <summary>
        /// Three-text-box variant: three edit values are unescaped, shown, and overwritten with the
        /// dialog's text after it closes. A -1 return, from construction, setup or display, leaves
        /// all three unchanged.
        /// </summary>
        public int IUCS_ShowDialog3Textboxes(long iParentWnd,
                                             string strConfig,
                                             ref string strEdit1,
                                             ref string strEdit2,
                                             ref string strEdit3,
                                             ref string strErrorMsg)
        {
            int return_value;
            int num_init_failures = 0;
            DialogResult result;

            // Unescape any quotes.
            string strConfigParsed = Helper_FixInstallShieldString(strConfig);
            string strEdit1Parsed = Helper_FixInstallShieldString(strEdit1);
            string strEdit2Parsed = Helper_FixInstallShieldString(strEdit2);
            // Each box's input is unescaped independently; a null or empty input is passed to the
            // helper like any other value.
            string strEdit3Parsed = Helper_FixInstallShieldString(strEdit3);

            // Create dialog
            Dlg3Textboxes dlg = null;
            try
            {
                // Any constructor exception is turned into a -1 return.
                dlg = new Dlg3Textboxes();
                if (dlg == null)
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";
                    return -1;
                }
            }
            catch (Exception e)
            {
                strErrorMsg = "Exception occurred when creating dialog object: " + e.ToString();
                return -1;
            }

            // Initialize window handle
            Win32Window window = null;
            // Handles of zero or less are never wrapped; the dialog is then shown without an
            // owner.
            if (iParentWnd > 0)
            {
                try
                {
                    IntPtr wnd_hwnd = new IntPtr(iParentWnd);
                    window = new Win32Window(wnd_hwnd);
                }
                catch
                {
                    window = null;
                }
            }

            // Initialize dialog
            try
            {
                // The config is parsed once; all caption and length settings below come from this
                // dictionary.
                Dictionary<string, string> WScmdPairs = Helper_ProcessDlgInitData(strConfigParsed, ref num_init_failures);
                if (num_init_failures > 0)
                {
                    strErrorMsg = num_init_failures + " duplicate config value(s).";
                }

                // Shared settings run before the three captions and three lengths.
                Helper_InitTemplateDlgVars(dlg, WScmdPairs);

                string tmp;
                if (WScmdPairs.TryGetValue(INIT_OPTION_EXPLANATION, out tmp)) { dlg.m_strExplanation = tmp; } // Explanation
                if (WScmdPairs.TryGetValue(INIT_OPTION_TEXTBOX1_CAPTION, out tmp)) { dlg.m_strTextbox1Caption = tmp; } // Textbox1 caption
                if (WScmdPairs.TryGetValue(INIT_OPTION_TEXTBOX2_CAPTION, out tmp)) { dlg.m_strTextbox2Caption = tmp; } // Textbox2 caption
                // Captions and lengths are optional per box; missing keys keep the dialog's own
                // values.
                if (WScmdPairs.TryGetValue(INIT_OPTION_TEXTBOX3_CAPTION, out tmp)) { dlg.m_strTextbox3Caption = tmp; } // Textbox3 caption
                if (WScmdPairs.TryGetValue(INIT_OPTION_TEXTBOX1_MAX_LENGTH, out tmp)) { dlg.m_strTextbox1MaxLength = tmp; } // Textbox1 max length
                if (WScmdPairs.TryGetValue(INIT_OPTION_TEXTBOX2_MAX_LENGTH, out tmp)) { dlg.m_strTextbox2MaxLength = tmp; } // Textbox2 max length
                if (WScmdPairs.TryGetValue(INIT_OPTION_TEXTBOX3_MAX_LENGTH, out tmp)) { dlg.m_strTextbox3MaxLength = tmp; } // Textbox3 max length

                // Starting texts are placed after the config settings and before initialization.
                dlg.m_strEdit1 = strEdit1Parsed;
                dlg.m_strEdit2 = strEdit2Parsed;
                dlg.m_strEdit3 = strEdit3Parsed;

                // A nonzero result aborts before display with the dialog's error text.
                return_value = dlg.InitDialogInstance();

                if (return_value != 0)
                {
                    strErrorMsg = "Dialog initialization failed: " + dlg.m_strErrorMsg;
                    return -1;
                }
            }
            catch (Exception e)
            {
                // This replaces any earlier duplicate-count message in strErrorMsg.
                strErrorMsg = "Exception occurred when initializing dialog: " + e.ToString();
                return -1;
            }

            // Show dialog
            while (true)
            {
                try
                {
                    if (window == null)
                        result = dlg.ShowDialog();
                    else
                        result = dlg.ShowDialog(window);
                }
                catch (Exception e)
                {
                    // At most one retry without the owner; any other exception returns -1.
                    if ((window != null) && e.ToString().Contains("0x80004005"))
                    {
                        // Error 0x80004005 is "Unspecified error" and we assume it is because the
                        // parent window handle is no longer valid, so try again without the parent
                        // window handle
                        window = null;
                        continue;
                    }

                    strErrorMsg = "Exception occurred when attempting to show dialog: " + e.ToString();
                    return -1;
                }

                break;
            }

            ///////// COLLECT OUTPUT //////////

            // Copy textbox text back to the ref parameters we were passed
            strEdit1 = dlg.m_strEdit1;
            strEdit2 = dlg.m_strEdit2;
            // All three boxes are copied back whatever button closed the dialog.
            strEdit3 = dlg.m_strEdit3;

            // Only Cancel and Ignore give codes other than Next.
            return_value = INSTALLSHIELD_NEXT;
            if (result == DialogResult.OK)
                return_value = INSTALLSHIELD_NEXT;
            if (result == DialogResult.Cancel)
                return_value = INSTALLSHIELD_CANCEL;
            if (result == DialogResult.Ignore)
                return_value = INSTALLSHIELD_BACK;

            return return_value;
        }

        /// <summary>
        /// Shows five text boxes and one check box. The ref parameters are ordered edit 1 to 3, the
        /// check box value, then edits 4 and 5, so callers must pass them in that order. Text
        /// values go in unescaped and come back raw, the check box goes in as 1 for checked and
        /// comes back as 1 or 2, and a -1 return leaves every ref value unchanged.
        /// </summary>
        public int IUCS_ShowDialog5Textboxes1Checkbox(long iParentWnd,
                                                    string strConfig,
                                                    ref string strEdit1,
                                                    ref string strEdit2,
                                                    ref string strEdit3,
                                                    ref long lOption1,
                                                    ref string strEdit4,
                                                    ref string strEdit5,
                                                     ref string strErrorMsg)
        {
            int return_value;
            int num_init_failures = 0;
            DialogResult result;

            // Unescape any quotes.
            string strConfigParsed = Helper_FixInstallShieldString(strConfig);
            string strEdit1Parsed = Helper_FixInstallShieldString(strEdit1);
            string strEdit2Parsed = Helper_FixInstallShieldString(strEdit2);
            string strEdit3Parsed = Helper_FixInstallShieldString(strEdit3);
            string strEdit4Parsed = Helper_FixInstallShieldString(strEdit4);
            // All five inputs are unescaped before any dialog work; the check box value needs no
            // unescaping.
            string strEdit5Parsed = Helper_FixInstallShieldString(strEdit5);

            // Create dialog
            Dlg5Textboxes1Checkbox dlg = null;
            try
            {
                // Construction exceptions become a -1 return before any ref value is touched.
                dlg = new Dlg5Textboxes1Checkbox();
                if (dlg == null)
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";
                    return -1;
                }
            }
            catch (Exception e)
            {
                strErrorMsg = "Exception occurred when creating dialog object: " + e.ToString();
                return -1;
            }

            // Initialize window handle
            Win32Window window = null;
            // Only positive handles are wrapped; anything else, or a wrapping exception, means no
            // owner.
            if (iParentWnd > 0)
            {
                try
                {
                    IntPtr wnd_hwnd = new IntPtr(iParentWnd);
                    window = new Win32Window(wnd_hwnd);
                }
                catch
                {
                    window = null;
                }
            }

            // Initialize dialog
            try
            {
                // Single parse for all text box, check box and shared settings below.
                Dictionary<string, string> WScmdPairs = Helper_ProcessDlgInitData(strConfigParsed, ref num_init_failures);
                if (num_init_failures > 0)
                {
                    strErrorMsg = num_init_failures + " duplicate config value(s).";
                }

                // Shared settings first; the five captions, five lengths and check box keys
                // follow.
                Helper_InitTemplateDlgVars(dlg, WScmdPairs);

                string tmp;
                if (WScmdPairs.TryGetValue(INIT_OPTION_EXPLANATION, out tmp)) { dlg.m_strExplanation = tmp; } // Explanation
                if (WScmdPairs.TryGetValue(INIT_OPTION_TEXTBOX1_CAPTION, out tmp)) { dlg.m_strTextbox1Caption = tmp; } // Textbox1 caption
                if (WScmdPairs.TryGetValue(INIT_OPTION_TEXTBOX2_CAPTION, out tmp)) { dlg.m_strTextbox2Caption = tmp; } // Textbox2 caption
                if (WScmdPairs.TryGetValue(INIT_OPTION_TEXTBOX3_CAPTION, out tmp)) { dlg.m_strTextbox3Caption = tmp; } // Textbox3 caption
                if (WScmdPairs.TryGetValue(INIT_OPTION_TEXTBOX4_CAPTION, out tmp)) { dlg.m_strTextbox4Caption = tmp; } // Textbox4 caption
                if (WScmdPairs.TryGetValue(INIT_OPTION_TEXTBOX5_CAPTION, out tmp)) { dlg.m_strTextbox5Caption = tmp; } // Textbox5 caption
                if (WScmdPairs.TryGetValue(INIT_OPTION_TEXTBOX1_MAX_LENGTH, out tmp)) { dlg.m_strTextbox1MaxLength = tmp; } // Textbox1 max length
                if (WScmdPairs.TryGetValue(INIT_OPTION_TEXTBOX2_MAX_LENGTH, out tmp)) { dlg.m_strTextbox2MaxLength = tmp; } // Textbox2 max length
                if (WScmdPairs.TryGetValue(INIT_OPTION_TEXTBOX3_MAX_LENGTH, out tmp)) { dlg.m_strTextbox3MaxLength = tmp; } // Textbox3 max length
                if (WScmdPairs.TryGetValue(INIT_OPTION_TEXTBOX4_MAX_LENGTH, out tmp)) { dlg.m_strTextbox4MaxLength = tmp; } // Textbox4 max length
                // All five lengths stay strings here; interpreting them is left to the dialog.
                if (WScmdPairs.TryGetValue(INIT_OPTION_TEXTBOX5_MAX_LENGTH, out tmp)) { dlg.m_strTextbox5MaxLength = tmp; } // Textbox5 max length

                // Edit values are assigned before the check box settings; all of these must be set
                // before InitDialogInstance.
                dlg.m_strEdit1 = strEdit1Parsed;
                dlg.m_strEdit2 = strEdit2Parsed;
                dlg.m_strEdit3 = strEdit3Parsed;
                dlg.m_strEdit4 = strEdit4Parsed;
                dlg.m_strEdit5 = strEdit5Parsed;


                // Optional caption; if the key is missing the dialog's own caption value stays.
                if (WScmdPairs.TryGetValue(INIT_OPTION_CHECKBOX1_CAPTION, out tmp)) { dlg.m_strCheckbox1Caption = tmp; } // Checkbox1 caption

                // Only exactly 1 checks the box; 0, 2 or any other value leaves it unchecked.
                if (lOption1 == 1)
                    dlg.m_bOption1 = true;
                else
                    dlg.m_bOption1 = false;

                // Reset to false first, so the check box is disabled only when the config says
                // "True" in any letter case.
                dlg.m_bDisableOption1 = false;
                if (WScmdPairs.TryGetValue(INIT_OPTION_DISABLE_CHECKBOX1, out tmp)) { if (string.Compare(tmp, "True", true) == 0) { dlg.m_bDisableOption1 = true; } } // Disable checkbox1?

                // A nonzero result aborts before display, with the dialog's error text appended.
                return_value = dlg.InitDialogInstance();

                if (return_value != 0)
                {
                    strErrorMsg = "Dialog initialization failed: " + dlg.m_strErrorMsg;
                    return -1;
                }
            }
            catch (Exception e)
            {
                strErrorMsg = "Exception occurred when initializing dialog: " + e.ToString();
                return -1;
            }

            // Show dialog
            while (true)
            {
                try
                {
                    if (window == null)
                        result = dlg.ShowDialog();
                    else
                        result = dlg.ShowDialog(window);
                }
                catch (Exception e)
                {
                    // At most one retry without the owner, since window is null on the second
                    // attempt.
                    if ((window != null) && e.ToString().Contains("0x80004005"))
                    {
                        // Error 0x80004005 is "Unspecified error" and we assume it is because the
                        // parent window handle is no longer valid, so try again without the parent
                        // window handle
                        window = null;
                        continue;
                    }

                    strErrorMsg = "Exception occurred when attempting to show dialog: " + e.ToString();
                    return -1;
                }

                break;
            }

            ///////// COLLECT OUTPUT //////////

            // Copy textbox text back to the ref parameters we were passed
            strEdit1 = dlg.m_strEdit1;
            strEdit2 = dlg.m_strEdit2;
            strEdit3 = dlg.m_strEdit3;
            // All five boxes are written back for every close reason, including Cancel.
            strEdit4 = dlg.m_strEdit4;
            strEdit5 = dlg.m_strEdit5;

            // Writes 1 for checked and 2 for unchecked, never 0, so a caller that passed 0 and
            // left the box unchecked receives 2.
            if(dlg.m_bOption1)
                lOption1 = 1;
            else
                lOption1 = 2;

            // Next unless the dialog closed with Cancel (cancel code) or Ignore (Back).
            return_value = INSTALLSHIELD_NEXT;
            if (result == DialogResult.OK)
                return_value = INSTALLSHIELD_NEXT;
            if (result == DialogResult.Cancel)
                return_value = INSTALLSHIELD_CANCEL;
            if (result == DialogResult.Ignore)
                return_value = INSTALLSHIELD_BACK;


            return return_value;
        }


    }  // class DlgFunctions

}  // namespace Priveren.InstallUI
