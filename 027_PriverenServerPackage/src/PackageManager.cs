using System;
using System.Collections.Generic;
using System.Xml;
using System.IO;
using System.Security.Cryptography;
using Priveren.Common.Package;
using Priveren.Common.Util;

namespace Priveren.ServerPackage
{
	/// <summary>
	/// Handle the package processes
	/// </summary>
	public class PackageManager : IDisposable
	{
		private FileInfo m_package;
		private string m_packpass;
		private string m_expandpath;
		private ServerSummary m_summ;

		/// <summary>
		/// Get the path to the expanded summary
		/// </summary>
		public string ExpandPath
		{
			get { return m_expandpath; }
		}

		/// <summary>
		/// Get the actual summary for use
		/// </summary>
		public ServerSummary Summary
		{
			get
			{
				if (m_summ == null)
					m_summ = new ServerSummary();

				return m_summ;
			}
		}

		/// <summary>
		/// Simple constructor
		/// </summary>
		/// <param name="package">File to use</param>
		public PackageManager(FileInfo package) : this(package, null)
		{
		}

		/// <summary>
		/// Constructor with argument for encrypted package
		/// </summary>
		/// <param name="package">Package file</param>
		/// <param name="password">The password for the package</param>
		public PackageManager(FileInfo package, string password)
		{
			m_package = package;
			m_packpass = password;
		}

		/// <summary>
		/// Load the package for use
		/// </summary>
		public void Load()
		{
			// Cleared first so a failed load leaves no summary from an earlier package, and
			// ValidateSettings then returns false.
			m_summ = null;

			// A fresh random folder under the temp path per load; Dispose deletes it recursively,
			// so it must not be shared.
			m_expandpath = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());

			while (Directory.Exists(m_expandpath))
				m_expandpath = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());

			PackageReader reader = new PackageReader(m_package.FullName, m_packpass);

			reader.ExpandPackage(m_expandpath);

			FileInfo info = new FileInfo(Path.Combine(m_expandpath, "ServerSummary.xml"));

			// The expanded package must hold the summary at its top level; any other files are
			// left in the folder for the validators through ExpandPath.
			if (!info.Exists)
				throw new SimpleException("ServerSummary.xml file is not in the package.");

			using (XmlTextReader xr = new XmlTextReader(info.OpenRead()))
			{
				// With no resolver the reader does not fetch external entities or DTDs named in
				// the package file.
				xr.XmlResolver = null;

				while (xr.Read())
				{
					if (xr.NodeType == XmlNodeType.Element)
					{
						// The first element met must be Server; ServerSummary.Load consumes up to
						// its end tag, so the loop only sees what follows.
						if (xr.Name != "Server")
							throw new SimpleException("Invalid root element {0}", xr.Name);

						m_summ = new ServerSummary();

						m_summ.Load(xr);
					}
				}
			}
		}

		/// <summary>
		/// Validate this package
		/// </summary>
		/// <param name="log">Logger</param>
		/// <param name="mode">Validation mode</param>
		/// <param name="sav">Call back for sysadmin</param>
		/// <param name="hv">Call back for host</param>
		/// <param name="uv">Call back for user</param>
		/// <param name="gv">Call back for group</param>
		/// <param name="tfv">Call back for top folder</param>
		/// <param name="sfv">Call back for subfolder</param>
		/// <param name="fv">Call back for file</param>
		public bool ValidateSettings(IMiniLogger log, ValidateMode mode,
			SysAdminValidatorCallbackType sav,
			HostValidatorCallbackType hv,
			UserValidatorCallbackType uv,
			GroupValidatorCallbackType gv,
			TopFolderValidatorCallbackType tfv,
			SubFolderValidatorCallbackType sfv,
			FileValidatorCallbackType fv)
		{
			// Load was not called or found no root element; the Summary property would hand out an
			// empty summary, but validation refuses it.
			if (m_summ == null)
			{
				log.Log("INFO: Missing server summary data!");
				return false;
			}

			ValidateContext vc = new ValidateContext();

			vc.Logger = log;
			vc.Mode = mode;

			vc.SysAdminValidator = sav;
			vc.HostValidator = hv;
			vc.UserValidator = uv;
			vc.GroupValidator = gv;
			vc.TopFolderValidator = tfv;
			vc.SubFolderValidator = sfv;
			vc.FileValidator = fv;

			vc.ExpandPath = m_expandpath;

			m_summ.ValidateSettings(vc);

			// Validators never abort the walk; they only set BlockRun, which is read once after
			// every node has been visited.
			return !vc.BlockRun;
		}

		/// <summary>
		/// Save this package to the specified file
		/// </summary>
		/// <param name="dest">Destination file</param>
		public void Save(FileInfo dest)
		{
			// Create truncates an existing file, so no trailing bytes from a longer file remain
			// after the new XML.
			using (XmlTextWriter xw = new XmlTextWriter(dest.Create(), null))
			{
				xw.Formatting = Formatting.Indented;

				xw.WriteStartDocument();

				m_summ.Save(xw);
				
				xw.WriteEndDocument();
			}
		}

		/// <summary>
		/// Create a unique file and save our settings
		/// </summary>
		public void Package()
		{
			// The summary is written to a throwaway file, packed under the fixed entry name that
			// Load looks for, then removed.
			string tmp = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());

			while (System.IO.File.Exists(tmp))
				tmp = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());

			FileInfo fi = new FileInfo(tmp);

			Save(fi);

			List<PackageEntry> entries = new List<PackageEntry>();

			entries.Add(new PackageEntry("ServerSummary.xml", fi));

			PackageWriter writer = new PackageWriter(m_package.FullName, entries, m_packpass);

			writer.MakePackage();

			// Not reached if MakePackage throws, and the temp file is then left behind.
			fi.Delete();
		}

		#region IDisposable Members

		public void Dispose()
		{
			// Safe before Load: Directory.Exists returns false for a null path.
			if (Directory.Exists(m_expandpath))
				Directory.Delete(m_expandpath, true);
		}

		#endregion
	}
}
