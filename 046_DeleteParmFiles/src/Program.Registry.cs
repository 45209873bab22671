namespace DeleteParmFiles {
    internal sealed partial class DeleteParmFiles {

        // The job needs no registry value of its own: the Logs folder comes from SystemSettings.NonWebRoot.
        public static void GetRegistrysettings() {
        }
    }
}
