using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.ComponentModel;
using System.Xml.Serialization;

namespace Priveren.InstallUI
{
    public partial class DlgFunctions
    {
        /// <summary>
        /// Displays the gateway configuration dialog, which allows the user
        /// to choose an existing secure certificate or a 3rd party certificate.
        /// </summary>
        /// <param name="iParentWnd">(Input)Window handle to the parent window.</param>
        /// <param name="strConfig">(Input)This parameter specifies the configuration data (graphics, text, button captions, etc.) for the dialog.
        /// If the specified item is a null string or its length is zero, the specified parameter is ignored
        /// and the internal value of the dialog object is used.</param>
        /// <param name="lSelectedOption">(Input/Output)The selected option (existing certificate, self-signed certificate, or
        /// no changes) when the method is called. If the dialog closes via the "Next" button, this will be set to the 
        /// selected option when the dialog closes.  If the dialog closes via some other means (e.g. back/cancel), then
        /// this value will remain unchanged.</param>
        /// <param name="strExistingCertFile">(Input/Output)The name of the existing certificate file.</param>
        /// <param name="strExistingCertPassword">(Input/Output)The password for the existing certificate file.</param>
        /// <param name="strInterfaces">(Input)List of interfaces to which the gateway can bind.  This should be a
        /// case-sensitive, pipe-separated (|) string: e.g. InterfaceOne|InterfaceTwo|InterfaceThree</param>
        /// <param name="strInterface">(Input/Output)The interface to which the gateway will bind.</param>
        /// <param name="strPort">(Input/Output)The port on which the gateway will communiate.</param>
        /// <param name="strErrorMsg">(Output)Error message when -1 is returned.</param>
        /// <returns>1=Next Clicked; 2=Cancel Clicked; 12=Back Clicked; -1=Failure</returns>
        public int IUCS_ShowDialogGatewayConfiguration(long iParentWnd,
                                                       string strConfig,
                                                       ref long lSelectedOption,
                                                       ref string strExistingCertFile,
                                                       ref string strExistingCertPassword,
                                                       string strInterfaces,
                                                       ref string strInterface,
                                                       ref string strPort,
                                                       ref string strErrorMsg)
        {
            int                  iFunctionRetVal        = 0;
            int                  iTemp                  = 0;
            DialogResult         clickedButton          = DialogResult.Ignore;
            // Every caller string passes through the installer string helper before use. Later
            // code reads Length on these working copies and assumes the helper returns a usable
            // string.
            string               strConfigWork          = Helper_FixInstallShieldString(strConfig);
            string               strExistingCertFileWork = Helper_FixInstallShieldString(strExistingCertFile);
            string               strExistingCertPasswordWork = Helper_FixInstallShieldString(strExistingCertPassword);
            string               strInterfacesWork      = Helper_FixInstallShieldString(strInterfaces);
            string               strInterfaceWork       = Helper_FixInstallShieldString(strInterface);
            string               strPortWork            = Helper_FixInstallShieldString(strPort);
            DlgGatewayConfiguration dlg                 = null;
            Win32Window          dlgParentWindow        = null;

            // Create the dialog box object.
            
            try
            {
                // Construction is guarded so that a failure inside the form's constructor becomes
                // -1 with a message instead of an unhandled exception back into the installer.
                dlg = new DlgGatewayConfiguration();
                if(dlg == null)
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";
                    return -1;
                }
            }
            catch(Exception e)
            {
                strErrorMsg = "Exception occurred when creating dialog object: " + e.ToString();
                return -1;
            }

            // Create the parent window dialog box.

            dlgParentWindow = null;
            // Only positive handles are wrapped. Zero or a negative value leaves the dialog
            // without an owner. If the wrapper constructor throws, the dialog is also shown
            // without an owner instead of failing.
            if(iParentWnd > 0)
            {
                try
                {
                    dlgParentWindow = new Win32Window(new IntPtr(iParentWnd));
                }
                catch
                {
                    dlgParentWindow = null;
                }
            }

            // Create the initialization data table for populating the dialog variables.
            
            try
            {
                // Get the initialization data table. If there were duplicate config items, we will ignore them
                // and use the last instance of that config item.

                Dictionary<string, string> dict = Helper_ProcessDlgInitData(strConfigWork, ref iTemp);
                // A duplicate count is only reported through strErrorMsg and does not stop the
                // dialog. The caller may therefore see a message here even when the return value
                // is 1, 2 or Back.
                if(iTemp > 0)
                    strErrorMsg = iTemp + " duplicate config value(s).";

                // Populate the standard dialog members.

                Helper_InitTemplateDlgVars(dlg, dict);

                // Populate the custom dialog members.
                
                string strConfigValue;

                // Each config key is optional. A missing key leaves the dialog's own default for
                // that item in place.
                if(dict.TryGetValue(INIT_OPTION_EXPLANATION, out strConfigValue))
                    dlg.m_strExplanation = strConfigValue;

                if(dict.TryGetValue(INIT_OPTION_GROUPBOX1_CAPTION, out strConfigValue))
                    dlg.m_strCertOptionsCaption = strConfigValue;

                if(dict.TryGetValue(INIT_OPTION_RADIO1_CAPTION, out strConfigValue))
                    dlg.m_strExistingCertOptionCaption = strConfigValue;

                if(dict.TryGetValue(INIT_OPTION_TEXTBOX1_MAX_LENGTH, out strConfigValue))
                    dlg.m_strExistingCertTextboxMaxLength = strConfigValue;
                // The file and password always come from the caller's values, not from config.
                // Only the caption and length limits come from the config table.
                dlg.m_strExistingCertFile = strExistingCertFileWork;

                if(dict.TryGetValue(INIT_OPTION_FILE_BROWSE_FILTER1, out strConfigValue))
                    dlg.m_strExistingCertBrowseFilter = strConfigValue;

                if(dict.TryGetValue(INIT_OPTION_BUTTON1_CAPTION, out strConfigValue))
                    dlg.m_strBrowseButtonCaption = strConfigValue;

                if(dict.TryGetValue(INIT_OPTION_TEXTBOX1_CAPTION, out strConfigValue))
                    dlg.m_strExistingCertPasswordCaption = strConfigValue;

                dlg.m_strExistingCertPassword = strExistingCertPasswordWork;

                if(dict.TryGetValue(INIT_OPTION_RADIO2_CAPTION, out strConfigValue))
                    dlg.m_strSelfSignedCertOptionCaption = strConfigValue;

                if(dict.TryGetValue(INIT_OPTION_RADIO2_DESCRIPTION, out strConfigValue))
                    dlg.m_strSelfSignedCertOptionDescription = strConfigValue;

                if(dict.TryGetValue(INIT_OPTION_RADIO3_CAPTION, out strConfigValue))
                    dlg.m_strNoChangesOptionCaption = strConfigValue;

                // Any value other than 1 or 2, including 0 or garbage, starts the dialog on the
                // no-changes option.
                if(lSelectedOption == 1)
                    dlg.m_eSelectedOption = DlgGatewayConfiguration.SelectedOption.Existing;
                else if(lSelectedOption == 2)
                    dlg.m_eSelectedOption = DlgGatewayConfiguration.SelectedOption.SelfSigned;
                else
                    dlg.m_eSelectedOption = DlgGatewayConfiguration.SelectedOption.NoChanges;

                // Populate the interface group box.
                if(dict.TryGetValue(INIT_OPTION_GROUPBOX2_CAPTION, out strConfigValue))
                    dlg.m_strInterfaceOptionsCaption = strConfigValue;

                if(dict.TryGetValue(INIT_OPTION_COMBOBOX1_CAPTION, out strConfigValue))
                    dlg.m_strInterfaceCaption = strConfigValue;

                // Fill the combo-box.
                if(strInterfacesWork.Length > 0)
                {
                    string[] strInterfacesSplit = strInterfacesWork.Split('|');
                    foreach(string strItem in strInterfacesSplit)
                    {
                        if(strItem.Length > 0)
                            dlg.m_listInterfaces.Add(strItem);
                    }
                }
                // The current interface is passed as given, whether or not it appears in the list.
                dlg.m_strInterface = strInterfaceWork;

                if(dict.TryGetValue(INIT_OPTION_TEXTBOX2_CAPTION, out strConfigValue))
                    dlg.m_strPortCaption = strConfigValue;

                if(dict.TryGetValue(INIT_OPTION_TEXTBOX2_MAX_LENGTH, out strConfigValue))
                    dlg.m_strPortMaxLength = strConfigValue;
                dlg.m_strPort = strPortWork;

                // Hand off to the initialization method.

                iFunctionRetVal = dlg.InitDialogInstance();
                // Any nonzero result from InitDialogInstance is a failure. It replaces any
                // duplicate-count message with the dialog's own error text.
                if(iFunctionRetVal != 0)
                {
                    strErrorMsg = "Dialog initialization failed: " + dlg.m_strErrorMsg;
                    return -1;
                }
            }
            catch(Exception e)
            {
                strErrorMsg = "Exception occurred when initializing dialog: " + e.ToString();
                return -1;
            }

            // Display the dialog box.

            while(true)
            {
                try
                {
                    // With no usable parent window (handle 0 or negative, or the wrapper failed to
                    // build), the dialog is shown without an owner.
                    if(dlgParentWindow == null)
                        clickedButton = dlg.ShowDialog();
                    else
                        clickedButton = dlg.ShowDialog(dlgParentWindow);
                }
                catch (Exception e)
                {
                    // When showing against the supplied parent fails and the exception text
                    // contains this code, the parent is dropped and the loop shows the dialog
                    // again with no owner. This retry happens at most once, because the second
                    // pass has a null parent and cannot match the condition. Any other exception,
                    // or this one with no parent, ends the call with -1.
                    if (dlgParentWindow != null && e.ToString().Contains("0x80004005"))
                    {
                        dlgParentWindow = null;
                        continue;
                    }

                    strErrorMsg = "Exception occurred when attempting to show dialog: " + e.ToString();
                    return -1;
                }
                break;
            }

            // Put the selected values into the dialog's output variables.
            
            if(dlg.m_eSelectedOption == DlgGatewayConfiguration.SelectedOption.Existing)
                lSelectedOption = 1;
            else if(dlg.m_eSelectedOption == DlgGatewayConfiguration.SelectedOption.SelfSigned)
                lSelectedOption = 2;
            else
                lSelectedOption = 3;

            strExistingCertFile = dlg.m_strExistingCertFile;
            strExistingCertPassword = dlg.m_strExistingCertPassword;
            strInterface = dlg.m_strInterface;
            strPort = dlg.m_strPort;            

            // Return the function value based on which button was pressed.

            iFunctionRetVal = INSTALLSHIELD_NEXT;
            if(clickedButton == DialogResult.OK)
                iFunctionRetVal = INSTALLSHIELD_NEXT;
            if(clickedButton == DialogResult.Cancel)
                iFunctionRetVal = INSTALLSHIELD_CANCEL;
            // Ignore maps to the installer's Back code. The dialog must close with Ignore for Back
            // to reach the caller.
            if(clickedButton == DialogResult.Ignore)
                iFunctionRetVal = INSTALLSHIELD_BACK;

            return iFunctionRetVal;
        }

        /// <summary>
        /// Displays the certificate dialog, which allows the user to enter in
        /// a new certificate name, choose from a list of existing certificates,
        /// or specify the path to an existing certificate file.
        /// </summary>
        /// <param name="iParentWnd">(Input)Window handle to the parent window.</param>
        /// <param name="strConfig">(Input)This parameter specifies the configuration data (graphics, text, button captions, etc.) for the dialog.
        /// If the specified item is a null string or its length is zero, the specified parameter is ignored
        /// and the internal value of the dialog object is used.</param>
        /// <param name="lSelectedOption">(Input/Output)The selected option (new certificate, existing certificate selected
        /// from list of existing certificates, or existing certificate file) when the method is called.  If the dialog
        /// closes via the "Next" button, this will be set to the selected option when the dialog closes.  If the dialog
        /// closes via some other means (e.g. back/cancel), then this value will remain unchanged.</param>
        /// <param name="strExistingCerts">(Input)List of existing certificates. This is a pipe-separated (|) string consisting of each
        /// cert's item details (component details), i.e. DisplayName,BackendID. For example "1,cert1|2,cert2|3,cert3"</param>
        /// <param name="strItemDetailsSeparator">(Input)This is the separator used for the certificate's item (component) details.
        /// In the above example it would be the comma (,) character.</param>
        /// <param name="strSelectedCertID">(Input/Output)Selected existing certificate's backend ID.</param>
        /// <param name="strNewCertName">(Input/Output)Name of the new certificate.</param>
        /// <param name="strCertFile">(Input/Output)Name and path to the existing certificate file.</param>
        /// <param name="strErrorMsg">(Output)Error message when -1 is returned.</param>
        /// <returns>1=Next Clicked; 2=Cancel Clicked; 12=Back Clicked; -1=Failure</returns>
        public int IUCS_ShowDialogCertificate(long iParentWnd,
                                              string strConfig,
                                              ref long lSelectedOption,
                                              string strExistingCerts,
                                              string strItemDetailsSeparator,
                                              ref string strSelectedCertID,
                                              ref string strNewCertName,
                                              ref string strCertFile,
                                              ref string strErrorMsg)
        {
            int                  iFunctionRetVal        = 0;
            int                  iTemp                  = 0;
            DialogResult         clickedButton          = DialogResult.Ignore;
            string               strConfigWork          = Helper_FixInstallShieldString(strConfig);
            string               strExistingCertsWork   = Helper_FixInstallShieldString(strExistingCerts);
            string               strItemDetailsSeparatorWork = Helper_FixInstallShieldString(strItemDetailsSeparator);
            string               strSelectedCertIDWork  = Helper_FixInstallShieldString(strSelectedCertID);
            string               strNewCertNameWork     = Helper_FixInstallShieldString(strNewCertName);
            string               strCertFileWork        = Helper_FixInstallShieldString(strCertFile);
            DlgCertificate       dlg                    = null;
            Win32Window          dlgParentWindow        = null;

            // Create the dialog box object.
            
            try
            {
                dlg = new DlgCertificate();
                if(dlg == null)
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";
                    return -1;
                }
            }
            catch(Exception e)
            {
                strErrorMsg = "Exception occurred when creating dialog object: " + e.ToString();
                return -1;
            }

            // Create the parent window dialog box.

            dlgParentWindow = null;
            if(iParentWnd > 0)
            {
                try
                {
                    dlgParentWindow = new Win32Window(new IntPtr(iParentWnd));
                }
                catch
                {
                    dlgParentWindow = null;
                }
            }

            // Create the initialization data table for populating the dialog variables.
            
            try
            {
                // Get the initialization data table. If there were duplicate config items, we will ignore them
                // and use the last instance of that config item.

                Dictionary<string, string> dict = Helper_ProcessDlgInitData(strConfigWork, ref iTemp);
                if(iTemp > 0)
                    strErrorMsg = iTemp + " duplicate config value(s).";

                // Populate the standard dialog members.

                Helper_InitTemplateDlgVars(dlg, dict);

                // Populate the custom dialog members.
                
                string strConfigValue;

                if(dict.TryGetValue(INIT_OPTION_EXPLANATION, out strConfigValue))
                    dlg.m_strExplanation = strConfigValue;

                if(dict.TryGetValue(INIT_OPTION_GROUPBOX1_CAPTION, out strConfigValue))
                    dlg.m_strOptionsHeading = strConfigValue;

                if(dict.TryGetValue(INIT_OPTION_RADIO1_CAPTION, out strConfigValue))
                    dlg.m_strOption1Caption = strConfigValue;

                if(dict.TryGetValue(INIT_OPTION_HIDE_TEXTBOX1, out strConfigValue))
                {
                    // Only a case-insensitive "True" hides the textbox. Any other value, such as
                    // "yes" or "1", leaves it shown.
                    if(String.Compare(strConfigValue, "True", true) == 0)
                        dlg.m_bHideOption1Textbox = true;
                }

                if(dict.TryGetValue(INIT_OPTION_RADIO1_DESCRIPTION, out strConfigValue))
                    dlg.m_strOption1Description = strConfigValue;

                if(dict.TryGetValue(INIT_OPTION_TEXTBOX1_CAPTION, out strConfigValue))
                    dlg.m_strOption1TextboxCaption = strConfigValue;

                dlg.m_strOption1Selection = strNewCertNameWork;

                if(dict.TryGetValue(INIT_OPTION_RADIO2_CAPTION, out strConfigValue))
                    dlg.m_strOption2Caption = strConfigValue;

                if(dict.TryGetValue(INIT_OPTION_BUTTON2_CAPTION, out strConfigValue))
                    dlg.m_strOption2ButtonCaption = strConfigValue;

                dlg.m_strOption2Items = strExistingCertsWork;
                dlg.m_strOption2SelectedItem = strSelectedCertIDWork;

                // Only the first character of the separator string is used. For example, ", "
                // behaves like ','. An empty separator keeps the dialog's default.
                if(!String.IsNullOrEmpty(strItemDetailsSeparatorWork))
                    dlg.cComboBoxItemDetailsSeparator = strItemDetailsSeparatorWork[0];

                if(dict.TryGetValue(INIT_OPTION_RADIO3_CAPTION, out strConfigValue))
                    dlg.m_strOption3Caption = strConfigValue;

                if(dict.TryGetValue(INIT_OPTION_HIDE_TEXTBOX3, out strConfigValue))
                {
                    if(String.Compare(strConfigValue, "True", true) == 0)
                        dlg.m_bHideOption3Textbox = true;
                }

                if(dict.TryGetValue(INIT_OPTION_TEXTBOX3_MAX_LENGTH, out strConfigValue))
                    dlg.m_strOption3MaxLength = strConfigValue;

                if(dict.TryGetValue(INIT_OPTION_BUTTON3_CAPTION, out strConfigValue))
                    dlg.m_strOption3ButtonCaption = strConfigValue;

                if(dict.TryGetValue(INIT_OPTION_FILE_BROWSE_FILTER3, out strConfigValue))
                    dlg.m_strOption3FileFilter = strConfigValue;

                if(dict.TryGetValue(INIT_OPTION_RADIO3_DESCRIPTION, out strConfigValue))
                    dlg.m_strOption3Description = strConfigValue;
                
                dlg.m_strOption3Selection = strCertFileWork;

                // Any value other than 1 or 2 starts on option 3, the certificate file.
                if(lSelectedOption == 1)
                    dlg.m_eSelectedOption = DlgCertificate.SelectedOption.Option1;
                else if(lSelectedOption == 2)
                    dlg.m_eSelectedOption = DlgCertificate.SelectedOption.Option2;
                else
                    dlg.m_eSelectedOption = DlgCertificate.SelectedOption.Option3;

                // Hand off to the initialization method.

                iFunctionRetVal = dlg.InitDialogInstance();
                if(iFunctionRetVal != 0)
                {
                    strErrorMsg = "Dialog initialization failed: " + dlg.m_strErrorMsg;
                    return -1;
                }
            }
            catch(Exception e)
            {
                strErrorMsg = "Exception occurred when initializing dialog: " + e.ToString();
                return -1;
            }

            // Display the dialog box.

            while(true)
            {
                try
                {
                    if(dlgParentWindow == null)
                        clickedButton = dlg.ShowDialog();
                    else
                        clickedButton = dlg.ShowDialog(dlgParentWindow);
                }
                catch (Exception e)
                {
                    // This is the same single retry without an owner as in the gateway dialog. It
                    // only happens when a parent was in use and the exception text contains this
                    // code.
                    if (dlgParentWindow != null && e.ToString().Contains("0x80004005"))
                    {
                        dlgParentWindow = null;
                        continue;
                    }

                    strErrorMsg = "Exception occurred when attempting to show dialog: " + e.ToString();
                    return -1;
                }
                break;
            }

            // Put the selected values into the dialog's output variables.
            
            strNewCertName    = dlg.m_strOption1Selection;
            strSelectedCertID = dlg.m_strOption2SelectedItem;
            strCertFile       = dlg.m_strOption3Selection;

            if(dlg.m_eSelectedOption == DlgCertificate.SelectedOption.Option1)
                lSelectedOption = 1;
            else if(dlg.m_eSelectedOption == DlgCertificate.SelectedOption.Option2)
                lSelectedOption = 2;
            else
                lSelectedOption = 3;

            // Return the function value based on which button was pressed.

            iFunctionRetVal = INSTALLSHIELD_NEXT;
            if(clickedButton == DialogResult.OK)
                iFunctionRetVal = INSTALLSHIELD_NEXT;
            if(clickedButton == DialogResult.Cancel)
                iFunctionRetVal = INSTALLSHIELD_CANCEL;
            // The mapping is the same as in the gateway dialog: Ignore means Back, Cancel means 2,
            // and everything else means 1.
            if(clickedButton == DialogResult.Ignore)
                iFunctionRetVal = INSTALLSHIELD_BACK;

            return iFunctionRetVal;
        }

        /// <summary>
        /// Displays a dialog (C# version) which allows the user
        /// to choose from multiple options including selecting from a
        /// list of existing certificates. 1 of the 2 options will also have a custom text
        /// display using default text as a place holder.
        /// </summary>
        /// <param name="iParentWnd">(Input)Window handle to the parent window.</param>
        /// <param name="strConfig">(Input)This parameter specifies the configuration data (graphics, text, button captions, etc.) for the dialog.
        /// If the specified item is a null string or its length is zero, the specified parameter is ignored
        /// and the internal value of the dialog object is used.</param>
        /// <param name="lSelectedOption">(Input/Output)The selected option (common name or existing certificate) when the method is called.
        /// If the dialog closes via the "Next" button, this will be set to the selected option
        /// when the dialog closes.  If the dialog closes via some other means (e.g. back/cancel),
        /// then this value will remain unchanged.</param>
        /// <param name="strExistingCerts">(Input)List of existing certificates. This is a pipe-separated (|) string consisting of each
        /// cert's item details (component details), i.e. DisplayName,BackendID. For example "1,cert1|2,cert2|3,cert3"</param> 
        /// <param name="strItemDetailsSeparator">(Input)This is the separator used for the certificate's item (component) details.
        /// In the above example it would be the comma (,) character.</param>
        /// <param name="strSelectedCertID">(Input/Output)The currently selected option's server ID.</param>
        /// <param name="strErrorMsg">(Output)Error message when -1 is returned.</param>
        /// <returns>1=Next Clicked; 2=Cancel Clicked; 12=Back Clicked; -1=Failure</returns>
        public int IUCS_ShowDialogCertificate2(long iParentWnd,
                                               string strConfig,
                                               ref long lSelectedOption,
                                               string strExistingCerts,
                                               string strItemDetailsSeparator,
                                               ref string strSelectedCertID,
                                               ref string strErrorMsg)
        {
            int iFunctionRetVal                         = 0;
            int iTemp                                   = 0;
            DialogResult clickedButton                  = DialogResult.Ignore;
            string strConfigWork                        = Helper_FixInstallShieldString(strConfig);
            string strExistingCertsWork                 = Helper_FixInstallShieldString(strExistingCerts);
            string strItemDetailsSeparatorWork          = Helper_FixInstallShieldString(strItemDetailsSeparator);
            string strSelectedCertIDWork                = Helper_FixInstallShieldString(strSelectedCertID);
            DlgCertificate2 dlg = null;
            Win32Window dlgParentWindow = null;

            // Create the dialog box object.
            try
            {
                dlg = new DlgCertificate2();
                if(dlg == null)
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";
                    return -1;
                }
            }
            catch(Exception e)
            {
                strErrorMsg = "Exception occurred when creating dialog object: " + e.ToString();
                return -1;
            }

            // Create the parent window dialog box.

            dlgParentWindow = null;
            if(iParentWnd > 0)
            {
                try
                {
                    dlgParentWindow = new Win32Window(new IntPtr(iParentWnd));
                }
                catch
                {
                    dlgParentWindow = null;
                }
            }

            // Create the initialization data table for populating the dialog variables.
            try
            {
                // Get the initialization data table. If there were duplicate config items, we will ignore them
                // and use the last instance of that config item.

                Dictionary<string, string> dict = Helper_ProcessDlgInitData(strConfigWork, ref iTemp);
                if(iTemp > 0)
                    strErrorMsg = iTemp + " duplicate config value(s).";

                // Populate the standard dialog members.

                Helper_InitTemplateDlgVars(dlg, dict);

                // Populate the custom dialog members.
                string strConfigValue;

                if(dict.TryGetValue(INIT_OPTION_EXPLANATION, out strConfigValue))
                    dlg.m_strExplanation = strConfigValue;

                if(dict.TryGetValue(INIT_OPTION_RADIO1_CAPTION, out strConfigValue))
                    dlg.m_strOption1Caption = strConfigValue;

                if(dict.TryGetValue(INIT_OPTION_HIDE_TEXTBOX1, out strConfigValue))
                {
                    if(String.Compare(strConfigValue, "True", true) == 0)
                        dlg.m_bHideOption1Textbox = true;
                }

                if(dict.TryGetValue(INIT_OPTION_RADIO1_DESCRIPTION, out strConfigValue))
                    dlg.m_strOption1Description = strConfigValue;

                if(dict.TryGetValue(INIT_OPTION_RADIO2_CAPTION, out strConfigValue))
                    dlg.m_strOption2Caption = strConfigValue;

                if(dict.TryGetValue(INIT_OPTION_BUTTON2_CAPTION, out strConfigValue))
                    dlg.m_strOption2ButtonCaption = strConfigValue;

                // The raw pipe-separated list and the selected ID are handed over unparsed. The
                // dialog splits them using the separator set just below.
                dlg.m_strOption2Items = strExistingCertsWork;
                dlg.m_strOption2SelectedItem = strSelectedCertIDWork;

                if(!String.IsNullOrEmpty(strItemDetailsSeparatorWork))
                    dlg.cComboBoxItemDetailsSeparator = strItemDetailsSeparatorWork[0];

                // Any value other than 1, including 0, starts on option 2, the list of existing
                // certificates.
                if (lSelectedOption == 1)
                    dlg.m_eSelectedOption = DlgCertificate2.SelectedOption.Option1;
                else
                    dlg.m_eSelectedOption = DlgCertificate2.SelectedOption.Option2;

                if(dict.TryGetValue(INIT_OPTION_HYPERLINK1_CAPTION, out strConfigValue))
                    dlg.m_strFooter = strConfigValue;

                // Hand off to the initialization method.
                iFunctionRetVal = dlg.InitDialogInstance();
                if(iFunctionRetVal != 0)
                {
                    strErrorMsg = "Dialog initialization failed: " + dlg.m_strErrorMsg;
                    return -1;
                }
            }
            catch(Exception e)
            {
                strErrorMsg = "Exception occurred when initializing dialog: " + e.ToString();
                return -1;
            }

            // Display the dialog box.
            while(true)
            {
                try
                {
                    if(dlgParentWindow == null)
                        clickedButton = dlg.ShowDialog();
                    else
                        clickedButton = dlg.ShowDialog(dlgParentWindow);
                }
                catch (Exception e)
                {
                    // This is the same single retry without an owner as in the gateway dialog.
                    if (dlgParentWindow != null && e.ToString().Contains("0x80004005"))
                    {
                        dlgParentWindow = null;
                        continue;
                    }

                    strErrorMsg = "Exception occurred when attempting to show dialog: " + e.ToString();
                    return -1;
                }
                break;
            }

            // Put the selected values into the dialog's output variables.
            
            strSelectedCertID   = dlg.m_strOption2SelectedItem;

            // Any state other than Option1 is reported as 2, so the output is always 1 or 2.
            if(dlg.m_eSelectedOption == DlgCertificate2.SelectedOption.Option1)
                lSelectedOption = 1;
            else
                lSelectedOption = 2;

            // Return the function value based on which button was pressed.

            iFunctionRetVal = INSTALLSHIELD_NEXT;
            if(clickedButton == DialogResult.OK)
                iFunctionRetVal = INSTALLSHIELD_NEXT;
            if(clickedButton == DialogResult.Cancel)
                iFunctionRetVal = INSTALLSHIELD_CANCEL;
            // The mapping is the same as in the gateway dialog: Ignore means Back, Cancel means 2,
            // and everything else means 1.
            if(clickedButton == DialogResult.Ignore)
                iFunctionRetVal = INSTALLSHIELD_BACK;

            return iFunctionRetVal;
        }

        /// <summary>
        /// Displays the certificate dialog, which allows the user to enter in
        /// a new certificate name, or specify the path to an existing certificate file.
        /// </summary>
        /// <param name="iParentWnd">(Input)Window handle to the parent window.</param>
        /// <param name="strConfig">(Input)This parameter specifies the configuration data (graphics, text, button captions, etc.) for the dialog.
        /// If the specified item is a null string or its length is zero, the specified parameter is ignored
        /// and the internal value of the dialog object is used.</param>
        /// <param name="lSelectedOption">(Input/Output)The selected option (new certificate, or existing certificate file)
        /// when the method is called.  If the dialog closes via the "Next" button, this will be set to the selected
        /// option when the dialog closes.  If the dialog closes via some other means (e.g. back/cancel), then this
        /// value will remain unchanged.</param>
        /// <param name="strNewCertName">(Input)Name of the new certificate.</param>
        /// <param name="strCertFile">(Input/Output)Name and path to the existing certificate file.</param> 
        /// <param name="strCertPass">(Input/Output)Password to the existing certificate file.</param>
        /// <param name="strErrorMsg">(Output)Error message when -1 is returned.</param>
        /// <returns>1=Next Clicked; 2=Cancel Clicked; 12=Back Clicked; -1=Failure</returns>
        public int IUCS_ShowDialogCertificate3(long iParentWnd,
                                               string strConfig,
                                               ref long lSelectedOption,
                                               ref string strNewCertName,
                                               ref string strCertFile,
                                               ref string strCertPass,
                                               ref string strErrorMsg)
        {
            int                  iFunctionRetVal        = 0;
            int                  iTemp                  = 0;
            DialogResult         clickedButton          = DialogResult.Ignore;
            string               strConfigWork          = Helper_FixInstallShieldString(strConfig);
            string               strCertPassWork        = Helper_FixInstallShieldString(strCertPass);
            string               strNewCertNameWork     = Helper_FixInstallShieldString(strNewCertName);
            string               strCertFileWork        = Helper_FixInstallShieldString(strCertFile);
            DlgCertificate3      dlg                    = null;
            Win32Window          dlgParentWindow        = null;

            // Create the dialog box object.
            
            try
            {
                dlg = new DlgCertificate3();
                if(dlg == null)
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";
                    return -1;
                }
            }
            catch(Exception e)
            {
                strErrorMsg = "Exception occurred when creating dialog object: " + e.ToString();
                return -1;
            }

            // Create the parent window dialog box.

            dlgParentWindow = null;
            if(iParentWnd > 0)
            {
                try
                {
                    dlgParentWindow = new Win32Window(new IntPtr(iParentWnd));
                }
                catch
                {
                    dlgParentWindow = null;
                }
            }

            // Create the initialization data table for populating the dialog variables.
            
            try
            {
                // Get the initialization data table. If there were duplicate config items, we will ignore them
                // and use the last instance of that config item.

                Dictionary<string, string> dict = Helper_ProcessDlgInitData(strConfigWork, ref iTemp);
                if(iTemp > 0)
                    strErrorMsg = iTemp + " duplicate config value(s).";

                // Populate the standard dialog members.

                Helper_InitTemplateDlgVars(dlg, dict);

                // Populate the custom dialog members.
                
                string strConfigValue;

                if(dict.TryGetValue(INIT_OPTION_EXPLANATION, out strConfigValue))
                    dlg.m_strExplanation = strConfigValue;

                if(dict.TryGetValue(INIT_OPTION_GROUPBOX1_CAPTION, out strConfigValue))
                    dlg.m_strOptionsHeading = strConfigValue;

                if(dict.TryGetValue(INIT_OPTION_RADIO1_CAPTION, out strConfigValue))
                    dlg.m_strOption1Caption = strConfigValue;

                if(dict.TryGetValue(INIT_OPTION_RADIO1_DESCRIPTION, out strConfigValue))
                    dlg.m_strOption1Description = strConfigValue;

                if(dict.TryGetValue(INIT_OPTION_RADIO2_CAPTION, out strConfigValue))
                    dlg.m_strOption2Caption = strConfigValue;

                if(dict.TryGetValue(INIT_OPTION_BUTTON2_CAPTION, out strConfigValue))
                    dlg.m_strOption2ButtonCaption = strConfigValue;

                if(dict.TryGetValue(INIT_OPTION_HIDE_TEXTBOX2, out strConfigValue))
                {
                    if(String.Compare(strConfigValue, "True", true) == 0)
                        dlg.m_bHideOption2Textbox = true;
                }

                if(dict.TryGetValue(INIT_OPTION_TEXTBOX2_MAX_LENGTH, out strConfigValue))
                    dlg.m_strOption2MaxLength = strConfigValue;

                if(dict.TryGetValue(INIT_OPTION_FILE_BROWSE_FILTER2, out strConfigValue))
                    dlg.m_strOption2FileFilter = strConfigValue;

                // The TEXTBOX3 keys drive the second textbox of option 2, the password field. They
                // do not drive a third option.
                if (dict.TryGetValue(INIT_OPTION_HIDE_TEXTBOX3, out strConfigValue))
                {
                    if (String.Compare(strConfigValue, "True", true) == 0)
                        dlg.m_bHideOption2Textbox2 = true;
                }

                if (dict.TryGetValue(INIT_OPTION_TEXTBOX3_CAPTION, out strConfigValue))
                    dlg.m_strOption2Textbox2Caption = strConfigValue;

                // strNewCertName is cleaned above but never handed to the dialog or written back.
                // Only the file and password round-trip.
                dlg.m_strOption2Selection = strCertFileWork;
                dlg.m_strOption2Selection2 = strCertPassWork;

                // For values other than 1 or 2, the dialog's own default option is left in place.
                if(lSelectedOption == 1)
                    dlg.m_eSelectedOption = DlgCertificate3.SelectedOption.Option1;
                else if(lSelectedOption == 2)
                    dlg.m_eSelectedOption = DlgCertificate3.SelectedOption.Option2;

                // Hand off to the initialization method.

                iFunctionRetVal = dlg.InitDialogInstance();
                if(iFunctionRetVal != 0)
                {
                    strErrorMsg = "Dialog initialization failed: " + dlg.m_strErrorMsg;
                    return -1;
                }
            }
            catch(Exception e)
            {
                strErrorMsg = "Exception occurred when initializing dialog: " + e.ToString();
                return -1;
            }

            // Display the dialog box.

            while(true)
            {
                try
                {
                    if(dlgParentWindow == null)
                        clickedButton = dlg.ShowDialog();
                    else
                        clickedButton = dlg.ShowDialog(dlgParentWindow);
                }
                catch (Exception e)
                {
                    // This is the same single retry without an owner as in the gateway dialog.
                    if (dlgParentWindow != null && e.ToString().Contains("0x80004005"))
                    {
                        dlgParentWindow = null;
                        continue;
                    }

                    strErrorMsg = "Exception occurred when attempting to show dialog: " + e.ToString();
                    return -1;
                }
                break;
            }

            // Put the selected values into the dialog's output variables.
            
            strCertFile = dlg.m_strOption2Selection;
            strCertPass = dlg.m_strOption2Selection2;

            // If the dialog ends on neither option, lSelectedOption keeps its input value.
            if(dlg.m_eSelectedOption == DlgCertificate3.SelectedOption.Option1)
                lSelectedOption = 1;
            else if(dlg.m_eSelectedOption == DlgCertificate3.SelectedOption.Option2)
                lSelectedOption = 2;

            // Return the function value based on which button was pressed.

            iFunctionRetVal = INSTALLSHIELD_NEXT;
            if(clickedButton == DialogResult.OK)
                iFunctionRetVal = INSTALLSHIELD_NEXT;
            if(clickedButton == DialogResult.Cancel)
                iFunctionRetVal = INSTALLSHIELD_CANCEL;
            // The mapping is the same as in the gateway dialog: Ignore means Back, Cancel means 2,
            // and everything else means 1.
            if(clickedButton == DialogResult.Ignore)
                iFunctionRetVal = INSTALLSHIELD_BACK;

            return iFunctionRetVal;
        }

        /// <summary>
        /// Displays a dialog (C# version) which allows the user
        /// to choose from 2 options.  2 custom text displays are also available.
        /// </summary>
        /// <param name="iParentWnd">(Input)Window handle to the parent window.</param>
        /// <param name="strConfig">(Input)This parameter specifies the configuration data (graphics, text, button captions, etc.) for the dialog.
        /// If the specified item is a null string or its length is zero, the specified parameter is ignored
        /// and the internal value of the dialog object is used.</param>
        /// <param name="lOption">(Input/Output)The option chosen by the user in the dialog.</param>
        /// <param name="strTextbox1">(Input/Output)String of textbox 1.</param>
        /// <param name="strTextbox2">(Input/Output)String of textbox 2.</param>
        /// <param name="strErrorMsg">(Output)Error message when -1 is returned.</param>
        /// <returns>1=Next Clicked; 2=Cancel Clicked; 12=Back Clicked; -1=Failure</returns>
        public int IUCS_ShowDialog2RadioButtons2Textboxes(long iParentWnd,
                                                          string strConfig,
                                                          ref long lOption,
                                                          ref string strTextbox1,
                                                          ref string strTextbox2,
                                                          ref string strErrorMsg)
        {
            int                   iFunctionRetVal = 0;
            int                   iTemp = 0;
            DialogResult          clickedButton   = DialogResult.Ignore;
            string                strConfigWork   = Helper_FixInstallShieldString(strConfig);
            string                strTextbox1Work = Helper_FixInstallShieldString(strTextbox1);
            string                strTextbox2Work = Helper_FixInstallShieldString(strTextbox2);
            Dlg2RadioButtons2Textboxes dlg = null;
            Win32Window           dlgParentWindow = null;

            // Create the dialog box object.
            
            try
            {
                dlg = new Dlg2RadioButtons2Textboxes();
                if(dlg == null)
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";
                    return -1;
                }
            }
            catch(Exception e)
            {
                strErrorMsg = "Exception occurred when creating dialog object: " + e.ToString();
                return -1;
            }

            // Create the parent window dialog box.

            dlgParentWindow = null;
            if(iParentWnd > 0)
            {
                try
                {
                    dlgParentWindow = new Win32Window(new IntPtr(iParentWnd));
                }
                catch
                {
                    dlgParentWindow = null;
                }
            }

            // Create the initialization data table for populating the dialog variables.
            
            try
            {
                // Get the initialization data table. If there were duplicate config items, we will ignore them
                // and use the last instance of that config item.

                Dictionary<string, string> dict = Helper_ProcessDlgInitData(strConfigWork, ref iTemp);
                if(iTemp > 0)
                    strErrorMsg = iTemp + " duplicate config value(s).";

                // Populate the standard dialog members.

                Helper_InitTemplateDlgVars(dlg, dict);

                // Populate the custom dialog members.
                
                string strConfigValue;

                if(dict.TryGetValue(INIT_OPTION_EXPLANATION, out strConfigValue))
                    dlg.m_strExplanation = strConfigValue;

                if(dict.TryGetValue(INIT_OPTION_TEXTBOX1_CAPTION, out strConfigValue))
                    dlg.m_strTextbox1Caption = strConfigValue;

                if(dict.TryGetValue(INIT_OPTION_TEXTBOX2_CAPTION, out strConfigValue))
                    dlg.m_strTextbox2Caption = strConfigValue;

                dlg.m_strTextbox1 = strTextbox1Work;
                dlg.m_strTextbox2 = strTextbox2Work;

                // Values other than 1 or 2 leave the dialog's default option.
                if(lOption == 1)
                    dlg.m_eSelectedOption = Dlg2RadioButtons2Textboxes.SelectedOption.Option1;
                if(lOption == 2)
                    dlg.m_eSelectedOption = Dlg2RadioButtons2Textboxes.SelectedOption.Option2;

                if(dict.TryGetValue(INIT_OPTION_RADIO1_CAPTION, out strConfigValue))
                    dlg.m_strOption1Caption = strConfigValue;

                if(dict.TryGetValue(INIT_OPTION_RADIO1_DESCRIPTION, out strConfigValue))
                    dlg.m_strOption1Description = strConfigValue;

                if(dict.TryGetValue(INIT_OPTION_RADIO2_CAPTION, out strConfigValue))
                    dlg.m_strOption2Caption = strConfigValue;

                // Hand off to the initialization method.

                iFunctionRetVal = dlg.InitDialogInstance();
                if(iFunctionRetVal != 0)
                {
                    strErrorMsg = "Dialog initialization failed: " + dlg.m_strErrorMsg;
                    return -1;
                }
            }
            catch(Exception e)
            {
                strErrorMsg = "Exception occurred when initializing dialog: " + e.ToString();
                return -1;
            }

            // Display the dialog box.

            while(true)
            {
                try
                {
                    if(dlgParentWindow == null)
                        clickedButton = dlg.ShowDialog();
                    else
                        clickedButton = dlg.ShowDialog(dlgParentWindow);
                }
                catch (Exception e)
                {
                    // This is the same single retry without an owner as in the gateway dialog.
                    if (dlgParentWindow != null && e.ToString().Contains("0x80004005"))
                    {
                        dlgParentWindow = null;
                        continue;
                    }

                    strErrorMsg = "Exception occurred when attempting to show dialog: " + e.ToString();
                    return -1;
                }
                break;
            }

            // Put the selected values into the dialog's output variables.
            
            if(dlg.m_eSelectedOption == Dlg2RadioButtons2Textboxes.SelectedOption.Option1)
                lOption = 1;
            // The textbox values are written back only when option 2 is selected. With option 1
            // the caller's strings stay exactly as passed in.
            if(dlg.m_eSelectedOption == Dlg2RadioButtons2Textboxes.SelectedOption.Option2)
            {
                lOption = 2;
                strTextbox1 = dlg.m_strTextbox1;
                strTextbox2 = dlg.m_strTextbox2;
            }

            // Return the function value based on which button was pressed.

            iFunctionRetVal = INSTALLSHIELD_NEXT;
            if(clickedButton == DialogResult.OK)
                iFunctionRetVal = INSTALLSHIELD_NEXT;
            if(clickedButton == DialogResult.Cancel)
                iFunctionRetVal = INSTALLSHIELD_CANCEL;
            // The mapping is the same as in the gateway dialog: Ignore means Back, Cancel means 2,
            // and everything else means 1.
            if(clickedButton == DialogResult.Ignore)
                iFunctionRetVal = INSTALLSHIELD_BACK;

            return iFunctionRetVal;
        }

        /// <summary>
        /// Displays a dialog (C# version) which allows the user
        /// to choose from 3 options.  3 custom text displays are also available.
        /// </summary>
        /// <param name="iParentWnd">(Input)Window handle to the parent window.</param>
        /// <param name="strConfig">(Input)This parameter specifies the configuration data (graphics, text, button captions, etc.) for the dialog.
        /// If the specified item is a null string or its length is zero, the specified parameter is ignored
        /// and the internal value of the dialog object is used.</param>
        /// <param name="lOption">(Input/Output)The option chosen by the user in the dialog.</param>
        /// <param name="strTextbox1">(Input/Output)String of textbox 1.</param>
        /// <param name="strTextbox2">(Input/Output)String of textbox 2.</param>
        /// <param name="strErrorMsg">(Output)Error message when -1 is returned.</param>
        /// <returns>1=Next Clicked; 2=Cancel Clicked; 12=Back Clicked; -1=Failure</returns>
        public int IUCS_ShowDialog3RadioButtons2Textboxes(long iParentWnd,
                                                          string strConfig,
                                                          ref long lOption,
                                                          ref string strTextbox1,
                                                          ref string strTextbox2,
                                                          ref string strErrorMsg)
        {
            int                   iFunctionRetVal = 0;
            int                   iTemp = 0;
            DialogResult          clickedButton = DialogResult.Ignore;
            string                strConfigWork = Helper_FixInstallShieldString(strConfig);
            string                strTextbox1Work = Helper_FixInstallShieldString(strTextbox1);
            string                strTextbox2Work = Helper_FixInstallShieldString(strTextbox2);
            Dlg3RadioButtons2Textboxes dlg = null;
            Win32Window           dlgParentWindow = null;

            // Create the dialog box object.
            
            try
            {
                dlg = new Dlg3RadioButtons2Textboxes();
                if(dlg == null)
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";
                    return -1;
                }
            }
            catch(Exception e)
            {
                strErrorMsg = "Exception occurred when creating dialog object: " + e.ToString();
                return -1;
            }

            // Create the parent window dialog box.

            dlgParentWindow = null;
            if(iParentWnd > 0)
            {
                try
                {
                    dlgParentWindow = new Win32Window(new IntPtr(iParentWnd));
                }
                catch
                {
                    dlgParentWindow = null;
                }
            }

            // Create the initialization data table for populating the dialog variables.
            
            try
            {
                // Get the initialization data table. If there were duplicate config items, we will ignore them
                // and use the last instance of that config item.

                Dictionary<string, string> dict = Helper_ProcessDlgInitData(strConfigWork, ref iTemp);
                if(iTemp > 0)
                    strErrorMsg = iTemp + " duplicate config value(s).";

                // Populate the standard dialog members.

                Helper_InitTemplateDlgVars(dlg, dict);

                // Populate the custom dialog members.

                string strConfigValue;

                if(dict.TryGetValue(INIT_OPTION_EXPLANATION, out strConfigValue))
                    dlg.m_strExplanation = strConfigValue;

                if(dict.TryGetValue(INIT_OPTION_RADIO1_CAPTION, out strConfigValue))
                    dlg.m_strOption1Caption = strConfigValue;

                if (dict.TryGetValue(INIT_OPTION_RADIO2_CAPTION, out strConfigValue))
                    dlg.m_strOption2Caption = strConfigValue;

                if (dict.TryGetValue(INIT_OPTION_RADIO3_CAPTION, out strConfigValue))
                    dlg.m_strOption3Caption = strConfigValue;

                // Values outside 1 to 3 leave the dialog's default option.
                if (lOption == 1)
                    dlg.m_eSelectedOption = Dlg3RadioButtons2Textboxes.SelectedOption.Option1;
                if(lOption == 2)
                    dlg.m_eSelectedOption = Dlg3RadioButtons2Textboxes.SelectedOption.Option2;
                if (lOption == 3)
                    dlg.m_eSelectedOption = Dlg3RadioButtons2Textboxes.SelectedOption.Option3;

                // Each radio button can be hidden with a case-insensitive "True". Hiding the
                // option that lOption selected is not checked here.
                if(dict.TryGetValue(INIT_OPTION_HIDE_RADIO1, out strConfigValue))
                {
                    if(String.Compare(strConfigValue, "True", true) == 0)
                        dlg.m_bHideOption1 = true;
                }

                if(dict.TryGetValue(INIT_OPTION_HIDE_RADIO2, out strConfigValue))
                {
                    if(String.Compare(strConfigValue, "True", true) == 0)
                        dlg.m_bHideOption2 = true;
                }

                if(dict.TryGetValue(INIT_OPTION_HIDE_RADIO3, out strConfigValue))
                {
                    if(String.Compare(strConfigValue, "True", true) == 0)
                        dlg.m_bHideOption3 = true;
                }

                // Both textboxes belong to option 3.
                if(dict.TryGetValue(INIT_OPTION_TEXTBOX1_CAPTION, out strConfigValue))
                    dlg.m_strOption3Textbox1Caption = strConfigValue;

                if(dict.TryGetValue(INIT_OPTION_TEXTBOX2_CAPTION, out strConfigValue))
                    dlg.m_strOption3Textbox2Caption = strConfigValue;

                dlg.m_strOption3Textbox1 = strTextbox1Work;
                dlg.m_strOption3Textbox2 = strTextbox2Work;

                // Hand off to the initialization method.

                iFunctionRetVal = dlg.InitDialogInstance();
                if(iFunctionRetVal != 0)
                {
                    strErrorMsg = "Dialog initialization failed: " + dlg.m_strErrorMsg;
                    return -1;
                }
            }
            catch(Exception e)
            {
                strErrorMsg = "Exception occurred when initializing dialog: " + e.ToString();
                return -1;
            }

            // Display the dialog box.

            while(true)
            {
                try
                {
                    if(dlgParentWindow == null)
                        clickedButton = dlg.ShowDialog();
                    else
                        clickedButton = dlg.ShowDialog(dlgParentWindow);
                }
                catch (Exception e)
                {
                    // This is the same single retry without an owner as in the gateway dialog.
                    if (dlgParentWindow != null && e.ToString().Contains("0x80004005"))
                    {
                        dlgParentWindow = null;
                        continue;
                    }

                    strErrorMsg = "Exception occurred when attempting to show dialog: " + e.ToString();
                    return -1;
                }
                break;
            }

            // Put the selected values into the dialog's output variables.
            
            if(dlg.m_eSelectedOption == Dlg3RadioButtons2Textboxes.SelectedOption.Option1)
                lOption = 1;
            if(dlg.m_eSelectedOption == Dlg3RadioButtons2Textboxes.SelectedOption.Option2)
                lOption = 2;
            if (dlg.m_eSelectedOption == Dlg3RadioButtons2Textboxes.SelectedOption.Option3)
                lOption = 3;
 
            // Unlike the two-option dialog, the textboxes are copied back whichever option is
            // selected.
            strTextbox1 = dlg.m_strOption3Textbox1;
            strTextbox2 = dlg.m_strOption3Textbox2;

            // Return the function value based on which button was pressed.

            iFunctionRetVal = INSTALLSHIELD_NEXT;
            if(clickedButton == DialogResult.OK)
                iFunctionRetVal = INSTALLSHIELD_NEXT;
            if(clickedButton == DialogResult.Cancel)
                iFunctionRetVal = INSTALLSHIELD_CANCEL;
            // The mapping is the same as in the gateway dialog: Ignore means Back, Cancel means 2,
            // and everything else means 1.
            if(clickedButton == DialogResult.Ignore)
                iFunctionRetVal = INSTALLSHIELD_BACK;

            return iFunctionRetVal;
        }
    }
}
