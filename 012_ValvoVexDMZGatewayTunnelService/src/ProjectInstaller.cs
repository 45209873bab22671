/*
 * Registers the service with the install tooling, which finds this class through
 * RunInstaller(true). It adds one process installer and one service installer, and the constructor
 * then fills in the service's names and description from ServiceManager constants and sets
 * automatic start.
 */
using System.ComponentModel;
using System.Configuration.Install;
using System.ServiceProcess;

namespace ValvoVex.DMZ.GatewayTunnelService
{
    [RunInstaller(true)]
    public class ProjectInstaller : Installer
    {
        private IContainer components;

        private ServiceProcessInstaller serviceProcessInstaller1;
        private ServiceInstaller serviceInstaller1;

        public ProjectInstaller()
        {
            InitializeComponent();

            // Runs after InitializeComponent, so the ServiceName assigned there is replaced by
            // SERVICE_NAME.
            serviceInstaller1.Description = ServiceManager.SERVICE_DESCRIPTION;
            serviceInstaller1.DisplayName = ServiceManager.SERVICE_DISPLAY_NAME;
            serviceInstaller1.ServiceName = ServiceManager.SERVICE_NAME;
            serviceInstaller1.StartType = ServiceStartMode.Automatic;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
                components.Dispose();

            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            serviceProcessInstaller1 = new ServiceProcessInstaller();
            serviceInstaller1 = new ServiceInstaller();
            
            serviceProcessInstaller1.Password = null;
            serviceProcessInstaller1.Username = null;
            
            serviceInstaller1.ServiceName = ServiceManager.SERVICE_DISPLAY_NAME;
            
            Installers.AddRange(new Installer[] {serviceProcessInstaller1, serviceInstaller1});
        }
    }
}
