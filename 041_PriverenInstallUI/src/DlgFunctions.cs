using System;
using System.Collections.Generic;
using System.Collections;
using System.Drawing;
using System.IO;
using System.Text;
using System.Web;
using System.Windows.Forms;
using System.Threading;        // Used for calling the managed thread.

namespace Priveren.InstallUI
{
    // -------
    // This script is to be used by the individual installation packages.  It provides the interface to call the
    // individual Windows Forms located in this script.  The general process is as follows:
    // 1. Create a C# script that contains this script within it, through the use of the #include "C:\filename.cs".  Note that if the file
    // that is changed by the build process, make sure it is the first line for all build scripts.
    // 2. In the typical built-in function "DialogInit", set up a call to the respective "DialogShow" function in the dialog functions of the
    // DlgFunctions class.
    // 3. If it is an InstallSheild repeating dialog option (like "Back" going to a 2nd page, then pressing "Back" will go back to the 1st page),
    // in the typical built-in function "DialogShow", call "return SetDialogReturnValue (DlgFunctions.GetDialogReturnValue ());"
    // -------

    // --------------------------------------------------------------------------------------------------
    // DlgFunctions Class
    // This interface will be called internally by all the dialog functions
    // --------------------------------------------------------------------------------------------------
    public partial class DlgFunctions
    {
        // Marshaling for Dialog Functions
        // SD return values
        // The following are the return values for the dialog functions
        // These are same values defined in the InstallScript.rul header
        private const int INSTALLSHIELD_NEXT = 1;
        private const int INSTALLSHIELD_CANCEL = 2;
        private const int INSTALLSHIELD_BACK = 12;
        private const int INSTALLSHIELD_RETRY = 20;
        private const int INSTALLSHIELD_BUTTON1 = 21;
        private const int INSTALLSHIELD_BUTTON2 = 22;
        private const int INSTALLSHIELD_HYPERLINK1 = 31;
        private const int INSTALLSHIELD_HYPERLINK2 = 32;

        // This is used for SetDialogReturnValue
        // There are special returned resource values
        // When the return values are not set, means that the user's setting are saved/loaded
        // When the return values are set, means that the entire value is saved/loaded in the script.  The value
        // should be returned.
        //
        // Checkbox
        private const int RETURN_DATA_CHECKBOX_CHECKED = 1;
        private const int RETURN_DATA_CHECKBOX_UNCHECKED = 2;
        //
        // For some of the RT_RADIO_BUTTONS, there is a returned value by default
        private const int RETURN_DATA_OPTION1 = 1;
        private const int RETURN_DATA_OPTION2 = 2;
        private const int RETURN_DATA_OPTION3 = 3;
        //
        // Used to store the DialogThreadResult
        // This MUST match the global variable DIALOG_THREAD_RESULT in the .rul marshalling script
        private const string RETURN_DATA_THREAD_RESULT = "DialogThreadResult";

        // Below is the Dialog functions parameters done as INIT options, instead of passing in as function parameters

        private const string INIT_OPTION_PARENT_WINDOW_HANDLE = "ParentWindowHandle";
        private const string INIT_OPTION_DLG_ID = "DialogToShow";           // Typical functions will not need to be set.  It will use the DlgID from the originally called def

        // These are the different file types that include progress bars
        private const string INIT_OPTION_VAL_DLG_1PROGRESS = "1ProgressBar";
        private const string INIT_OPTION_VAL_DLG_DOWN_AND_INST_PROGRESS = "DownloadAndInstallProgress";
        private const string INIT_OPTION_VAL_DLG_DOWN_AND_INST_PROGRESS2 = "DownloadAndInstallProgress2";

        // Add a "renewline" identifier, since installshield can only pass in the backslash r n as an escape character not the actual newline
        // - Replace backslash r backslash n whereever you knew it should be, with this value, then it will be swapped out to be translated again later
        // This is only used for each individual value.  Do not load the entire list of options with this.  BinSplitter is used already.
        private const string INIT_OPTION_VAL_NEWLINE_ESCAPE = "@@Nle~~nlE@@";

        // If this option is not present, then the default and original text will be used in the form
        // If this option is present, but the value is "" (no text), then the title will be set to no text
        private const string INIT_OPTION_WINDOW_TITLE = "WindowTitle";
        private const string INIT_OPTION_DLG_INSTANCE_ID = "DlgInstanceID";                                  // Not typically used for a normal UI

        // Dialog UI Logo
        private const string INIT_OPTION_PRODUCT_LOGO_ID = "ProductLogoID";                        // Updated icon that was loaded in

        // Breadcrumb data
        private const string INIT_OPTION_INSTALL_STEPS = "InstallSteps";                            // Per-install at the current dialog, or user
        private const string INIT_OPTION_HIGHLIGHTED_STEP = "HighlightedStep";                      //     changed it, for supporting different flows

        // Buttons
        private const string INIT_OPTION_NEXT_BUTTON_CAPTION = "NextButtonCaption";
        private const string INIT_OPTION_BACK_BUTTON_CAPTION = "BackButtonCaption";
        private const string INIT_OPTION_CANCEL_BUTTON_CAPTION = "CancelButtonCaption";

        // Button Enabling/Disabling
        private const string INIT_OPTION_DISABLE_NEXT_BUTTON = "DisableNextButton";
        private const string INIT_OPTION_DISABLE_BACK_BUTTON = "DisableBackButton";
        private const string INIT_OPTION_DISABLE_CANCEL_BUTTON = "DisableCancelButton";
        private const string INIT_OPTION_HIDE_BACK_BUTTON = "HideBackButton";
        private const string INIT_OPTION_HIDE_CANCEL_BUTTON = "HideCancelButton";

        // Used for overriding the text that is in the message boxes.
        // If nothing is specified, then use the default value (which is the current form value)
        // These values MUST be in instancelanguage.xml
        private const string INIT_OPTION_MSG_BOX_TITLE1 = "MsgBoxTitle1";
        private const string INIT_OPTION_MSG_BOX_MSG1 = "MsgBoxMsg1";
        private const string INIT_OPTION_MSG_BOX_MSG2 = "MsgBoxMsg2";
        private const string INIT_OPTION_MSG_BOX_MSG3 = "MsgBoxMsg3";
        private const string INIT_OPTION_MSG_BOX_MSG4 = "MsgBoxMsg4";
        private const string INIT_OPTION_MSG_BOX_MSG5 = "MsgBoxMsg5";
        private const string INIT_OPTION_MSG_BOX_MSG6 = "MsgBoxMsg6";
        private const string INIT_OPTION_MSG_BOX_MSG7 = "MsgBoxMsg7";

        // Data typically found in DialogShow... internal functions
        private const string INIT_OPTION_HEADING = "Heading";
        private const string INIT_OPTION_HEADING2 = "Heading2";
        private const string INIT_OPTION_HEADING3 = "Heading3";
        private const string INIT_OPTION_HEADING4 = "Heading4";
        //
        private const string INIT_OPTION_EXPLANATION = "Explanation";
        //
        // URL
        // Either turn off the explanation link by not specifying it, or NOT setting the text nor url options (both must be set)
        private const string INIT_OPTION_EXPLANATION_LINK_TEXT = "ExplanationLinkText";     // Optional, and NOT ALWAYS used
        private const string INIT_OPTION_EXPLANATION_LINK_URL = "ExplanationLinkURL";       // Optional, and NOT ALWAYS used
        //
        private const string INIT_OPTION_EXPLANATION2 = "Explanation2";
        // URL
        private const string INIT_OPTION_EXPLANATION2_LINK_TEXT = "Explanation2LinkText";     // Optional, and NOT ALWAYS used
        private const string INIT_OPTION_EXPLANATION2_LINK_URL = "Explanation2LinkURL";       // Optional, and NOT ALWAYS used
        //
        private const string INIT_OPTION_FOOTER = "Footer";
        //
        // These are static text blocks that show up based on the dialog.
        // May span multiple lines (may NOT include the bullet), may have no return (specify "" or don't use the option), and may have "newline" and "tab" escape sequences.
        // Each String should be independent
        //
        private const string INIT_OPTION_STATIC_TEXT1 = "StaticText1";
        private const string INIT_OPTION_STATIC_TEXT2 = "StaticText2";
        private const string INIT_OPTION_STATIC_TEXT3 = "StaticText3";
        //
        // Grayout all Options
        private const string INIT_OPTION_DISABLE_ALL_OPTIONS = "DisableAllOptions"; // Can be used for the progress bar status dialog where nothing can be done
        //
        // Dialog Specific Buttons, Textboxes, CheckBoxes, RadioButtons, etc..
        //
        // Buttons
        private const string INIT_OPTION_BUTTON1_CAPTION = "Button1Caption";
        private const string INIT_OPTION_BUTTON2_CAPTION = "Button2Caption";
        private const string INIT_OPTION_BUTTON3_CAPTION = "Button3Caption";                    // INTERNAL to another button
        //
        // Button Enabling/Disabling/Hide
        private const string INIT_OPTION_DISABLE_BUTTON1 = "DisableButton1";        // Can be used for the progress bar status dialog where the cancel button should be disabled
        private const string INIT_OPTION_DISABLE_BUTTON2 = "DisableButton2";
        private const string INIT_OPTION_HIDE_BUTTON1 = "HideButton1";
        private const string INIT_OPTION_HIDE_BUTTON2 = "HideButton2";
        //
        // Textbox
        private const string INIT_OPTION_TEXTBOX1_CAPTION = "Textbox1Caption";
        private const string INIT_OPTION_TEXTBOX2_CAPTION = "Textbox2Caption";
        private const string INIT_OPTION_TEXTBOX3_CAPTION = "Textbox3Caption";
        private const string INIT_OPTION_TEXTBOX4_CAPTION = "Textbox4Caption";
        private const string INIT_OPTION_TEXTBOX5_CAPTION = "Textbox5Caption";
        private const string INIT_OPTION_TEXTBOX6_CAPTION = "Textbox6Caption";
        private const string INIT_OPTION_TEXTBOX7_CAPTION = "Textbox7Caption";
        //
        // Max length
        private const string INIT_OPTION_TEXTBOX1_MAX_LENGTH = "Textbox1MaxLength";
        private const string INIT_OPTION_TEXTBOX2_MAX_LENGTH = "Textbox2MaxLength";
        private const string INIT_OPTION_TEXTBOX3_MAX_LENGTH = "Textbox3MaxLength";
        private const string INIT_OPTION_TEXTBOX4_MAX_LENGTH = "Textbox4MaxLength";
        private const string INIT_OPTION_TEXTBOX5_MAX_LENGTH = "Textbox5MaxLength";
        private const string INIT_OPTION_TEXTBOX6_MAX_LENGTH = "Textbox6MaxLength";
        private const string INIT_OPTION_TEXTBOX7_MAX_LENGTH = "Textbox7MaxLength";
        //
        // Disable/Hide
        private const string INIT_OPTION_DISABLE_TEXTBOX1 = "DisableTextbox1";
        private const string INIT_OPTION_DISABLE_TEXTBOX2 = "DisableTextbox2";
        private const string INIT_OPTION_DISABLE_TEXTBOX3 = "DisableTextbox3";
        private const string INIT_OPTION_DISABLE_TEXTBOX4 = "DisableTextbox4";
        private const string INIT_OPTION_DISABLE_TEXTBOX5 = "DisableTextbox5";
        private const string INIT_OPTION_DISABLE_TEXTBOX6 = "DisableTextbox6";
        //
        private const string INIT_OPTION_HIDE_TEXTBOX1 = "HideTextbox1";
        private const string INIT_OPTION_HIDE_TEXTBOX2 = "HideTextbox2";
        private const string INIT_OPTION_HIDE_TEXTBOX3 = "HideTextbox3";
        private const string INIT_OPTION_HIDE_TEXTBOX4 = "HideTextbox4";
        private const string INIT_OPTION_HIDE_TEXTBOX5 = "HideTextbox5";
        private const string INIT_OPTION_HIDE_TEXTBOX6 = "HideTextbox6";
        //
        // Readonly
        private const string INIT_OPTION_TEXTBOX1_READONLY = "Textbox1ReadOnly";
        private const string INIT_OPTION_TEXTBOX2_READONLY = "Textbox2ReadOnly";
        private const string INIT_OPTION_TEXTBOX3_READONLY = "Textbox3ReadOnly";
        private const string INIT_OPTION_TEXTBOX4_READONLY = "Textbox4ReadOnly";
        private const string INIT_OPTION_TEXTBOX5_READONLY = "Textbox5ReadOnly";
        private const string INIT_OPTION_TEXTBOX6_READONLY = "Textbox6ReadOnly";
        //
        // Checkbox
        private const string INIT_OPTION_CHECKBOX1_CAPTION = "Checkbox1Caption";
        private const string INIT_OPTION_CHECKBOX2_CAPTION = "Checkbox2Caption";
        private const string INIT_OPTION_CHECKBOX3_CAPTION = "Checkbox3Caption";
        private const string INIT_OPTION_CHECKBOX4_CAPTION = "Checkbox4Caption";
        private const string INIT_OPTION_CHECKBOX5_CAPTION = "Checkbox5Caption";
        //
        // Or comments
        private const string INIT_OPTION_CHECKBOX1_COMMENT = "Checkbox1Comment";
        private const string INIT_OPTION_CHECKBOX2_COMMENT = "Checkbox2Comment";
        private const string INIT_OPTION_CHECKBOX3_COMMENT = "Checkbox3Comment";
        private const string INIT_OPTION_CHECKBOX4_COMMENT = "Checkbox4Comment";
        private const string INIT_OPTION_CHECKBOX5_COMMENT = "Checkbox5Comment";
        //
        // Misc
        private const string INIT_OPTION_CHECKBOX1_REQ_TO_CONTINUE = "Checkbox1RequiredToContinue";
        private const string INIT_OPTION_CHECKBOX2_REQ_TO_CONTINUE = "Checkbox2RequiredToContinue";
        private const string INIT_OPTION_CHECKBOX1_EXCLUSIVE = "Checkbox1IsExclusive";
        //
        // Disable/Hide
        private const string INIT_OPTION_DISABLE_CHECKBOX1 = "DisableCheckbox1";
        private const string INIT_OPTION_DISABLE_CHECKBOX2 = "DisableCheckbox2";
        private const string INIT_OPTION_DISABLE_CHECKBOX3 = "DisableCheckbox3";
        private const string INIT_OPTION_DISABLE_CHECKBOX4 = "DisableCheckbox4";
        private const string INIT_OPTION_DISABLE_CHECKBOX5 = "DisableCheckbox5";
        //
        private const string INIT_OPTION_HIDE_CHECKBOX1 = "HideCheckbox1";
        //
        // Radiobutton
        private const string INIT_OPTION_RADIO1_CAPTION = "Radio1Caption";
        private const string INIT_OPTION_RADIO2_CAPTION = "Radio2Caption";
        private const string INIT_OPTION_RADIO3_CAPTION = "Radio3Caption";
        //
        // And description
        private const string INIT_OPTION_RADIO1_DESCRIPTION = "Radio1Description";     // Optional, some may or may not use the description text
        private const string INIT_OPTION_RADIO2_DESCRIPTION = "Radio2Description";
        private const string INIT_OPTION_RADIO3_DESCRIPTION = "Radio3Description";
        //
        // Disable/Hide
        private const string INIT_OPTION_DISABLE_RADIO1 = "DisableRadio1";
        private const string INIT_OPTION_DISABLE_RADIO2 = "DisableRadio2";
        private const string INIT_OPTION_DISABLE_RADIO3 = "DisableRadio3";
        //
        private const string INIT_OPTION_HIDE_RADIO1 = "HideRadio1";
        private const string INIT_OPTION_HIDE_RADIO2 = "HideRadio2";
        private const string INIT_OPTION_HIDE_RADIO3 = "HideRadio3";
        //
        // Groupbox
        private const string INIT_OPTION_GROUPBOX1_CAPTION = "Groupbox1Caption";
        private const string INIT_OPTION_GROUPBOX2_CAPTION = "Groupbox2Caption";
        //
        // and description (AKA label)
        private const string INIT_OPTION_GROUPBOX1_DESCRIPTION = "Groupbox1Description";
        private const string INIT_OPTION_GROUPBOX2_DESCRIPTION = "Groupbox2Description";
        //
        // Hide
        private const string INIT_OPTION_HIDE_GROUPBOX1 = "HideGroupbox1";
        private const string INIT_OPTION_HIDE_GROUPBOX2 = "HideGroupbox2";
        //
        // Hyperlink
        private const string INIT_OPTION_HYPERLINK1_CAPTION = "Hyperlink1Caption";
        private const string INIT_OPTION_HYPERLINK2_CAPTION = "Hyperlink2Caption";
        private const string INIT_OPTION_HYPERLINK3_CAPTION = "Hyperlink3Caption";
        private const string INIT_OPTION_HYPERLINK4_CAPTION = "Hyperlink4Caption";
        private const string INIT_OPTION_HYPERLINK5_CAPTION = "Hyperlink5Caption";
        //
        // Type, local (using URL below), launch website (all via url)
        private const string INIT_OPTION_HYPERLINK1_TYPE = "Hyperlink1Type";
        private const string INIT_OPTION_HYPERLINK2_TYPE = "Hyperlink2Type";
        private const string INIT_OPTION_HYPERLINK3_TYPE = "Hyperlink3Type";
        private const string INIT_OPTION_HYPERLINK4_TYPE = "Hyperlink4Type";
        private const string INIT_OPTION_HYPERLINK5_TYPE = "Hyperlink5Type";
        //
        private const string INIT_OPTION_HYPERLINK1_LINK_SUBSTR = "Hyperlink1LinkSubstring";        // Used by executables so that the caption doesn't need to be explicitly changed per product
        private const string INIT_OPTION_HYPERLINK2_LINK_SUBSTR = "Hyperlink2LinkSubstring";        //     so the product development team can change the exe caption without consultants changing .ism files
        //
        private const string INIT_OPTION_HYPERLINK1_URL = "Hyperlink1URL";
        private const string INIT_OPTION_HYPERLINK2_URL = "Hyperlink2URL";
        private const string INIT_OPTION_HYPERLINK3_URL = "Hyperlink3URL";
        private const string INIT_OPTION_HYPERLINK4_URL = "Hyperlink4URL";
        private const string INIT_OPTION_HYPERLINK5_URL = "Hyperlink5URL";
        //
        // Do we return a INSTALLSHIELD_HYPERLINK and have the form go to the next?
        private const string INIT_OPTION_HYPERLINK1_CLICKS_NEXT = "Hyperlink1ClicksNext";
        private const string INIT_OPTION_HYPERLINK2_CLICKS_NEXT = "Hyperlink2ClicksNext";
        //
        // Email
        private const string INIT_OPTION_EMAIL_ADDRESS1 = "EmailAddress1";
        private const string INIT_OPTION_EMAIL_ADDRESS2 = "EmailAddress2";
        //
        // File
        private const string INIT_OPTION_FILE1 = "File1";       // General
        private const string INIT_OPTION_FILE2 = "File2";       // Specific to a dialog
        //
        // FileBrowseFilter1
        private const string INIT_OPTION_FILE_BROWSE_FILTER1 = "FileBrowseFilter1";
        private const string INIT_OPTION_FILE_BROWSE_FILTER2 = "FileBrowseFilter2";
        private const string INIT_OPTION_FILE_BROWSE_FILTER3 = "FileBrowseFilter3";
        //
        // Marketing
        private const string INIT_OPTION_MARKETING_TEXT = "MarketingText";
        private const string INIT_OPTION_MARKETING_LINKTEXT = "MarketingLinkText";
        private const string INIT_OPTION_MARKETING_LINK = "MarketingLink";
        //
        // Graphic1
        private const string INIT_OPTION_GRAPHIC1 = "Graphic1";
        private const string INIT_OPTION_GRAPHIC1_CAPTION = "Graphic1Caption";
        //
        // Combobox
        private const string INIT_OPTION_COMBOBOX1_CAPTION = "ComboBox1Caption";    // Combobox handling is not 100% generic (supports pause/kill), but suitable for end-user
        //
        // Strings that show up in the status progress bars
        private const string INIT_OPTION_TEXT_QUEUED = "TextQueued";
        private const string INIT_OPTION_TEXT_DOWNLOADING = "TextDownloading";
        private const string INIT_OPTION_TEXT_INSTALLING = "TextInstalling";
        private const string INIT_OPTION_TEXT_CANCELLED = "TextCancelled";
        //
        // Option string that was originally used in RowNew
        // Currently, being used in info.FilesOfInterest
        private const string INIT_OPTION_OPTIONSSTR = "OptionsStr";
        //
        // Used for both the Title and Msg
        private const string INIT_OPTION_TITLE_WIN_CLOSING = "Title_WindowClosing";
        private const string INIT_OPTION_MSG_WIN_CLOSING = "Msg_WindowClosing";
        //
        // Used for both the Title and Msg
        private const string INIT_OPTION_TITLE_USERNAME_NON_ASCII = "Title_UsernameNonASCII";
        private const string INIT_OPTION_MSG_USERNAME_NON_ASCII = "Msg_UsernameNonASCII";
        //
        // Used for both the Title and Msg
        private const string INIT_OPTION_TITLE_PASSWORD_NON_ASCII = "Title_PasswordNonASCII";
        private const string INIT_OPTION_MSG_PASSWORD_NON_ASCII = "Msg_PasswordNonASCII";
        //
        // Used for both the Title and Msg
        private const string INIT_OPTION_TITLE_PASSWORDS_DONT_MATCH = "Title_PasswordsDontMatch";
        private const string INIT_OPTION_MSG_PASSWORDS_DONT_MATCH = "Msg_PasswordsDontMatch";

        // Generic values used multiple times
        //
        // ListBoxSelectionMode
        private const int SELECTION_MODE_NONE = 1;
        private const int SELECTION_MODE_SINGLE = 2;
        private const int SELECTION_MODE_MULTIPLE = 3;

        // SqlServerAuthType
        private const int ALLOWED_SQL_SERVER_AUTH_MODES_WINDOWS_ONLY = 1;
        private const int ALLOWED_SQL_SERVER_AUTH_MODES_SQL_ONLY = 2;
        private const int ALLOWED_SQL_SERVER_AUTH_MODES_WINDOWS_AND_SQL = 3;

        // Used in Dlg_Prerequisites
        private const int PREREQ_STATUS_SUCCESS = 1;
        private const int PREREQ_STATUS_INFO = 2;
        private const int PREREQ_STATUS_WARNING = 3;
        private const int PREREQ_STATUS_ERROR = 4;


        /// <summary>
        /// This field is shared by all threads and is passed to both download dialogs as product
        /// information. It is never assigned in this class.
        /// </summary>
        static private string strDataBuffer1;

        // ----------------------------------------------------------------------------------
        // Helper_FixInstallShieldString
        // InstallShield (SDK8) strings are "broken"
        // Refer to the InstallShield SDKs and in the (CurReleaseDir)\IShieldPlayer\Script\SDKRabor.rul variable HEAP_STRING_SIZE:
        //                       {
        //                           // Fix for InstallShield corruption bug where
        //                           // global string buffers return concatenated
        //                           // value of results of multiple calls to
        //                           // the same SDK function.
        //                           INT nSize = Getsize(szValue);
        //                           // Clear space in string for self-described
        //                           // terminating NULL char.
        //                           NumToChar(szValue + SizeString(szValue) - 1, 0, 1);
        //                           // Truncate string to current size.
        //                           Resize(szValue, nSize);
        // ----------------------------------------------------------------------------------
        private static string Helper_FixInstallShieldString(string strInstallShieldString)
        {
            // Null, empty, and strings whose first character is NUL all give "", so callers always
            // receive a non-null string.
            if (strInstallShieldString == null)
                return "";
            if (String.IsNullOrEmpty(strInstallShieldString))
                return "";
            if (strInstallShieldString[0] == '\0')
                return "";

            StringBuilder sbTemp = new StringBuilder();
            string strInput = strInstallShieldString;
            // Only the characters before the first embedded NUL are copied; anything after it is
            // dropped. Example: "abc\0def" becomes "abc".
            for (int iPos = 0; iPos < strInput.Length; iPos++)
            {
                char cValue = strInput[iPos];

                // If we get to an ending NULL character, stop
                if (cValue == (char)0)
                {
                    break;
                }
                sbTemp.AppendFormat("{0}", cValue);
            }

            return sbTemp.ToString();
        }

        // ----------------------------------------------------------------------------------
        // Helper_GetErrorNumberFromException
        // ----------------------------------------------------------------------------------
        private static int Helper_GetErrorNumberFromException(Exception exc)
        {
            if (exc == null)
                return -1;
            if (exc.Data == null)
                return -1;

            // The exception's Data entries are scanned for any of several error-number key
            // spellings, compared case-insensitively.
            foreach (DictionaryEntry entry in exc.Data)
            {
                // If the item is named appropriately, then it will have the correct type and value
                if (String.Compare(entry.Key.ToString(), "ErrNum", true) == 0 ||
                    String.Compare(entry.Key.ToString(), "ErrorNum", true) == 0 ||
                    String.Compare(entry.Key.ToString(), "ErrNumber", true) == 0 ||
                    String.Compare(entry.Key.ToString(), "ErrorNumber", true) == 0 ||
                    String.Compare(entry.Key.ToString(), "Error Number", true) == 0)
                {
                    string strErrorNumber = entry.Value.ToString();
                }
            }

            // The method returns -1 when there is no exception or no Data, and 0 in every other
            // case.
            return 0;
        }


        /// <summary>
        /// Measures text wrapped to iMaxWidth and returns false if any drawing call throws. The out
        /// values keep their defaults (0, 0, 0, 1) if the failure happens before they are assigned.
        /// </summary>
        private bool MeasureText(string strText, Font fFont, int iMaxWidth, out int iWidth, out int iOneLineHeight, out int iTotalHeight, out int iNumLines)
        {
            iWidth = 0;
            iOneLineHeight = 0;
            iTotalHeight = 0;
            iNumLines = 1;

            try
            {
                // LineLimit makes MeasureString count only whole lines, so the total height is a
                // whole multiple of the line height.
                StringFormat sFormat = new StringFormat(StringFormatFlags.LineLimit); ;

                // A 1x1 bitmap supplies a Graphics object for measuring text without needing a
                // visible control.
                Graphics g = Graphics.FromImage(new Bitmap(1, 1));

                iWidth = (int)g.MeasureString(strText, fFont, iMaxWidth, sFormat).Width;
                iTotalHeight = (int)g.MeasureString(strText, fFont, iMaxWidth, sFormat).Height;
                iOneLineHeight = (int)g.MeasureString("Z", fFont, iMaxWidth, sFormat).Height;

                // The line count is the total height divided by the height of a single line, with
                // +1 to absorb truncation from the int casts. Example: a total of 47 and one line
                // of 16 gives (47+1)/16 = 3. A one-line height of 0 would throw here and is caught
                // below, returning false.
                iNumLines = (iTotalHeight + 1) / iOneLineHeight; ;
            }
            catch
            {
                return false;
            }

            return true;
        }


        // ----------------------------------------------------------------------------
        // Helper_ProcessDlgInitData
        //
        // Note: Can have the same data twice, if someone new about the format and used it
        // Ex: includeITP is used where the checkbox is appended to be a form option and telling Marshaling to include the information
        // ----------------------------------------------------------------------------
        public static Dictionary<string, string> Helper_ProcessDlgInitData(string strData, ref int iNumDuplicate)
        {
            // Always returns a dictionary, never null, and it is empty for null or empty input, so
            // callers can call TryGetValue without a null check.
            Dictionary<string, string> dResult = new Dictionary<string, string>();
            // The duplicate count is reset on every call, so it reflects only this input string.
            iNumDuplicate = 0;
            if (String.IsNullOrEmpty(strData))
                return dResult;

            int iIndex;


            // Substitute the data binsplitter with something that is unlikely a data value
            // This prevents data loss, since the binsplitter character is the only character used to parse the data
            string strDataBinSplitter = "@@W~~xH@@";
            // Double pipes are swapped for a placeholder before the split on single pipes, so "||"
            // escapes a literal '|' inside a value. Example: "A=x||y|B=z" splits into
            // "A=x@@W~~xH@@y" and "B=z", and the first is restored to A = "x|y".
            strData = strData.Replace("||", strDataBinSplitter);

            // Process the options if any
            char[] BIN_SPLITTER = { '|' };
            // RemoveEmptyEntries drops the empty piece from a leading, trailing or doubled
            // separator left after the escape swap, so "|A=1|" yields only "A=1".
            string[] strTemp = strData.Split(BIN_SPLITTER, StringSplitOptions.RemoveEmptyEntries);
            foreach (string strDataPair in strTemp)
            {
                // Note: The option identifier cannot be more than 255 in the ini file, but the value of the option can be more

                // Convert back the data bin splitter and continue processing
                string strDataPair2 = strDataPair.Replace(strDataBinSplitter, "|");

                // Only the first '=' separates key and value, so a value may itself contain '='.
                // Example: "URL=a?b=c" gives key "URL" and value "a?b=c".
                iIndex = strDataPair2.IndexOf("=");
                // A pair with no '=' (-1) or one starting with '=' (0, which would give an empty
                // key) is skipped without being counted as a duplicate.
                if (iIndex > 0)
                {
                    string strParamID = strDataPair2.Substring(0, iIndex);
                    string strParamValue = strDataPair2.Substring(iIndex + 1);

                    // If there is a renew line escape value, swap it out for an actual newline
                    strParamValue = strParamValue.Replace(INIT_OPTION_VAL_NEWLINE_ESCAPE, "\r\n");

                    // If the dictionary already has the entry, then don't re-add it.
                    if (dResult.ContainsKey(strParamID))
                    {
                        iNumDuplicate++;
                    }
                    else
                    {
                        dResult.Add(strParamID, strParamValue);
                    }
                }
            }


            return dResult;
        }

        // ----------------------------------------------------------------------------
        // Helper_InitTemplateDlgVars
        // ----------------------------------------------------------------------------
        private static void Helper_InitTemplateDlgVars(Dlg_Template dDlg, Dictionary<string, string> dConfigData)
        {
            // Each option is applied only when present in the dictionary, so fields without a
            // matching option keep whatever value the dialog already holds.
            string strValue;

            // If this entry is not found, then the default form text will be used.
            if (dConfigData.TryGetValue(INIT_OPTION_WINDOW_TITLE, out strValue))
            {
                dDlg.m_strWindowTitle = strValue;
            }


            if (dConfigData.TryGetValue(INIT_OPTION_DLG_INSTANCE_ID, out strValue))
            {
                dDlg.m_strDlgInstanceID = strValue;
            }

            if (dConfigData.TryGetValue(INIT_OPTION_PRODUCT_LOGO_ID, out strValue))
            {
                dDlg.m_strProductLogo = strValue;
            }


            // Breadcrumbs
            if (dConfigData.TryGetValue(INIT_OPTION_INSTALL_STEPS, out strValue))
            {
                dDlg.m_strInstallSteps = strValue;
            }
            if (dConfigData.TryGetValue(INIT_OPTION_HIGHLIGHTED_STEP, out strValue))
            {
                dDlg.m_strHighlightedStep = strValue;
            }

            // Buttons
            if (dConfigData.TryGetValue(INIT_OPTION_NEXT_BUTTON_CAPTION, out strValue))
            {
                dDlg.m_strNextButtonCaption = strValue;
            }
            if (dConfigData.TryGetValue(INIT_OPTION_BACK_BUTTON_CAPTION, out strValue))
            {
                dDlg.m_strBackButtonCaption = strValue;
            }
            if (dConfigData.TryGetValue(INIT_OPTION_CANCEL_BUTTON_CAPTION, out strValue))
            {
                dDlg.m_strCancelButtonCaption = strValue;
            }

            if (dConfigData.TryGetValue(INIT_OPTION_DISABLE_NEXT_BUTTON, out strValue))
            {
                // Only a case-insensitive "True" sets a flag. Any other value, such as "1" or
                // "yes", leaves the flag unchanged rather than clearing it.
                if (String.Compare(strValue, "True", true) == 0)
                {
                    dDlg.m_bDisableNextButton = true;
                }
            }
            if (dConfigData.TryGetValue(INIT_OPTION_DISABLE_BACK_BUTTON, out strValue))
            {
                if (String.Compare(strValue, "True", true) == 0)
                {
                    dDlg.m_bDisableBackButton = true;
                }
            }
            if (dConfigData.TryGetValue(INIT_OPTION_DISABLE_CANCEL_BUTTON, out strValue))
            {
                if (String.Compare(strValue, "True", true) == 0)
                {
                    dDlg.m_bDisableCancelButton = true;
                }
            }

            if (dConfigData.TryGetValue(INIT_OPTION_HIDE_BACK_BUTTON, out strValue))
            {
                if (String.Compare(strValue, "True", true) == 0)
                {
                    dDlg.m_bHideBackButton = true;
                }
            }
            if (dConfigData.TryGetValue(INIT_OPTION_HIDE_CANCEL_BUTTON, out strValue))
            {
                if (String.Compare(strValue, "True", true) == 0)
                {
                    dDlg.m_bHideCancelButton = true;
                }
            }



            // Labels, Group Box headings, etc.
            if (dConfigData.TryGetValue(INIT_OPTION_HEADING, out strValue))
            {
                dDlg.m_strHeading = strValue;
            }

            // Message Boxes

            // FormClosing
            // Note that there is this global value which exists in all pages (also an ISM value market with "global comments"
            if (dConfigData.TryGetValue(INIT_OPTION_TITLE_WIN_CLOSING, out strValue))
            {
                dDlg.m_strMsgBoxTitle_FormClosing = strValue;
            }
            if (dConfigData.TryGetValue(INIT_OPTION_MSG_WIN_CLOSING, out strValue))
            {
                dDlg.m_strMsg_FormClosing = strValue;
            }

            // Username non-ascii
            if (dConfigData.TryGetValue(INIT_OPTION_TITLE_USERNAME_NON_ASCII, out strValue))
            {
                dDlg.m_strMsgBoxTitle_UsernameNonASCII = strValue;
            }
            //
            // Might not need to override the msgbox1 inside the custom info dialog, so set to a null */
            dDlg.m_strMsg_UsernameNonASCII = "";
            if (dConfigData.TryGetValue(INIT_OPTION_MSG_USERNAME_NON_ASCII, out strValue))
            {
                dDlg.m_strMsg_UsernameNonASCII = strValue;
            }

            // Password non-ascii
            if (dConfigData.TryGetValue(INIT_OPTION_TITLE_PASSWORD_NON_ASCII, out strValue))
            {
                dDlg.m_strMsgBoxTitle_PasswordNonASCII = strValue;
            }
            //
            // Might not need to override the msgbox2 inside the custom info dialog, so set to a null */
            dDlg.m_strMsg_PasswordNonASCII = "";
            if (dConfigData.TryGetValue(INIT_OPTION_MSG_PASSWORD_NON_ASCII, out strValue))
            {
                dDlg.m_strMsg_PasswordNonASCII = strValue;
            }

            // Password mismatch
            if (dConfigData.TryGetValue(INIT_OPTION_TITLE_PASSWORDS_DONT_MATCH, out strValue))
            {
                dDlg.m_strMsgBoxTitle_PasswordsDontMatch = strValue;
            }
            if (dConfigData.TryGetValue(INIT_OPTION_MSG_PASSWORDS_DONT_MATCH, out strValue))
            {
                dDlg.m_strMsg_PasswordsDontMatch = strValue;
            }
        } // Helper_InitTemplateDlgVars



        // --------------------------------------------------------------------------------------------------
        // Helper_ShowDlgThread
        // This is the start point for the managed thread.  It calls the correct display dialog function
        // based on the information passed in
        //
        // Note: All the nasty lower level Visual Studio stuff is done in here
        //
        // Note: There is no feasible way to get the exception number into a string variable to return the information to installshield
        // without making modifications to every script and have it be MESSY and FUGLY
        // --------------------------------------------------------------------------------------------------
        public static void Helper_ShowDlgThread(object oInput)
        {
            int iNumDupOptions = 0;
            // -1 stays as the result when no dialog is shown or when InitDialogInstance fails
            // before the result is set.
            int iReturnValueToSet = -1;
            string strTempValue = "";
            string strTempValue2 = "";
            string strTempFileNameToWriteReturnDataTo = "";
            Dictionary<string, string> dConfigData = null;
            DialogResult formResult;
            Win32Window owner = null;

            try
            {
                // dConfigData stays null when the input is not a string, so the result-file block
                // below skips writing entirely.
                if (oInput is string)
                {
                    // If no file exists, or can't be loaded, then the default value will be returned
                    dConfigData = Helper_ProcessDlgInitData((string)oInput, ref iNumDupOptions);

                    // Process the "ButtonClassName" data
                    strTempValue = "";
                    // The value is matched case-insensitively against each known dialog name.
                    // Since each name is distinct, at most one branch runs.
                    if (dConfigData.TryGetValue(INIT_OPTION_DLG_ID, out strTempValue))
                    {
                        //// 1 Progress Bar (not to be confused with the cancel notify) Template (WindowsForms) 
                        if (String.Compare(strTempValue, INIT_OPTION_VAL_DLG_1PROGRESS, true) == 0)
                        {
                            Dlg1ProgressBar myDlg = new Dlg1ProgressBar();
                            if (dConfigData.TryGetValue(INIT_OPTION_PARENT_WINDOW_HANDLE, out strTempValue2))
                            {
                                // The parent handle must be a decimal integer. A malformed value
                                // throws FormatException and jumps to the catch, so no dialog is
                                // shown and the result stays -1.
                                long lValue = Convert.ToInt64(strTempValue2);
                                owner = new Win32Window(new IntPtr(lValue));
                            }

                            Helper_InitTemplateDlgVars(myDlg, dConfigData);

                            if (dConfigData.TryGetValue(INIT_OPTION_EXPLANATION, out strTempValue2))
                            {
                                myDlg.m_strExplanation = strTempValue2;
                            }

                            if (dConfigData.TryGetValue(INIT_OPTION_STATIC_TEXT1, out strTempValue2))
                            {
                                myDlg.m_strStatus = strTempValue2;
                            }

                            // A nonzero return from InitDialogInstance returns immediately,
                            // skipping the result-file write below, so File1 is not updated on
                            // this path.
                            if (myDlg.InitDialogInstance() != 0)
                            {
                                return;
                            }

                            // Note: This will block since it is embedded inside a managed thread
                            if (owner == null)
                            {
                                formResult = myDlg.ShowDialog();        // Typical flow
                            }
                            else
                            {
                                formResult = myDlg.ShowDialog(owner);
                            }
                            // Any DialogResult other than Cancel or Ignore, including closing
                            // through another path, maps to Next. Ignore is the result that means
                            // Back.
                            iReturnValueToSet = INSTALLSHIELD_NEXT;
                            if (formResult == DialogResult.OK)
                            {
                                iReturnValueToSet = INSTALLSHIELD_NEXT;
                            }
                            if (formResult == DialogResult.Cancel)
                            {
                                iReturnValueToSet = INSTALLSHIELD_CANCEL;
                            }
                            if (formResult == DialogResult.Ignore)
                            {
                                iReturnValueToSet = INSTALLSHIELD_BACK;
                            }
                        }


                        //// Download & Install_Progress Template (WindowsForms) 
                        if (String.Compare(strTempValue, INIT_OPTION_VAL_DLG_DOWN_AND_INST_PROGRESS, true) == 0)
                        {
                            DlgDownloadAndInstallProgress2 myDlg = new DlgDownloadAndInstallProgress2();
                            if (dConfigData.TryGetValue(INIT_OPTION_PARENT_WINDOW_HANDLE, out strTempValue2))
                            {
                                long lValue = Convert.ToInt64(strTempValue2);
                                owner = new Win32Window(new IntPtr(lValue));
                            }

                            Helper_InitTemplateDlgVars(myDlg, dConfigData);

                            if (dConfigData.TryGetValue(INIT_OPTION_EXPLANATION, out strTempValue2))
                            {
                                myDlg.m_strExplanation = strTempValue2;
                            }

                            // File 2 defined in the base dialog is used to save a notification that the user clicked cancel (checks for English-only "yes")
                            if (dConfigData.TryGetValue(INIT_OPTION_FILE2, out strTempValue2))
                            {
                                myDlg.m_strCancelNotifyFile = strTempValue2;
                            }

                            // Strings that show up in the status progress bars
                            if (dConfigData.TryGetValue(INIT_OPTION_TEXT_QUEUED, out strTempValue2))
                            {
                                myDlg.m_strQueued = strTempValue2;
                            }
                            if (dConfigData.TryGetValue(INIT_OPTION_TEXT_DOWNLOADING, out strTempValue2))
                            {
                                myDlg.m_strDownloading = strTempValue2;
                            }
                            if (dConfigData.TryGetValue(INIT_OPTION_TEXT_INSTALLING, out strTempValue2))
                            {
                                myDlg.m_strInstalling = strTempValue2;
                            }
                            if (dConfigData.TryGetValue(INIT_OPTION_TEXT_CANCELLED, out strTempValue2))
                            {
                                myDlg.m_strCancelled = strTempValue2;
                            }

                            // Product information
                            myDlg.m_strProductsInfo = strDataBuffer1;

                            // This early return also skips writing the result file, the same as in
                            // the single-progress branch.
                            if (myDlg.InitDialogInstance() != 0)
                            {
                                return;
                            }

                            // Note: This will block since it is embedded inside a managed thread
                            if (owner == null)
                            {
                                formResult = myDlg.ShowDialog();        // Typical flow
                            }
                            else
                            {
                                formResult = myDlg.ShowDialog(owner);
                            }
                            // The result mapping is the same as in the other branches: OK gives 1,
                            // Cancel gives 2, Ignore gives 12, and anything else gives 1.
                            iReturnValueToSet = INSTALLSHIELD_NEXT;
                            if (formResult == DialogResult.OK)
                            {
                                iReturnValueToSet = INSTALLSHIELD_NEXT;
                            }
                            if (formResult == DialogResult.Cancel)
                            {
                                iReturnValueToSet = INSTALLSHIELD_CANCEL;
                            }
                            if (formResult == DialogResult.Ignore)
                            {
                                iReturnValueToSet = INSTALLSHIELD_BACK;
                            }
                        }


                        //// Download & Install_Progress2 Template (WindowsForms) 
                        if (String.Compare(strTempValue, INIT_OPTION_VAL_DLG_DOWN_AND_INST_PROGRESS2, true) == 0)
                        {
                            DlgDownloadAndInstallProgress2 myDlg = new DlgDownloadAndInstallProgress2();
                            if (dConfigData.TryGetValue(INIT_OPTION_PARENT_WINDOW_HANDLE, out strTempValue2))
                            {
                                long lValue = Convert.ToInt64(strTempValue2);
                                owner = new Win32Window(new IntPtr(lValue));
                            }

                            Helper_InitTemplateDlgVars(myDlg, dConfigData);

                            if (dConfigData.TryGetValue(INIT_OPTION_EXPLANATION, out strTempValue2))
                            {
                                myDlg.m_strExplanation = strTempValue2;
                            }

                            // File 2 defined in the base dialog is used to save a notification that the user clicked cancel (checks for English-only "yes")
                            if (dConfigData.TryGetValue(INIT_OPTION_FILE2, out strTempValue2))
                            {
                                myDlg.m_strCancelNotifyFile = strTempValue2;
                            }

                            // Strings that show up in the status progress bars
                            if (dConfigData.TryGetValue(INIT_OPTION_TEXT_QUEUED, out strTempValue2))
                            {
                                myDlg.m_strQueued = strTempValue2;
                            }
                            if (dConfigData.TryGetValue(INIT_OPTION_TEXT_DOWNLOADING, out strTempValue2))
                            {
                                myDlg.m_strDownloading = strTempValue2;
                            }
                            if (dConfigData.TryGetValue(INIT_OPTION_TEXT_INSTALLING, out strTempValue2))
                            {
                                myDlg.m_strInstalling = strTempValue2;
                            }
                            if (dConfigData.TryGetValue(INIT_OPTION_TEXT_CANCELLED, out strTempValue2))
                            {
                                myDlg.m_strCancelled = strTempValue2;
                            }

                            // Product information
                            myDlg.m_strProductsInfo = strDataBuffer1;

                            if (myDlg.InitDialogInstance() != 0)
                            {
                                return;
                            }

                            // Note: This will block since it is embedded inside a managed thread
                            if (owner == null)
                            {
                                formResult = myDlg.ShowDialog();        // Typical flow
                            }
                            else
                            {
                                formResult = myDlg.ShowDialog(owner);
                            }
                            iReturnValueToSet = INSTALLSHIELD_NEXT;
                            if (formResult == DialogResult.OK)
                            {
                                iReturnValueToSet = INSTALLSHIELD_NEXT;
                            }
                            if (formResult == DialogResult.Cancel)
                            {
                                iReturnValueToSet = INSTALLSHIELD_CANCEL;
                            }
                            if (formResult == DialogResult.Ignore)
                            {
                                iReturnValueToSet = INSTALLSHIELD_BACK;
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                ex.ToString();
            }

            // Write to disk the value that the UI app has set for DialogThreadResult
            // InstallShield will then retrieve it via a FileRead (must also be reset back to 0, incrace if cancel, etc..)
            try
            {
                strTempFileNameToWriteReturnDataTo = "";
                // The result is written only when the options were parsed and File1 is present and
                // non-empty.
                if (dConfigData != null)
                {
                    if (dConfigData.TryGetValue(INIT_OPTION_FILE1, out strTempValue2))
                    {
                        strTempFileNameToWriteReturnDataTo = strTempValue2;
                    }
                }

                if (!String.IsNullOrEmpty(strTempFileNameToWriteReturnDataTo))
                {
                    // The file is overwritten rather than appended to, so it holds exactly one
                    // line in the form "DialogThreadResult=<n>", for example
                    // "DialogThreadResult=2" after a Cancel.
                    StreamWriter objectWriter = new StreamWriter(strTempFileNameToWriteReturnDataTo);
                    objectWriter.WriteLine(RETURN_DATA_THREAD_RESULT + "=" + iReturnValueToSet);
                    objectWriter.Close();
                }
            }
            catch (Exception ex)
            {
                ex.ToString();
            }

            return;
        } // Helper_ShowDlgThread
    }
}
