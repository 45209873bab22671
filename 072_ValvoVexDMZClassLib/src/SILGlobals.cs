using System;
using ValvoVex.DMZ.Core;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>
    /// The globals object every program starts with: settings read from the registry, the database
    /// connection (objWrap) and the helper objects. Console programs call InitGlobals(logger), then
    /// InitVariables, check DBConnected, and finish with CleanupVariables.
    /// </summary>
    public partial class SILGlobals
    {
        /// <summary>Stored value of a false flag in the database.</summary>
        public const string FALSEDB = "0";

        /// <summary>Result code of success.</summary>
        public const int SILERR_SUCCESS = 40;

        public SILGlobals() : this(string.Empty)
        {
        }

        public SILGlobals(string appName)
        {
            AppName = appName;
        }

        public string AppName { get; }

        /// <summary>Logger given to InitGlobals; null logs through Core's LogUtility.</summary>
        public ILogger Logger { get; private set; }

        public SILDBWrap objWrap { get; private set; }
        public SILUtility objUtility { get; private set; }
        public SILDebug objDebug { get; set; }
        public SILI11N objI11N { get; private set; }
        public SILEngine objEngine { get; private set; }
        public SILCurrentUser objUser { get; private set; }
        public SILCrypt objCrypt { get; private set; }
        public SILSNIEncryption objSNIEncryption { get; private set; }
        public SILSNIUtil objSNIUtil { get; } = new SILSNIUtil();

        /// <summary>Name of the database settings (registry value DSN) the connection is opened with.</summary>
        public string TheDSN { get; set; }

        /// <summary>This server's node number in a web farm (0 when there is no farm).</summary>
        public string ResiliencyNode { get; private set; } = "0";

        public bool InWebfarm { get; private set; }

        /// <summary>Creates the helper objects and reads the shared settings.</summary>
        public void InitGlobals(ILogger logger)
        {
            Logger = logger ?? MakeDebugLogger();
            objDebug = new SILDebug(this);
            objWrap = new SILDBWrap(this);
            objUtility = new SILUtility(this);
            objI11N = new SILI11N(this);
            objUser = new SILCurrentUser(this);
            objCrypt = new SILCrypt(this);
            objSNIEncryption = new SILSNIEncryption();
            objEngine = new SILEngine(this);
            GetSharedRegistryValues();
        }

        /// <summary>
        /// The web form of InitGlobals. A program that imports or converts data passes no request,
        /// response or session and gets the globals of a program (InitGlobals without a logger).
        /// </summary>
        public void InitGlobals(ref System.Web.HttpRequest request, ref System.Web.HttpResponse response, ref System.Web.SessionState.HttpSessionState session)
        {
            InitGlobals((ILogger)null);
        }

        /// <summary>
        /// Without a logger from the caller the messages go to the product's debug log (Core's
        /// FileLogger: a file named after the program in the debug log folder of the settings).
        /// </summary>
        private ILogger MakeDebugLogger()
        {
            try
            {
                return new FileLogger(string.IsNullOrEmpty(AppName) ? "ClassLib" : AppName);
            }
            catch (Exception ex)
            {
                LogUtility.Log(LogLev.Warning, "SILGlobals: no debug log file: " + ex.Message);
                return null;
            }
        }

        /// <summary>(Re-)reads the settings shared by every node: DSN and web farm node.</summary>
        public void GetSharedRegistryValues()
        {
            if (string.IsNullOrEmpty(TheDSN))
                TheDSN = RegUtility.GetSILRegValueDef("DSN", string.Empty);
            int node = SystemSettings.NodeID;
            ResiliencyNode = node.ToString();
            InWebfarm = node > 0;
        }

        /// <summary>Opens the database connection.</summary>
        public void InitVariables(bool exclusive = false)
        {
            if (objWrap == null)
                InitGlobals(Logger);
            string dsn = TheDSN;
            if (!objWrap.OpenConn(ref dsn, exclusive))
                objDebug.Log(LogLev.Error, "SILGlobals.InitVariables: unable to connect to the database");
        }

        public bool DBConnected()
        {
            return objWrap?.Connection != null && objWrap.Connection.IsOpen;
        }

        /// <summary>Closes the database connection.</summary>
        public void CleanupVariables()
        {
            objWrap?.CloseConn();
        }

        /// <summary>
        /// Releases a network file share mounted for the file store. The programs here use the file
        /// store path as it is and mount nothing, so there is nothing to release.
        /// </summary>
        public void UnmountShareIfNecessary()
        {
        }

        /// <summary>True on a server that is the only one or the first node of a farm (it keeps the shared database).</summary>
        public bool IsPrimaryOrOnlyDBNode()
        {
            return !InWebfarm || ResiliencyNode == "1";
        }

        /// <summary>True when the audit log is kept tamper-evident (registry LogHashing, on by default).</summary>
        public bool DoLogHashing()
        {
            return RegUtility.GetSILRegIntValue("LogHashing", 1) != 0;
        }
    }

    /// <summary>System helpers (objSNIUtil).</summary>
    public partial class SILSNIUtil
    {
        /// <summary>Milliseconds of a monotonic clock, for timing a run.</summary>
        public double GetTickCount()
        {
            return System.Diagnostics.Stopwatch.GetTimestamp() * 1000.0 / System.Diagnostics.Stopwatch.Frequency;
        }

        /// <summary>Processor seconds the process has used, for timing a request.</summary>
        public double GetProcessCPUSecs()
        {
            return System.Diagnostics.Process.GetCurrentProcess().TotalProcessorTime.TotalSeconds;
        }
    }
}
