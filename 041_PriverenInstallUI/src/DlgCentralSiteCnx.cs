/*
 * Collects a central site address, port, user name and password in an installer wizard page, and
 * can test whether a TCP connection to that address and port can be opened. The host sets the
 * public m_str fields, calls InitDialogInstance to push them into the controls, shows the form,
 * and reads the entered values back from the same fields after it closes. The Test button
 * validates the port and starts a BackgroundWorker that parses or resolves the address and tries
 * to connect; a shared flag blocks closing until the worker's completion handler clears it. The
 * Next button rejects non-ASCII credentials and a password that differs from its confirmation.
 */
using System;
using System.Linq;
using System.Text;
using System.Net;
using System.Net.Sockets;
using System.Windows.Forms;

namespace Priveren.InstallUI
{
    public partial class DlgCentralSiteCnx : Dlg_Template
    {
        /// <summary>
        /// Parsed port, written by the Test button handler before the worker starts and read by the
        /// worker thread when it builds each endpoint.
        /// </summary>
        private int iCentralSitePort;

        // Default strings for this dialog. Should be overwritten by the specific install to provide translations.
        private const string DEFAULT_MSGBOX_TITLE = "Installation Error";
        private const string DEFAULT_MSG_WAIT_FOR_TEST = "Please wait until the connection test has finished.";
        private const string DEFAULT_MSG_MISMATCH = "Password and confirmation do not match.";
        private const string DEFAULT_MSG_ENTER_ADDRESS = "Please enter address.";
        private const string DEFAULT_MSG_ENTER_PORT = "Please enter a valid port.";
        private const string DEFAULT_MSG_RESOLVING_HOSTNAME = "Resolving hostname '{0}'...";
        private const string DEFAULT_MSG_CONNECTING = "Attempting to connect to '{0}'...";
        private const string DEFAULT_MSG_TEST_SUCCESSFUL = "Connection test successful.";
        private const string DEFAULT_MSG_TEST_FAILED = "Connection test failed.";
        /// <summary>
        /// Public fields are the dialog's interface: captions and messages are inputs, while
        /// address, port, user and password are both the initial values and the results after the
        /// dialog closes.
        /// </summary>
        public string m_strExplanation;
        public string m_strExplanation2;
        public string m_strTextbox1Caption;
        public string m_strTextbox2Caption;
        public string m_strTextbox3Caption;
        public string m_strTextbox4Caption;
        public string m_strTextbox5Caption;
        public string m_strButton1Caption;
        public string m_strAddress;
        public string m_strPort;
        public string m_strUser;
        public string m_strPassword;
        public string m_strMsgBoxTitle;
        public string m_strMsgWaitForTest;
        public string m_strMsgEnterAddress;
        public string m_strMsgEnterPort;
        public string m_strMsgResolvingHostname;
        public string m_strMsgConnecting;
        public string m_strMsgCnxSuccess;
        public string m_strMsgCnxFailed;
        /// <summary>
        /// True from the moment a test starts until its completion handler runs; FormClosing checks
        /// it to refuse Back or Cancel.
        /// </summary>
        private bool bTestInProgress;
        public DlgCentralSiteCnx()
        {
            InitializeComponent();
            // Default strings. Should be overwritten by the specific install to provide translations.
            m_strExplanation = "";
            m_strExplanation2 = "";
            m_strTextbox1Caption = "";
            m_strTextbox2Caption = "";
            m_strTextbox3Caption = "";
            m_strTextbox4Caption = "";
            m_strTextbox5Caption = "";
            m_strButton1Caption = "";
            m_strAddress = "";
            m_strPort = "";
            m_strUser = "";
            m_strPassword = "";
            m_strMsgBoxTitle = DEFAULT_MSGBOX_TITLE;
            m_strMsgWaitForTest = DEFAULT_MSG_WAIT_FOR_TEST;
            m_strMsgEnterAddress = DEFAULT_MSG_ENTER_ADDRESS;
            m_strMsgEnterPort = DEFAULT_MSG_ENTER_PORT;
            m_strMsgResolvingHostname = DEFAULT_MSG_RESOLVING_HOSTNAME;
            m_strMsgConnecting = DEFAULT_MSG_CONNECTING;
            m_strMsgCnxSuccess = DEFAULT_MSG_TEST_SUCCESSFUL;
            m_strMsgCnxFailed = DEFAULT_MSG_TEST_FAILED;
            label_TestStatus.Text = "";
        }

        /// <summary>
        /// Copies the public strings into the controls and repairs message strings the host left
        /// empty. Always returns 0.
        /// </summary>
        public int InitDialogInstance()
        {
            int retVal = 0;

            InitTemplateDialogInstance();
            label_Explanation.Text = m_strExplanation;
            label_Explanation2.Text = m_strExplanation2;
            // Captions override the designer text only when non-empty, so an empty string keeps
            // the built-in caption.
            if (m_strTextbox1Caption.Length > 0)
            {
                label_AddressCaption.Text = m_strTextbox1Caption;
            }
            if (m_strTextbox2Caption.Length > 0)
            {
                label_PortCaption.Text = m_strTextbox2Caption;
            }
            if (m_strTextbox3Caption.Length > 0)
            {
                label_UserCaption.Text = m_strTextbox3Caption;
            }
            if (m_strTextbox4Caption.Length > 0)
            {
                label_PasswordCaption.Text = m_strTextbox4Caption;
            }
            if (m_strTextbox5Caption.Length > 0)
            {
                label_ConfirmCaption.Text = m_strTextbox5Caption;
            }
            if (m_strButton1Caption.Length > 0)
            {
                button_TestConnection.Text = m_strButton1Caption;
            }
            textBox_Address.Text = m_strAddress;
            textBox_Port.Text = m_strPort;
            textBox_User.Text = m_strUser;
            textBox_Password.Text = m_strPassword;
            // The confirmation box is seeded with the stored password, so a password supplied by
            // the host passes the match check in button_Next_Click unchanged.
            textBox_Confirm.Text = m_strPassword;
            // Check resources to be sure of their contents:
            if (m_strMsgBoxTitle.Length == 0)
            {
                m_strMsgBoxTitle = DEFAULT_MSGBOX_TITLE;
            }
            if (m_strMsgWaitForTest.Length == 0)
            {
                m_strMsgWaitForTest = DEFAULT_MSG_WAIT_FOR_TEST;
            }
            if (m_strMsgEnterAddress.Length == 0)
            {
                m_strMsgEnterAddress = DEFAULT_MSG_ENTER_ADDRESS;
            }
            if (m_strMsgEnterPort.Length == 0)
            {
                m_strMsgEnterPort = DEFAULT_MSG_ENTER_PORT;
            }
            // The two progress messages are format strings with the address substituted at {0}, so
            // one lacking that placeholder is replaced by the default.
            if (!m_strMsgResolvingHostname.Contains("{0}"))
            {
                m_strMsgResolvingHostname = DEFAULT_MSG_RESOLVING_HOSTNAME;
            }
            if (!m_strMsgConnecting.Contains("{0}"))
            {
                m_strMsgConnecting = DEFAULT_MSG_CONNECTING;
            }
            if (m_strMsgCnxSuccess.Length == 0)
            {
                m_strMsgCnxSuccess = DEFAULT_MSG_TEST_SUCCESSFUL;
            }
            if (m_strMsgCnxFailed.Length == 0)
            {
                m_strMsgCnxFailed = DEFAULT_MSG_TEST_FAILED;
            }

            return retVal;
        }
        /// <summary>
        /// Either cancels the close while a test runs or lets the base class handle it and saves
        /// the entered values. The confirmation text is not saved; InitDialogInstance rebuilds it
        /// from the password.
        /// </summary>
        protected override void Dlg_Template_FormClosing(object sender, FormClosingEventArgs e)
        {
            // Don't allow user to click Back or Cancel while test is in progress:
            if (bTestInProgress)
            {
                // Notify user we can't process these commands until connection test is complete:
                MessageBox.Show(this, m_strMsgWaitForTest, Text, MessageBoxButtons.OK);
                // Cancelling the close leaves the dialog open so the worker and its completion
                // handler can finish against live controls.
                e.Cancel = true;
            }
            else
            {
                base.Dlg_Template_FormClosing(sender, e);

                // Saved after the base handler runs, so the public fields hold whatever the user
                // typed however the dialog is closed.
                m_strAddress = textBox_Address.Text;
                m_strPort = textBox_Port.Text;
                m_strUser = textBox_User.Text;
                m_strPassword = textBox_Password.Text;
            }
        }

        /// <summary>
        /// Each empty field takes focus in turn, and the last Focus call wins, so the first empty
        /// field in form order ends up focused. Example: with port and password empty, password is
        /// focused first, then port.
        /// </summary>
        private void DlgCentralSiteCnx_Shown(object sender, EventArgs e)
        {
            if (textBox_Confirm.Text.Length == 0)
            {
                textBox_Confirm.Focus();
            }
            if (textBox_Password.Text.Length == 0)
            {
                textBox_Password.Focus();
            }
            if (textBox_User.Text.Length == 0)
            {
                textBox_User.Focus();
            }
            if (textBox_Port.Text.Length == 0)
            {
                textBox_Port.Focus();
            }
            if (textBox_Address.Text.Length == 0)
            {
                textBox_Address.Focus();
            }
        }
        /// <summary>
        /// The base handler runs first, and then the checks run in order; only the first failing
        /// check is reported. Setting DialogResult to None keeps the dialog open instead of
        /// advancing.
        /// </summary>
        protected override void button_Next_Click(object sender, EventArgs e)
        {
            base.button_Next_Click(sender, e);

            // The ASCII test on the user name is skipped when its message is empty; any result
            // other than 1 from IUCS_StringIsASCII counts as non-ASCII.
            if (!String.IsNullOrEmpty(m_strMsg_UsernameNonASCII) && (1 != InstallUI.IUCS_StringIsASCII(textBox_User.Text)))
            {
                MessageBox.Show(this, m_strMsg_UsernameNonASCII, m_strMsgBoxTitle_UsernameNonASCII, MessageBoxButtons.OK);
                this.DialogResult = DialogResult.None;
            }
            else if (!String.IsNullOrEmpty(m_strMsg_PasswordNonASCII) && (1 != InstallUI.IUCS_StringIsASCII(textBox_Password.Text)))
            {
                MessageBox.Show(this, m_strMsg_PasswordNonASCII, m_strMsgBoxTitle_PasswordNonASCII, MessageBoxButtons.OK);
                this.DialogResult = DialogResult.None;
            }
            // They have to match:
            else if (String.Compare(textBox_Password.Text, textBox_Confirm.Text) != 0)
            {
                MessageBox.Show(this, m_strMsg_PasswordsDontMatch, m_strMsgBoxTitle_PasswordsDontMatch, MessageBoxButtons.OK);
                // Stop the Next button:
                this.DialogResult = DialogResult.None;
            }
        }

        /// <summary>
        /// Validates input on the UI thread, then hands the address to the worker; the port goes
        /// through iCentralSitePort.
        /// </summary>
        private void button_TestConnection_Click(object sender, EventArgs e)
        {
            // Must provide an address:
            if (textBox_Address.Text.Length == 0)
            {
                MessageBox.Show(this, m_strMsgEnterAddress, m_strMsgBoxTitle, MessageBoxButtons.OK);
                return;
            }
            // Must provide a port:
            if (textBox_Port.Text.Length == 0)
            {
                MessageBox.Show(this, m_strMsgEnterPort, m_strMsgBoxTitle, MessageBoxButtons.OK);
                return;
            }
            // Convert port to an integer:
            try
            {
                // Convert.ToInt32 throws on text such as "abc" or on values beyond Int32 such as
                // "3000000000"; both cases show the port message.
                iCentralSitePort = Convert.ToInt32(textBox_Port.Text);
            }
            catch (Exception ex)
            {
                ex.ToString();
                MessageBox.Show(this, m_strMsgEnterPort, m_strMsgBoxTitle, MessageBoxButtons.OK);
                return;
            }
            // A parse that succeeds can still be out of TCP range: "0" and "70000" are both
            // rejected here, while "1" and "65535" pass.
            if ((iCentralSitePort <= 0) || (iCentralSitePort > 65535))
            {
                MessageBox.Show(this, m_strMsgEnterPort, m_strMsgBoxTitle, MessageBoxButtons.OK);
                return;
            }
            // Ignoring the click while a test runs avoids RunWorkerAsync throwing on a busy
            // worker.
            if (backgroundWorker_TestCnx.IsBusy)
            {
                return;
            }
            // Set a flag to prevent the dialog from closing while we test the connection:
            bTestInProgress = true;

            // Initiate our background thread to test the connection:
            backgroundWorker_TestCnx.RunWorkerAsync(textBox_Address.Text);
        }

        /// <summary>
        /// Runs on a worker thread, so every control update goes through Invoke; the outcome is
        /// left in strTestResult for the completion handler.
        /// </summary>
        private void backgroundWorker_TestCnx_DoWork(object sender, System.ComponentModel.DoWorkEventArgs e)
        {
            bool bConnected = false;
            string strAddress = (string)e.Argument;
            // Disable buttons while we test:
            try
            {
                // Disabling Test, Next, Back and Cancel for the whole test keeps the user from
                // starting a second test or leaving the page. Any exception from this Invoke is
                // swallowed and the test still runs.
                this.Invoke((MethodInvoker)delegate
                {
                    label_TestStatus.Text = "";
                    strTestResult = "";
                    button_TestConnection.Enabled = false;
                    button_Next.Enabled = false;
                    button_Back.Enabled = false;
                    linkLabel_Cancel.Enabled = false;
                });
            }
            catch
            {
            }

            // Check depending on the format of textBox_Address.Text being an IP or a hostname, the process varies:
            bool bIPVersion = false;
            IPAddress tryAddress = null;
            try
            {
                // IPAddress.Parse accepts IPv4 and IPv6 literals and throws on hostnames, which
                // sends input such as "server01" down the DNS path.
                tryAddress = IPAddress.Parse(strAddress);
                if (tryAddress != null)
                {
                    bIPVersion = true;
                }
            }
            catch
            {
                tryAddress = null;
                bIPVersion = false;
            }
            // If the user entered an IP address, simply try to resolve it with IPEndPoint:
            if (bIPVersion)
            {
                bConnected = false;
                try
                {
                    // Notify the user which IP we are attempting to connect to:
                    StringBuilder sb = new StringBuilder();
                    sb.AppendFormat(m_strMsgConnecting, strAddress);
                    this.Invoke((MethodInvoker)delegate { label_TestStatus.Text = sb.ToString(); });

                    // Create an IPEndPoint from our IPAddress:
                    IPEndPoint ep = new IPEndPoint(tryAddress, iCentralSitePort);

                    // Create a Socket to the endpoint based on our settings:
                    Socket socket = new Socket(ep.AddressFamily, SocketType.Stream, ProtocolType.Tcp);
                    // Connect blocks the worker until the handshake succeeds or fails; a refusal
                    // or timeout throws, lands in the empty catch, and leaves bConnected false.
                    socket.Connect(ep);
                    if (socket.Connected)
                    {
                        bConnected = true;
                    }
                    socket.Close();
                }
                catch
                {
                }
                // Set the status label to retire our existing message:
                if (bConnected)
                {
                    strTestResult = m_strMsgCnxSuccess;
                }
                else
                {
                    strTestResult = m_strMsgCnxFailed;
                }
            }
            else
            {
                // Notify the user that we are about to try to resolve the hostname they entered:
                IPHostEntry local = null;
                try
                {
                    StringBuilder sb = new StringBuilder();
                    sb.AppendFormat(m_strMsgResolvingHostname, strAddress);
                    this.Invoke((MethodInvoker)delegate { label_TestStatus.Text = sb.ToString(); });

                    // GetHostEntry may return several addresses; a lookup failure ends the test
                    // early with the exception text appended to the failure message.
                    local = Dns.GetHostEntry(strAddress);
                    if (local == null)
                    {
                        strTestResult = m_strMsgCnxFailed + "\nFailed to resolve hostname '" + strAddress + "': unknown error.";
                        // Returning early still raises RunWorkerCompleted, so the buttons are
                        // re-enabled and the flag cleared as in the other paths.
                        return;
                    }
                }
                catch (Exception ex)
                {
                    strTestResult = m_strMsgCnxFailed + "\nFailed to resolve hostname '" + strAddress + "':\n" + ex.ToString();
                    return;
                }

                // For each IP address given to us from the DNS lookup, attempt to connect.
                bConnected = false;
                // Addresses are tried in the order DNS returned them, and the loop stops at the
                // first that accepts a connection. Example: if the first of two addresses refuses
                // and the second accepts, the result is success.
                foreach (IPAddress ip in local.AddressList)
                {
                    try
                    {
                        // Notify the user which IP we are attempting to connect to:
                        StringBuilder sb = new StringBuilder();
                        // The status label shows each address as it is tried rather than the
                        // hostname.
                        sb.AppendFormat(m_strMsgConnecting, ip.ToString());
                        this.Invoke((MethodInvoker)delegate { label_TestStatus.Text = sb.ToString(); });

                        // Create an IPEndPoint from our IPAddress:
                        IPEndPoint ep = new IPEndPoint(ip, iCentralSitePort);

                        // Create a Socket to the endpoint based on our settings:
                        Socket socket = new Socket(ep.AddressFamily, SocketType.Stream, ProtocolType.Tcp);
                        socket.Connect(ep);
                        if (socket.Connected)
                        {
                            bConnected = true;
                            socket.Close();
                            break;
                        }
                        socket.Close();
                    }
                    catch
                    {
                    }
                }
                // Set the status label to retire our existing message:
                if (bConnected)
                {
                    strTestResult = m_strMsgCnxSuccess;
                }
                else
                {
                    strTestResult = m_strMsgCnxFailed;
                }
            }
        }
        /// <summary>
        /// Written by the worker and by the first Invoke that clears it, and read only in
        /// RunWorkerCompleted after the worker has finished.
        /// </summary>
        private string strTestResult = "";
        /// <summary>
        /// BackgroundWorker raises this on the thread that started it, here the UI thread, so
        /// controls are touched directly.
        /// </summary>
        private void backgroundWorker_TestCnx_RunWorkerCompleted(object sender, System.ComponentModel.RunWorkerCompletedEventArgs e)
        {
            label_TestStatus.Text = strTestResult;

            // The message box is modal, so the result stays on the label and the buttons stay
            // disabled until the user dismisses it.
            MessageBox.Show(this, strTestResult, this.Text, MessageBoxButtons.OK);

            // Reset and release our lock:
            label_TestStatus.Text = "";
            // Clearing the flag after the message box means a close attempted before dismissal is
            // still refused.
            bTestInProgress = false;
            button_TestConnection.Enabled = true;
            button_Next.Enabled = true;
            button_Back.Enabled = true;
            linkLabel_Cancel.Enabled = true;
        }
    }
}
