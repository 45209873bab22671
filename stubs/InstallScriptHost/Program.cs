// Stand-in for the install script that hosts 041's dialog library: it walks the welcome, serial
// number, SQL Server connection and finish dialogs in turn as a script's dialog sequence does
// (Next goes on, Back goes to the previous dialog, Cancel ends) and prints what each call returns.
// There is no installer window, so the dialogs get no parent handle (0).
// Usage: mono InstallScriptHost.exe [--press-next <seconds>]
//   --press-next presses each dialog's Next button after the given time, for a run with nobody at
//   the screen (for example under Xvfb).
using System;
using System.Linq;
using System.Windows.Forms;
using Priveren.InstallUI;

namespace InstallScriptHost
{
    internal static class Program
    {
        private const string Steps = "InstallSteps=Welcome,Serial number,Database,Finish";

        [STAThread]
        private static int Main(string[] args)
        {
            int pressNextSeconds = 0;
            if (args.Length == 2 && args[0] == "--press-next")
                pressNextSeconds = int.Parse(args[1]);
            WatchDialogs(pressNextSeconds);

            DlgFunctions dialogs = new DlgFunctions();
            string error = "";
            int step = 0;
            while (step >= 0 && step < 4)
            {
                int result;
                switch (step)
                {
                    case 0:
                        long welcomeOption = 0;
                        result = dialogs.IUCS_ShowDialogWelcome(0, "WindowTitle=Setup|" + Steps + "|HighlightedStep=Welcome|Heading=Welcome|Heading2=Welcome to Setup|Explanation=Setup installs the transfer server on this computer.", ref welcomeOption, ref error);
                        Console.WriteLine("Welcome: {0} option1={1} {2}", result, welcomeOption, error);
                        break;
                    case 1:
                        string serial = "";
                        long option1 = 0, option2 = 0, option3 = 0;
                        result = dialogs.IUCS_ShowDialogSerialNumber(0, "WindowTitle=Setup|" + Steps + "|HighlightedStep=Serial number|Heading=Serial number|Explanation=Enter your serial number.|Textbox1Caption=Serial number:", ref serial, ref option1, ref option2, ref option3, ref error);
                        Console.WriteLine("SerialNumber: {0} serial='{1}' options={2},{3},{4} {5}", result, serial, option1, option2, option3, error);
                        break;
                    case 2:
                        string server = "localhost", user = "", password = "";
                        long winAuth = 1;
                        result = dialogs.IUCS_ShowDialogSQLServerCnxInfo(0, "WindowTitle=Setup|" + Steps + "|HighlightedStep=Database|Heading=Database server|Explanation=Choose the database server.|Textbox1Caption=Server:", ref server, 3, ref winAuth, ref user, ref password, ref error);
                        Console.WriteLine("SQLServerCnxInfo: {0} server='{1}' windowsAuth={2} user='{3}' {4}", result, server, winAuth, user, error);
                        break;
                    default:
                        long finishOption1 = 0, finishOption2 = 0;
                        result = dialogs.IUCS_ShowDialogFinish(0, "WindowTitle=Setup|" + Steps + "|HighlightedStep=Finish|Heading=Finished|Explanation=Setup has finished.", ref finishOption1, ref finishOption2, ref error);
                        Console.WriteLine("Finish: {0} options={1},{2} {3}", result, finishOption1, finishOption2, error);
                        break;
                }
                error = "";
                if (result == 1)
                    step++;
                else if (result == 12)
                    step--;
                else
                    return Exit(result == 2 ? 2 : 1);
            }
            return Exit(0);
        }

        // The library never disposes its dialogs; Mono's finalizers for the prompts they own fail
        // at the end of the process, so the host disposes the dialogs it saw before it ends.
        private static readonly System.Collections.Generic.List<Form> seen = new System.Collections.Generic.List<Form>();

        private static int Exit(int code)
        {
            foreach (Form form in seen)
                form.Dispose();
            return code;
        }

        // Mono closes a modal form as soon as a button sets its DialogResult, before the button's
        // Click handler runs, so the dialogs' closing prompt also comes up after Next; with
        // --press-next it is answered Yes. The presses are posted, so that the timer also runs
        // while a prompt is up.
        private static void WatchDialogs(int pressNextSeconds)
        {
            DateTime shown = DateTime.Now;
            Form last = null;
            Timer timer = new Timer { Interval = 250 };
            timer.Tick += (s, e) =>
            {
                Form form = Application.OpenForms.Cast<Form>().LastOrDefault(f => f.Visible);
                if (form == null)
                    return;
                if (!seen.Contains(form))
                    seen.Add(form);
                if (form != last)
                {
                    last = form;
                    shown = DateTime.Now;
                }
                if (pressNextSeconds <= 0 || (DateTime.Now - shown).TotalSeconds < pressNextSeconds)
                    return;
                shown = DateTime.Now;
                Button button = form.Controls.Find("button_Next", true).OfType<Button>().FirstOrDefault()
                    ?? Buttons(form).FirstOrDefault(b => b.Text.Replace("&", "") == "Yes");
                if (button != null && button.Enabled)
                    form.BeginInvoke(new Action(button.PerformClick));
            };
            timer.Start();
        }

        private static System.Collections.Generic.IEnumerable<Button> Buttons(Control parent)
        {
            foreach (Control c in parent.Controls)
            {
                if (c is Button b)
                    yield return b;
                foreach (Button inner in Buttons(c))
                    yield return inner;
            }
        }
    }
}
