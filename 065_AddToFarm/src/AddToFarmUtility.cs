using System;
using System.IO;
using System.Reflection;
using System.Diagnostics;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Core.Win32;

namespace AddToFarm
{
	#region class AddToFarmUtility

	/// <summary>
	/// Provides utility functions for converting a DMZ Pro 7.1+ system to operate as a farm node
	/// </summary>
	class AddToFarmUtility
	{
		#region Private data members

		/// <summary>
		/// Stores the configurtion instance.
		/// </summary>
		private AddToFarmConfig m_config;
		/// <summary>
		/// Stores the current step
		/// </summary>
		private ConvertStep m_step;
		/// <summary>
		/// Stores the processing status text.
		/// </summary>
		private string m_status;
		/// <summary>
		/// Stores whether the conversion is complete
		/// </summary>
		bool m_done;

		#endregion

		#region Constructor

		/// <summary>
		/// Initializes an instance of the <see cref="AddToFarmUtility"/> class.
		/// </summary>
		public AddToFarmUtility(AddToFarmConfig Config)
		{
			m_config = Config;
		}

		#endregion

		#region Public properties

		/// <summary>
		/// Gets the associated <see cref="AddToFarmConfig"/> instance
		/// </summary>
		public AddToFarmConfig Config { get { return m_config; } }

		/// <summary>
		/// Gets the current convert step
		/// </summary>
		public ConvertStep CurrentStep { get { return m_step; } }

		/// <summary>
		/// Gets the processing status text.
		/// </summary>
		public string Status { get { return m_status; } }

		/// <summary>
		/// Gets whether the conversion is complete
		/// </summary>
		public bool ConversionComplete { get { return m_done; } }

		#endregion

		#region Public methods

		/// <summary>
		/// Performs the conversion
		/// </summary>
		public void DoConversion()
		{
			try
			{
				ProgressChangeEventArgs e = null;
				ProgressChangeEventArgs actionprogress;
				// One tick per top-level stage that follows, so the overall bar reaches Max
				// exactly when the last stage ends. Example: with both options on the total is 8;
				// with both off it is 6. Adding or removing a stage means changing this sum and
				// its IncrementConversionProgress call together.
				int convsteps = /* mount */ 1 + /* stop services */ 1 + /* set registry */ 1 + /* init node */ 1 +
					(m_config.CopyFilesToShare ? /* copy files */ 1 : 0) +
					(m_config.SaveINI ? /* save ini */ 1 : 0) +
					/* start */ 1 + /* unmount */ 1;
				e = new ProgressChangeEventArgs(convsteps);

				// Advance Start
				OnStepChange(ConvertStep.Start);

				// Mount UNC files path
				OnStatusChange("Mounting files share");
				actionprogress = new ProgressChangeEventArgs(1);
				MountUtility.MountShare(m_config.FSUNC, m_config.FSUser, m_config.FSPassword);
				IncrementActionProgress(actionprogress);
				IncrementConversionProgress(e);

				// Advance StopSvcs
				OnStepChange(ConvertStep.StopSvcs);

				// Stop services
				OnStatusChange("Stopping ValvoVex Transfer services");
				actionprogress = new ProgressChangeEventArgs(1);
				DMZManagementUtility.StopDMZ(false);
				IncrementActionProgress(actionprogress);
				IncrementConversionProgress(e);

				// Copy files
				if (m_config.CopyFilesToShare)
				{
					// Advance CopyFiles
					OnStepChange(ConvertStep.CopyFiles);

					try
					{
						OnStatusChange("Counting files to copy");
						actionprogress = new ProgressChangeEventArgs(1);
						int nfiles = 0;
						// Counting first gives the copy bar an exact Max. A file that cannot be
						// copied gets no tick, so this bar can stop short of Max.
						CountFolderContents(new DirectoryInfo(SystemSettings.FilesBaseDir), ref nfiles);
						IncrementActionProgress(actionprogress);
						OnStatusChange(string.Format("Copying files to share ({0} files)", nfiles));
						actionprogress = new ProgressChangeEventArgs(nfiles);
						CopyFolderContents(
							new DirectoryInfo(SystemSettings.FilesBaseDir), 
							new DirectoryInfo(m_config.FSUNC),
							delegate() { IncrementActionProgress(actionprogress); }
							);
					}
					catch (Exception ex)
					{
						string errmsg = string.Format("Error copying files to share: {0}", ex.Message);
						OnStatusChange(errmsg);
						// Rethrown as ApplicationException, so the outer catch adds a second
						// "Error during conversion" prefix to this message.
						throw new ApplicationException(errmsg);
					}

					IncrementConversionProgress(e);
				}

				// Advance SetRegistry
				OnStepChange(ConvertStep.SetRegistry);

				// Check for, and optionally install, the Microsoft OLE DB Driver for SQL Server
				actionprogress = new ProgressChangeEventArgs(3);
				OnStatusChange("Checking for Microsoft OLE DB Driver for SQL Server");
				// The driver is detected only by this DLL being in the system directory; its
				// version is not checked.
				if (!File.Exists(Path.Combine(Environment.SystemDirectory, "msoledbsql.dll")))
				{
					IncrementActionProgress(actionprogress);

					OnStatusChange("Installing Microsoft OLE DB Driver for SQL Server");
					// The installer package is looked for next to the running executable, and the
					// 64-bit or 32-bit package is picked to match Windows.
					FileInfo fiMSOldbsqlInstall = new FileInfo(Path.Combine(
						Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location),
						VersionUtility.Is64BitWindows() ? "msoledbsql_x64.msi" : "msoledbsql.msi"));

					if (fiMSOldbsqlInstall.Exists)
					{
						System.Diagnostics.Process process = new System.Diagnostics.Process();
						process.StartInfo.FileName = fiMSOldbsqlInstall.FullName;
						// Passive mode shows progress but asks for nothing, and the license
						// property lets the install run unattended. WaitForExit blocks so the
						// registry write below never starts before the driver is installed. The
						// exit code is not read, so a failed install still counts as done.
						process.StartInfo.Arguments = "/passive " + /* accept license */ "IACCEPTMSOLEDBSQLLICENSETERMS=YES";
						process.Start();
						process.WaitForExit();
						IncrementActionProgress(actionprogress);

						LogUtility.Log(LogLev.Detailed, "Microsoft OLE DB Driver for SQL Server install ({0}) complete", fiMSOldbsqlInstall.Name);
					}
					else
					{
						string errmsg = "ERROR: Unable to locate Microsoft OLE DB Driver for SQL Server installation package: " + fiMSOldbsqlInstall.FullName;
						OnStatusChange(errmsg);
						throw new ApplicationException(errmsg);
					}
				}
				else
				{
					LogUtility.Log(LogLev.Detailed, "Microsoft OLE DB Driver for SQL Server found");
					IncrementActionProgress(actionprogress);
					IncrementActionProgress(actionprogress);
				}

				OnStatusChange("Setting registry values");
				// Registry settings are written before AllocateNode below, and AllocateNode runs
				// with these settings in place.
				m_config.WriteSettingsToRegistry();
				IncrementActionProgress(actionprogress);
				IncrementConversionProgress(e);

				// Advance InitNode
				OnStepChange(ConvertStep.InitNode);

				// Initialize node
				OnStatusChange("Initializing node");
				actionprogress = new ProgressChangeEventArgs(2);
				// Only a positive node number counts as allocated. On zero or less, log
				// redirection and settings sync are skipped without error and conversion goes on.
				int node = DMZAliveAndSync.AllocateNode();
				if (node > 0)
				{
					// Redirect log files to UNC shared area
					bool bPathOK = true;
					string sUNCLogsPath = m_config.FSUNC + "\\Logs";
					if (!Directory.Exists(sUNCLogsPath))
					{
						// A share folder that cannot be created is not fatal: logs stay local and
						// the step continues.
						try { Directory.CreateDirectory(sUNCLogsPath); }
						catch (Exception ex)
						{
							bPathOK = false;
							LogUtility.Log(LogLev.Minimal, "Failed to create log folder '{0}'. Logs will continue to be saved locally: Error: {1}", sUNCLogsPath, ex.Message);
						}
					}
					if (bPathOK)
					{
						// Pads the node number to two digits for per-node log names. Example: node
						// 3 gives DMZ_FTP_03.log; node 12 gives DMZ_FTP_12.log.
						string nodestr = node.ToString().PadLeft(2, '0');
						RegUtility.SetSILRegValue("LogsBaseDir", sUNCLogsPath);
						RegUtility.SetSILRegValue("siLockFTPServer", "MsgLogFilename", sUNCLogsPath + "\\DMZ_FTP_" + nodestr + ".log");
						RegUtility.SetSILRegValue("SNIComLog", "LogFile", sUNCLogsPath + "\\DMZ_WEB_" + nodestr + ".log");
						RegUtility.SetSILRegValue("SSHServer", "MsgLogFilename", sUNCLogsPath + "\\DMZ_SSH_" + nodestr + ".log");
					}

					// The first node seeds the audit tables with its own settings; a node joining
					// an existing farm reads the farm's settings instead.
					if (m_config.NewWebFarm)
					{
						OnStatusChange("Storing current settings to audit tables");
						DMZAliveAndSync.StoreMySettings();
					}
					else
					{
						OnStatusChange("Reading current settings from audit tables");
						DMZAliveAndSync.Refresh(null);
					}
				}
				IncrementActionProgress(actionprogress);

				// Start high availability service
				OnStatusChange("Activating high availability service");
				// Setting the start mode to Automatic is all that happens here. The service
				// actually starts with the others in the StartSvcs step.
				if (!DMZManagementUtility.ChangeServiceStartMode(DMZServices.DMZHAService, ServiceUtility.ServiceStartMode.Automatic))
				{
					string errmsg = "Error activating high availability service, probably due to lack of permissions";
					OnStatusChange(errmsg);
					throw new ApplicationException(errmsg);
				}
				IncrementActionProgress(actionprogress);

				IncrementConversionProgress(e);

				// Save INI file preferences
				if (m_config.SaveINI)
				{
					OnStepChange(ConvertStep.SaveINIFile);

					OnStatusChange("Saving settings to INI file");
					actionprogress = new ProgressChangeEventArgs(1);
					m_config.WriteSettingsToINIFile();
					IncrementActionProgress(actionprogress);
					IncrementConversionProgress(e);
				}

				// Advance StartSvcs
				OnStepChange(ConvertStep.StartSvcs);

				// Start services
				OnStatusChange("Starting ValvoVex Transfer services");
				actionprogress = new ProgressChangeEventArgs(1);
				DMZManagementUtility.StartDMZ(false);
				IncrementActionProgress(actionprogress);
				IncrementConversionProgress(e);

				// Advance Complete
				OnStepChange(ConvertStep.Complete);

				// Unmount UNC files path
				OnStatusChange("Unmounting share");
				actionprogress = new ProgressChangeEventArgs(1);
				// By now the services are running and settings are saved, so a failed unmount is
				// only logged and conversion still completes.
				try { MountUtility.UnmountShare(m_config.FSUNC); }
				catch (ErrorUtility.WinAPIException ex)
				{
					LogUtility.Log(LogLev.Normal, "Ignore error unmounting share: {0}: {1} - {2}",
						ex.Message, ex.SystemErrorCode.ToString(), ex.SystemErrorDescription);
				}
				catch (Exception ex)
				{
					LogUtility.Log(LogLev.Normal, "Ignoring error unmounting share: {0}", ex.Message);
				}
				IncrementActionProgress(actionprogress);
				IncrementConversionProgress(e);

				// Set only when every stage has run. Any exception above leaves ConversionComplete
				// false.
				m_done = true;
				OnStatusChange("Complete");
				return;
			}
			catch (Exception ex)
			{
				// Every failure, including ones already reported, comes out as a single
				// ApplicationException with this prefix. Services stopped earlier are not
				// restarted here.
				string errmsg = string.Format("Error during conversion: {0}", ex.Message);
				OnStatusChange(errmsg);
				throw new ApplicationException(errmsg);
			}		
		}

		#endregion

		#region StepChangeEvent event & OnStepChange method

		/// <summary>
		/// Defines the convert steps
		/// </summary>
		public enum ConvertStep
		{
			Start,
			StopSvcs,
			CopyFiles,
			SetRegistry,
			InitNode,
			SaveINIFile,
			StartSvcs,
			Complete
		}
		
		/// <summary>
		/// The method that handles the StepChange event
		/// </summary>
		public delegate void StepChangeEventHandler(object sender, StepChangeEventArgs e);

		/// <summary>
		/// Event arguments for the <see cref="StepChangeEvent"/> event
		/// </summary>
		public class StepChangeEventArgs : EventArgs
		{
			/// <summary>
			/// Stores the current convert step
			/// </summary>
			public readonly ConvertStep Step;
			
			public StepChangeEventArgs(ConvertStep Step)
			{
				this.Step = Step;
			}
		}

		/// <summary>
		/// Gets called if the convert step changes
		/// </summary>
		public event StepChangeEventHandler StepChangeEvent;

		/// <summary>
		/// Called to notify of a change to the convert step
		/// </summary>
		private void OnStepChange(ConvertStep Step)
		{
			// CurrentStep is updated before the handlers run, so handlers that read it see the new
			// step.
			m_step = Step;
			if(StepChangeEvent != null)
			{
				StepChangeEventArgs e = new StepChangeEventArgs(Step);
				StepChangeEvent(this, e);
			}
		}

		#endregion

		#region ProgressChangeEvent event & OnProgressChange method

		/// <summary>
		/// The method that handles the ProgressChange event
		/// </summary>
		public delegate void ProgressChangeEventHandler(object sender, ProgressChangeEventArgs e);

		/// <summary>
		/// Event arguments for the <see cref="ProgressChangeEvent"/> event
		/// </summary>
		public class ProgressChangeEventArgs : EventArgs
		{
			/// <summary>
			/// Stores the progress maximum value
			/// </summary>
			public readonly int Max;
			/// <summary>
			/// Stores the progress current value
			/// </summary>
			public int Progress;
			
			/// <summary>
			/// Progress starts at zero and is raised only by the Increment methods.
			/// </summary>
			public ProgressChangeEventArgs(int Max)
			{
				this.Max = Max;
				this.Progress = 0;
			}	
		}

		/// <summary>
		/// Increments the conversion progress value and calls OnConversionProgressChange()
		/// </summary>
		private void IncrementConversionProgress(ProgressChangeEventArgs e)
		{
			// The same args object is passed to handlers each time and changed in place, so a
			// handler that keeps it will see later values.
			e.Progress++;
			OnConversionProgressChange(e);
		}

		/// <summary>
		/// Increments the action progress value and calls OnActionProgressChange()
		/// </summary>
		private void IncrementActionProgress(ProgressChangeEventArgs e)
		{
			e.Progress++;
			OnActionProgressChange(e);
		}

		/// <summary>
		/// Gets called if the conversion progress changes
		/// </summary>
		public event ProgressChangeEventHandler ConversionProgressChangeEvent;
		/// <summary>
		/// Gets called if the conversion action progress changes
		/// </summary>
		public event ProgressChangeEventHandler ActionProgressChangeEvent;

		/// <summary>
		/// Called to notify of a change to the conversion progress
		/// </summary>
		private void OnConversionProgressChange(ProgressChangeEventArgs e)
		{
			if(ConversionProgressChangeEvent != null)
				ConversionProgressChangeEvent(this, e);
		}
		
		/// <summary>
		/// Called to notify of a change to the action progress
		/// </summary>
		private void OnActionProgressChange(ProgressChangeEventArgs e)
		{
			if(ActionProgressChangeEvent != null)
				ActionProgressChangeEvent(this, e);
		}

		#endregion

		#region StatusChangeEvent event & OnStatusChange method

		/// <summary>
		/// The method that handles the StatusChange event
		/// </summary>
		public delegate void StatusChangeEventHandler(object sender, StatusChangeEventArgs e);

		/// <summary>
		/// Event arguments for the <see cref="StatusChangeEvent"/> event
		/// </summary>
		public class StatusChangeEventArgs : EventArgs
		{
			/// <summary>
			/// Stores the status text
			/// </summary>
			public readonly string Status = "";
			
			public StatusChangeEventArgs(string Status)
			{
				this.Status = Status;
			}	
		}

		/// <summary>
		/// Gets called if the conversion status changes
		/// </summary>
		public event StatusChangeEventHandler StatusChangeEvent;
		
		/// <summary>
		/// Called to notify of a change to the conversion status
		/// </summary>
		private void OnStatusChange(string Status)
		{
			// Every status, including errors, is also written to the log at Detailed level.
			LogUtility.Log(LogLev.Detailed, Status);
			m_status = Status;
			if(StatusChangeEvent != null)
			{
				StatusChangeEventArgs e = new StatusChangeEventArgs(Status);
				StatusChangeEvent(this, e);
			}
		}
		
		#endregion

		#region File copying methods

		/// <summary>
		/// Counts the files to be copied
		/// </summary>
		/// <param name="dir">Source path</param>
		/// <param name="filecount">Source count</param>
		private void CountFolderContents(DirectoryInfo dir, ref int filecount)
		{
			// Counts files at every depth but no directories, matching what CopyFolderContents
			// reports.
			filecount += dir.GetFiles().Length;
			foreach (DirectoryInfo subdir in dir.GetDirectories())
			{
				CountFolderContents(subdir, ref filecount);
			}
		}
		
		/// <summary>
		/// Copies the folder contents to a destination folder, including sub-folders
		/// </summary>
		private void CopyFolderContents(DirectoryInfo src, DirectoryInfo dest, CopyFileCallback OnFileCopy)
		{
			// Process files
			foreach (FileInfo fi in src.GetFiles())
			{
				bool existed = File.Exists(Path.Combine(dest.FullName, fi.Name));
				try
				{
					// CopyTo without overwrite throws IOException when the target exists, so files
					// already on the share are kept and skipped. Other exceptions, and an I/O error
					// on a file not there before, pass up and abort the copy step.
					fi.CopyTo(Path.Combine(dest.FullName, fi.Name));
					if (OnFileCopy != null) OnFileCopy();
				}
				catch (IOException)
				{
					if (!existed) throw;
					LogUtility.Log(LogLev.Normal, "Will not overwrite file {0}", Path.Combine(dest.FullName, fi.Name));
				}
			}

			// Process sub folders
			foreach (DirectoryInfo di in src.GetDirectories())
			{
				DirectoryInfo diNew;
				// Existing subfolders on the share are reused, so files can merge into a folder
				// tree that is already there.
				if (!Directory.Exists(Path.Combine(dest.FullName, di.Name)))
					diNew = dest.CreateSubdirectory(di.Name);
				else
					diNew = new DirectoryInfo(Path.Combine(dest.FullName, di.Name));

				// Do recursion
				CopyFolderContents(di, diNew, OnFileCopy);
			}
		}

		private delegate void CopyFileCallback();
		
		#endregion
	}

	#endregion
}
