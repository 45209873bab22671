/*
 * Holds the shared names and numbers used to pass install status between processes: standard Win32
 * message ids, the string keys read from product XML, the keys and allowed values of status
 * messages sent with WM_COPYDATA, and the CopyDataStruct layout that carries them. Nothing here
 * has behavior of its own. Senders and readers of those messages must use the same strings, so
 * changing a value here changes the message format on both sides.
 */
using System;
using System.Runtime.InteropServices;

namespace Priveren.InstallUI
{
    public class DlgDownloadAndInstallConsts
    {
        /// <summary>
        /// These are the standard Win32 message numbers, so they must match what the system and the
        /// other process send. WM_COPYDATA is the message that carries a CopyDataStruct.
        /// </summary>
        public const int WM_MOUSEMOVE = 0x200;
        public const int WM_COPYDATA = 0x4A;
        public const int WM_CLOSE = 0x0010;
        public const int WM_QUIT = 0x0012;

        #region Const Name Value Pairs
        // Product XML properties
        public const string PRODUCT_PROPERTY_ID = "ID";
        public const string PRODUCT_PROPERTY_NAME = "Name";
        public const string PRODUCT_PROPERTY_ICON_FILE = "IconFile";
        public const string PRODUCT_PROPERTY_DOWNLOAD_SIZE = "DownloadSize";
        public const string PRODUCT_PROPERTY_INITIAL_STATUS = "InitialStatus";
        public const string PRODUCT_PROPERTY_CANCELLED_WITH = "CancelledWith";

        // CopyDataStruct values
        public const int COPYDATA_MSG_ID = 25;

        // StatusDetails XML properties
        public const string COPYDATA_PROPERTY_STATUS_TYPE = "StatusType";
        /// <summary>
        /// Each key names one field of a status message. The StatusType field holds one of the
        /// COPYDATA_STATUS_TYPE_VALUE strings below.
        /// </summary>
        public const string COPYDATA_PROPERTY_PRODUCT_ID = "ProductID";
        public const string COPYDATA_PROPERTY_DOWNLOAD_BEGIN_CAPTION = "DownloadBeginCaption";
        public const string COPYDATA_PROPERTY_INSTALL_BEGIN_CAPTION = "InstallBeginCaption";
        public const string COPYDATA_PROPERTY_DOWNLOAD_CANCEL_CAPTION = "DownloadCancelCaption";
        public const string COPYDATA_PROPERTY_DOWNLOAD_PROGRESS = "DownloadProgress";
        public const string COPYDATA_PROPERTY_INSTALL_PROGRESS = "InstallProgress";
        public const string COPYDATA_PROPERTY_DOWNLOAD_RESULT = "DownloadResult";
        public const string COPYDATA_PROPERTY_DOWNLOAD_RESULT_CAPTION = "DownloadResultCaption";
        public const string COPYDATA_PROPERTY_INSTALL_RESULT = "InstallResult";
        public const string COPYDATA_PROPERTY_INSTALL_RESULT_CAPTION = "InstallResultCaption";
        public const string COPYDATA_PROPERTY_STATUS_DETAIL_MSG = "DetailMsg";
        public const string COPYDATA_PROPERTY_PRODUCT_DETAIL_MSG = "ProductDetailMsg";
        public const string COPYDATA_PROPERTY_OPTION1 = "Option1";
        public const string COPYDATA_PROPERTY_OPTION2 = "Option2";
        public const string COPYDATA_PROPERTY_TIME_SECS = "TimeSecs";

        /// <summary>
        /// The values "DownloadProgress" and "InstallProgress" have the same text as the property
        /// keys of the same names. They are told apart only by whether they appear as the
        /// StatusType value or as a field name.
        /// </summary>
        public const string COPYDATA_STATUS_TYPE_VALUE_DOWNLOAD_BEGIN = "DownloadBegin";
        public const string COPYDATA_STATUS_TYPE_VALUE_DOWNLOAD_PROGRESS = "DownloadProgress";
        public const string COPYDATA_STATUS_TYPE_VALUE_DOWNLOAD_CANCEL = "DownloadCancel";
        public const string COPYDATA_STATUS_TYPE_VALUE_DOWNLOAD_END = "DownloadEnd";
        public const string COPYDATA_STATUS_TYPE_VALUE_INSTALL_BEGIN = "InstallBegin";
        public const string COPYDATA_STATUS_TYPE_VALUE_INSTALL_PROGRESS = "InstallProgress";
        public const string COPYDATA_STATUS_TYPE_VALUE_INSTALL_END = "InstallEnd";
        public const string COPYDATA_STATUS_TYPE_VALUE_REMOVE_CUR_STEP_CONTROL = "RemoveCurrentStepControl";
        public const string COPYDATA_STATUS_TYPE_VALUE_CUR_STEP_UPDATE = "CurrentStepUpdate";

        /// <summary>
        /// Download and install results both use "Success", "Cancel" and "Fail", so a result string
        /// alone does not show which phase it came from. Compare it only with the constants that
        /// belong to the field it was read from.
        /// </summary>
        public const string COPYDATA_DOWNLOAD_RESULT_VALUE_SUCCESS = "Success";
        public const string COPYDATA_DOWNLOAD_RESULT_VALUE_CANCEL = "Cancel";
        public const string COPYDATA_DOWNLOAD_RESULT_VALUE_FAIL = "Fail";

        public const string COPYDATA_INSTALL_RESULT_VALUE_SUCCESS = "Success";
        public const string COPYDATA_INSTALL_RESULT_VALUE_ERRORS = "FinishedWithErrors";
        public const string COPYDATA_INSTALL_RESULT_VALUE_WARNINGS = "FinishedWithWarnings";
        public const string COPYDATA_INSTALL_RESULT_VALUE_CANCEL = "Cancel";
        public const string COPYDATA_INSTALL_RESULT_VALUE_FAIL = "Fail";
        #endregion

        #region Structs
        /// <summary>
        /// Sequential layout keeps the fields in the order of the native COPYDATASTRUCT: dwData is
        /// a pointer-sized value, cbData is the byte count of the block, and lpData points to it.
        /// CharSet has no effect here because the struct holds no strings.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Auto)]
        public struct CopyDataStruct
        {
            public IntPtr dwData;
            public int cbData;
            public IntPtr lpData;
        }
        #endregion
    }
}
