namespace ValvoVex.Automation.DatabaseConnectionProvider
{
    using System;
    using System.Data;
    using System.Runtime.Serialization;
    using System.Security.Cryptography;
    using System.Security.Permissions;
    using InstDBCheck;

    /// <summary>
    /// Provides access to a cryptography algorithm for executing AES encryption or decryption.
    /// </summary>
    public class AesValvoVexCrypto : SerializableSymmetricAlgorithm
    {
        private readonly RandomNumberGenerator _rng;
        private readonly string _licenseKey;

        /// <summary>
        /// Initializes a new instance of the <see cref="AesValvoVexCrypto"/> class.
        /// </summary>
        /// <param name="licenseKey">The ValvoVex license key to use for encryption and decryption.</param>
        public AesValvoVexCrypto(string licenseKey)
        {
            this._licenseKey = licenseKey;
            this._rng = new RNGCryptoServiceProvider();
            // Minimum 128, maximum 256, step 64, so the only legal key sizes are 128, 192 and 256
            // bits.
            this.LegalKeySizesValue = new[]
            {
                new KeySizes(128, 256, 64)
            };

            // The block size is fixed at 128 bits. GenerateIV relies on this MaxSize to size the
            // IV.
            this.LegalBlockSizesValue = new[]
            {
                new KeySizes(128, 128, 0)
            };

            this.BlockSizeValue = 128;
            this.ModeValue = CipherMode.CBC;
            // These defaults are CBC with Zeros. GetPaddingMode maps Zeros to the native RFC2040
            // padding.
            this.PaddingValue = PaddingMode.Zeros;
        }

        /// <summary>
        /// Gets or sets the secret key for the symmetric algorithm.
        /// </summary>
        /// <value>
        /// The secret key for the symmetric algorithm. The default is a random value.
        /// </value>
        public override byte[] Key
        {
            get => this.KeyValue;

            set
            {
                this.KeyValue = value;
                // The key size is derived from the byte length. A 32-byte key gives 256 bits,
                // while a 20-byte key gives 160 bits and is rejected by ValidateKeySize.
                this.KeySizeValue = this.KeyValue.Length * 8;
                this.ValidateKeySize();
            }
        }

        private void ValidateKeySize()
        {
            if (!this.ValidKeySize(this.KeySizeValue))
            {
                throw new NotSupportedException($"{this.KeySizeValue}-bit keys are not supported");
            }
        }

        /// <summary>
        /// Creates a serializable symmetric decryptor object with the specified key and initialization vector (<see cref="P:System.Security.Cryptography.SymmetricAlgorithm.IV" />).
        /// </summary>
        /// <param name="rgbKey">The secret key to use for the symmetric algorithm.</param>
        /// <param name="rgbIV">The initialization vector to use for the symmetric algorithm.</param>
        /// <returns>
        /// A symmetric decryptor object.
        /// </returns>
#pragma warning disable CA1062 // Validate arguments of public methods
        public override ISerializableCryptoTransform CreateSerializableDecryptor(byte[] rgbKey, byte[] rgbIV)
        {
            // The key and IV are stored without checks here. The size check happens in
            // CreateSerializableDecryptor, before the native context is initialized.
            this.KeyValue = rgbKey;
            this.KeySizeValue = rgbKey.Length * 8;
            this.IVValue = rgbIV;
            return this.CreateSerializableDecryptor();
        }

        /// <summary>
        /// Creates a symmetric decryptor object with the specified <see cref="P:System.Security.Cryptography.SymmetricAlgorithm.Key" /> and initialization vector (<see cref="P:System.Security.Cryptography.SymmetricAlgorithm.IV" />).
        /// </summary>
        /// <param name="rgbKey">The secret key to use for the symmetric algorithm.</param>
        /// <param name="rgbIV">The initialization vector to use for the symmetric algorithm.</param>
        /// <returns>
        /// A symmetric decryptor object.
        /// </returns>
        public override ICryptoTransform CreateDecryptor(byte[] rgbKey, byte[] rgbIV)
        {
            return this.CreateSerializableDecryptor(rgbKey, rgbIV);
        }

        /// <summary>
        /// When overridden in a derived class, creates a serializable symmetric decryptor object using the current <see cref="P:System.Security.Cryptography.SymmetricAlgorithm.Key" /> property and initialization vector (<see cref="P:System.Security.Cryptography.SymmetricAlgorithm.IV" />).
        /// </summary>
        /// <returns>
        /// A symmetric decryptor object.
        /// </returns>
        public override ISerializableCryptoTransform CreateSerializableDecryptor()
        {
            // The key size is validated before GetTransformAlgorithm runs, so an illegal size
            // throws NotSupportedException instead of reaching the native library.
            this.ValidateKeySize();
            return new AesValvoVexCryptoTransform(this._licenseKey, this.KeyValue, this.IVValue,
                this.GetTransformAlgorithm(), this.GetCipherMode(), this.GetPaddingMode(), true);
        }

        /// <summary>
        /// When overridden in a derived class, creates a symmetric decryptor object using the current <see cref="P:System.Security.Cryptography.SymmetricAlgorithm.Key" /> property and initialization vector (<see cref="P:System.Security.Cryptography.SymmetricAlgorithm.IV" />).
        /// </summary>
        /// <returns>
        /// A symmetric decryptor object.
        /// </returns>
        public override ICryptoTransform CreateDecryptor()
        {
            return this.CreateSerializableDecryptor();
        }

        /// <summary>
        /// Creates a serializable symmetric encryptor object with the specified <see cref="P:System.Security.Cryptography.SymmetricAlgorithm.Key" /> and initialization vector (<see cref="P:System.Security.Cryptography.SymmetricAlgorithm.IV" />).
        /// </summary>
        /// <param name="rgbKey">The secret key to use for the symmetric algorithm.</param>
        /// <param name="rgbIV">The initialization vector to use for the symmetric algorithm.</param>
        /// <returns>
        /// A symmetric encryptor object.
        /// </returns>
        public override ISerializableCryptoTransform CreateSerializableEncryptor(byte[] rgbKey, byte[] rgbIV)
        {
            // As with the decryptor, validation is deferred to CreateSerializableEncryptor.
            this.KeyValue = rgbKey;
            this.KeySizeValue = rgbKey.Length * 8;
            this.IVValue = rgbIV;
            return this.CreateSerializableEncryptor();
        }
#pragma warning restore CA1062 // Validate arguments of public methods

        /// <summary>
        /// Creates a symmetric encryptor object with the specified <see cref="P:System.Security.Cryptography.SymmetricAlgorithm.Key" /> and initialization vector (<see cref="P:System.Security.Cryptography.SymmetricAlgorithm.IV" />).
        /// </summary>
        /// <param name="rgbKey">The secret key to use for the symmetric algorithm.</param>
        /// <param name="rgbIV">The initialization vector to use for the symmetric algorithm.</param>
        /// <returns>
        /// A symmetric encryptor object.
        /// </returns>
        public override ICryptoTransform CreateEncryptor(byte[] rgbKey, byte[] rgbIV)
        {
            return this.CreateSerializableEncryptor(rgbKey, rgbIV);
        }

        /// <summary>
        /// Creates a serializable symmetric encryptor object using the current <see cref="P:System.Security.Cryptography.SymmetricAlgorithm.Key" /> and initialization vector (<see cref="P:System.Security.Cryptography.SymmetricAlgorithm.IV" />).
        /// </summary>
        /// <returns>
        /// A symmetric encryptor object.
        /// </returns>
        public override ISerializableCryptoTransform CreateSerializableEncryptor()
        {
            this.ValidateKeySize();
            return new AesValvoVexCryptoTransform(this._licenseKey, this.KeyValue, this.IVValue,
                this.GetTransformAlgorithm(), this.GetCipherMode(), this.GetPaddingMode(), false);
        }

        /// <summary>
        /// Creates a symmetric encryptor object using the current <see cref="P:System.Security.Cryptography.SymmetricAlgorithm.Key" /> and initialization vector (<see cref="P:System.Security.Cryptography.SymmetricAlgorithm.IV" />).
        /// </summary>
        /// <returns>
        /// A symmetric encryptor object.
        /// </returns>
        public override ICryptoTransform CreateEncryptor()
        {
            return this.CreateSerializableEncryptor();
        }

        private ValvoVexCryptoInterop.MC_ALG GetTransformAlgorithm()
        {
            // Because of this check, the default branch below is not reached for legal sizes. Only
            // 128, 192 and 256 pass.
            this.ValidateKeySize();

            switch (this.KeySizeValue)
            {
                case 128: return ValvoVexCryptoInterop.MC_ALG.MC_ALG_AES_128;
                case 192: return ValvoVexCryptoInterop.MC_ALG.MC_ALG_AES_192;
                case 256: return ValvoVexCryptoInterop.MC_ALG.MC_ALG_AES_256;
                default: return ValvoVexCryptoInterop.MC_ALG.MC_ALG_NONE;
            }
        }

        private ValvoVexCryptoInterop.MC_CIPHER_MODE GetCipherMode()
        {
            switch (this.ModeValue)
            {
                // Only CBC and ECB have native counterparts. Any other CipherMode throws when a
                // transform is created.
                case CipherMode.CBC: return ValvoVexCryptoInterop.MC_CIPHER_MODE.MC_CIPHER_MODE_CBC;
                case CipherMode.ECB: return ValvoVexCryptoInterop.MC_CIPHER_MODE.MC_CIPHER_MODE_ECB;
                default: throw new NotSupportedException($"Cipher mode value '{this.ModeValue}' is not supported");
            }
        }

        private ValvoVexCryptoInterop.MC_PADDING GetPaddingMode()
        {
            switch (this.PaddingValue)
            {
                // Only None and Zeros are accepted. Zeros selects the native RFC2040 padding, and
                // every other PaddingMode throws.
                case PaddingMode.None: return ValvoVexCryptoInterop.MC_PADDING.MC_PADDING_NONE;
                case PaddingMode.Zeros: return ValvoVexCryptoInterop.MC_PADDING.MC_PADDING_RFC2040;
                default: throw new NotSupportedException($"Padding mode value '{this.PaddingValue}' is not supported");
            }
        }

        /// <summary>
        /// When overridden in a derived class, generates a random initialization vector to be used for the algorithm.
        /// </summary>
        public override void GenerateIV()
        {
            // The old IV bytes are cleared before the reference is replaced, so the previous IV
            // does not stay readable in memory.
            if (this.IVValue != null)
            {
                Array.Clear(this.IVValue, 0, this.IVValue.Length);
            }

            // The IV length is 128 / 8, which is 16 bytes.
            this.IVValue = new byte[this.LegalBlockSizesValue[0].MaxSize / 8];
            this._rng.GetBytes(this.IVValue);
        }

        /// <summary>
        /// When overridden in a derived class, generates a random <see cref="P:System.Security.Cryptography.SymmetricAlgorithm.Key" /> to be used for the algorithm.
        /// </summary>
        public override void GenerateKey()
        {
            // The default key size is the legal maximum, 256 bits, which gives a 32-byte key.
            this.GenerateKey(this.LegalKeySizesValue[0].MaxSize);
        }

        private void GenerateKey(int keySize)
        {
            if (this.KeyValue != null)
            {
                Array.Clear(this.KeyValue, 0, this.KeyValue.Length);
            }

            // The key size is set and validated before the random fill, so an illegal size throws
            // before any random bytes are drawn.
            this.KeyValue = new byte[keySize / 8];
            this.KeySizeValue = keySize;
            this.ValidateKeySize();
            this._rng.GetBytes(this.KeyValue);
        }

        private void WipeKeyIV()
        {
            if (this.KeyValue != null)
            {
                Array.Clear(this.KeyValue, 0, this.KeyValue.Length);
            }

            if (this.IVValue != null)
            {
                Array.Clear(this.IVValue, 0, this.IVValue.Length);
            }
        }

        /// <summary>
        /// Releases the unmanaged resources used by the <see cref="T:System.Security.Cryptography.SymmetricAlgorithm" /> and optionally releases the managed resources.
        /// </summary>
        /// <param name="disposing">true to release both managed and unmanaged resources; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            // Key and IV are wiped before the generator is disposed and the base class releases
            // its state.
            this.WipeKeyIV();
            this._rng.Dispose();
            base.Dispose(disposing);
        }
    }

    [Serializable]
    internal class AesValvoVexCryptoTransform : ISerializableCryptoTransform
    {
        internal const int BLOCK_SIZE_BYTES = 128 / 8;
        internal const int BLOCK_SIZE_BITS = 128;

        private readonly string _licenseKey;
        private readonly bool _decryptmode;
        private readonly IntPtr _context;
        private ValvoVexCryptoInterop.MC_ERROR _err;

        internal AesValvoVexCryptoTransform(string licenseKey, byte[] key, byte[] iv,
            ValvoVexCryptoInterop.MC_ALG algorithm, ValvoVexCryptoInterop.MC_CIPHER_MODE cipherMode,
            ValvoVexCryptoInterop.MC_PADDING paddingMode, bool isDecryption)
        {
            this._licenseKey = licenseKey;
            // The license key is set before the context is allocated. Every native call below
            // works on that context.
            ValvoVexCryptoUtil.SetLicenseKey(this._licenseKey);
            this._context = ValvoVexCryptoUtil.AllocateContext();

            this._decryptmode = isDecryption;
            if (this._decryptmode)
            {
                this.InitDecrypt(algorithm, cipherMode, paddingMode, key, iv);
            }
            else
            {
                this.InitEncrypt(algorithm, cipherMode, paddingMode, key, iv);
            }
        }

        /// <summary>
        /// This is the deserialization path. It builds a new native context and fills it with the
        /// bytes that GetObjectData extracted, so the transform continues in the same mid-stream
        /// state.
        /// </summary>
        internal AesValvoVexCryptoTransform(SerializationInfo info, StreamingContext context)
        {
            this._licenseKey = info.GetString("licenseKey");
            // The same order as the normal constructor: license first, then context allocation,
            // then context data.
            ValvoVexCryptoUtil.SetLicenseKey(this._licenseKey);
            this._context = ValvoVexCryptoUtil.AllocateContext();
            
            this._decryptmode = info.GetBoolean("decryptMode");
            byte[] ctxData = (byte[])info.GetValue("context", typeof(byte[]));
            ValvoVexCryptoUtil.PopulateContextData(this._context, ctxData);
        }

        private void InitEncrypt(ValvoVexCryptoInterop.MC_ALG alg, ValvoVexCryptoInterop.MC_CIPHER_MODE cipherMode,
            ValvoVexCryptoInterop.MC_PADDING padding, byte[] key, byte[] iv)
        {
            this._err = ValvoVexCryptoInterop.MCEncryptInit(this._context, alg, cipherMode, padding, key, iv);
            if (this._err != ValvoVexCryptoInterop.MC_ERROR.MC_ERROR_NONE)
            {
                ValvoVexCryptoUtil.ThrowException(this._context, "Error initializing ValvoVex Crypto encryption: " + this._err);
            }
        }

        private void InitDecrypt(ValvoVexCryptoInterop.MC_ALG alg, ValvoVexCryptoInterop.MC_CIPHER_MODE cipherMode,
            ValvoVexCryptoInterop.MC_PADDING padding, byte[] key, byte[] iv)
        {
            this._err = ValvoVexCryptoInterop.MCDecryptInit(this._context, alg, cipherMode, padding, key, iv);
            if (this._err != ValvoVexCryptoInterop.MC_ERROR.MC_ERROR_NONE)
            {
                ValvoVexCryptoUtil.ThrowException(this._context, "Error initializing ValvoVex Crypto decryption: " + this._err);
            }
        }

        /// <summary>
        /// The native state is stored as an opaque byte array under "context". The field names here
        /// must match the ones read in the deserialization constructor.
        /// </summary>
        [SecurityPermission(SecurityAction.Demand, SerializationFormatter = true)]
        public void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            info.AddValue("licenseKey", this._licenseKey);
            info.AddValue("decryptMode", this._decryptmode);
            info.AddValue("context", ValvoVexCryptoUtil.ExtractContextData(this._context), typeof(byte[]));
        }

        /// <summary>
        /// The native context carries stream state and is finalized in TransformFinalBlock, so one
        /// transform instance serves exactly one stream.
        /// </summary>
        public bool CanReuseTransform => false;

        public bool CanTransformMultipleBlocks => true;

        public int InputBlockSize => BLOCK_SIZE_BYTES;

        /// <summary>
        /// Twice the block size, because one TransformBlock call can return more bytes than it was
        /// given. The native context may still hold a block from an earlier call and release it
        /// together with the current input.
        /// </summary>
        public int OutputBlockSize => BLOCK_SIZE_BYTES * 2;

        public int TransformBlock(byte[] inputBuffer, int inputOffset, int inputCount, byte[] outputBuffer,
            int outputOffset)
        {
            byte[] tempBuffer = new byte[inputCount];
            // The output is sized as input plus one block to hold data the native context had held
            // back. For example, 32 input bytes give a 48-byte buffer.
            byte[] encBuffer = new byte[inputCount + AesValvoVexCryptoTransform.BLOCK_SIZE_BYTES];
            int encLen = 0;
            Array.Copy(inputBuffer, inputOffset, tempBuffer, 0, inputCount);

            if (this._decryptmode)
            {
                this._err = ValvoVexCryptoInterop.MCDecrypt(this._context, tempBuffer, inputCount, encBuffer, ref encLen);
                if (this._err != ValvoVexCryptoInterop.MC_ERROR.MC_ERROR_NONE)
                {
                    ValvoVexCryptoUtil.ThrowException(this._context, "Error decrypting: " + this._err);
                }
            }
            else
            {
                this._err = ValvoVexCryptoInterop.MCEncrypt(this._context, tempBuffer, inputCount, encBuffer, ref encLen);
                if (this._err != ValvoVexCryptoInterop.MC_ERROR.MC_ERROR_NONE)
                {
                    ValvoVexCryptoUtil.ThrowException(this._context, "Error encrypting: " + this._err);
                }
            }

            Array.Copy(encBuffer, 0, outputBuffer, outputOffset, encLen);
            return encLen;
        }

        public byte[] TransformFinalBlock(byte[] inputBuffer, int inputOffset, int inputCount)
        {
            // Encrypt or decrypt data.
            byte[] encTempBuffer = new byte[inputCount + AesValvoVexCryptoTransform.BLOCK_SIZE_BYTES];
            // The body is sent through TransformBlock first, and only then is the native context
            // finalized. Changing that order would finalize before the last input was processed.
            int encLen = this.TransformBlock(inputBuffer, inputOffset, inputCount, encTempBuffer, 0);

            // Finalize encryption or decryption.
            byte[] tempBuffer = new byte[AesValvoVexCryptoTransform.BLOCK_SIZE_BYTES];
            int tempLen = 0;

            if (this._decryptmode)
            {
                this._err = ValvoVexCryptoInterop.MCDecryptFinal(this._context, tempBuffer, ref tempLen);
                if (this._err != ValvoVexCryptoInterop.MC_ERROR.MC_ERROR_NONE)
                {
                    ValvoVexCryptoUtil.ThrowException(this._context, "Error finalizing ValvoVex Crypto decryption: " + this._err);
                }
            }
            else
            {
                this._err = ValvoVexCryptoInterop.MCEncryptFinal(this._context, tempBuffer, ref tempLen);
                if (this._err != ValvoVexCryptoInterop.MC_ERROR.MC_ERROR_NONE)
                {
                    ValvoVexCryptoUtil.ThrowException(this._context, "Error finalizing ValvoVex Crypto encryption: " + this._err);
                }
            }

            // Copy the encrypted or decrypted data and the finalized data into the result buffer.
            byte[] resultData = new byte[encLen + tempLen];
            Array.Copy(encTempBuffer, resultData, encLen);
            Array.Copy(tempBuffer, 0, resultData, encLen, tempLen);

            return resultData;
        }

        #region IDisposable Support
        private bool disposedValue = false;

        protected virtual void Dispose(bool disposing)
        {
            // The native context is freed at most once. The finalizer reaches the same path, so an
            // undisposed transform still releases it.
            if (!this.disposedValue)
            {
                ValvoVexCryptoUtil.FreeContext(this._context);
                this.disposedValue = true;
            }
        }

        /// <summary>
        /// This runs when Dispose was not called. GC.SuppressFinalize in Dispose stops it from
        /// running twice.
        /// </summary>
        ~AesValvoVexCryptoTransform()
        {
            this.Dispose(false);
        }

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }
        #endregion
    }
}

namespace ValvoVex.Automation.DatabaseConnectionProvider
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Data.Common;
    using Microsoft.Win32;
    using System.Linq;
    using System.IO;
    using InstDBCheck;

    /// <summary>
    /// Constants for accessing ODBC settings in the Windows Registry. ODBC settings are kept in
    /// <code>SOFTWARE\ODBC\ODBC.INI</code>. Within that key is a set of sub keys, one per DSN. Within the
    /// DSN key are key/value pairs for each setting, where the value is a string. The names of the setting
    /// keys are defined for each of the supported DBMSs. Valid setting names are:
    /// <list type="bullet">
    ///  <item name="SIL_REGVAL_ODBC_HOST"><code>Server</code></item>
    ///  <item name="SIL_REGVAL_ODBC_SQLHOST"><code>SQLServer</code></item>
    ///  <item name="SIL_REGVAL_ODBC_DATABASE"><code>Database</code></item>
    ///  <item name="SIL_REGVAL_ODBC_USER"><code>UID</code></item>
    ///  <item name="SIL_REGVAL_ODBC_OLD_USER"><code>User</code></item>
    ///  <item name="SIL_REGVAL_ODBC_PASSWORD"><code>PWD</code></item>
    ///  <item name="SIL_REGVAL_ODBC_ENGINE"><code>Engine</code></item>
    /// </list>
    /// The valid values for the "Engine" setting are defined in the SIL_REGVAL_ODBC_ENGINE_* constants.
    /// </summary>
    public class Constants
    {
        /// <summary>
        /// ODBC registry setting that holds the database server host.
        /// </summary>
        public const string SIL_REGVAL_ODBC_HOST = "Server";

        public const string SIL_REGVAL_ODBC_SQLHOST = "SQLServer";
        public const string SIL_REGVAL_ODBC_DATABASE = "Database";
        public const string SIL_REGVAL_ODBC_USER = "UID";
        public const string SIL_REGVAL_ODBC_OLD_USER = "User";
        public const string SIL_REGVAL_ODBC_PASSWORD = "PWD";
        public const string SIL_REGVAL_ODBC_ENGINE = "Engine";
        public const string SIL_REGVAL_ODBC_ENGINE_MYSQL = "MySQL";
        public const string SIL_REGVAL_ODBC_ENGINE_SQLSERVER = "SQLServer";

        public const string SIL_REGKEY_ODBC = "SOFTWARE\\ODBC\\ODBC.INI\\";
    }
    
    /// <summary>
    /// This class provides a connection to the database.
    /// </summary>
    public class DatabaseConnectionProvider : IDatabaseConnectionProvider
    {
        private const string AutomationRegistryRoot = "HKEY_LOCAL_MACHINE\\Software\\ZenbeZo\\ValvoVexCentral\\";
        private const string Yes = "yes";
        public static class AutomationRegistryKeys
        {
            public const string Dialect = "Dialect";
            public const string SqlServerConnectionString = "StatsConnStr";
            public const string UseConnectionString = "StatsUseConnStr";
            public const string SqlServerPassword = "StatsConnStrPW";
            public const string DataSource = "StatsDSN";
        }
        public static class ConnectionStringKeys
        {
            public const string Database = "database";
            public const string Server = "server";
            public const string UserId = "uid";
            public const string TrustedConnection = "trusted_connection";
        }
        public static class SettingsKeys
        {
            public const string User = "User";
            public const string Password = "Password";
            public const string Database = "Database";
            public const string TrustedConnection = "TrustedConnection";
            public const string Server = "Server";
            public const string Engine = "Engine";
            public const string OptionA = "OptionA";
            public const string OptionB = "OptionB";
            public const string OptionC = "OptionC";
            public const string OptionN = "OptionN";
            public const string Dialect = "Dialect";
            public const string RetryCount = "RetryCount";
            public const string RetryPause = "RetryPause";
        }
        public static class DatabaseType
        {
            public const string MySql = "MYSQL";
            public const string SqlServer = "MSSQL";
        }

        private DbConnection connection;

        public StreamWriter DebugLogWriter { get; set; }
        private Logger Logger { get; set; }

        /// <summary>
        /// Gets the database connection that should be used by the installation.
        /// </summary>
        /// <returns>The database connection.</returns>
        public IDbConnection GetDatabaseConnection()
        {
            if (this.DebugLogWriter != null)
            {
                this.Logger = new Logger(this.DebugLogWriter);
            }
            else
            {
                this.Logger = new Logger(StreamWriter.Null);
            }

            // The dialect is resolved from the registry first, then the connection settings are
            // built for that dialect.
            string dialect = GetDialect();
            return DatabaseSettings(dialect);
        }

        private string GetDialect()
        {
            string dialect;
            if (DatabaseConnectionProvider.TryGetAutomationRegistryValue(AutomationRegistryKeys.Dialect, out dialect))
            {
                // An explicit Dialect value takes precedence. Any value other than MYSQL, in any
                // case, selects SQL Server.
                return dialect.Equals(DatabaseType.MySql, StringComparison.OrdinalIgnoreCase) ? DatabaseType.MySql : DatabaseType.SqlServer;
            }

            string useConnectionString;
            if (DatabaseConnectionProvider.TryGetAutomationRegistryValue(AutomationRegistryKeys.UseConnectionString, out useConnectionString))
            {
                // Without a Dialect value, a flag of exactly "1" means SQL Server. Any other value
                // means MySQL.
                return useConnectionString == "1" ? DatabaseType.SqlServer : DatabaseType.MySql;
            }

            string connectionString;
            // Only the presence of a connection string matters here. If none of the three values
            // exists, MySQL is used.
            if (DatabaseConnectionProvider.TryGetAutomationRegistryValue(AutomationRegistryKeys.SqlServerConnectionString, out connectionString))
            {
                return DatabaseType.SqlServer;
            }
            return DatabaseType.MySql;
        }

        /// <summary>
        /// Gets the value from the specified registry key that is under the Automation registry root. Throws an exception for most problems.
        /// </summary>
        /// <param name="key">Name of the registry key whose value is to be found.</param>
        /// <param name="value">Retrieved value</param>
        /// <returns>true if the value is retrieved, otherwise false.</returns>
        public static bool TryGetAutomationRegistryValue(string key, out string value)
        {
            try
            {
                // Only ArgumentException, which signals a missing value, is turned into false. A
                // missing Automation root raises ApplicationException, and that still propagates.
                value = GetAutomationRegistryValue(key);
                return true;
            }
            catch (ArgumentException)
            {
                value = null;
                return false;
            }
        }

        /// <summary>
        /// Gets the value from the specified registry key that is under the Automation registry root. Throws an exception for most problems.
        /// </summary>
        /// <param name="key">Name of the registry key whose value is to be found.</param>
        public static string GetAutomationRegistryValue(string key)
        {
            using (RegistryKey rootKey = OpenAutomationRegistryRoot())
            {
                // rootKey is not null here, because OpenAutomationRegistryRoot throws instead of
                // returning null.
                var value = rootKey?.GetValue(key);

                if (value != null)
                {
                    return value.ToString();
                }
            }

            // A value that is absent, or present but null, both end here.
            throw new ArgumentException(string.Format("Key {0} does not appear to exist", key));
        }

        public static RegistryKey OpenAutomationRegistryRoot()
        {
            // The hive prefix is stripped because the path is opened relative to
            // Registry.LocalMachine. This leaves "Software\\ZenbeZo\\ValvoVexCentral\\".
            var rootPath = AutomationRegistryRoot.Substring("HKEY_LOCAL_MACHINE\\".Length);
            var registryKey = Registry.LocalMachine.OpenSubKey(rootPath, false);
            if (registryKey == null)
            {
                throw new ApplicationException("Missing Automation root registry settings.");
            }

            return registryKey;
        }
        
        /// <summary>
        /// Creates a new <see cref="IDbConnection"/> using the defined settings.
        /// </summary>
        /// <param name="dialect">The database backend engine to use.</param>
        /// <returns>
        /// An open <see cref="IDbConnection"/> using the defined settings.
        /// </returns>
        /// <exception cref="Exception">Unable to connect to database</exception>
        public IDbConnection DatabaseSettings(string dialect)
        {
            this.Logger.Log(LogLev.Debug, "Entered Database Settings. Dialect: " + dialect);

            var settings = new Dictionary<string, string>();
            const string FuncName = "AutomationDatabaseSettings";
            // These keys start as null placeholders that the dialect loaders overwrite by indexer.
            // Loaders must use Add only for keys not added here, or Dictionary.Add throws.
            settings.Add(Constants.SIL_REGVAL_ODBC_HOST, null);
            settings.Add(Constants.SIL_REGVAL_ODBC_DATABASE, null);
            settings.Add(SettingsKeys.User, null);

            var engine = dialect.Equals("MSSQL", StringComparison.OrdinalIgnoreCase)
                ? Constants.SIL_REGVAL_ODBC_ENGINE_SQLSERVER
                : Constants.SIL_REGVAL_ODBC_ENGINE_MYSQL;

            settings.Add(Constants.SIL_REGVAL_ODBC_ENGINE, engine);
            // These are one retry with a 750 ms pause, both passed as strings.
            settings.Add("RetryCount", "1");
            settings.Add("RetryPause", "750");

            // The comparison is exact. GetDialect only returns the DatabaseType constants, so one
            // of the two branches runs.
            if (dialect == DatabaseType.MySql)
            {
                this.Logger.Log(LogLev.Debug, "Loading MySql Settings");
                LoadMySqlSettings(settings, FuncName);
            }
            else if (dialect == DatabaseType.SqlServer)
            {
                this.Logger.Log(LogLev.Debug, "Loading Sql Server Settings");
                LoadSqlServerSettings(settings);
            }

            var connectionManager = new ConnectionManager(settings, this.Logger);
            // The connection field is passed by ref, so a successful MakeConnection stores the
            // opened connection on this instance.
            if (!connectionManager.MakeConnection(ref this.connection, settings))
            {
                throw new Exception("Could not connect to database");
            }

            return this.connection;
        }

        private void LoadSqlServerSettings(Dictionary<string, string> settings)
        {
            // Each "key=value" segment is matched by key after trimming and lowercasing, and the
            // value is kept unchanged. For example, "Server=db1;Database=stats;" sets Server to
            // "db1" and Database to "stats". Keys not listed are ignored.
            GetAutomationRegistryValue(AutomationRegistryKeys.SqlServerConnectionString)
                .Trim()
                .Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries)
                .ToList()
                .ForEach(part =>
                {
                    var pair = part.Split('=');
                    var keyValuePair = new KeyValuePair<string, string>(pair[0], pair[1]);
                    switch (keyValuePair.Key.Trim().ToLower())
                    {
                        case ConnectionStringKeys.Database:
                            settings[SettingsKeys.Database] = keyValuePair.Value;
                            this.Logger.Log(LogLev.Debug, "Database: " + settings[SettingsKeys.Database]);
                            break;
                        case ConnectionStringKeys.Server:
                            settings[SettingsKeys.Server] = keyValuePair.Value;
                            this.Logger.Log(LogLev.Debug, "Server: " + settings[SettingsKeys.Server]);
                            break;
                        case ConnectionStringKeys.UserId:
                            settings[SettingsKeys.User] = keyValuePair.Value;
                            this.Logger.Log(LogLev.Debug, "User: " + settings[SettingsKeys.User]);
                            break;
                        case ConnectionStringKeys.TrustedConnection:
                            settings[SettingsKeys.TrustedConnection] = keyValuePair.Value;
                            this.Logger.Log(LogLev.Debug, "Trusted_Connection: " + settings[SettingsKeys.TrustedConnection]);
                            break;
                    }
                });


            settings.TryGetValue(SettingsKeys.TrustedConnection, out var shouldUseTrustedConnection);
            // Only "yes", in any case, turns on a trusted connection.
            bool isTrustedConnection = shouldUseTrustedConnection != null && shouldUseTrustedConnection.ToLower() == Yes;

            // With a trusted connection the stored password is never read, and an empty password
            // is used.
            settings.Add(SettingsKeys.Password, isTrustedConnection ? string.Empty : GetDecryptedPassword());

            // The placeholders {0} to {3} stand in order for server, database, user and password.
            // OptionA pools connections and OptionN does not.
            settings.Add(SettingsKeys.OptionA,
                            "Server={0};Database={1};Uid={2};Pwd={3};Pooling=True;Connect Timeout=60;"
                            + (isTrustedConnection ? "Trusted_Connection=yes;" : string.Empty)
                            );
            settings.Add(SettingsKeys.OptionB, null);
            settings.Add(SettingsKeys.OptionC, null);
            settings.Add(SettingsKeys.OptionN,
                            "Server={0};Database={1};Uid={2};Pwd={3};Pooling=False;Connect Timeout=60;"
                            + (isTrustedConnection ? "Trusted_Connection=yes;" : string.Empty)
                            );

            settings.Add(SettingsKeys.Dialect, null);
        }

        private static string GetDecryptedPassword()
        {
            var encryptedPassword = GetAutomationRegistryValue(AutomationRegistryKeys.SqlServerPassword);
            // The key is built at run time from fixed arguments. Decryption only succeeds if they
            // match the ones used when the password was stored.
            var key = CGKI.GKIS(3960369033076850811L, 3433965075738782673L, 2154737929165505311L, 8884162516603350226L, 2009012712797093812L);
            return Encryption.DecryptStringUTF8(encryptedPassword, key);
        }

        private void LoadMySqlSettings(Dictionary<string, string> settings, string FuncName)
        {
            // The DSN name is the text after the first '=' with semicolons removed. For example,
            // "DSN=stats;" gives "stats".
            string dsn = GetAutomationRegistryValue(AutomationRegistryKeys.DataSource).Split('=')[1].Replace(";", "");
            this.Logger.Log(LogLev.Debug, "dsn: " + dsn);

            using (RegistryKey key = RegUtility.OpenODBCRoot(dsn))
            {
                // Any failure while reading the ODBC key is logged and swallowed. Settings not
                // read keep their null placeholders, and the connection attempt still follows.
                try
                {
                    if (key == null)
                    {
                        throw new ApplicationException("ODBC registry key not present");
                    }

                    string serverValue = key.GetValue(Constants.SIL_REGVAL_ODBC_HOST)?.ToString();
                    if (serverValue == null)
                    {
                        this.Logger?.Log(LogLev.Error, FuncName + ": " + Constants.SIL_REGVAL_ODBC_HOST + " setting is not present");
                    }
                    else
                    {
                        settings[SettingsKeys.Server] = serverValue;
                        this.Logger.Log(LogLev.Debug, "server: " + settings[SettingsKeys.Server]);
                    }

                    string databaseValue = (key.GetValue(Constants.SIL_REGVAL_ODBC_DATABASE) ?? null)?.ToString();
                    if (databaseValue == null)
                    {
                        this.Logger?.Log(LogLev.Error, FuncName + ": " + Constants.SIL_REGVAL_ODBC_DATABASE + " setting is not present");
                    }
                    else
                    {
                        settings[SettingsKeys.Database] = databaseValue;
                        this.Logger.Log(LogLev.Debug, "Database: " + settings[SettingsKeys.Database]);
                    }

                    // The UID value is preferred, and User is read only when UID is absent.
                    var userValue = key.GetValue(Constants.SIL_REGVAL_ODBC_USER) ??
                                    key.GetValue(Constants.SIL_REGVAL_ODBC_OLD_USER);
                    if (userValue == null)
                    {
                        this.Logger?.Log(LogLev.AllDebug, FuncName + ": User is not present");
                    }
                    else
                    {
                        settings[SettingsKeys.User] = userValue.ToString();
                        this.Logger.Log(LogLev.Debug, "User: " + settings[SettingsKeys.User]);
                    }

                    var passwordValue = key.GetValue(Constants.SIL_REGVAL_ODBC_PASSWORD);
                    if (passwordValue == null)
                    {
                        this.Logger?.Log(LogLev.AllDebug, FuncName + ": Password is not present");
                    }
                    else
                    {
                        settings[SettingsKeys.Password] = passwordValue.ToString();
                    }
                }
                catch (Exception e)
                {
                    this.Logger?.Log(LogLev.MoreDebug, FuncName + ": Unable to read DB settings from ODBC registry key: " + e.Message);
                }
            }

            // The MySQL options use "Password" rather than "Pwd". OptionA keeps a pool of 5 to 100
            // connections, and OptionN disables pooling.
            settings.Add(SettingsKeys.OptionA, "Server={0};Database={1};Uid={2};Password={3};Min Pool Size=5;Max Pool Size=100;Connect Timeout=60;");
            settings.Add(SettingsKeys.OptionB, null);
            settings.Add(SettingsKeys.OptionC, null);
            settings.Add(SettingsKeys.OptionN, "Server={0};Database={1};Uid={2};Password={3};Pooling=false;Connect Timeout=60;");
        }
    }
}

namespace ValvoVex.Automation.DatabaseConnectionProvider
{
    using System;
    using System.IO;
    using InstDBCheck;

    public class Logger
    {
        private StreamWriter writer;

        public Logger(StreamWriter writer)
        {
            this.writer = writer;
        }

        public void Log(LogLev level, string text)
        {
            // Each line gets a time-of-day prefix, for example "14:03:07.250: Debug: text".
            this.writer.WriteLine(DateTime.Now.ToString("HH:mm:ss.fff") + ": " + level + ": " + text);
        }

        public void Log(LogLev level, string text, Exception e)
        {
            this.Log(level, text);
            this.writer.WriteLine(e);
        }
    }
}
