using ValvoVex.DMZ.Core;

namespace ReportErrors
{
    internal static partial class ReportErrors
    {
        // Where the error mail goes and who it is from (the automation sender, else the built-in one).
        private static void GetRegistrysettings()
        {
            emailAddress = RegUtility.GetSILRegValueDef("EmailAddrForErrors", string.Empty);
            RegFromAddress = RegUtility.GetSILRegValueDef("EmailAddrAutomation", string.Empty);
            if (RegFromAddress.Length == 0)
                RegFromAddress = FROMADDRESS;
        }

        // Where the task logs are kept (the Logs folder of the file store's non-web root) and, on a web
        // farm, this node's number, which the rotated names carry.
        private static void GetFilesDirRegSettings()
        {
            LogBaseDir = FileUtility.ConcatDirs(new string[] { SystemSettings.NonWebRoot, "Logs" });
            WebfarmNode = SystemSettings.NodeID.ToString();
            bIsWebfarm = SystemSettings.NodeID > 0;
        }
    }
}
