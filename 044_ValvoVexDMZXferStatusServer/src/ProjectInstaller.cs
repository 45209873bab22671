/*
 * Installs the process as an automatically started Windows service, taking its name, display name
 * and description from ServiceManager's constants so installation and runtime agree.
 */
using System.Configuration.Install;
using System.ServiceProcess;

namespace ValvoVex.DMZ.XferStatusServer
{
    [System.ComponentModel.RunInstaller(true)]
    public partial class ProjectInstaller : Installer
    {
        public ProjectInstaller()
        {
            InitializeComponent();

            // Runs after InitializeComponent, so these values replace the designer-set ones,
            // including a different description string.
            this.serviceInstaller1.Description = ServiceManager.SERVICE_DESCRIPTION;
            this.serviceInstaller1.DisplayName = ServiceManager.SERVICE_DISPLAY_NAME;
            this.serviceInstaller1.ServiceName = ServiceManager.SERVICE_NAME;
            this.serviceInstaller1.StartType = ServiceStartMode.Automatic;
        }
    }
}
