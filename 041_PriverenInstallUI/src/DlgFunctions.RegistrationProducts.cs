/*
 * Shows the installer's custom registration, serial-number, product-selection, error-detail and
 * message-box dialogs, and starts the download-and-install progress dialog on its own thread. Each
 * modal entry point runs the same steps: clean every incoming string with
 * Helper_FixInstallShieldString, create the form, wrap a positive parent handle as an owner
 * window, turn the config string into a key/value dictionary, copy the recognized keys and ref
 * inputs onto dialog fields, call InitDialogInstance, show the form, then copy dialog fields back
 * into the ref parameters and map the DialogResult onto an INSTALLSHIELD_* code. A failure before
 * or during showing returns -1 with the reason in strErrorMsg. The two progress entry points
 * return at once and pass their product data through the shared strDataBuffer1 field.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Cryptography;
using System.Threading;
using System.Windows.Forms;

namespace Priveren.InstallUI
{
    //
    // InstallUI Custom Set Entry Points
    //

    public partial class DlgFunctions
    {
        /// <summary>
        /// Returns INSTALLSHIELD_NEXT, INSTALLSHIELD_CANCEL or INSTALLSHIELD_BACK after the dialog
        /// closes, or -1 when creating, initializing or showing the dialog fails. lHaveSerial and
        /// the ten string ref parameters are both inputs that prefill the form and outputs that
        /// receive whatever the dialog holds when it closes. strDropDownBoxesItems carries the item
        /// lists for the five drop-downs, one per line, and each selected-ID parameter picks the
        /// current entry in its list.
        /// </summary>
        public int IUCS_ShowDialogEvalRegistration(
            Int64 iParentWnd,
            string strConfig,
            string strDropDownBoxesItems,
            ref Int64 lHaveSerial,
            ref string strFirstName,
            ref string strLastName,
            ref string strEmail,
            ref string strPhone,
            ref string strCompany,
            ref string strSelectedCountryID,
            ref string strSelectedStateID,
            ref string strSelectedProvinceID,
            ref string strSelectedResellerTypeID,
            ref string strSelectedNumOfDevicesID,
            ref string strErrorMsg)
        {
            // Holds the InitDialogInstance status first and the INSTALLSHIELD_* result later. A
            // nonzero status is treated as failure.
            int iRet = 0;
            // Helper_ProcessDlgInitData sets this through its ref parameter. A nonzero count only
            // adds a message and does not stop the dialog.
            int iDups = 0;
            DialogResult drDialogResult;

            //
            // convert string parameters to fix workaround for installshield's "Text" datatype
            //

            strConfig = Helper_FixInstallShieldString(strConfig);
            // The fixed string replaces strDropDownBoxesItems, so the split below works on the
            // converted text.
            strDropDownBoxesItems = Helper_FixInstallShieldString(strDropDownBoxesItems);
            // The cleaned copies go into the dialog, and the ref parameters stay unchanged until
            // the dialog has closed. Every early -1 return therefore hands the caller back its own
            // input values, and only strErrorMsg is changed.
            string strFixedFirstName = Helper_FixInstallShieldString(strFirstName);
            string strFixedLastName = Helper_FixInstallShieldString(strLastName);
            string strFixedEmail = Helper_FixInstallShieldString(strEmail);
            string strFixedPhone = Helper_FixInstallShieldString(strPhone);
            string strFixedCompany = Helper_FixInstallShieldString(strCompany);
            string strFixedCountryID = Helper_FixInstallShieldString(strSelectedCountryID);
            string strFixedStateID = Helper_FixInstallShieldString(strSelectedStateID);
            string strFixedProvinceID = Helper_FixInstallShieldString(strSelectedProvinceID);
            string strFixedResellerTypeID = Helper_FixInstallShieldString(strSelectedResellerTypeID);
            string strFixedNumOfDevicesID = Helper_FixInstallShieldString(strSelectedNumOfDevicesID);

            //
            // create custom dialog object
            //
            DlgEvalRegistration DlgEvalRegistration_Obj = null;
            try
            {
                DlgEvalRegistration_Obj = new DlgEvalRegistration();
                if (DlgEvalRegistration_Obj == null)
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";
                    return -1;
                }
            }
            catch (Exception ex)
            {
                strErrorMsg = "Exception occurred when creating dialog object: " + ex.ToString();
                return -1;
            }

            //
            // create parent window wrapper
            //

            Win32Window win32wrapperObj = null;

            // Zero or a negative value means there is no parent, and the dialog is shown without
            // an owner.
            if (iParentWnd > 0)
            {
                try
                {
                    // On a 32-bit process the IntPtr(long) constructor throws OverflowException
                    // for handles that do not fit in 32 bits. The catch below turns that, and any
                    // other wrapper failure, into an unowned dialog instead of an error.
                    win32wrapperObj = new Win32Window(new IntPtr(iParentWnd));
                }
                catch
                {
                    win32wrapperObj = null;
                }
            }

            //
            // initialize custom dialog instance
            //

            try
            {
                // The duplicate message is written but processing goes on. A later failure
                // replaces it with its own message, and on success the caller can still get a
                // positive return code while strErrorMsg reports duplicates.
                Dictionary<string, string> initData = Helper_ProcessDlgInitData(strConfig, ref iDups);
                if (iDups > 0)
                {
                    strErrorMsg = iDups + " duplicate config value(s).";
                }

                // The shared template settings are applied before the keys specific to this
                // dialog. Any field that the helper sets and that is also assigned below ends up
                // with the value from below.
                Helper_InitTemplateDlgVars(DlgEvalRegistration_Obj, initData);

                string strValue;

                // Each key is optional. When TryGetValue misses, the dialog field keeps whatever
                // value it had before this point.
                if (initData.TryGetValue(INIT_OPTION_EXPLANATION, out strValue))
                    DlgEvalRegistration_Obj.m_strExplanation = strValue;

                if (initData.TryGetValue(INIT_OPTION_STATIC_TEXT1, out strValue))
                    DlgEvalRegistration_Obj.m_strInputFormHeading = strValue;

                // Only exactly 1 counts as having a serial. Input 1 turns the checkbox on, and 0,
                // 2 or any other value turns it off. The output side writes back 1 or 2.
                if (lHaveSerial == 1)
                    DlgEvalRegistration_Obj.m_bHaveSerial = true;
                else
                    DlgEvalRegistration_Obj.m_bHaveSerial = false;

                if (initData.TryGetValue(INIT_OPTION_CHECKBOX1_CAPTION, out strValue))
                    DlgEvalRegistration_Obj.m_strCaption_HaveSerial = strValue;

                if (initData.TryGetValue(INIT_OPTION_TEXTBOX1_CAPTION, out strValue))
                    DlgEvalRegistration_Obj.m_strCaption_FirstName = strValue;
                if (initData.TryGetValue(INIT_OPTION_TEXTBOX2_CAPTION, out strValue))
                    DlgEvalRegistration_Obj.m_strCaption_LastName = strValue;
                if (initData.TryGetValue(INIT_OPTION_TEXTBOX3_CAPTION, out strValue))
                    DlgEvalRegistration_Obj.m_strCaption_Email = strValue;
                if (initData.TryGetValue(INIT_OPTION_TEXTBOX4_CAPTION, out strValue))
                    DlgEvalRegistration_Obj.m_strCaption_Phone = strValue;
                if (initData.TryGetValue(INIT_OPTION_TEXTBOX5_CAPTION, out strValue))
                    DlgEvalRegistration_Obj.m_strCaption_Company = strValue;

                // These values prefill the five text boxes, and at the end the same fields are
                // read back as the user's edited entries.
                DlgEvalRegistration_Obj.m_strFirstName = strFixedFirstName;
                DlgEvalRegistration_Obj.m_strLastName = strFixedLastName;
                DlgEvalRegistration_Obj.m_strEmail = strFixedEmail;
                DlgEvalRegistration_Obj.m_strPhone = strFixedPhone;
                DlgEvalRegistration_Obj.m_strCompany = strFixedCompany;

                // A null or empty item list skips the split, and the five item-list fields keep
                // their defaults.
                if (!string.IsNullOrEmpty(strDropDownBoxesItems))
                {
                    try
                    {
                        // The split drops blank lines, so a list's position counts only non-blank
                        // lines. "C\r\nS\r\nP" gives countries C, states S and provinces P.
                        // "C\n\nP" gives countries C and states P, and provinces stay at their
                        // default. Extra lines after the fifth are ignored.
                        string[] splitItems = strDropDownBoxesItems.Split(new[] { '\n', '\r' }, StringSplitOptions.RemoveEmptyEntries);
                        if (splitItems.Length > 0)
                            DlgEvalRegistration_Obj.m_strItemsInfo_Countries = splitItems[0];
                        if (splitItems.Length > 1)
                            DlgEvalRegistration_Obj.m_strItemsInfo_States = splitItems[1];
                        if (splitItems.Length > 2)
                            DlgEvalRegistration_Obj.m_strItemsInfo_Provinces = splitItems[2];
                        if (splitItems.Length > 3)
                            DlgEvalRegistration_Obj.m_strItemsInfo_ResellerTypes = splitItems[3];
                        if (splitItems.Length > 4)
                            DlgEvalRegistration_Obj.m_strItemsInfo_NumberOfDevices = splitItems[4];
                    }
                    catch
                    {
                        // ignore errors when processing dialog's init string
                    }
                }

                // The selected IDs are set after the item lists, so the dialog has both the lists
                // and the entries to select when InitDialogInstance runs below.
                DlgEvalRegistration_Obj.m_strSelectedCountryID = strFixedCountryID;
                DlgEvalRegistration_Obj.m_strSelectedStateID = strFixedStateID;
                DlgEvalRegistration_Obj.m_strSelectedProvinceID = strFixedProvinceID;
                DlgEvalRegistration_Obj.m_strSelectedResellerTypeID = strFixedResellerTypeID;
                DlgEvalRegistration_Obj.m_strSelectedNumberOfDevicesID = strFixedNumOfDevicesID;

                // Called only after every field is filled, because the dialog builds its controls
                // from these values. On failure the dialog's own m_strErrorMsg is appended so the
                // caller sees the detail.
                iRet = DlgEvalRegistration_Obj.InitDialogInstance();
                if (iRet != 0)
                {
                    strErrorMsg = "Dialog initialization failed: " + DlgEvalRegistration_Obj.m_strErrorMsg;
                    return -1;
                }
            }
            catch (Exception ex)
            {
                strErrorMsg = "Exception occurred when initializing dialog: " + ex.ToString();
                return -1;
            }

            //
            // show custom dialog
            //

            for (;;)
            {

                // The loop runs at most twice. The first pass uses the owner window when there is
                // one. If that throws the matched error, the owner is dropped and the second pass
                // shows the dialog unowned, where any exception is final.
                try
                {
                    if (win32wrapperObj == null)
                        drDialogResult = DlgEvalRegistration_Obj.ShowDialog();
                    else
                        drDialogResult = DlgEvalRegistration_Obj.ShowDialog(win32wrapperObj);
                }
                catch (Exception ex)
                {
                    // The fallback applies only when an owner was in use and the exception text,
                    // including inner exceptions and stack, contains this code. Every other
                    // exception returns -1 with the full exception text.
                    if (win32wrapperObj != null && ex.ToString().Contains("0x80004005"))
                    {
                        win32wrapperObj = null;
                        continue;
                    }
                    strErrorMsg = "Exception occurred when attempting to show dialog: " + ex.ToString();
                    return -1;
                }

                // Reached only after ShowDialog has returned normally, so drDialogResult is
                // assigned when the loop ends.
                break;

            }

            //
            // extract data out of custom dialog instance and into return variables
            //

            if (DlgEvalRegistration_Obj.m_bHaveSerial)
                lHaveSerial = 1;
            else
                lHaveSerial = 2;

            // All outputs are copied back whatever button closed the dialog, including Cancel and
            // Back. The caller must check the return code before using the values.
            strFirstName = DlgEvalRegistration_Obj.m_strFirstName;
            strLastName = DlgEvalRegistration_Obj.m_strLastName;
            strEmail = DlgEvalRegistration_Obj.m_strEmail;
            strPhone = DlgEvalRegistration_Obj.m_strPhone;
            strCompany = DlgEvalRegistration_Obj.m_strCompany;

            strSelectedCountryID = DlgEvalRegistration_Obj.m_strSelectedCountryID;
            strSelectedStateID = DlgEvalRegistration_Obj.m_strSelectedStateID;
            strSelectedProvinceID = DlgEvalRegistration_Obj.m_strSelectedProvinceID;
            strSelectedResellerTypeID = DlgEvalRegistration_Obj.m_strSelectedResellerTypeID;
            strSelectedNumOfDevicesID = DlgEvalRegistration_Obj.m_strSelectedNumberOfDevicesID;

            // handle click on OK or Cancel buttons
            iRet = INSTALLSHIELD_NEXT;
            // The result starts as NEXT, and OK keeps it. Any DialogResult not tested below, such
            // as Abort or No, also returns NEXT.
            if (drDialogResult == DialogResult.OK)
            {
                iRet = INSTALLSHIELD_NEXT;
            }

            if (drDialogResult == DialogResult.Cancel)
            {
                iRet = INSTALLSHIELD_CANCEL;
            }

            // The dialog reports its Back button as DialogResult.Ignore, which is mapped here to
            // INSTALLSHIELD_BACK.
            if (drDialogResult == DialogResult.Ignore)
            {
                iRet = INSTALLSHIELD_BACK;
            }

            return iRet;
        }

        /// <summary>
        /// Shows the serial-number dialog with one text box and three checkboxes. strEdit1 holds
        /// the serial in and out, and lOption1 to lOption3 hold the checkbox states, where 1 means
        /// checked in both directions. Returns NEXT, HYPERLINK2, CANCEL or BACK, or -1 on failure.
        /// </summary>
        public int IUCS_ShowDialogSerialNumber(
            Int64 iParentWnd,
            string strConfig,
            ref string strEdit1,
            ref Int64 lOption1,
            ref Int64 lOption2,
            ref Int64 lOption3,
            ref string strErrorMsg)
        {
            int iRet = 0;
            int iDups = 0;
            DialogResult drDialogResult;

            //
            // convert string parameters to fix workaround for installshield's "Text" datatype
            //

            strConfig = Helper_FixInstallShieldString(strConfig);
            // Only this cleaned copy reaches the dialog. The strEdit1 parameter is overwritten
            // with the dialog's serial after it closes.
            string strFixedEdit1 = Helper_FixInstallShieldString(strEdit1);

            //
            // create custom dialog object
            //
            DlgSerialNumber DlgSerialNumber_Obj = null;
            try
            {
                DlgSerialNumber_Obj = new DlgSerialNumber();
                if (DlgSerialNumber_Obj == null)
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";
                    return -1;
                }
            }
            catch (Exception ex)
            {
                strErrorMsg = "Exception occurred when creating dialog object: " + ex.ToString();
                return -1;
            }

            //
            // create parent window wrapper
            //

            Win32Window win32wrapperObj = null;

            if (iParentWnd > 0)
            {
                try
                {
                    win32wrapperObj = new Win32Window(new IntPtr(iParentWnd));
                }
                catch
                {
                    win32wrapperObj = null;
                }
            }

            //
            // initialize custom dialog instance
            //

            try
            {
                Dictionary<string, string> initData = Helper_ProcessDlgInitData(strConfig, ref iDups);
                if (iDups > 0)
                {
                    strErrorMsg = iDups + " duplicate config value(s).";
                }

                Helper_InitTemplateDlgVars(DlgSerialNumber_Obj, initData);

                string strValue;

                if (initData.TryGetValue(INIT_OPTION_EXPLANATION, out strValue))
                    DlgSerialNumber_Obj.m_strExplanation = strValue;
                if (initData.TryGetValue(INIT_OPTION_TEXTBOX1_CAPTION, out strValue))
                    DlgSerialNumber_Obj.m_strTextbox1Caption = strValue;

                // A case-insensitive match of "True" (for example "TRUE" or "true") sets the flag.
                // Any other value, or a missing key, leaves m_bDisableTextbox1 at its prior value
                // instead of clearing it. The same pattern applies to CHECKBOX1_EXCLUSIVE below.
                if (initData.TryGetValue(INIT_OPTION_DISABLE_TEXTBOX1, out strValue))
                {
                    if (String.Compare(strValue, "True", true) == 0)
                    {
                        DlgSerialNumber_Obj.m_bDisableTextbox1 = true;
                    }

                }

                // The serial is assigned after the disable flag. Whatever InitDialogInstance does
                // with both of them then works on the final values.
                DlgSerialNumber_Obj.m_strSerialNumber = strFixedEdit1;

                if (initData.TryGetValue(INIT_OPTION_BUTTON1_CAPTION, out strValue))
                    DlgSerialNumber_Obj.m_strButton1Caption = strValue;
                if (initData.TryGetValue(INIT_OPTION_CHECKBOX1_CAPTION, out strValue))
                    DlgSerialNumber_Obj.m_strOption1Caption = strValue;

                // Same rule as the registration dialog: only 1 checks the box, and 0, 2 or
                // anything else leaves it unchecked.
                if (lOption1 == 1)
                    DlgSerialNumber_Obj.m_bOption1 = true;
                else
                    DlgSerialNumber_Obj.m_bOption1 = false;

                if (initData.TryGetValue(INIT_OPTION_CHECKBOX1_EXCLUSIVE, out strValue))
                {
                    if (String.Compare(strValue, "True", true) == 0)
                    {
                        DlgSerialNumber_Obj.m_bOption1IsExclusive = true;
                    }

                }

                if (initData.TryGetValue(INIT_OPTION_HYPERLINK1_CAPTION, out strValue))
                    DlgSerialNumber_Obj.m_strHyperlink1Caption = strValue;
                if (initData.TryGetValue(INIT_OPTION_HYPERLINK2_CAPTION, out strValue))
                    DlgSerialNumber_Obj.m_strHyperlink2Caption = strValue;
                if (initData.TryGetValue(INIT_OPTION_STATIC_TEXT1, out strValue))
                    DlgSerialNumber_Obj.m_strOptionsHeader = strValue;
                if (initData.TryGetValue(INIT_OPTION_CHECKBOX2_CAPTION, out strValue))
                    DlgSerialNumber_Obj.m_strOption2Caption = strValue;

                if (lOption2 == 1)
                    DlgSerialNumber_Obj.m_bOption2 = true;
                else
                    DlgSerialNumber_Obj.m_bOption2 = false;

                if (initData.TryGetValue(INIT_OPTION_CHECKBOX3_CAPTION, out strValue))
                    DlgSerialNumber_Obj.m_strOption3Caption = strValue;

                if (lOption3 == 1)
                    DlgSerialNumber_Obj.m_bOption3 = true;
                else
                    DlgSerialNumber_Obj.m_bOption3 = false;

                if (initData.TryGetValue(INIT_OPTION_STATIC_TEXT2, out strValue))
                    DlgSerialNumber_Obj.m_strFooter = strValue;

                // A nonzero status aborts with -1, and the ref outputs stay as the caller passed
                // them.
                iRet = DlgSerialNumber_Obj.InitDialogInstance();
                if (iRet != 0)
                {
                    strErrorMsg = "Dialog initialization failed: " + DlgSerialNumber_Obj.m_strErrorMsg;
                    return -1;
                }
            }
            catch (Exception ex)
            {
                strErrorMsg = "Exception occurred when initializing dialog: " + ex.ToString();
                return -1;
            }

            //
            // show custom dialog
            //

            for (;;)
            {

                // Same owner fallback as the registration dialog: at most one retry, without the
                // owner, and only for the matched exception text.
                try
                {
                    if (win32wrapperObj == null)
                        drDialogResult = DlgSerialNumber_Obj.ShowDialog();
                    else
                        drDialogResult = DlgSerialNumber_Obj.ShowDialog(win32wrapperObj);
                }
                catch (Exception ex)
                {
                    if (win32wrapperObj != null && ex.ToString().Contains("0x80004005"))
                    {
                        win32wrapperObj = null;
                        continue;
                    }
                    strErrorMsg = "Exception occurred when attempting to show dialog: " + ex.ToString();
                    return -1;
                }

                break;

            }

            //
            // extract data out of custom dialog instance and into return variables
            //

            strEdit1 = DlgSerialNumber_Obj.m_strSerialNumber;

            // The outputs use 1 for checked and 2 for unchecked, never 0. A value read back and
            // passed in again keeps its state, because 1 stays checked and 2 stays unchecked.
            if (DlgSerialNumber_Obj.m_bOption1)
                lOption1 = 1;
            else
                lOption1 = 2;

            if (DlgSerialNumber_Obj.m_bOption2)
                lOption2 = 1;
            else
                lOption2 = 2;

            if (DlgSerialNumber_Obj.m_bOption3)
                lOption3 = 1;
            else
                lOption3 = 2;

            // handle click on OK or Cancel buttons
            iRet = INSTALLSHIELD_NEXT;
            // An OK result becomes INSTALLSHIELD_HYPERLINK2 only when both dialog flags are true:
            // the hyperlink is configured to act as Next, and it was the hyperlink that closed the
            // dialog. Otherwise OK maps to NEXT.
            if (drDialogResult == DialogResult.OK)
            {
                if ((DlgSerialNumber_Obj.m_Hyperlink2ClicksNext == true) && (DlgSerialNumber_Obj.m_Hyperlink2Clicked == true))
                {
                    iRet = INSTALLSHIELD_HYPERLINK2;
                }
                else
                {
                    iRet = INSTALLSHIELD_NEXT;
                }
            }

            if (drDialogResult == DialogResult.Cancel)
            {
                iRet = INSTALLSHIELD_CANCEL;
            }

            if (drDialogResult == DialogResult.Ignore)
            {
                iRet = INSTALLSHIELD_BACK;
            }

            return iRet;
        }

        /// <summary>
        /// Works like IUCS_ShowDialogSerialNumber but adds a drop-down. strSelections lists the
        /// choices, separated by '|', and strSelection is the chosen entry in and out. This variant
        /// also reads HYPERLINK2_CLICKS_NEXT from the config, while BUTTON1_CAPTION is not read
        /// here.
        /// </summary>
        public int IUCS_ShowDialogSerialNumber2(
            Int64 iParentWnd,
            string strConfig,
            ref string strEdit1,
            ref Int64 lOption1,
            ref Int64 lOption2,
            ref Int64 lOption3,
            string strSelections,
            ref string strSelection,
            ref string strErrorMsg)
        {
            int iRet = 0;
            int iDups = 0;
            DialogResult drDialogResult;

            //
            // convert string parameters to fix workaround for installshield's "Text" datatype
            //

            strConfig = Helper_FixInstallShieldString(strConfig);
            string strFixedEdit1 = Helper_FixInstallShieldString(strEdit1);
            // The parameter itself is replaced by the cleaned text, because only the split below
            // reads it and it is never handed back to the caller.
            strSelections = Helper_FixInstallShieldString(strSelections);
            string strFixedSelection = Helper_FixInstallShieldString(strSelection);

            //
            // create custom dialog object
            //
            DlgSerialNumber2 DlgSerialNumber_Obj = null;
            try
            {
                DlgSerialNumber_Obj = new DlgSerialNumber2();
                if (DlgSerialNumber_Obj == null)
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";
                    return -1;
                }
            }
            catch (Exception ex)
            {
                strErrorMsg = "Exception occurred when creating dialog object: " + ex.ToString();
                return -1;
            }

            //
            // create parent window wrapper
            //

            Win32Window win32wrapperObj = null;

            if (iParentWnd > 0)
            {
                try
                {
                    win32wrapperObj = new Win32Window(new IntPtr(iParentWnd));
                }
                catch
                {
                    win32wrapperObj = null;
                }
            }

            //
            // initialize custom dialog instance
            //

            try
            {
                Dictionary<string, string> initData = Helper_ProcessDlgInitData(strConfig, ref iDups);
                if (iDups > 0)
                {
                    strErrorMsg = iDups + " duplicate config value(s).";
                }

                Helper_InitTemplateDlgVars(DlgSerialNumber_Obj, initData);

                string strValue;

                if (initData.TryGetValue(INIT_OPTION_EXPLANATION, out strValue))
                    DlgSerialNumber_Obj.m_strExplanation = strValue;
                if (initData.TryGetValue(INIT_OPTION_TEXTBOX1_CAPTION, out strValue))
                    DlgSerialNumber_Obj.m_strTextbox1Caption = strValue;

                if (initData.TryGetValue(INIT_OPTION_DISABLE_TEXTBOX1, out strValue))
                {
                    if (String.Compare(strValue, "True", true) == 0)
                    {
                        DlgSerialNumber_Obj.m_bDisableTextbox1 = true;
                    }

                }

                DlgSerialNumber_Obj.m_strSerialNumber = strFixedEdit1;

                if (initData.TryGetValue(INIT_OPTION_CHECKBOX1_CAPTION, out strValue))
                    DlgSerialNumber_Obj.m_strOption1Caption = strValue;

                if (lOption1 == 1)
                    DlgSerialNumber_Obj.m_bOption1 = true;
                else
                    DlgSerialNumber_Obj.m_bOption1 = false;

                if (initData.TryGetValue(INIT_OPTION_CHECKBOX1_EXCLUSIVE, out strValue))
                {
                    if (String.Compare(strValue, "True", true) == 0)
                    {
                        DlgSerialNumber_Obj.m_bOption1IsExclusive = true;
                    }

                }

                if (initData.TryGetValue(INIT_OPTION_HYPERLINK1_CAPTION, out strValue))
                    DlgSerialNumber_Obj.m_strHyperlink1Caption = strValue;
                if (initData.TryGetValue(INIT_OPTION_HYPERLINK2_CAPTION, out strValue))
                    DlgSerialNumber_Obj.m_strHyperlink2Caption = strValue;

                // Only a case-insensitive "True" turns the behaviour on. Without it, OK results
                // map to NEXT as long as the flag keeps its prior value of false.
                if (initData.TryGetValue(INIT_OPTION_HYPERLINK2_CLICKS_NEXT, out strValue))
                {
                    if (String.Compare(strValue, "True", true) == 0)
                        DlgSerialNumber_Obj.m_Hyperlink2ClicksNext = true;
                }


                if (initData.TryGetValue(INIT_OPTION_COMBOBOX1_CAPTION, out strValue))
                    DlgSerialNumber_Obj.m_strComboBox_DropdownCaption = strValue;

                // Items are separated by '|' and empty items are skipped. For example, "A||B|"
                // yields A and B. The fixed string is used here, as in the registration
                // dialog.
                if (strSelections.Length > 0)
                {
                    // A string with no '|' becomes a single item. "|" alone yields no items,
                    // because both resulting pieces are empty.
                    string[] arSelections = strSelections.Split('|');
                    foreach (string strSingleSelection in arSelections)
                    {
                        if (strSingleSelection.Length > 0)
                        {
                            DlgSerialNumber_Obj.m_listCombobox.Add(strSingleSelection);
                        }
                    }
                }
                // Set after the list is filled. The dialog gets the cleaned selection as passed
                // in, even if it does not match any item in the list.
                DlgSerialNumber_Obj.m_strSelection = strFixedSelection;

                if (initData.TryGetValue(INIT_OPTION_STATIC_TEXT1, out strValue))
                    DlgSerialNumber_Obj.m_strOptionsHeader = strValue;
                if (initData.TryGetValue(INIT_OPTION_CHECKBOX2_CAPTION, out strValue))
                    DlgSerialNumber_Obj.m_strOption2Caption = strValue;

                if (lOption2 == 1)
                    DlgSerialNumber_Obj.m_bOption2 = true;
                else
                    DlgSerialNumber_Obj.m_bOption2 = false;

                if (initData.TryGetValue(INIT_OPTION_CHECKBOX3_CAPTION, out strValue))
                    DlgSerialNumber_Obj.m_strOption3Caption = strValue;

                if (lOption3 == 1)
                    DlgSerialNumber_Obj.m_bOption3 = true;
                else
                    DlgSerialNumber_Obj.m_bOption3 = false;

                if (initData.TryGetValue(INIT_OPTION_STATIC_TEXT2, out strValue))
                    DlgSerialNumber_Obj.m_strFooter = strValue;

                iRet = DlgSerialNumber_Obj.InitDialogInstance();
                if (iRet != 0)
                {
                    strErrorMsg = "Dialog initialization failed: " + DlgSerialNumber_Obj.m_strErrorMsg;
                    return -1;
                }
            }
            catch (Exception ex)
            {
                strErrorMsg = "Exception occurred when initializing dialog: " + ex.ToString();
                return -1;
            }

            //
            // show custom dialog
            //

            for (;;)
            {

                try
                {
                    if (win32wrapperObj == null)
                        drDialogResult = DlgSerialNumber_Obj.ShowDialog();
                    else
                        drDialogResult = DlgSerialNumber_Obj.ShowDialog(win32wrapperObj);
                }
                catch (Exception ex)
                {
                    if (win32wrapperObj != null && ex.ToString().Contains("0x80004005"))
                    {
                        win32wrapperObj = null;
                        continue;
                    }
                    strErrorMsg = "Exception occurred when attempting to show dialog: " + ex.ToString();
                    return -1;
                }

                break;

            }

            //
            // extract data out of custom dialog instance and into return variables
            //

            strEdit1 = DlgSerialNumber_Obj.m_strSerialNumber;

            if (DlgSerialNumber_Obj.m_bOption1)
                lOption1 = 1;
            else
                lOption1 = 2;

            if (DlgSerialNumber_Obj.m_bOption2)
                lOption2 = 1;
            else
                lOption2 = 2;

            if (DlgSerialNumber_Obj.m_bOption3)
                lOption3 = 1;
            else
                lOption3 = 2;

            // The chosen entry is copied back whatever the result, like the other outputs.
            strSelection = DlgSerialNumber_Obj.m_strSelection;

            // handle click on OK or Cancel buttons
            iRet = INSTALLSHIELD_NEXT;
            if (drDialogResult == DialogResult.OK)
            {
                if ((DlgSerialNumber_Obj.m_Hyperlink2ClicksNext == true) && (DlgSerialNumber_Obj.m_Hyperlink2Clicked == true))
                {
                    iRet = INSTALLSHIELD_HYPERLINK2;
                }
                else
                {
                    iRet = INSTALLSHIELD_NEXT;
                }
            }

            if (drDialogResult == DialogResult.Cancel)
            {
                iRet = INSTALLSHIELD_CANCEL;
            }

            if (drDialogResult == DialogResult.Ignore)
            {
                iRet = INSTALLSHIELD_BACK;
            }

            return iRet;
        }

        /// <summary>
        /// Shows the product-selection dialog. strProductsInfo describes the available products,
        /// and strSelectedProducts is a '|'-delimited selection in and out. Returns NEXT, CANCEL,
        /// BACK or RETRY, or -1 on failure. After a normal close, a non-empty error message from
        /// the dialog is also passed out in strErrorMsg.
        /// </summary>
        public int IUCS_ShowDialogProductSelection(
            Int64 iParentWnd,
            string strConfig,
            string strProductsInfo,
            ref string strSelectedProducts,
            ref string strErrorMsg)
        {
            int iRet = 0;
            int iDups = 0;
            DialogResult drDialogResult;

            //
            // convert string parameters to fix workaround for installshield's "Text" datatype
            //

            strConfig = Helper_FixInstallShieldString(strConfig);
            strProductsInfo = Helper_FixInstallShieldString(strProductsInfo);
            string strFixedSelectedProducts = Helper_FixInstallShieldString(strSelectedProducts);

            //
            // create custom dialog object
            //
            DlgSelectProducts DlgSelectProducts_Obj = null;

            try
            {
                DlgSelectProducts_Obj = new DlgSelectProducts();
                if (DlgSelectProducts_Obj == null)
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";
                    return -1;
                }
            }
            catch (Exception ex)
            {
                strErrorMsg = "Exception occurred when creating dialog object: " + ex.ToString();
                return -1;
            }

            //
            // create parent window wrapper
            //

            Win32Window win32wrapperObj = null;

            if (iParentWnd > 0)
            {
                try
                {
                    win32wrapperObj = new Win32Window(new IntPtr(iParentWnd));
                }
                catch
                {
                    win32wrapperObj = null;
                }
            }

            // Wraps a non-empty selection in '|' on both ends so that every entry is enclosed by
            // delimiters. "A|B" becomes "|A|B|", "|A" becomes "|A|", and "A|" becomes "|A|". An
            // empty string stays empty.
            if (strFixedSelectedProducts.Length > 0)
            {
                if (strFixedSelectedProducts[0] != '|')
                    strFixedSelectedProducts = "|" + strFixedSelectedProducts;
                if (!strFixedSelectedProducts.EndsWith("|"))
                    strFixedSelectedProducts = strFixedSelectedProducts + "|";
            }

            //
            // initialize custom dialog instance
            //
            try
            {
                Dictionary<string, string> initData = Helper_ProcessDlgInitData(strConfig, ref iDups);
                if (iDups > 0)
                {
                    strErrorMsg = iDups + " duplicate config value(s).";
                }

                //
                // custom initalization
                //

                Helper_InitTemplateDlgVars(DlgSelectProducts_Obj, initData);

                string strValue;

                if (initData.TryGetValue(INIT_OPTION_EXPLANATION, out strValue))
                    DlgSelectProducts_Obj.m_strExplanation = strValue;

                DlgSelectProducts_Obj.m_strProductsInfo = strProductsInfo;
                DlgSelectProducts_Obj.m_strSelectedProducts = strFixedSelectedProducts;

                // The refresh button is hidden unless the config says otherwise. A missing key
                // keeps it hidden, a case-insensitive "True" hides it, and any other value such as
                // "False" or "no" shows it.
                DlgSelectProducts_Obj.m_bHideRefreshButton = true;
                if (initData.TryGetValue(INIT_OPTION_HIDE_BUTTON1, out strValue))
                {
                    if (String.Compare(strValue, "True", true) == 0)
                        DlgSelectProducts_Obj.m_bHideRefreshButton = true;
                    else
                        DlgSelectProducts_Obj.m_bHideRefreshButton = false;
                }

                // Runs after products and selection are assigned, so the dialog can build its list
                // from them. On failure the dialog's own message is reported.
                iRet = DlgSelectProducts_Obj.InitDialogInstance();
                if (iRet != 0)
                {
                    strErrorMsg = "Dialog initialization failed: " + DlgSelectProducts_Obj.m_strErrorMsg;
                    return -1;
                }
            }
            catch (Exception ex)
            {
                strErrorMsg = "Exception occurred when initializing dialog: " + ex.ToString();
                return -1;
            }

            //
            // show custom dialog
            //

            for (;;)
            {

                try
                {
                    if (win32wrapperObj == null)
                        drDialogResult = DlgSelectProducts_Obj.ShowDialog();
                    else
                        drDialogResult = DlgSelectProducts_Obj.ShowDialog(win32wrapperObj);
                }
                catch (Exception ex)
                {
                    if (win32wrapperObj != null && ex.ToString().Contains("0x80004005"))
                    {
                        win32wrapperObj = null;
                        continue;
                    }
                    strErrorMsg = "Exception occurred when attempting to show dialog: " + ex.ToString();
                    return -1;
                }

                break;

            }

            //
            // extract data out of custom dialog instance and into return variables
            //

            if (!string.IsNullOrEmpty(DlgSelectProducts_Obj.m_strErrorMsg))
            {
                // The dialog's message, when non-empty, replaces the duplicate-key note written
                // earlier. Otherwise that note, if any, stays in strErrorMsg.
                strErrorMsg = DlgSelectProducts_Obj.m_strErrorMsg;
            }

            // The selection goes back as the dialog holds it. The pipe wrapping added above is not
            // removed by this method.
            strSelectedProducts = DlgSelectProducts_Obj.m_strSelectedProducts;

            // handle click on OK or Cancel buttons
            iRet = INSTALLSHIELD_NEXT;
            if (drDialogResult == DialogResult.OK)
            {
                iRet = INSTALLSHIELD_NEXT;
            }

            if (drDialogResult == DialogResult.Cancel)
            {
                iRet = INSTALLSHIELD_CANCEL;
            }

            if (drDialogResult == DialogResult.Ignore)
            {
                iRet = INSTALLSHIELD_BACK;
            }

            // Retry, the only result this method handles beyond the other dialogs, maps to
            // INSTALLSHIELD_RETRY. The caller can act on it, for example by refreshing the product
            // data and calling again.
            if (drDialogResult == DialogResult.Retry)
            {
                iRet = INSTALLSHIELD_RETRY;
            }

            return iRet;
        }

        /// <summary>
        /// Works like IUCS_ShowDialogProductSelection on a DlgSelectProducts2 form. The only
        /// addition is the MARKETING_TEXT config key. Pipe wrapping, refresh-button default, error
        /// passing and result mapping are the same.
        /// </summary>
        public int IUCS_ShowDialogProductSelection2(
            Int64 iParentWnd,
            string strConfig,
            string strProductsInfo,
            ref string strSelectedProducts,
            ref string strErrorMsg)
        {
            int iRet = 0;
            int iDups = 0;
            DialogResult drDialogResult;

            //
            // convert string parameters to fix workaround for installshield's "Text" datatype
            //

            strConfig = Helper_FixInstallShieldString(strConfig);
            strProductsInfo = Helper_FixInstallShieldString(strProductsInfo);
            string strFixedSelectedProducts = Helper_FixInstallShieldString(strSelectedProducts);

            //
            // create custom dialog object
            //
            DlgSelectProducts2 DlgSelectProducts_Obj = null;

            try
            {
                DlgSelectProducts_Obj = new DlgSelectProducts2();
                if (DlgSelectProducts_Obj == null)
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";
                    return -1;
                }
            }
            catch (Exception ex)
            {
                strErrorMsg = "Exception occurred when creating dialog object: " + ex.ToString();
                return -1;
            }

            //
            // create parent window wrapper
            //

            Win32Window win32wrapperObj = null;

            if (iParentWnd > 0)
            {
                try
                {
                    win32wrapperObj = new Win32Window(new IntPtr(iParentWnd));
                }
                catch
                {
                    win32wrapperObj = null;
                }
            }

            // Same normalization as the first product dialog: "A|B" becomes "|A|B|", and an empty
            // selection is left empty.
            if (strFixedSelectedProducts.Length > 0)
            {
                if (strFixedSelectedProducts[0] != '|')
                    strFixedSelectedProducts = "|" + strFixedSelectedProducts;
                if (!strFixedSelectedProducts.EndsWith("|"))
                    strFixedSelectedProducts = strFixedSelectedProducts + "|";
            }

            //
            // initialize custom dialog instance
            //
            try
            {
                Dictionary<string, string> initData = Helper_ProcessDlgInitData(strConfig, ref iDups);
                if (iDups > 0)
                {
                    strErrorMsg = iDups + " duplicate config value(s).";
                }

                //
                // custom initalization
                //

                Helper_InitTemplateDlgVars(DlgSelectProducts_Obj, initData);

                string strValue;

                // The marketing text is optional. Without the key the field keeps its default.
                if (initData.TryGetValue(INIT_OPTION_MARKETING_TEXT, out strValue))
                    DlgSelectProducts_Obj.m_strMarketingText = strValue;

                if (initData.TryGetValue(INIT_OPTION_EXPLANATION, out strValue))
                    DlgSelectProducts_Obj.m_strExplanation = strValue;

                DlgSelectProducts_Obj.m_strProductsInfo = strProductsInfo;
                DlgSelectProducts_Obj.m_strSelectedProducts = strFixedSelectedProducts;

                // Defaults to hidden. Only an explicit value other than "True" (case-insensitive)
                // makes the refresh button visible.
                DlgSelectProducts_Obj.m_bHideRefreshButton = true;
                if (initData.TryGetValue(INIT_OPTION_HIDE_BUTTON1, out strValue))
                {
                    if (String.Compare(strValue, "True", true) == 0)
                        DlgSelectProducts_Obj.m_bHideRefreshButton = true;
                    else
                        DlgSelectProducts_Obj.m_bHideRefreshButton = false;
                }

                iRet = DlgSelectProducts_Obj.InitDialogInstance();
                if (iRet != 0)
                {
                    strErrorMsg = "Dialog initialization failed: " + DlgSelectProducts_Obj.m_strErrorMsg;
                    return -1;
                }
            }
            catch (Exception ex)
            {
                strErrorMsg = "Exception occurred when initializing dialog: " + ex.ToString();
                return -1;
            }

            //
            // show custom dialog
            //

            for (;;)
            {

                try
                {
                    if (win32wrapperObj == null)
                        drDialogResult = DlgSelectProducts_Obj.ShowDialog();
                    else
                        drDialogResult = DlgSelectProducts_Obj.ShowDialog(win32wrapperObj);
                }
                catch (Exception ex)
                {
                    if (win32wrapperObj != null && ex.ToString().Contains("0x80004005"))
                    {
                        win32wrapperObj = null;
                        continue;
                    }
                    strErrorMsg = "Exception occurred when attempting to show dialog: " + ex.ToString();
                    return -1;
                }

                break;

            }

            //
            // extract data out of custom dialog instance and into return variables
            //

            if (!string.IsNullOrEmpty(DlgSelectProducts_Obj.m_strErrorMsg))
            {
                // After a normal close, a non-empty message from the dialog replaces any
                // duplicate-key note in strErrorMsg.
                strErrorMsg = DlgSelectProducts_Obj.m_strErrorMsg;
            }

            strSelectedProducts = DlgSelectProducts_Obj.m_strSelectedProducts;

            // handle click on OK or Cancel buttons
            iRet = INSTALLSHIELD_NEXT;
            if (drDialogResult == DialogResult.OK)
            {
                iRet = INSTALLSHIELD_NEXT;
            }

            if (drDialogResult == DialogResult.Cancel)
            {
                iRet = INSTALLSHIELD_CANCEL;
            }

            if (drDialogResult == DialogResult.Ignore)
            {
                iRet = INSTALLSHIELD_BACK;
            }

            // RETRY is checked last, but the results are mutually exclusive, so the order of these
            // tests does not change the outcome.
            if (drDialogResult == DialogResult.Retry)
            {
                iRet = INSTALLSHIELD_RETRY;
            }

            return iRet;
        }

        /// <summary>
        /// Starts the progress dialog on a new thread and returns 1 at once, without waiting for
        /// the dialog or reporting its outcome. strErrorMsg is never written. The thread is not
        /// marked as a background thread, so it keeps running after this call returns.
        /// </summary>
        public int IUCS_ShowDialogDownloadAndInstallProgress(
            Int64 iParentWnd,
            string strConfig,
            string strProductsInfo,
            ref string strErrorMsg)
        {
            strConfig = Helper_FixInstallShieldString(strConfig);
            strProductsInfo = Helper_FixInstallShieldString(strProductsInfo);

            // Windows Forms needs a single-threaded apartment for its UI thread, so the apartment
            // is set before Start. It cannot be changed after the thread has started.
            Thread threadObj = new Thread(new ParameterizedThreadStart(Helper_ShowDlgThread));
            threadObj.SetApartmentState(ApartmentState.STA);

            string strParentWindow = System.Convert.ToString(iParentWnd);
            // Prepends the dialog selector and the parent handle as decimal text to the caller's
            // config. With iParentWnd 4660 and strConfig "A=B", the thread gets
            // "DialogToShow=DownloadAndInstallProgress|ParentWindowHandle=4660|A=B". A zero or
            // negative handle is passed along unchanged.
            strConfig = "DialogToShow=DownloadAndInstallProgress|ParentWindowHandle=" + strParentWindow + "|" + strConfig;


            // pass the data buffer in directly
            strDataBuffer1 = strProductsInfo;

            // The product data is written to strDataBuffer1 before Start, so it is in place when
            // the thread begins. The config string travels as the thread procedure's single object
            // argument.
            threadObj.Start(strConfig);

            // 1 only means the thread was started. It is not an INSTALLSHIELD_* result from the
            // dialog.
            return 1;
        }

        /// <summary>
        /// Same as the first progress entry point, except that the selector value sent to
        /// Helper_ShowDlgThread is DownloadAndInstallProgress2.
        /// </summary>
        public int IUCS_ShowDialogDownloadAndInstallProgress2(
            Int64 iParentWnd,
            string strConfig,
            string strProductsInfo,
            ref string strErrorMsg)
        {
            strConfig = Helper_FixInstallShieldString(strConfig);
            strProductsInfo = Helper_FixInstallShieldString(strProductsInfo);

            Thread threadObj = new Thread(new ParameterizedThreadStart(Helper_ShowDlgThread));
            threadObj.SetApartmentState(ApartmentState.STA);

            string strParentWindow = System.Convert.ToString(iParentWnd);
            // With iParentWnd 0 and strConfig "X=1", this gives
            // "DialogToShow=DownloadAndInstallProgress2|ParentWindowHandle=0|X=1".
            strConfig = "DialogToShow=DownloadAndInstallProgress2" + "|ParentWindowHandle=" + strParentWindow + "|" + strConfig;


            // pass the data buffer in directly
            strDataBuffer1 = strProductsInfo;

            // strDataBuffer1 is the same field the first progress variant writes, and it was
            // assigned just above, before this Start.
            threadObj.Start(strConfig);

            return 1;
        }

        /// <summary>
        /// Shows the error-details dialog modally and returns 1 once it closes, whichever button
        /// closed it, or -1 on failure. Unlike the template dialogs it skips
        /// Helper_InitTemplateDlgVars and sets only instance ID, window title, heading and two
        /// source-file fields from the config.
        /// </summary>
        public int IUCS_ShowDialogErrorDetails(
            Int64 iParentWnd,
            string strConfig,
            ref string strErrorMsg)
        {
            int iRet = 0;
            int iDups = 0;

            // convert string parameters to fix workaround for installshield's "Text" datatype
            strConfig = Helper_FixInstallShieldString(strConfig);

            // No DialogResult is declared, because this method ignores the result of ShowDialog.
            DlgErrorDetails_NoTemplate dlgObj = null;

            // create custom dialog object
            try
            {
                dlgObj = new DlgErrorDetails_NoTemplate();
                if (dlgObj == null)
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";
                    return -1;
                }
            }
            catch (Exception exc1)
            {
                strErrorMsg = "Exception occurred when creating dialog object: " + exc1.ToString();
                return -1;
            }

            // create parent window wrapper
            Win32Window win32wrapperObj = null;

            if (iParentWnd > 0)
            {
                try
                {
                    win32wrapperObj = new Win32Window(new IntPtr(iParentWnd));
                }
                catch
                {
                    win32wrapperObj = null;
                }
            }

            // initialize custom dialog instance
            try
            {
                Dictionary<string, string> initData = Helper_ProcessDlgInitData(strConfig, ref iDups);
                if (iDups > 0)
                {
                    strErrorMsg = iDups + " duplicate config value(s).";
                }

                string strValue;

                // Each key is optional. A missing key leaves the matching field at the dialog's
                // default.
                if (initData.TryGetValue(INIT_OPTION_DLG_INSTANCE_ID, out strValue))
                    dlgObj.m_strDlgInstanceID = strValue;

                if (initData.TryGetValue(INIT_OPTION_WINDOW_TITLE, out strValue))
                    dlgObj.m_strWindowTitle = strValue;

                if (initData.TryGetValue(INIT_OPTION_HEADING, out strValue))
                    dlgObj.m_strTitle = strValue;

                // FILE1 and FILE2 hold the sources for the message and details text. Only the
                // strings are stored here, and InitDialogInstance is called afterwards.
                if (initData.TryGetValue(INIT_OPTION_FILE1, out strValue))
                    dlgObj.m_strSourceFile_Message = strValue;

                if (initData.TryGetValue(INIT_OPTION_FILE2, out strValue))
                    dlgObj.m_strSourceFile_Details = strValue;

                // On failure this method reports only a fixed message, without any detail from the
                // dialog.
                iRet = dlgObj.InitDialogInstance();
                if (iRet != 0)
                {
                    strErrorMsg = "Dialog initialization failed. ";
                    return -1;  // error
                }

            }
            catch (Exception exc1)
            {
                strErrorMsg = "Exception occurred when initializing dialog: " + exc1.ToString();
                return -1;
            }

            // The same owner fallback as the other dialogs: at most one retry without an owner,
            // and only when the exception text contains the matched code.
            for (;;)
            {

                try
                {
                    if (win32wrapperObj == null)
                        dlgObj.ShowDialog();
                    else
                        dlgObj.ShowDialog(win32wrapperObj);
                }
                catch (Exception exc2)
                {
                    if (win32wrapperObj != null && exc2.ToString().Contains("0x80004005"))
                    {
                        win32wrapperObj = null;
                        continue;
                    }
                    strErrorMsg = "Exception occurred when attempting to show dialog: " + exc2.ToString();
                    return -1;
                }

                break;

            }

            // Reached only after a normal show, so 1 means the dialog was displayed and closed.
            return 1;

        }

        /// <summary>
        /// Shows a message box with up to three text lines and configurable OK and Cancel captions.
        /// Returns INSTALLSHIELD_NEXT or INSTALLSHIELD_CANCEL, or -1 on failure. Like the
        /// error-details dialog it skips Helper_InitTemplateDlgVars and reads only its own keys.
        /// </summary>
        public int IUCS_ShowDialogMsgBox1(
            Int64 iParentWnd,
            string strConfig,
            ref string strErrorMsg)
        {
            DialogResult drDialogResult;
            int iRet = 0;
            int iDups = 0;

            // convert string parameters to fix workaround for installshield's "Text" datatype
            strConfig = Helper_FixInstallShieldString(strConfig);

            DlgMsgBox1 dlgObj = null;

            // create custom dialog object
            try
            {
                dlgObj = new DlgMsgBox1();
                if (dlgObj == null)
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";
                    return -1;
                }
            }
            catch (Exception exc1)
            {
                strErrorMsg = "Exception occurred when creating dialog object: " + exc1.ToString();
                return -1;
            }

            // create parent window wrapper
            Win32Window win32wrapperObj = null;

            if (iParentWnd > 0)
            {
                try
                {
                    win32wrapperObj = new Win32Window(new IntPtr(iParentWnd));
                }
                catch
                {
                    win32wrapperObj = null;
                }
            }

            // initialize custom dialog instance
            try
            {
                Dictionary<string, string> initData = Helper_ProcessDlgInitData(strConfig, ref iDups);
                if (iDups > 0)
                {
                    strErrorMsg = iDups + " duplicate config value(s).";
                }

                string strValue;

                if (initData.TryGetValue(INIT_OPTION_DLG_INSTANCE_ID, out strValue))
                    dlgObj.m_strDlgInstanceID = strValue;

                if (initData.TryGetValue(INIT_OPTION_WINDOW_TITLE, out strValue))
                    dlgObj.m_strWindowTitle = strValue;

                // The OK button's caption comes from the NEXT_BUTTON_CAPTION key, and the Cancel
                // caption below from CANCEL_BUTTON_CAPTION.
                if (initData.TryGetValue(INIT_OPTION_NEXT_BUTTON_CAPTION, out strValue))
                    dlgObj.m_strOKButtonCaption = strValue;

                if (initData.TryGetValue(INIT_OPTION_CANCEL_BUTTON_CAPTION, out strValue))
                    dlgObj.m_strCancelButtonCaption = strValue;

                // STATIC_TEXT1 to STATIC_TEXT3 fill the three text lines in order. Any of them may
                // be missing, and that line then keeps its default.
                if (initData.TryGetValue(INIT_OPTION_STATIC_TEXT1, out strValue))
                    dlgObj.m_strText1 = strValue;

                if (initData.TryGetValue(INIT_OPTION_STATIC_TEXT2, out strValue))
                    dlgObj.m_strText2 = strValue;

                if (initData.TryGetValue(INIT_OPTION_STATIC_TEXT3, out strValue))
                    dlgObj.m_strText3 = strValue;

                // A nonzero status returns -1 with a fixed message and no detail from the dialog.
                iRet = dlgObj.InitDialogInstance();
                if (iRet != 0)
                {
                    strErrorMsg = "Dialog initialization failed. ";
                    return -1;  // error
                }
            }
            catch (Exception exc1)
            {
                strErrorMsg = "Exception occurred when initializing dialog: " + exc1.ToString();
                return -1;
            }

            // show custom dialog

            for (;;)
            {

                try
                {
                    if (win32wrapperObj == null)
                        drDialogResult = dlgObj.ShowDialog();
                    else
                        drDialogResult = dlgObj.ShowDialog(win32wrapperObj);
                }
                catch (Exception exc2)
                {
                    if (win32wrapperObj != null && exc2.ToString().Contains("0x80004005"))
                    {
                        win32wrapperObj = null;
                        continue;
                    }
                    strErrorMsg = "Exception occurred when attempting to show dialog: " + exc2.ToString();
                    return -1;
                }

                break;

            }

            // handle click on OK or Cancel buttons
            iRet = INSTALLSHIELD_NEXT;
            // Only Cancel changes the result. OK and every other DialogResult, including closing
            // the window by other means if that yields a result other than Cancel, return
            // INSTALLSHIELD_NEXT.
            if (drDialogResult == DialogResult.OK)
            {
                iRet = INSTALLSHIELD_NEXT;
            }

            if (drDialogResult == DialogResult.Cancel)
            {
                iRet = INSTALLSHIELD_CANCEL;
            }

            // There is no BACK or RETRY here. The caller gets only NEXT or CANCEL after a
            // successful show.
            return iRet;
        }


    }
}
