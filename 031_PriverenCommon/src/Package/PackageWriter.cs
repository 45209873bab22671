/*
 * Builds a package from a set of named files. Each entry's file is compressed into a zip at the
 * highest level. When a password was given, the finished zip is encrypted with TripleDES into a
 * separate file and the plain zip is deleted. MakePackage runs the whole sequence and can be
 * started on a background thread, while MakeStatus, WorkDonePercent and FinalPackage report
 * progress and the result. The entries are enumerated twice, once to size the work and once to
 * write it, so the sequence must yield the same items both times.
 */
using System;
using System.Collections.Generic;
using System.IO;
using ICSharpCode.SharpZipLib.Zip;
using System.Security.Cryptography;
using Priveren.Common.Util;

namespace Priveren.Common.Package
{
    /// <summary>
    /// These two classes pass only TripleDES to PackageCrypto.
    /// </summary>
    public enum EncryptionOption
    {
        None,
        TripleDES
    }
    /// <summary>
    /// Status moves from Ready to Working and ends at Done or Failed.
    /// </summary>
    public enum PackageProgress
    {
        Ready,
        Working,
        Done,
        Failed
    }
    public class PackageWriter
    {
        private FileInfo m_ZipPackage = null;
        private FileInfo m_CryptoPackage = null;
        private IEnumerable<PackageEntry> m_Entries = null;
        private string m_Password;
        private PackageProgress m_Status = PackageProgress.Ready;
        private long m_CompletedWork = 0;
        private long m_EstimatedWork = 1;
        public PackageProgress MakeStatus { get { return m_Status; } }
        public double WorkDonePercent { get { return m_CompletedWork / (double)m_EstimatedWork; } }
        /// <summary>
        /// FinalPackage is null until the status is Done. It prefers the encrypted file because the
        /// plain zip is deleted and its field cleared after encryption.
        /// </summary>
        public FileInfo FinalPackage { get { return m_Status == PackageProgress.Done ? (m_CryptoPackage != null ? m_CryptoPackage : m_ZipPackage) : null; } }

        public PackageWriter(string package, IEnumerable<PackageEntry> entries)
            : this(package, entries, null)
        { }
        public PackageWriter(string package, IEnumerable<PackageEntry> entries, string password)
        {
            if (package == null)
                throw new SimpleException("Missing package file name.");
            if (entries == null)
                throw new SimpleException("Missing package entries.");

            // For a base name "out", the zip is "out.zip" and the encrypted result is
            // "out.zip.3des".
            m_ZipPackage = new FileInfo(package + ".zip");
            m_Entries = entries;

            if (password != null && password.Length > 0)
            {
                // This call only lets any PackageCrypto failure for this password surface at
                // construction; its result is discarded.
                PackageCrypto.GetEncryptor(EncryptionOption.TripleDES, password);
                m_CryptoPackage = new FileInfo(package + ".zip.3des");
                m_Password = password;
            }
        }
        public void StartOnNewThread()
        {
            System.Threading.Thread thread = new System.Threading.Thread(new System.Threading.ThreadStart(MakePackageOnThread));
            thread.Start();
        }
        private void MakePackageOnThread()
        {
            try
            {
                MakePackage();
            }
            catch (Exception)
            {
                m_Status = PackageProgress.Failed;
            }
        }
        public void MakePackage()
        {
            m_Status = PackageProgress.Ready;
            byte[] buffer = new byte[4096];
            int numRead = 0;

            // Starting at 1 keeps WorkDonePercent defined for an empty entry list. Files of 100
            // and 300 bytes give 401, doubled to 802 with a password. The second pass counts zip
            // bytes, which differ from the raw total.
            m_EstimatedWork = 1;
            m_CompletedWork = 0;
            foreach (PackageEntry entry in m_Entries)
                m_EstimatedWork += entry.Data.Length;
            if (m_Password != null)
                m_EstimatedWork *= 2;

            m_Status = PackageProgress.Working;
            try
            {
                using (ZipOutputStream zipper = new ZipOutputStream(m_ZipPackage.Create()))
                {
                    // Level 9 is SharpZipLib's strongest compression.
                    zipper.SetLevel(9);
                    foreach (PackageEntry entry in m_Entries)
                    {
                        ZipEntry zipEntry = new ZipEntry(entry.Name);
                        zipEntry.DateTime = entry.Data.CreationTimeUtc;
                        zipper.PutNextEntry(zipEntry);
                        using (FileStream inStream = entry.Data.OpenRead())
                        {
                            do
                            {
                                numRead = inStream.Read(buffer, 0, buffer.Length);
                                zipper.Write(buffer, 0, numRead);
                                m_CompletedWork += numRead;
                            } while (numRead > 0);
                        }
                    }
                }

                if (m_Password != null)
                {
                    ICryptoTransform enc = PackageCrypto.GetEncryptor(EncryptionOption.TripleDES, m_Password);
                    using (CryptoStream cs = new CryptoStream(m_CryptoPackage.Create(), enc, CryptoStreamMode.Write))
                    {
                        using (FileStream inStream = m_ZipPackage.OpenRead())
                        {
                            do
                            {
                                numRead = inStream.Read(buffer, 0, buffer.Length);
                                cs.Write(buffer, 0, numRead);
                                m_CompletedWork += numRead;
                            } while (numRead > 0);
                        }
                        // Disposing the CryptoStream at the end of this using block is what writes
                        // the final padded block.
                        cs.Flush();
                    }
                    // Only the encrypted file is kept, and clearing m_ZipPackage makes
                    // FinalPackage return m_CryptoPackage.
                    m_ZipPackage.Delete();
                    m_ZipPackage = null;
                }

                m_Status = PackageProgress.Done;
            }
            catch (Exception ex)
            {
                m_Status = PackageProgress.Failed;
                // Partial output files are not removed, and the rethrown SimpleException carries
                // only the original message.
                throw new SimpleException("Unable to make package, error: {0}", ex.Message);
            }
        }
    }
}
