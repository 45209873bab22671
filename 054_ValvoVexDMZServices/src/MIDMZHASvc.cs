/*
 * Runs as a Windows service that watches this cluster node's health and switches a fixed set of
 * services on or off to match it. OnStart records the host name and addresses, checks whether WLBS
 * can be controlled, builds the test set and starts a worker thread running Run. Each cycle that
 * thread waits SleepTime seconds and runs the nested connectivity tests. On a failure it stops the
 * services, disables scheduled tasks and stops WLBS, and it reverses all three once the tests pass
 * again, sending an email at each change. The svcsdown flag carries state between cycles, so each
 * change is acted on once, and AliveAndSync is refreshed only while the node is healthy.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Net;
using System.Net.Mail;
using System.Net.NetworkInformation;
using System.Reflection;
using System.ServiceProcess;
using System.Text;
using System.Threading;
using MIDMZHA.Properties;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Core.Win32;
using ValvoVex.Net.Mail;

namespace ValvoVex.DMZ.Services
{
  public class MIDMZHASvc : ServiceBase
  {
    public const string VERSION = "13.0.3.41";

    public const string SERVICENAME_SHORT = "ValvoVexDMZHA";
    public const string SERVICENAME_LONG = "ValvoVex Transfer High Availability";
    public const string SERVICEDESCRIPTION = "Maintains synchronization between multiple nodes of a ValvoVex Transfer cluster.";

    private static void Main()
    {
      Run(new MIDMZHASvc());
    }

    /// <summary>
    /// Set by OnStop and read by the worker thread, which polls it once per second during its wait.
    /// </summary>
    private bool stopflag;
    /// <summary>
    /// True after StopDMZSvcs and false after StartDMZSvcs; Run uses it so a lasting failure or
    /// recovery triggers one stop or start, not one per cycle.
    /// </summary>
    private bool svcsdown;
    private List<DMZServices> controlservicelist;
    private bool ctlwlbs;
    /// <summary>
    /// Seconds the worker waits between test cycles, counted as one-second sleeps.
    /// </summary>
    public int SleepTime = 5;
    private string myhostname = "UNKNOWN";
    /// <summary>
    /// Stays as the single "UNKNOWN" entry if the address lookup in OnStart fails, so the email
    /// body still has a value to show.
    /// </summary>
    private string[] myipaddresses = { "UNKNOWN" };

    private TestStatus mTestStatus;

    public MIDMZHASvc()
    {
      InitializeComponent();

      LogUtility.Logger = new FileLogger("DMZ_HA");
      RefreshDebugSettings();
    }

    protected override void OnStart(string[] args)
    {
      LogUtility.Log(Core.LogLev.INFO, "MIDMZHA service version {0} starting...", VERSION);

      // These services are stopped and started together as one list by StopDMZSvcs and
      // StartDMZSvcs.
      controlservicelist = new List<DMZServices>();
      controlservicelist.Add(DMZServices.INETMON);
      controlservicelist.Add(DMZServices.SCHED);
      controlservicelist.Add(DMZServices.MIDMZCLEANUP);
      controlservicelist.Add(DMZServices.FASTWEB);
      controlservicelist.Add(DMZServices.XFERCTL);

      try
      {
        this.myhostname = Dns.GetHostName();
        // Loopback addresses are dropped and the rest are turned into strings, so the notification
        // email lists only addresses reachable from other machines.
        this.myipaddresses = new List<IPAddress>(Dns.GetHostAddresses(this.myhostname))
                              .FindAll(delegate(IPAddress ip) { return !IPAddress.IsLoopback(ip); })
                              .ConvertAll<string>(delegate(IPAddress ip) { return IPAddressUtilities.ToShortIPv6String(ip); })
                              .ToArray();
      }
      catch (Exception ex)
      {
        LogUtility.Log(LogLev.ERROR, "Unable to determine local IP address: {0}", ex.Message);
      }

      // WLBS control is enabled for every status except WLBS_ICFGONFLICT, and the result is fixed
      // for the life of the service.
      ctlwlbs = WLBSUtility.GetWLBSStatus() != WLBSUtility.WLBSStatus.WLBS_ICFGONFLICT;
      if (ctlwlbs)
      {
        LogUtility.Log(LogLev.INFO, "WLBS detected; WLBS control enabled");
      }
      else
      {
        LogUtility.Log(LogLev.INFO, "WLBS not found; WLBS control disabled");
      }

      try
      {
        mTestStatus = new TestStatus();
      }
      catch (Exception ex)
      {
        LogUtility.Log(LogLev.ERROR, "Unable to initialize tests: {0}", ex.Message);
      }

      // The loop runs on its own thread so OnStart returns to the service controller without
      // waiting.
      Thread t = new Thread(new ThreadStart(this.Run));
      t.Start();
    }

    protected override void OnStop()
    {
      LogUtility.Log(Core.LogLev.INFO, "MIDMZHA service version {0} stopping...", VERSION);
      // The worker thread sees this at its next one-second check, so a stop during the wait takes
      // about a second, but a cycle already running its tests finishes first.
      this.stopflag = true;
    }

    private static void RefreshDebugSettings()
    {
      // Only loggers that implement IApplicationLogger can reload their settings, and any other
      // logger is left unchanged.
      var appLogger = LogUtility.Logger as Core.IApplicationLogger;
      if (appLogger != null)
        appLogger.RefreshSettings();
    }

    /// <summary>
    /// Builds one line per test for the email body, for example "* File Store Connectivity Test:
    /// FAILED - Filesystem connection test failed: ..." followed by a newline.
    /// </summary>
    private string GetTestStatus()
    {
      var sb = new StringBuilder();
      foreach (var name in mTestStatus.GetTestNames())
      {
        sb.Append("* " + name + ": ");
        if (mTestStatus.GetTestResult(name) == MIDMZHASvc.TestStatus.TestResult.Pass)
          sb.Append("PASSED");
        else
          sb.Append("FAILED - " + mTestStatus.GetTestLastError(name));
        sb.Append(Environment.NewLine);
      }

      return sb.ToString();
    }

    private void Run()
    {
      while (true)
      {
        // Called each cycle, so logging setting changes take effect without restarting the
        // service.
        RefreshDebugSettings();

        for (int i = 1; i <= this.SleepTime; i++)
        {
          if (this.stopflag)
          {
            return;
          }

          Thread.Sleep(1000);
        }

        LogUtility.Log(Core.LogLev.INFO, "--");

        mTestStatus.RunTests();

        // Four outcomes: all pass while down means restart, email, then refresh; all pass while up
        // means refresh only; first failure means stop and email; still failing means email only
        // if some test's result flipped. Every failing branch skips the refresh.
        if (mTestStatus.AllTestsSuccessful)
        {
          if (this.svcsdown)
          {
            LogUtility.Log(Core.LogLev.NOTICE, "Previous test failures have been resolved. The ValvoVex Transfer services will now be restarted.");
            this.StartDMZSvcs();
            SendEmail(Resources.servicesup_subject,
                      Resources.servicesup_message,
                      GetTestStatus());
          }
        }
        else if (!this.svcsdown)
        {
          LogUtility.Log(Core.LogLev.ERROR, "One or more tests have failed. The ValvoVex Transfer services will now be stopped.");
          this.StopDMZSvcs();
          SendEmail(Resources.servicesdown_subject,
                    Resources.servicesdown_message,
                    GetTestStatus());
          // The refresh is skipped because it needs the file store that may have just failed.
          continue;
        }
        else if (mTestStatus.ResultsChanged)
        {
          LogUtility.Log(Core.LogLev.ERROR, "One or more tests have changed results, however one or more still failed. The ValvoVex Transfer services will remain down.");
          SendEmail(Resources.resultschanged_subject,
                    Resources.resultschanged_message,
                    GetTestStatus());
          continue;
        }
        else
        {
          continue;
        }

        try
        {
          // Reached only when every test passed, so the database and file store were reachable
          // moments earlier.
          this.DoAliveAndSyncRefresh();
        }
        catch (Exception ex)
        {
          LogUtility.Log(Core.LogLev.ERROR, ex.Message);
          LogUtility.Log(Core.LogLev.ERROR, "InnerException message: " + ex.InnerException.Message);
          LogUtility.Log(Core.LogLev.DEBUG, "InnerException stack trace: " + ex.InnerException.StackTrace);
        }
      }
    }

    /// <summary>
    /// Mounts the file store when it is not local, refreshes AliveAndSync, and always unmounts in
    /// the finally block. Refresh failures are wrapped with the original as inner exception and
    /// rethrown to Run, while unmount failures are only logged at DEBUG.
    /// </summary>
    private void DoAliveAndSyncRefresh()
    {
      var isLocal = FileUtility.IsLocal(SystemSettings.FilesBaseDir);

      try
      {
        if (!isLocal)
        {
          MountUtility.MountShare(SystemSettings.FilesBaseDir, SystemSettings.FilesBaseDirUsername, SystemSettings.FilesBaseDirPassword);
        }

        DMZAliveAndSync.Refresh(null);

        LogUtility.Log(Core.LogLev.INFO, "AliveAndSync refresh succeeded");
      }
      catch (Exception ex)
      {
        throw new ApplicationException("AliveAndSync refresh failed: " + ex.Message, ex);
      }
      finally
      {
        if (!isLocal)
        {
          try
          {
            MountUtility.UnmountShare(SystemSettings.FilesBaseDir);
          }
          catch (ErrorUtility.WinAPIException ex)
          {
            LogUtility.Log(Core.LogLev.DEBUG, "AliveAndSync: Ignoring error unmounting remote filesystem: {0}: {1} - {2}", ex.Message, ex.SystemErrorCode.ToString(), ex.SystemErrorDescription);
          }
          catch (Exception ex)
          {
            LogUtility.Log(Core.LogLev.DEBUG, "AliveAndSync: Ignoring error unmounting remote filesystem: {0}", ex.Message);
          }
        }
      }
    }

    private void StopDMZSvcs()
    {
      LogUtility.Log(Core.LogLev.NOTICE, "Stopping ValvoVex Transfer services...");
      DMZManagementUtility.StopService(this.controlservicelist.ToArray());
      DMZManagementUtility.DisableScheduledTasks();
      if (this.ctlwlbs)
      {
        WLBSUtility.StopWLBS();
      }
      LogUtility.Log(Core.LogLev.NOTICE, "ValvoVex Transfer services stopped");
      // Set only after every stop step has returned, so an exception partway leaves svcsdown false
      // and the next failing cycle tries the stop again.
      this.svcsdown = true;
    }

    private void StartDMZSvcs()
    {
      LogUtility.Log(Core.LogLev.NOTICE, "Starting ValvoVex Transfer services...");
      DMZManagementUtility.StartService(this.controlservicelist.ToArray());
      DMZManagementUtility.EnableScheduledTasks();
      if (this.ctlwlbs)
      {
        WLBSUtility.StartWLBS();
      }
      LogUtility.Log(Core.LogLev.NOTICE, "ValvoVex Transfer services started");
      // Likewise cleared only after the full start sequence, so a failed start is retried on the
      // next passing cycle.
      this.svcsdown = false;
    }

    /// <summary>
    /// Reads mail settings from the registry each call, so changes apply to the next notification.
    /// Any send failure is logged and swallowed, so a broken mail setup never stops the monitoring
    /// loop.
    /// </summary>
    private void SendEmail(string Subject, string MessageTemplate, string TestResults)
    {
      var emserver = RegUtility.GetSILRegValueDef("EmailServer");
      var emport = RegUtility.GetSILRegIntValue("EmailServerPort", 25);
      var emtimeout = RegUtility.GetSILRegIntValue("EmailServerConnectionTimeout", 30);
      var emauser = RegUtility.GetSILRegValueDef("EmailServerAccount");
      var empass = RegUtility.GetSILRegValueDef("EmailServerPwd");
      // An empty stored password is left empty and not passed to Decrypt.
      if (empass != string.Empty)
      {
        empass = EncryptUtility.Decrypt(empass, CGKI.GKIS(0L, 0L, 0L, 0L, 0L));
      }
      var emdest = RegUtility.GetSILRegValueDef("EmailAddrForCriticalErrors");
      // When no critical-error address is set, notifications go to the general error address.
      if (string.IsNullOrEmpty(emdest))
      {
        emdest = RegUtility.GetSILRegValueDef("EmailAddrForErrors");
      }
      var emfrom = RegUtility.GetSILRegValueDef("EmailAddrAutomation", "noreply@notify.example");

      // The template's placeholders are filled in order: {0} node ID, {1} host name, {2} addresses
      // joined by ", ", {3} the per-test status text.
      var body = string.Format(MessageTemplate,
                                SystemSettings.NodeID.ToString(),
                                this.myhostname,
                                string.Join(", ", this.myipaddresses),
                                TestResults);
      try
      {
        var msg = new MailMessage(emfrom, emdest, Subject, body);

        using (var client = new RfcSmtpClient(emserver, emport))
        {
          // The registry value is in seconds and Timeout takes milliseconds, so the default of 30
          // becomes 30000.
          client.Timeout = emtimeout * 1000;
          // Credentials are set only when an account name is configured, and the message is sent
          // without them otherwise.
          if (emauser != string.Empty)
          {
            client.Credentials = new NetworkCredential(emauser, empass);
          }

          client.Send(msg);

          LogUtility.Log(Core.LogLev.NOTICE, "Email notification with subject '{0}' sent to {1} via {2}:{3}", Subject, emdest, emserver, emport.ToString());
        }
      }
      catch (Exception ex)
      {
        LogUtility.Log(Core.LogLev.ERROR, "Error sending email notification with subject '{0}' to {1} via {2}:{3} : {4}", Subject, emdest, emserver, emport.ToString(), ex.Message);
      }
    }

    #region Component Designer generated code

    /// <summary> 
    /// Clean up any resources being used.
    /// </summary>
    protected override void Dispose(bool disposing)
    {
      if (disposing)
      {
        if (components != null)
        {
          components.Dispose();
        }
      }
      base.Dispose(disposing);
    }

    /// <summary> 
    /// Required designer variable.
    /// </summary>
    private System.ComponentModel.IContainer components = null;

    /// <summary> 
    /// Required method for Designer support - do not modify 
    /// the contents of this method with the code editor.
    /// </summary>
    private void InitializeComponent()
    {
      this.components = new System.ComponentModel.Container();
      // 
      // MIDMZHASvc
      // 
      this.ServiceName = MIDMZHASvc.SERVICENAME_SHORT;
    }

    #endregion

    /// <summary>
    /// Holds the test objects and sums up their results. Call RunTests before reading
    /// AllTestsSuccessful, ResultsChanged or any per-test result, since those reflect the last run.
    /// </summary>
    public class TestStatus
    {
      // The actual test classes must inherit from the base class, and the test names must be unique (reasonable requirements, either way).
      // Then to use:
      //   1. 
      //   var testStatus = new TestStatus();
      //   2. call RunTests() to run all of the defined tests
      //   3. retrieve the overall status with AllTestsSuccessful (until RunTests is called again)
      //   or for the status of a single test:
      //   GetTestResult(name) == Pass/Fail
      //   GetTestLastError(name) returns a string with the current error (if any) or string.Empty

      private readonly List<TestBase> _testObjects;
      public DateTime LastRunStamp { get; private set; } = DateTime.MinValue;
      public bool AllTestsSuccessful { get; private set; }
      public bool ResultsChanged { get; private set; }

      public TestStatus()
      {
        // Generate all classes derived from the base
        var testsNested = new List<Type>(GetType().GetNestedTypes());
        // Any nested type of TestStatus that derives from TestBase is created here through its
        // parameterless constructor, so a new test class needs nothing beyond that to be included.
        _testObjects = testsNested.Where(t => t.IsSubclassOf(typeof(TestBase)))
                                  .Select(t => (TestBase)Activator.CreateInstance(t))
                                  .ToList();
      }

      public void RunTests()
      {
        LastRunStamp = DateTime.Now;
        // Both summary flags are reset before the run, so they describe only this run. With no
        // tests, AllTestsSuccessful stays true.
        ResultsChanged = false;
        AllTestsSuccessful = true;
        // Every test runs even after an earlier one fails, so each result and LastError is current
        // for the status email.
        _testObjects.ForEach(t =>
                               {
                                 t.Run();
                                 if (t.Result == TestResult.Fail)
                                   AllTestsSuccessful = false;
                                 if (t.ResultChanged)
                                   ResultsChanged = true;
                               });
      }

      public IEnumerable<string> GetTestNames()
      {
        // Names are read lazily from the test list when the caller enumerates them.
        return this._testObjects.Select(t => t.Name);
      }

      public TestResult GetTestResult(string testName)
      {
        return GetTestObject(testName).Result;
      }

      public bool GetTestResultChanged(string testName)
      {
        return GetTestObject(testName).ResultChanged;
      }

      public string GetTestLastError(string testName)
      {
        return GetTestObject(testName).LastError;
      }

      private TestBase GetTestObject(string testName)
      {
        // Looks a test up by Name and throws for an unknown name; names must be unique, since Find
        // returns the first match.
        var test = _testObjects.Find(t => t.Name == testName);
        if (test == null)
          throw new ApplicationException($@"Test name '{testName}' not found");
        return test;
      }

      public enum TestResult
      {
        Pass,
        Fail
      };

      public abstract class TestBase
      {
        /// <summary>
        /// Starting at Fail means a first run that fails reports no change, while a first run that
        /// passes reports ResultChanged as true.
        /// </summary>
        public TestResult Result { get; protected set; } = TestResult.Fail;
        public bool ResultChanged { get; protected set; }
        public string LastError { get; protected set; } = string.Empty;

        public abstract string Name { get; }

        public abstract void Run();
      }

      public class DatabaseConnectivityTest : TestBase
      {
        public override string Name => "Database Connectivity Test";

        public override void Run()
        {
          // Starts at Fail, so any exception before the assignment to Pass leaves the test failed.
          TestResult _result = TestResult.Fail;
          LastError = string.Empty; //reset

          try
          {
            bool pooledOk;
            bool nonPooledOk;
            using (var dbc = new DbConn(SystemSettings.DatabaseSettings()))
            {
              // The pooled connection is tried first, then the non-pooled one, and each is
              // disconnected before the next step.
              pooledOk = dbc.Connect();
              dbc.Disconnect();
              nonPooledOk = dbc.ConnectNonPool();
              dbc.Disconnect();
            }

            if (pooledOk && nonPooledOk)
            {
              LogUtility.Log(LogLev.INFO, $@"{Name}: Pooled and non-pooled connection tests succeeded");
              _result = TestResult.Pass;
            }
            else if (pooledOk || nonPooledOk)
            {
              if (pooledOk)
              {
                LogUtility.Log(LogLev.WARN, $@"{Name}: Pooled connection test succeeded, but non-pooled connection test failed");
              }
              else
              {
                LogUtility.Log(LogLev.WARN, $@"{Name}: Non-pooled connection test succeeded, but pooled connection test failed");
              }
              _result = TestResult.Pass;
            }
            else
            {
              // Thrown so that the catch block records LastError and logs it the same way as any
              // other failure.
              throw new ApplicationException("Pooled and non-pooled connection tests failed");
            }
          }
          catch (Exception ex)
          {
            LastError = "Database connection test failed: " + ex.Message;
            LogUtility.Log(LogLev.ERROR, $@"{Name}: {LastError}");
          }
          finally
          {
            // Compares against the previous run's Result before overwriting it. For example, Pass
            // last cycle and Fail now sets ResultChanged to true, and Fail then Fail sets it to
            // false.
            ResultChanged = _result != Result;
            Result = _result;
          }
        }
      }

      public class FileStoreConnectivityTest : TestBase
      {
        public override string Name => "File Store Connectivity Test";

        public override void Run()
        {
          TestResult _result = TestResult.Fail;
          LastError = string.Empty; //reset

          // Checked once, so the same choice decides both the mount and the unmount in the finally
          // block.
          var isLocal = FileUtility.IsLocal(SystemSettings.FilesBaseDir);

          try
          {
            if (!isLocal)
            {
              MountUtility.MountShare(SystemSettings.FilesBaseDir, SystemSettings.FilesBaseDirUsername, SystemSettings.FilesBaseDirPassword);
            }
            // The node ID is part of the file name, for example MIDMZHATest2.tmp on node 2, so
            // nodes sharing the store use different files.
            string path = System.IO.Path.Combine(SystemSettings.FilesBaseDir, $@"MIDMZHATest{SystemSettings.NodeID}.tmp");
            // Creating, closing and deleting the file checks both write and delete access on the
            // store.
            System.IO.File.CreateText(path).Close();
            System.IO.File.Delete(path);

            LogUtility.Log(LogLev.INFO, $@"{Name}: Filesystem connection test succeeded");
            _result = TestResult.Pass;
          }
          catch (ErrorUtility.WinAPIException ex)
          {
            // Windows API failures, such as a failed mount, also record the system error code and
            // its description.
            LastError = $@"Filesystem connection test failed: {ex.Message}: {ex.SystemErrorCode} - {ex.SystemErrorDescription}";
            LogUtility.Log(LogLev.ERROR, $@"{Name}: {LastError}");
          }
          catch (Exception ex)
          {
            LastError = "Filesystem connection test failed: " + ex.Message;
            LogUtility.Log(LogLev.ERROR, $@"{Name}: {LastError}");
          }
          finally
          {
            // Unmount errors are logged at DEBUG and do not change the result, which rests only on
            // the file check.
            if (!isLocal)
            {
              try
              {
                MountUtility.UnmountShare(SystemSettings.FilesBaseDir);
              }
              catch (ErrorUtility.WinAPIException ex)
              {
                LogUtility.Log(LogLev.DEBUG, $@"{Name}: Ignoring error unmounting remote filesystem: {ex.Message}: {ex.SystemErrorCode} - {ex.SystemErrorDescription}");
              }
              catch (Exception ex)
              {
                LogUtility.Log(LogLev.DEBUG, $@"{Name}: Ignoring error unmounting remote filesystem: {ex.Message}");
              }
            }

            ResultChanged = _result != Result;
            Result = _result;
          }
        }
      }
    }
  }
}
