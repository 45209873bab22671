/*
 * A Windows service shell that creates and initializes a ServiceManager in its constructor and
 * forwards start and stop to it.
 */
using System.ServiceProcess;

namespace ValvoVex.DMZ.XferStatusServer
{
    public partial class XferStatusService : ServiceBase
    {
        #region Private member variables

        private readonly ServiceManager _serviceManager;

        #endregion

        public XferStatusService()
        {
            InitializeComponent();

            _serviceManager = new ServiceManager();
            _serviceManager.Initialize();
        }

        protected override void OnStart(string[] args)
        {
            // ServiceManager rethrows startup failures, so an exception here makes the service
            // fail to start.
            _serviceManager.OnStart();
        }

        protected override void OnStop()
        {
            _serviceManager.OnStop();
        }
    }
}
