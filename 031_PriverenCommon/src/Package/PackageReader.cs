/*
 * Turns a package file back into files and folders under a destination directory. When a password
 * was given, the whole package is first decrypted with TripleDES into a temporary file. That file
 * is then opened as a zip archive, expanded entry by entry, and deleted. Progress is counted in
 * bytes and exposed through WorkDonePercent and ExpandStatus, so another thread can poll them
 * while StartExpandOnNewThread runs the work in the background. Every entry name passes through
 * GetEntryPath before anything is written.
 */
using System;
using Priveren.Common.Util;
using System.Threading;
using System.IO;
using System.Security.Cryptography;
using ICSharpCode.SharpZipLib.Zip;

namespace Priveren.Common.Package
{
    /// <summary>
    /// Class Encapsulates package decryption and unzipping.
    /// </summary>
    public class PackageReader
    {
        private FileInfo m_Package;
        private string m_Password;
        private PackageProgress m_Status;
        private long m_EstimatedWork=1; // prevent div by zero
        private long m_CompletedWork;
        private string m_DestPath;

        public PackageProgress ExpandStatus
        {
            get { return m_Status; }
        }

        public double WorkDonePercent
        {
            // This is a ratio, not scaled by 100: 750 bytes done of an estimate of 1500 gives 0.5.
            get { return ((double)m_CompletedWork / m_EstimatedWork); }
        }

        public PackageReader(string package) : this(package,null)
        {
        }

        public PackageReader(string package, string password)
        {
            m_Package = new FileInfo(package);
            // Test create encryptor.
            if (password != null && password.Length > 0)
            {
                // The encryptor is built only so that any exception PackageCrypto raises for this
                // password surfaces from the constructor, and it is then discarded. An empty
                // password leaves m_Password null, so the package is treated as unencrypted.
                ICryptoTransform crypto = PackageCrypto.GetEncryptor(EncryptionOption.TripleDES,password);
                m_Password = password;
            }
        }

        public void StartExpandOnNewThread(string destpath)
        {
            // The destination is stored so that the parameterless ExpandPackage, which the thread
            // runs, can pick it up. That overload relies on this field being set first.
            m_DestPath = destpath;
            Thread th = new Thread(new ThreadStart(ExpandPackageOnThread));
            th.Start();
        }

        // Thread entry: failures are reported through ExpandStatus.
        private void ExpandPackageOnThread()
        {
            try
            {
                ExpandPackage();
            }
            catch (Exception)
            {
                m_Status = PackageProgress.Failed;
            }
        }

        // Assume std destpath.
        public void ExpandPackage()
        {
            ExpandPackage(m_DestPath);
        }
        
        // Expand all the files and directories, removing the package
        // if the files and directories were encrypted.
        public void ExpandPackage(string destpath)
        {
            m_Status = PackageProgress.Ready;
            byte[] buffer = new byte[4096];

            int readlen = 0;
            m_EstimatedWork = m_Package.Length;
            m_CompletedWork = 0;
            bool encrypted = (m_Password != null);
            
            // The estimate scales the package size. A 1000-byte package gives 2500 when encrypted
            // (decrypt pass plus extraction) and 1500 otherwise. The bytes counted are decrypted
            // and uncompressed sizes, so the ratio is only approximate.
            m_EstimatedWork = (long)Math.Round(encrypted ? (m_EstimatedWork*2.5) : (m_EstimatedWork*1.5));

            m_Status = PackageProgress.Working;
            try
            {
                // Decrypt the file before opening as zip, if needed.
                if (encrypted)
                {
                    FileInfo newpkgzip = new FileInfo(System.IO.Path.GetTempFileName());
                    ICryptoTransform crypto = PackageCrypto.GetDecryptor(EncryptionOption.TripleDES,m_Password);
                    using (CryptoStream cs = new CryptoStream(m_Package.OpenRead(),crypto,CryptoStreamMode.Read))
                    {
                        using (FileStream fs = newpkgzip.OpenWrite())
                        {
                            do
                            {
                                // The loop body runs once more after the final zero-length read.
                                // Writing zero bytes has no effect, and the loop then ends.
                                readlen = cs.Read(buffer,0,buffer.Length);
                                fs.Write(buffer,0,readlen);
                                m_CompletedWork += readlen;
                            } while (readlen > 0);
                            fs.Flush();
                        }
                    }
                    // From here on m_Package names the decrypted temporary zip, so the extraction
                    // below opens the same field whether or not decryption happened.
                    m_Package = newpkgzip;
                }

                using (ZipFile zf = new ZipFile(m_Package.OpenRead()))
                {
                    for (int i = 0; i < zf.Count; i++)
                    {
                        ZipEntry ze = zf[i];
                        if (ze.IsDirectory)
                            Directory.CreateDirectory(new DirectoryInfo(GetEntryPath(destpath,ze.Name)).FullName);
                        else
                        {
                            FileInfo newfile = new FileInfo(GetEntryPath(destpath,ze.Name));
                            // Make folders in case out of order.
                            Directory.CreateDirectory(newfile.DirectoryName);
                            // Expand individual files.
                            using (Stream input = zf.GetInputStream(ze))
                            using (FileStream output = newfile.Create())
                            {
                                do
                                {
                                    readlen = input.Read(buffer,0,buffer.Length);
                                    output.Write(buffer,0,readlen);
                                    m_CompletedWork += readlen;
                                } while (readlen > 0);
                            }
                        }
                    }
                }

                // Delete temp package.
                if (encrypted) 
                {
                    m_Package.Delete();
                    // After an encrypted expansion m_Package is null, so each reader expands such
                    // a package only once.
                    m_Package = null;
                }

                m_Status = PackageProgress.Done;
            } 
            catch (Exception ex)
            {
                m_Status = PackageProgress.Failed;
                // Every failure, including entries rejected by GetEntryPath, is rethrown as
                // SimpleException carrying only the original message. Files already extracted are
                // left in place.
                throw new SimpleException("Unable to expand package, file password or structure error: {0}",ex.Message);
            }           
        }

        // Resolve an entry name below destpath; entries that resolve elsewhere are rejected.
        private static string GetEntryPath(string destpath, string entryName)
        {
            // An empty destpath means the current directory, and trailing separators are trimmed
            // so the prefix test below is exact. With root C:\out, the entry "..\x.txt" resolves
            // to C:\x.txt and is rejected. The entry "sub/" resolves to C:\out\sub\ and passes.
            // Requiring root plus a separator keeps C:\outside from matching C:\out.
            string root = System.IO.Path.GetFullPath(destpath.Length == 0 ? "." : destpath)
                .TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar);
            string full = System.IO.Path.GetFullPath(System.IO.Path.Combine(root, entryName));
            string trimmed = full.TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar);
            if (!String.Equals(trimmed, root, StringComparison.OrdinalIgnoreCase)
                && !full.StartsWith(root + System.IO.Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase))
                throw new SimpleException("Package entry {0} lies outside the destination folder.", entryName);
            return full;
        }
    }
}
