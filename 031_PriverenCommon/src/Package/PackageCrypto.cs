/*
 * Builds Triple DES encrypt and decrypt transforms for package files from a password, using the
 * EncryptionOption that GetDecryptOption reads from a file extension. Both Triple DES methods
 * derive the IV and key in the same way, so with the same password a GetDecryptor transform
 * reverses a GetEncryptor one. PackageEntry pairs a name with a file.
 */
using System;
using System.Text;
using ICSharpCode.SharpZipLib.Zip;
using System.IO;
using System.Security.Cryptography;
using Priveren.Common.Util;

namespace Priveren.Common.Package
{
    public class PackageCrypto
    {
        /// <summary>
        /// Only TripleDES is handled; None or any other option throws SimpleException, so callers
        /// must check for None first.
        /// </summary>
        public static ICryptoTransform GetEncryptor(EncryptionOption opt, string password)
        {
          if (opt == EncryptionOption.TripleDES)
              return Get3DESEncryptor(password);
          throw new SimpleException("Unknown encryption extension.");
        }

        // Defining the encryption/decryption components used
        // for package files.
        public static ICryptoTransform Get3DESEncryptor(string password)
        {
            string strIV = "<IV8BYT>"; // Secret IV data. (8 bytes)
            byte[] btIV = System.Text.Encoding.UTF8.GetBytes(strIV.ToCharArray());
            // password + secret key (24 bytes)
            string pwKey = (password + "<PACKAGE-KEY-PLACEHOLDER>").Substring(0,24);
            // The password gets a fixed suffix and is cut to 24 characters: a 10-character
            // password keeps all 10 plus 14 suffix characters, while a 30-character one loses its
            // last 6; a null password gives the suffix alone.
            byte[] key = System.Text.Encoding.UTF8.GetBytes(pwKey.ToCharArray());
            TripleDESCryptoServiceProvider des = new TripleDESCryptoServiceProvider();
            return des.CreateEncryptor(key, btIV);
        }

        public static EncryptionOption GetDecryptOption(string ext)
        {
            // Matching is case-sensitive on the ending only, so "a.3des" gives TripleDES but
            // "a.3DES" gives None.
            if (ext.EndsWith("3des"))
                return EncryptionOption.TripleDES;
            return EncryptionOption.None;
        }

        public static ICryptoTransform GetDecryptor(EncryptionOption opt, string password)
        {
          if (opt == EncryptionOption.TripleDES)
              return Get3DESDecryptor(password);
          throw new SimpleException("Unknown encryption extension.");
        }

        // Defining the encryption/decryption components used
        // for package files.
        public static ICryptoTransform Get3DESDecryptor(string password)
        {
            string strIV = "<IV8BYT>"; // Secret IV data. (8 bytes)
            byte[] btIV = System.Text.Encoding.UTF8.GetBytes(strIV.ToCharArray());
            // password + secret key (24 bytes)
            string pwKey = (password + "<PACKAGE-KEY-PLACEHOLDER>").Substring(0,24);
            // The IV and key steps must match Get3DESEncryptor exactly, or packages made by one
            // cannot be read by the other.
            byte[] key = System.Text.Encoding.UTF8.GetBytes(pwKey.ToCharArray());
            TripleDESCryptoServiceProvider des = new TripleDESCryptoServiceProvider();
            return des.CreateDecryptor(key, btIV);
        }
    }

   public class PackageEntry
   {
        public string Name;
        public FileInfo Data;
      
        /// <summary>
        /// Stores both references as given, with no check on the file.
        /// </summary>
        public PackageEntry(string name, FileInfo file)
        {
           this.Name = name;
           this.Data = file;
        }
   }
}
