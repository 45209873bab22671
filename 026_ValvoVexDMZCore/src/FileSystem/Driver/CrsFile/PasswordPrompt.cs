using System.Drawing;
using System.Windows.Forms;

namespace ValvoVex.DMZ.Core.FileSystem.Driver.CrsFile
{
    /// <summary>
    /// Asks for the password of the named database user. OK closes it with DialogResult.OK and
    /// the typed text in Password.
    /// </summary>
    public class PasswordPrompt : Form
    {
        private readonly TextBox _password;

        public PasswordPrompt(string userName)
        {
            Text = "Password";
            FormBorderStyle = FormBorderStyle.FixedDialog;
            StartPosition = FormStartPosition.CenterParent;
            MinimizeBox = MaximizeBox = false;
            ClientSize = new Size(320, 110);

            var label = new Label { Text = "Password for " + userName + ":", Location = new Point(12, 12), AutoSize = true };
            _password = new TextBox { UseSystemPasswordChar = true, Location = new Point(12, 36), Width = 296 };
            var ok = new Button { Text = "OK", DialogResult = DialogResult.OK, Location = new Point(152, 72) };
            var cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel, Location = new Point(233, 72) };
            Controls.AddRange(new Control[] { label, _password, ok, cancel });
            AcceptButton = ok;
            CancelButton = cancel;
        }

        public string Password
        {
            get { return _password.Text; }
        }
    }
}
