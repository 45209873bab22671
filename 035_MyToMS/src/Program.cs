/*
 * Runs a database conversion utility, either silently from a settings file or through an
 * interactive wizard. It first sends all logging to a file in the temp directory, then reads the
 * command-line switches. It exits with code 1 if no supported product version is installed, then
 * loads saved settings. The same converter object carries the loaded settings into either the
 * silent run or the wizard.
 */
using System;
using System.IO;
using System.Windows.Forms;
using ValvoVex.DMZ.Core;

namespace MyToMS
{
    static class Program
    {
        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        [STAThread]
        static void Main()
        {
            // These two calls must run before any message box or form is created, because
            // SetCompatibleTextRenderingDefault throws once a window exists.
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);

            SQLConvertUtility converter = new SQLConvertUtility();
            // The log goes to the same temp-directory file on every run, and this path is also
            // handed to the wizard.
            string tempPath = Path.Combine(Path.GetTempPath(), "ValvoVexTransfer_DBConversion.log");
            CommonLog log = new CommonLog();
            log.SetLogFile(tempPath);
            log.Level = LogLev.Info;
            // The logger is registered globally before the first LogUtility.Log call, so every
            // later message reaches this file.
            LogUtility.Logger = log;

            // Handle command-line arguments
            string argSettingsFile = string.Empty;
            bool argSilent = false;
            bool argServices = false;
            // Element 0 of this array is the program's own path, which matches no switch, so the
            // loop can safely start at 0.
            string[] args = Environment.GetCommandLineArgs();
            if (args.Length > 0)
            {
                for (int x = 0; x < args.Length; x++)
                {
                    Console.WriteLine(args[x]);
                    // Switches are matched case-insensitively, but the settings file path read
                    // after --silent keeps its original case.
                    switch (args[x].ToLower())
                    {
                        case "--silent":
                            argSilent = true;
                            // --silent consumes the next argument as the settings file. For
                            // example, "--silent cfg.xml -d" loads cfg.xml and turns on debug
                            // logging, while a trailing "--silent" leaves the path empty so the
                            // default settings load.
                            x++;
                            if (x < args.Length)
                                argSettingsFile = args[x];
                            break;
                        case "--skip-services":
                            argServices = true;
                            break;
                        case "-d":
                        case "--debug":
                            // This overrides the Info level set earlier, and because the logger
                            // object is shared, it affects all later logging.
                            log.Level = LogLev.Debug;
                            break;
                        case "-h":
                        case "--help":
                            PrintHelp();
                            // Help exits before the version checks, so it works even when the
                            // product is not installed.
                            Environment.Exit(0);
                            break;
                    }
                }
            }

            // Do version checking
            if (VersionUtility.QueryDMZVersions().Count == 0)
            {
                MessageBox.Show(
                    "No version of ValvoVex Transfer can be found. " +
                    "Please install a supported version before running this utility.",
                    "Missing Version",
                    MessageBoxButtons.OK, MessageBoxIcon.Warning);
                Environment.Exit(1);
            }
            // This check only runs once at least one installed version was found.
            if (!VersionUtility.IsDMZVersionAtLeast("6.3.0.0"))
            {
                MessageBox.Show(
                    "This utility requires a minimum ValvoVex Transfer version of 6.3.0.0. " +
                    "Please upgrade to a supported version before running this utility.",
                    "Unsupported Version",
                    MessageBoxButtons.OK, MessageBoxIcon.Warning);
                Environment.Exit(1);
            }

            // Load existing settings if available
            if (argSettingsFile != string.Empty) converter.Config.LoadSettings(argSettingsFile);
            else                                 converter.Config.LoadSettings();

            if (argSilent)
            {
                LogUtility.Log(LogLev.Info, "Starting silent conversion");
                converter.PrepConns();
                try
                {
                    converter.Config.ValidateConversion();
                }
                catch (Exception ex)
                {
                    LogUtility.Log(LogLev.Error, "Error validating conversion: " + ex.Message);
                    Environment.Exit(1);
                }
                // Conversion runs only when validation passes; a failure is logged at error level
                // and the run exits with code 1.
                converter.DoConversion();
            }
            else
            {
                LogUtility.Log(LogLev.Info, "Starting interactive conversion");
                // The --skip-services switch reaches the conversion through the wizard's
                // SkipServices property.
                Application.Run(new ConvertWizard(converter, tempPath) { SkipServices = argServices });
            }
        }

        /// <summary>
        /// Shows command-line help info in a message box.
        /// </summary>
        static void PrintHelp()
        {
            // FileInfo.Name gives the executable's file name without its directory, for the usage
            // line.
            string prog = new FileInfo(Application.ExecutablePath).Name;
            MessageBox.Show(
                $"Usage: {prog} [options]\r\n" +
                "Options:\r\n" +
                " -h, --help\r\n" +
                "\tShow this help screen and exit.\r\n" +
                "--silent <config_file>\r\n" +
                "\tExecute a silent conversion with the arguments in the given\r\n" +
                "\tconfig file.\r\n" +
                " --skip-services\r\n" +
                "\tSkip the service start and service stop steps of the conversion.",
                "Help", MessageBoxButtons.OK, MessageBoxIcon.Information);
        }
    }
}
