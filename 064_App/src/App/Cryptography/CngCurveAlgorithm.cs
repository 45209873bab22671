/*
 * Signs, verifies and derives shared secrets with elliptic-curve keys. It covers ECDSA on three
 * prime curves, Ed25519, Ed448 and prime-curve point multiplication for key agreement. ECDSA runs
 * either through Windows CNG (ncrypt.dll) when CNG mode is on, rebuilding a key blob from the
 * stored coordinates on every call, or through managed big-integer arithmetic on the curve
 * constants. EdDSA runs only in managed code, following the RFC 8032 hashing layout, and throws
 * while CNG mode is on. Instance methods share one keyData object, which ImportKey, ImportBlob or
 * the lazy generation in ExportKeyData fill, so a key must exist before signing. SetCngMode,
 * SetEncodingMode and SetCurveId steer generation and output format, so they belong before that;
 * DeriveSecret is static and reads only its arguments.
 */
using System;
using System.Runtime.InteropServices;
using System.Security.Cryptography;

namespace App.Cryptography {
    /// <summary>
    /// The curve id in keyData.B (0, 1 or 2, mapped by GetCngAlgorithmName to the 256-, 384- and
    /// 521-bit CNG names) drives CNG naming, blob headers and the coordinate size check in
    /// ImportBlob.
    /// </summary>
    internal sealed class CngCurveAlgorithm: AsymmetricAlgorithm {
        /// <summary>
        /// Single key store read by every sign, verify and export path: curve id B, ECDSA public
        /// coordinates x and fh, private scalar fa, and EdDSA public fi and secret fn. ImportKey,
        /// ImportBlob and ExportKeyData fill or replace it.
        /// </summary>
        private CngKeyData keyData = new CngKeyData();
        /// <summary>
        /// 0 makes the managed signer emit raw r followed by s; any other value sends r and s
        /// through CryptoProvider.l. CNG output is converted with ConcatHalves only when the value
        /// is exactly 1.
        /// </summary>
        private int encodingMode = 0;
        /// <summary>
        /// Passed to keyData.o whenever parameters are imported or a key is validated before
        /// managed arithmetic.
        /// </summary>
        private bool strictValidation = false;
        /// <summary>
        /// With encoding mode 1 when signing, or a non-DER signature when verifying, this selects
        /// the FieldInt.Y / FieldInt.u branch for fitting the hash instead of the excess-bit shift.
        /// </summary>
        private bool reduceHash = false;
        /// <summary>
        /// Selects ncrypt.dll for ECDSA instead of the managed arithmetic; both EdDSA entry points
        /// throw while it is set.
        /// </summary>
        private bool useCng;
        /// <summary>
        /// Context bytes mixed into the Ed25519 context/prehash hashes and every Ed448 hash.
        /// Starting from the shared empty array keeps the length checks away from null, and an
        /// empty context picks the plain Ed25519 signer.
        /// </summary>
        private byte[] context = EmptyContext;
        /// <summary>
        /// Picks the prehash EdDSA variants; it is also the only state in which SignHash and
        /// VerifyHash accept an EdDSA key.
        /// </summary>
        private bool prehashed = false;

        /// <summary>
        /// CNG algorithm identifiers passed to NCryptCreatePersistedKey, chosen from keyData.B by
        /// GetCngAlgorithmName.
        /// </summary>
        private static string EcdsaP256Name = "ECDSA_P256";

        private static string EcdsaP384Name = "ECDSA_P384";

        private static string EcdsaP521Name = "ECDSA_P521";

        /// <summary>
        /// Storage provider that OpenProvider opens for every CNG key creation and import.
        /// </summary>
        private static string StorageProviderName = "Microsoft Software Key Storage Provider";

        /// <summary>
        /// Turned into bytes with BitConverter.GetBytes and stored as the key's Export Policy, so
        /// the key GenerateCngKey creates can then be exported as ECCPRIVATEBLOB.
        /// </summary>
        private static int AllowPlaintextExport = 2;

        /// <summary>
        /// Zero-length default for context, shared by all instances.
        /// </summary>
        private static byte[] EmptyContext = new byte[0];

        /// <summary>
        /// Every ncrypt import returns a status where 0 means success. Callers hand any other value
        /// to CheckStatus, except VerifyHashCng, which turns a nonzero verify status into false.
        /// </summary>
        [DllImport("ncrypt.dll", EntryPoint = "NCryptOpenStorageProvider", CharSet = CharSet.Unicode)]
        private static extern uint NCryptOpenStorageProvider(out System.IntPtr provider, string providerName, int flags);

        /// <summary>
        /// GenerateCngKey calls this with a null key name, legacy key spec 0 and no flags.
        /// </summary>
        [DllImport("ncrypt.dll", EntryPoint = "NCryptCreatePersistedKey", CharSet = CharSet.Unicode)]
        private static extern uint NCryptCreatePersistedKey(System.IntPtr provider, out System.IntPtr key, string algorithmId, string keyName, int legacyKeySpec, int flags);

        /// <summary>
        /// Used only to set the export policy between key creation and finalization.
        /// </summary>
        [DllImport("ncrypt.dll", EntryPoint = "NCryptSetProperty", CharSet = CharSet.Unicode)]
        private static extern uint NCryptSetProperty(System.IntPtr handle, string property, byte[] value, int valueLength, uint flags);

        /// <summary>
        /// Completes key creation. GenerateCngKey orders its calls as create, set property,
        /// finalize, then export, so the export policy is in place before the key is finalized.
        /// </summary>
        [DllImport("ncrypt.dll", EntryPoint = "NCryptFinalizeKey", CharSet = CharSet.Unicode)]
        private static extern uint NCryptFinalizeKey(System.IntPtr key, int flags);

        /// <summary>
        /// Called twice: first with a null buffer and length 0 to learn the blob size, then with a
        /// buffer of exactly that size.
        /// </summary>
        [DllImport("ncrypt.dll", EntryPoint = "NCryptExportKey", CharSet = CharSet.Unicode)]
        private static extern uint NCryptExportKey(System.IntPtr key, System.IntPtr exportKey, string blobType, System.IntPtr parameterList, byte[] output, int outputLength, out int resultLength, int flags);

        /// <summary>
        /// Same two-call pattern as the export: a null buffer first to get the signature length,
        /// then the real call.
        /// </summary>
        [DllImport("ncrypt.dll", EntryPoint = "NCryptSignHash", CharSet = CharSet.Unicode)]
        private static extern uint NCryptSignHash(System.IntPtr key, System.IntPtr paddingInfo, byte[] hash, int hashLength, byte[] signature, int signatureLength, out int resultLength, int flags);

        /// <summary>
        /// Expects the fixed-width r‖s form, which VerifyHashCng prepares with
        /// PadSignatureComponents.
        /// </summary>
        [DllImport("ncrypt.dll", EntryPoint = "NCryptVerifySignature", CharSet = CharSet.Unicode)]
        private static extern uint NCryptVerifySignature(System.IntPtr key, System.IntPtr paddingInfo, byte[] hash, int hashLength, byte[] signature, int signatureLength, int flags);

        /// <summary>
        /// The blob type string must agree with whether BuildKeyBlob appended a private scalar;
        /// ImportCngKey derives both from the same flag.
        /// </summary>
        [DllImport("ncrypt.dll", EntryPoint = "NCryptImportKey", CharSet = CharSet.Unicode)]
        private static extern uint NCryptImportKey(System.IntPtr provider, System.IntPtr importKey, string blobType, System.IntPtr parameterList, out System.IntPtr key, byte[] data, int dataLength, int flags);

        /// <summary>
        /// Only FreeHandle calls this, and FreeHandle zeroes the variable afterwards, so each
        /// handle variable is released at most once.
        /// </summary>
        [DllImport("ncrypt.dll", EntryPoint = "NCryptFreeObject", CharSet = CharSet.Unicode)]
        private static extern uint NCryptFreeObject(System.IntPtr handle);

        /// <summary>
        /// New instances start on the managed arithmetic path.
        /// </summary>
        public CngCurveAlgorithm() {
            useCng = false;
        }

        /// <summary>
        /// Should be set before ExportKeyData first generates a key, because that call picks
        /// CngKeyData.c or GenerateCngKey from this flag.
        /// </summary>
        public void SetCngMode(bool enabled) {
            useCng = enabled;
        }

        /// <summary>
        /// Affects only signatures produced after the call; see encodingMode for how each value is
        /// used.
        /// </summary>
        public void SetEncodingMode(int mode) {
            encodingMode = mode;
        }

        /// <summary>
        /// Sets the curve id used for generation, CNG names and blob headers; ImportBlob later
        /// overwrites it from the blob size.
        /// </summary>
        public void SetCurveId(int curveId) {
            keyData.B = curveId;
        }

        /// <summary>
        /// Lets callers learn in advance whether SignHash and VerifyHash will accept an EdDSA key.
        /// </summary>
        public bool IsPrehashed() {
            return prehashed;
        }

        public override void FromXmlString(string xml) {
        }

        public override string ToXmlString(bool includePrivateParameters) {
            return "";
        }

        public CngKeyData ExportKeyData(bool includePrivate) {
            if (!keyData.m()) {
                if (!useCng) {
                    keyData = CngKeyData.c(keyData.B);
                } else {
                    if (keyData.G()) {
                        // GenerateCngKey fills keyData through ImportBlob, which also resets B
                        // from the exported coordinate size.
                        GenerateCngKey();
                    } else {
                        throw new SshException("Cannot create key with CNG.");
                    }
                }
            }
            CngKeyData result = new CngKeyData();
            result.I(keyData, includePrivate);
            return result;
        }

        /// <summary>
        /// Validation runs before anything is stored, so parameters rejected by keyData.o leave the
        /// previous key untouched.
        /// </summary>
        public void ImportKey(CngKeyData parameters) {
            if (!parameters.o(strictValidation)) {
                throw new CryptographicException("Specified ECC parameters are invalid.");
            }
            keyData.I(parameters, true);
        }

        /// <summary>
        /// EdDSA keys sign the whole message. Every other key is hashed with SHA-256 first,
        /// whatever the curve size, and passed to SignHash, so a 521-bit curve signs a 32-byte
        /// digest here.
        /// </summary>
        public byte[] SignData(byte[] data) {
            if (keyData.e()) {
                return SignEdDsa(data);
            } else {
                HashAlgorithm hash = new Sha256Hash();
                return SignHash(hash.ComputeHash(data));
            }
        }

        /// <summary>
        /// Mirrors SignData's choice of SHA-256 for non-EdDSA keys; signer and verifier must hash
        /// the same way or verification fails.
        /// </summary>
        public bool VerifyData(byte[] data, byte[] signature) {
            if (keyData.e()) {
                return VerifyEdDsa(data, signature);
            } else {
                HashAlgorithm hash = new Sha256Hash();
                return VerifyHash(hash.ComputeHash(data), signature);
            }
        }

        /// <summary>
        /// Checks run in this order. EdDSA keys return early and only in prehash mode. Then come a
        /// null hash, missing public coordinates and a missing private scalar. Only after that does
        /// the CNG or managed signer run. The coordinate check sits before that split, so both
        /// signers need x and fh.
        /// </summary>
        public byte[] SignHash(byte[] hash) {
            if (keyData.e()) {
                if (IsPrehashed()) {
                    return SignEdDsa(hash);
                } else {
                    throw new SshException("PureEdDSA is not supported by signHash.");
                }
            }
            if (hash == null) {
                throw new ArgumentNullException("rgbHash");
            }
            if (keyData.x == null || keyData.fh == null) {
                throw new CryptographicException("Specified ECC parameters are invalid.");
            }
            if (keyData.fa == null) {
                throw new CryptographicException("Cannot sign without a private key.");
            }
            if (useCng) {
                return SignHashCng(hash);
            } else {
                return SignHashManaged(hash);
            }
        }

        /// <summary>
        /// Same gate as SignHash, but no private scalar is needed. Both verifiers accept a DER or a
        /// raw signature: CNG after PadSignatureComponents, managed through CryptoProvider.u.
        /// </summary>
        public bool VerifyHash(byte[] hash, byte[] signature) {
            if (keyData.e()) {
                if (IsPrehashed()) {
                    return VerifyEdDsa(hash, signature);
                } else {
                    throw new SshException("PureEdDSA is not supported by signHash.");
                }
            }
            if (hash == null) {
                throw new ArgumentNullException("rgbHash");
            }
            if (signature == null) {
                throw new ArgumentNullException("rgbSignature");
            }
            if (keyData.x == null || keyData.fh == null) {
                throw new CryptographicException("Specified ECC parameters are invalid.");
            }
            if (useCng) {
                return VerifyHashCng(hash, signature);
            } else {
                return VerifyHashManaged(hash, signature);
            }
        }

        /// <summary>
        /// Parses a CNG ECC key blob: an 8-byte header, then x, y and, for private blobs, d, all of
        /// equal size. The private flag is the fourth header byte being even. This matches
        /// BuildKeyBlob's digits: '2', '4', '6' have even codes and mark private blobs, while '1',
        /// '3', '5' mark public ones.
        /// </summary>
        public void ImportBlob(byte[] blob) {
            bool hasPrivate = ((blob[3]) % 2 == 0);
            int partCount = (hasPrivate ? 3 : 2);
            // Example: a 104-byte private blob gives (104 - 8) / 3 = 32, so curve 0. A 104-byte
            // public blob gives (104 - 8) / 2 = 48, so curve 1. Any size other than 32, 48 or 66
            // throws.
            int size = (blob.Length - 8) / partCount;
            if (size == 32) {
                keyData.B = 0;
            } else if (size == 48) {
                keyData.B = 1;
            } else if (size == 66) {
                keyData.B = 2;
            } else {
                throw new SshException("Invalid CNGKey");
            }
            // New arrays are allocated here, so keyData never shares storage with the caller's
            // blob.
            keyData.x = new byte[size];
            keyData.fh = new byte[size];
            int offset = 8;
            System.Array.Copy(blob, offset, keyData.x, 0, keyData.x.Length);
            offset += size;
            System.Array.Copy(blob, offset, keyData.fh, 0, keyData.fh.Length);
            // A public blob does not touch fa, so any private scalar already in keyData stays
            // there.
            if (hasPrivate) {
                keyData.fa = new byte[size];
                offset += size;
                System.Array.Copy(blob, offset, keyData.fa, 0, keyData.fa.Length);
            }
        }

        /// <summary>
        /// Writes the 8-byte header that ImportBlob skips. It is four characters ("EC", then K for
        /// key exchange or S for signing, then a curve digit that is even when private), followed
        /// by the coordinate size as 4 bytes. Then come x and y, each passed through
        /// ByteBufferHelper.E and padded to size by CngKeyData.W, and d, padded directly, only when
        /// includePrivate is set.
        /// </summary>
        private byte[] BuildKeyBlob(byte[] x, byte[] y, byte[] d, bool includePrivate, bool forKeyExchange) {
            AsnWriter writer = new AsnWriter();
            writer.z("EC");
            writer.z(forKeyExchange ? 'K' : 'S');
            // keyData.O() gives the per-coordinate width written into the header and used for
            // every padding call below, so it has to agree with the curve digit.
            int size = keyData.O();
            if (keyData.B == 0) {
                writer.z(includePrivate ? "2" : "1");
            } else if (keyData.B == 1) {
                writer.z(includePrivate ? "4" : "3");
            } else if (keyData.B == 2) {
                writer.z(includePrivate ? "6" : "5");
            } else {
                // Curve ids outside 0 to 2 have no header digit and throw with code 702.
                throw new SshException(702, "Not supported curve.");
            }
            writer.z(ByteBufferHelper.pk(size, 4));
            writer.z(CngKeyData.W(ByteBufferHelper.E(x), size));
            writer.z(CngKeyData.W(ByteBufferHelper.E(y), size));
            if (includePrivate) {
                writer.z(CngKeyData.W(d, size));
            }
            return writer.B();
        }

        /// <summary>
        /// Maps curve id 0, 1 and 2 to the CNG algorithm names used when a key is created in CNG.
        /// </summary>
        private string GetCngAlgorithmName() {
            if (keyData.B == 0) {
                return CngCurveAlgorithm.EcdsaP256Name;
            } else if (keyData.B == 1) {
                return CngCurveAlgorithm.EcdsaP384Name;
            } else if (keyData.B == 2) {
                return CngCurveAlgorithm.EcdsaP521Name;
            } else return "";
        }

        /// <summary>
        /// Opens the provider only while the handle is still zero, so an already open handle passed
        /// in is reused; a failed open goes to CheckStatus, which throws.
        /// </summary>
        private void OpenProvider(ref System.IntPtr provider) {
            uint status = 0;
            if (provider.Equals(System.IntPtr.Zero)) {
                status = NCryptOpenStorageProvider(out provider, StorageProviderName, 0);
                if (status != 0) {
                    CheckStatus(status);
                }
            }
        }

        /// <summary>
        /// Turns a nonzero CNG status into an SshException. Three statuses get fixed messages, and
        /// two statuses share the buffer-too-small text. Any other status is shown as hexadecimal
        /// using Convert.ToString(long, 16).
        /// </summary>
        private void CheckStatus(uint status) {
            if (status == 0) {
                return;
            } else if (status == 2148073510) {
                throw new SshException("Inner Error: The supplied handle is invalid.");
            } else if (status == 2148073512 || status == 2148073513) {
                throw new SshException("Inner Error: The buffer supplied to a function was too small.");
            } else if (status == 2148073511) {
                throw new SshException("Inner Error: The parameter is incorrect.");
            } else {
                throw new SshException("Inner Error: 0x" + System.Convert.ToString((long)(status), 16));
            }
        }

        /// <summary>
        /// Rebuilds a private CNG key from keyData for every call, since no CNG handle is kept
        /// between calls. It then signs with the size-query-then-fill pattern. Only when encoding
        /// mode is 1 does it convert the result with ConcatHalves; other modes return CNG's bytes
        /// unchanged.
        /// </summary>
        private byte[] SignHashCng(byte[] hash) {
            byte[] signature = null;
            System.IntPtr provider = System.IntPtr.Zero;
            System.IntPtr key = System.IntPtr.Zero;
            ImportCngKey(keyData.x, keyData.fh, keyData.fa, true, false, ref key, ref provider);
            uint status = 0;
            int length = 0;
            try {
                // This first call passes a null buffer only to learn the signature length.
                status = NCryptSignHash(key, System.IntPtr.Zero, hash, hash.Length, null, 0, out length, 0);
                if (status != 0) {
                    CheckStatus(status);
                }
                signature = new byte[length];
                status = NCryptSignHash(key, System.IntPtr.Zero, hash, hash.Length, signature, signature.Length, out length, 0);
                if (status != 0) {
                    CheckStatus(status);
                }
                if (encodingMode == 1) {
                    signature = ConcatHalves(signature);
                }
            } finally {
                // Both handles are released whether signing succeeds or throws; FreeHandle skips
                // handles that are still zero.
                FreeHandle(ref provider);
                FreeHandle(ref key);
            }
            return signature;
        }

        /// <summary>
        /// Imports only the public part (includePrivate is false), so verification works without
        /// fa. The signature is first normalized by PadSignatureComponents, and a nonzero verify
        /// status becomes false rather than an exception.
        /// </summary>
        private bool VerifyHashCng(byte[] hash, byte[] signature) {
            signature = CngCurveAlgorithm.PadSignatureComponents(signature, keyData.B);
            System.IntPtr provider = System.IntPtr.Zero;
            System.IntPtr key = System.IntPtr.Zero;
            try {
                ImportCngKey(keyData.x, keyData.fh, keyData.fa, false, false, ref key, ref provider);
                uint status = NCryptVerifySignature(key, System.IntPtr.Zero, hash, hash.Length, signature, signature.Length, 0);
                return (status == 0);
            } finally {
                FreeHandle(ref provider);
                FreeHandle(ref key);
            }
        }

        /// <summary>
        /// Creates a key inside CNG, allows plaintext export, exports it as ECCPRIVATEBLOB and
        /// loads it into keyData through ImportBlob. The CNG handles are freed in finally, so
        /// afterwards the key lives only in the exported bytes now stored in keyData.
        /// </summary>
        private void GenerateCngKey() {
            uint status = 0;
            System.IntPtr provider = System.IntPtr.Zero;
            System.IntPtr key = System.IntPtr.Zero;
            try {
                OpenProvider(ref provider);
                status = NCryptCreatePersistedKey(provider, out key, GetCngAlgorithmName(), null, 0, 0);
                if (status != 0) {
                    CheckStatus(status);
                }
                // The policy is set after creation and before NCryptFinalizeKey; the
                // ECCPRIVATEBLOB export below depends on it.
                byte[] exportPolicy = System.BitConverter.GetBytes(AllowPlaintextExport);
                status = NCryptSetProperty(key, "Export Policy", exportPolicy, exportPolicy.Length, 0x80000000);
                if (status != 0) {
                    CheckStatus(status);
                }
                status = NCryptFinalizeKey(key, 0);
                if (status != 0) {
                    CheckStatus(status);
                    return;
                }
                int length = 0;
                // Size query with a null buffer; the second call fills a buffer of the returned
                // length.
                status = NCryptExportKey(key, System.IntPtr.Zero, "ECCPRIVATEBLOB", System.IntPtr.Zero, null, 0, out length, 0);
                if (status != 0) {
                    CheckStatus(status);
                }
                byte[] blob = new byte[length];
                status = NCryptExportKey(key, System.IntPtr.Zero, "ECCPRIVATEBLOB", System.IntPtr.Zero, blob, blob.Length, out length, 0);
                if (status != 0) {
                    CheckStatus(status);
                }
                // ImportBlob derives the curve id and coordinate size from the exported length, so
                // keyData.B follows what CNG produced.
                ImportBlob(blob);
            } finally {
                FreeHandle(ref provider);
                FreeHandle(ref key);
            }
        }

        /// <summary>
        /// Builds a blob from the given coordinates and opens the provider if needed. It then
        /// releases any key handle the caller passed before NCryptImportKey writes a new one into
        /// it, so an earlier key is not lost behind the out parameter. The blob type string follows
        /// includePrivate, matching the header digit BuildKeyBlob wrote.
        /// </summary>
        private void ImportCngKey(byte[] x, byte[] y, byte[] d, bool includePrivate, bool forKeyExchange, ref System.IntPtr key, ref System.IntPtr provider) {
            byte[] blob = BuildKeyBlob(x, y, d, includePrivate, forKeyExchange);
            OpenProvider(ref provider);
            FreeHandle(ref key);
            uint status = NCryptImportKey(provider, System.IntPtr.Zero, includePrivate ? "ECCPRIVATEBLOB" : "ECCPUBLICBLOB", System.IntPtr.Zero, out key, blob, blob.Length, 0);
            if (status != 0) {
                CheckStatus(status);
            }
        }

        /// <summary>
        /// Zeroing after the free makes a repeated call on the same variable do nothing.
        /// </summary>
        private void FreeHandle(ref System.IntPtr handle) {
            if (handle != System.IntPtr.Zero) {
                NCryptFreeObject(handle);
                handle = System.IntPtr.Zero;
            }
        }

        /// <summary>
        /// Returned for every key kind, EdDSA included.
        /// </summary>
        public override string SignatureAlgorithm {
            get {
                return "ECDsa";
            }
        }

        public override string KeyExchangeAlgorithm {
            get {
                return null;
            }
        }

        ~CngCurveAlgorithm() {
        }

        protected override void Dispose(bool disposing) {
        }

        /// <summary>
        /// Throws when keyData.w() yields no curve or its d() check fails, then throws when
        /// keyData.o rejects the key under strictValidation. Both managed ECDSA paths call this
        /// before any arithmetic.
        /// </summary>
        private void ValidateKey() {
            bool validCurve = (keyData.w() != null && keyData.w().d());
            if (!validCurve) throw new CryptographicException("Invalid curve parameters");
            bool validKey = keyData.o(strictValidation);
            if (!validKey) {
                throw new CryptographicException("The key is invalid");
            }
        }

        /// <summary>
        /// Managed ECDSA signing with the library's own big-integer type. Curve constants and the
        /// private scalar are loaded as FieldInt values, and the hash is fitted to the order. A
        /// nonce point yields r. The last five FieldInt calls then combine the nonce, private
        /// scalar, r and hash into s, in the shape of ECDSA's s = k⁻¹(e + d·r) mod n.
        /// </summary>
        private byte[] SignHashManaged(byte[] hash) {
            CurveParameters curve = keyData.w();
            byte[] order = curve.i;
            byte[] prime = curve.b;
            byte[] privateKey = (keyData.fa);
            byte[] coefA = (curve).U;
            byte[] coefB = (curve).kw;
            byte[] baseX = (curve).kx;
            byte[] baseY = (curve).F;
            int fieldParam = curve.h;
            int fieldType = curve.l;
            FieldInt hashValue, baseXValue, baseYValue, coefAValue, coefBValue, orderValue, primeValue, privateValue, r, s, pointX, pointY, nonce, nonceInverse, temp;
            // An empty or missing curve constant or private scalar stops signing before validation
            // runs.
            if ((order == null || order.Length == 0) || (prime == null || prime.Length == 0) || (privateKey == null || privateKey.Length == 0) || (coefA == null || coefA.Length == 0) || (coefB == null || coefB.Length == 0) || (baseX == null || baseX.Length == 0) || (baseY == null || baseY.Length == 0)) {
                throw new CryptographicException("Bad key material.");
            }
            ValidateKey();
            hashValue = new FieldInt();
            baseXValue = new FieldInt();
            baseYValue = new FieldInt();
            coefAValue = new FieldInt();
            coefBValue = new FieldInt();
            orderValue = new FieldInt();
            primeValue = new FieldInt();
            privateValue = new FieldInt();
            r = new FieldInt();
            s = new FieldInt();
            pointX = new FieldInt();
            pointY = new FieldInt();
            nonce = new FieldInt();
            nonceInverse = new FieldInt();
            temp = new FieldInt();
            // Prime and order are loaded directly with FieldInt.W, while base point coordinates
            // and coefficients go through CurveParameters.J together with the prime.
            FieldInt.W(prime, 0, prime.Length, primeValue);
            FieldInt.W(order, 0, order.Length, orderValue);
            CurveParameters.J(baseX, primeValue, ref baseXValue);
            CurveParameters.J(baseY, primeValue, ref baseYValue);
            CurveParameters.J(coefA, primeValue, ref coefAValue);
            CurveParameters.J(coefB, primeValue, ref coefBValue);
            // (bits + 7) >> 3 rounds a bit count up to whole bytes: a 521-bit order gives 66 and a
            // 256-bit order gives 32. This width sizes the nonce and the encoded r and s.
            int orderLength = (FieldInt.I(orderValue) + 7) >> 3;
            FieldInt.W(hash, 0, hash.Length, hashValue);
            FieldInt.W(privateKey, 0, privateKey.Length, privateValue);
            if (encodingMode == 1 && reduceHash) {
                if (FieldInt.Y(hashValue, orderValue)) {
                    FieldInt.u(hashValue, orderValue, ref temp);
                    FieldInt.D(ref hashValue, temp);
                }
            } else {
                // Excess bits = hash bits minus order bits. With SignData's 32-byte digest, P-256
                // gives 256 - 256 = 0 and P-521 gives a negative value, so no shift happens. A
                // 64-byte digest on a 384-bit order gives 128, which is handed to FieldInt.N, in
                // line with ECDSA's rule that only the leftmost order-length bits of the hash
                // count.
                int excessBits = (hash.Length << 3) - FieldInt.I(orderValue);
                if (excessBits > 0) {
                    FieldInt.N(hashValue, excessBits);
                }
            }
            // The nonce size in words is (orderLength + 3) >> 2: 66 bytes gives 17 words and 32
            // bytes gives 8. The value is reduced by the order with FieldInt.u. When FieldInt.t
            // holds for the result, the FieldInt.b branch with 1 is taken; otherwise the reduced
            // value becomes the nonce.
            do {
                FieldInt.J(nonce, ((((orderLength + 3)) >> 2)));
                FieldInt.u(nonce, orderValue, ref temp);
                bool isZero = (FieldInt.t(temp));
                if (isZero) FieldInt.b(temp, 1, nonce); else FieldInt.D(ref nonce, temp);
                // Field type 24577 uses CurvePointOps.v with coefficient a only, and 24578 uses
                // CurvePointOps.Q with both coefficients. Any other value throws; verification and
                // DeriveSecret repeat the same split.
                if (fieldType == 24577) {
                    CurvePointOps.v(baseXValue, baseYValue, primeValue, coefAValue, nonce, fieldParam, ref pointX, ref pointY);
                } else if (fieldType == 24578) {
                    CurvePointOps.Q(baseXValue, baseYValue, coefAValue, coefBValue, primeValue, nonce, fieldParam, ref pointX, ref pointY);
                } else {
                    throw new CryptographicException("Unsupported field");
                }
                // r is the nonce point's x reduced by the order. The loop repeats with a fresh
                // nonce while FieldInt.t holds for r, because ECDSA does not allow r to be zero.
                FieldInt.u(pointX, orderValue, ref r);
            } while (FieldInt.t(r));
            FieldInt.q(nonce, orderValue, ref temp, ref nonceInverse);
            FieldInt.A(privateValue, r, ref pointY);
            FieldInt.V(pointY, hashValue, pointX);
            FieldInt.A(pointX, nonceInverse, ref pointY);
            FieldInt.u(pointY, orderValue, ref s);
            // r and s are each written at orderLength bytes, so raw output is 2 × orderLength: 64
            // bytes for a 256-bit order and 132 for a 521-bit one.
            byte[] rBytes = CurvePointOps.S(r, orderLength);
            byte[] sBytes = CurvePointOps.S(s, orderLength);
            byte[] signature;
            // Mode 0 returns raw r‖s; every other mode hands both parts to CryptoProvider.l.
            if (encodingMode == 0) {
                signature = new byte[rBytes.Length + sBytes.Length];
                System.Array.Copy(rBytes, 0, signature, 0, rBytes.Length);
                System.Array.Copy(sBytes, 0, signature, rBytes.Length, sBytes.Length);
            } else {
                signature = CryptoProvider.l(rBytes, sBytes);
            }
            return signature;
        }

        /// <summary>
        /// Managed ECDSA verification. The signature is split into r and s, and the hash is fitted
        /// to the order the same way signing does. Two scalars are computed from s⁻¹, and the base
        /// point times the first plus the public point times the second must have an x coordinate
        /// that, reduced by the order, equals r.
        /// </summary>
        private bool VerifyHashManaged(byte[] hash, byte[] signature) {
            CurveParameters curve = keyData.w();
            ValidateKey();
            SignatureParts parts = new SignatureParts();
            // CryptoProvider.u tries to read a DER form into parts. Otherwise the first
            // keyData.O() bytes become r and the rest s, and a signature with nothing after r
            // returns false.
            bool isDer = CryptoProvider.u(signature, parts);
            if (!isDer) {
                int size = keyData.O();
                (parts).L = new byte[size];
                System.Array.Copy(signature, 0, (parts).L, 0, size);
                int remaining = signature.Length - size;
                if (remaining <= 0) return false;
                (parts).K = new byte[remaining];
                System.Array.Copy(signature, size, (parts).K, 0, remaining);
            }
            byte[] order = (curve).i;
            byte[] prime = (curve).b;
            byte[] coefA = (curve).U;
            byte[] coefB = (curve).kw;
            byte[] baseX = (curve).kx;
            byte[] baseY = (curve).F;
            byte[] publicX = keyData.x;
            byte[] publicY = keyData.fh;
            int fieldParam = curve.h;
            int fieldType = curve.l;
            // Empty curve constants or public coordinates count as bad key material and throw,
            // unlike malformed signatures, which return false.
            if ((order == null || order.Length == 0) || (prime == null || prime.Length == 0) || (coefA == null || coefA.Length == 0) || (coefB == null || coefB.Length == 0) || (baseX == null || baseX.Length == 0) || (baseY == null || baseY.Length == 0) || (publicX == null || publicX.Length == 0) || (publicY == null || publicY.Length == 0)) {
                throw new CryptographicException("Bad key material.");
            }
            FieldInt hashValue = new FieldInt();
            FieldInt pointX = new FieldInt();
            FieldInt pointY = new FieldInt();
            FieldInt coefAValue = new FieldInt();
            FieldInt coefBValue = new FieldInt();
            FieldInt orderValue = new FieldInt();
            FieldInt primeValue = new FieldInt();
            FieldInt publicXValue = new FieldInt();
            FieldInt publicYValue = new FieldInt();
            FieldInt r = new FieldInt();
            FieldInt s = new FieldInt();
            FieldInt sInverse = new FieldInt();
            FieldInt firstX = new FieldInt();
            FieldInt firstY = new FieldInt();
            FieldInt secondX = new FieldInt();
            FieldInt secondY = new FieldInt();
            FieldInt u1 = new FieldInt();
            FieldInt u2 = new FieldInt();
            FieldInt temp = new FieldInt();
            FieldInt.W(prime, 0, prime.Length, primeValue);
            FieldInt.W(order, 0, order.Length, orderValue);
            // pointX and pointY start as the base point and are later reused to hold the combined
            // result point.
            CurveParameters.J(baseX, primeValue, ref pointX);
            CurveParameters.J(baseY, primeValue, ref pointY);
            CurveParameters.J(coefA, primeValue, ref coefAValue);
            CurveParameters.J(coefB, primeValue, ref coefBValue);
            // Public coordinates wider than the prime's byte length fail verification: more than
            // 32 bytes on a 256-bit prime, or more than 66 on a 521-bit one.
            int coordinateLength = (FieldInt.I(primeValue) + 7) >> 3;
            if (publicX.Length > coordinateLength || publicY.Length > coordinateLength) return false;
            CurveParameters.J(publicX, primeValue, ref publicXValue);
            CurveParameters.J(publicY, primeValue, ref publicYValue);
            FieldInt.W(hash, 0, hash.Length, hashValue);
            FieldInt.W((parts).L, 0, (parts).L.Length, r);
            FieldInt.W((parts).K, 0, (parts).K.Length, s);
            // Chooses between the reduce branch and the excess-bit shift; the shift is computed
            // exactly as in SignHashManaged.
            if (!isDer && reduceHash) {
                if (FieldInt.Y(hashValue, orderValue)) {
                    FieldInt.u(hashValue, orderValue, ref temp);
                    FieldInt.D(ref hashValue, temp);
                }
            } else {
                int excessBits = (hash.Length << 3) - FieldInt.I(orderValue);
                if (excessBits > 0) {
                    FieldInt.N(hashValue, excessBits);
                }
            }
            // ECDSA requires r and s to lie in 1..n−1. Values that FieldInt.Y flags against the
            // order, or for which FieldInt.t holds, return false instead of throwing.
            if (FieldInt.Y(r, orderValue) || FieldInt.Y(s, orderValue) || FieldInt.t(r) || FieldInt.t(s)) return false;
            // In ECDSA terms u1 = s⁻¹·e mod n and u2 = s⁻¹·r mod n. u1 multiplies the base point,
            // u2 the public point, and the two products are then added.
            FieldInt.q(s, orderValue, ref temp, ref sInverse);
            FieldInt.A(sInverse, hashValue, ref temp);
            FieldInt.u(temp, orderValue, ref u1);
            FieldInt.A(sInverse, r, ref temp);
            FieldInt.u(temp, orderValue, ref u2);
            if (fieldType == 24577) {
                CurvePointOps.v(pointX, pointY, primeValue, coefAValue, u1, fieldParam, ref firstX, ref firstY);
                CurvePointOps.v(publicXValue, publicYValue, primeValue, coefAValue, u2, fieldParam, ref secondX, ref secondY);
                CurvePointOps.W(firstX, firstY, secondX, secondY, primeValue, coefAValue, fieldParam, ref pointX, ref pointY);
            } else if (fieldType == 24578) {
                CurvePointOps.Q(pointX, pointY, coefAValue, coefBValue, primeValue, u1, fieldParam, ref firstX, ref firstY);
                CurvePointOps.Q(publicXValue, publicYValue, coefAValue, coefBValue, primeValue, u2, fieldParam, ref secondX, ref secondY);
                CurvePointOps.S(firstX, firstY, secondX, secondY, coefAValue, primeValue, fieldParam, ref pointX, ref pointY);
            } else {
                throw new CryptographicException("Unsupported field");
            }
            // A result whose s field is 0 is rejected before comparison; otherwise its x, reduced
            // by the order, must equal r.
            if (pointX.s == 0) return false;
            FieldInt.u(pointX, orderValue, ref temp);
            return FieldInt.l(temp, r);
        }

        /// <summary>
        /// Static shared-secret derivation from a raw private scalar and the peer's key; it does
        /// not read this instance's keyData. Peers for which C() or V() holds use EdPointMath
        /// routines on the peer's fi bytes, giving 32 and 56 bytes. All other peers go through
        /// prime-curve multiplication of the peer point (x, fh) by the scalar.
        /// </summary>
        public static byte[] DeriveSecret(byte[] privateKey, CngKeyData peerKey, bool applyCofactor) {
            byte[] secret;
            if (peerKey.C()) {
                secret = new byte[32];
                EdPointMath.W(privateKey, peerKey.fi, secret);
                return secret;
            } else if (peerKey.V()) {
                secret = new byte[56];
                EdPointMath.Z(privateKey, peerKey.fi, secret);
                return secret;
            }
            CurveParameters curve = peerKey.w();
            byte[] peerX = peerKey.x;
            byte[] peerY = peerKey.fh;
            byte[] scalar = privateKey;
            byte[] order = (curve).i;
            byte[] prime = (curve).b;
            byte[] coefA = (curve).U;
            byte[] coefB = (curve).kw;
            int fieldParam = curve.h;
            int fieldType = curve.l;
            FieldInt peerXValue = new FieldInt();
            FieldInt peerYValue = new FieldInt();
            FieldInt coefAValue = new FieldInt();
            FieldInt coefBValue = new FieldInt();
            FieldInt orderValue = new FieldInt();
            FieldInt primeValue = new FieldInt();
            FieldInt scalarValue = new FieldInt();
            FieldInt resultX = new FieldInt();
            FieldInt resultY = new FieldInt();
            // Unlike the signing paths, the peer coordinates and coefficients are loaded directly
            // with FieldInt.W rather than through CurveParameters.J.
            FieldInt.W(peerX, 0, peerX.Length, peerXValue);
            FieldInt.W(peerY, 0, peerY.Length, peerYValue);
            FieldInt.W(order, 0, order.Length, orderValue);
            FieldInt.W(scalar, 0, scalar.Length, scalarValue);
            FieldInt.W(prime, 0, prime.Length, primeValue);
            FieldInt.W(coefA, 0, coefA.Length, coefAValue);
            FieldInt.W(coefB, 0, coefB.Length, coefBValue);
            // Folds the cofactor kz into the scalar by running kz − 1 passes of FieldInt.V against
            // the saved original; kz = 4, for example, runs three passes. Curves with kz of 1 or
            // less, or a false applyCofactor, skip it.
            if (applyCofactor && curve.kz > 1) {
                FieldInt scalarCopy = new FieldInt();
                FieldInt.D(ref scalarCopy, scalarValue);
                for (int index = 1; index < curve.kz; ++index) {
                    FieldInt.V(scalarValue, scalarCopy, scalarValue);
                }
            }
            if (fieldType == 24577) {
                CurvePointOps.v(peerXValue, peerYValue, primeValue, coefAValue, scalarValue, fieldParam, ref resultX, ref resultY);
            } else if (fieldType == 24578) {
                CurvePointOps.Q(peerXValue, peerYValue, coefAValue, coefBValue, primeValue, scalarValue, fieldParam, ref resultX, ref resultY);
            } else {
                throw new CryptographicException("Unsupported field");
            }
            // resultX.s is multiplied by 4 to get the encoding length in bytes. When that exceeds
            // the field width from curve.n() rounded up to bytes, only the trailing bytes are
            // kept; for example, s = 17 on a 521-bit field encodes 68 bytes, trimmed to the last
            // 66.
            int byteCount = (resultX.s * 4);
            byte[] resultBytes = CurvePointOps.S(resultX, byteCount);
            int fieldBytes = curve.n();
            fieldBytes = (fieldBytes + 7) >> 3;
            if (resultBytes.Length > fieldBytes) {
                secret = new byte[fieldBytes];
                System.Array.Copy(resultBytes, resultBytes.Length - fieldBytes, secret, 0, fieldBytes);
                return secret;
            } else {
                return resultBytes;
            }
        }

        /// <summary>
        /// Needs both EdDSA halves, of equal length. Ed25519 keys produce 64 bytes, with the
        /// variant picked as follows: prehash mode uses the prehash signer, an empty context the
        /// plain signer, and any other context the context signer. Ed448 keys produce 114 bytes and
        /// always pass the context, which may be empty.
        /// </summary>
        public byte[] SignEdDsa(byte[] message) {
            byte[] signature;
            if (useCng) throw new CryptographicException("EdDSA is not available in CNG.");
            if (keyData.fn == null || keyData.fi == null || keyData.fn.Length != keyData.fi.Length) throw new CryptographicException("Bad key material.");
            if (keyData.Y()) {
                signature = new byte[64];
                if (prehashed) {
                    SignEd25519Prehashed(message, 0, message.Length, true, context, keyData.fi, keyData.fn, signature);
                } else if (context == null || context.Length < 1) {
                    SignEd25519(message, 0, message.Length, keyData.fi, keyData.fn, signature);
                } else {
                    SignEd25519Context(message, 0, message.Length, context, keyData.fi, keyData.fn, signature);
                }
            } else if (keyData.b()) {
                signature = new byte[114];
                if (prehashed) {
                    SignEd448Prehashed(message, 0, message.Length, true, context, keyData.fi, keyData.fn, signature);
                } else {
                    SignEd448(message, 0, message.Length, context, keyData.fi, keyData.fn, signature);
                }
            } else {
                throw new CryptographicException("Bad key material.");
            }
            return signature;
        }

        /// <summary>
        /// Returns false, without throwing, for a public key whose length differs from keyData.O(),
        /// a signature of the wrong size (64 for Ed25519, 114 for Ed448) or any other key kind. The
        /// variant choice mirrors SignEdDsa so both sides hash the same way.
        /// </summary>
        public bool VerifyEdDsa(byte[] message, byte[] signature) {
            if (useCng) throw new CryptographicException("EdDSA is not available in CNG.");
            if (keyData.fi == null || keyData.fi.Length != keyData.O()) return false;
            if (keyData.Y()) {
                if (signature.Length != 64) return false;
                if (prehashed) {
                    return VerifyEd25519Prehashed(message, 0, message.Length, true, context, keyData.fi, signature);
                } else if (context == null || context.Length < 1) {
                    return VerifyEd25519(message, 0, message.Length, keyData.fi, signature);
                } else {
                    return VerifyEd25519Context(message, 0, message.Length, context, keyData.fi, signature);
                }
            } else if (keyData.b()) {
                if (signature.Length != 114) return false;
                if (IsPrehashed()) return VerifyEd448Prehashed(message, 0, message.Length, true, context, keyData.fi, signature); else return VerifyEd448(message, 0, message.Length, context, keyData.fi, signature);
            }
            return false;
        }

        /// <summary>
        /// Turns a DER-parsed signature into fixed-width r‖s for CNG, padding each half with
        /// CngKeyData.W to CngKeyData.F(curveId). Input that does not parse as DER is taken as
        /// already raw and returned as is.
        /// </summary>
        protected static byte[] PadSignatureComponents(byte[] signature, int curveId) {
            SignatureParts parts = new SignatureParts();
            bool isDer = CryptoProvider.u(signature, parts);
            if (!isDer) return signature;
            int componentLength = CngKeyData.F(curveId);
            parts.L = ((byte[])(CngKeyData.W(parts.L, componentLength)));
            parts.K = ((byte[])(CngKeyData.W(parts.K, componentLength)));
            byte[] result = new byte[(parts).L.Length + (parts).K.Length];
            System.Array.Copy(parts.L, 0, result, 0, (parts).L.Length);
            System.Array.Copy(parts.K, 0, result, (parts).L.Length, (parts).K.Length);
            return result;
        }

        /// <summary>
        /// Splits CNG's raw r‖s output at its midpoint and hands both halves to CryptoProvider.l:
        /// 64 bytes become 32 + 32, and 132 become 66 + 66.
        /// </summary>
        protected static byte[] ConcatHalves(byte[] signature) {
            byte[] r = new byte[signature.Length / 2];
            byte[] s = new byte[r.Length];
            System.Array.Copy(signature, 0, r, 0, r.Length);
            System.Array.Copy(signature, r.Length, s, 0, s.Length);
            return CryptoProvider.l(r, s);
        }

        /// <summary>
        /// Pure Ed25519 signing in the RFC 8032 layout. SHA-512 of the 32-byte secret gives a
        /// 64-byte expansion: the first half is clamped into the scalar, and the second half
        /// prefixes the message for the nonce hash. EdPointMath.u writes R into signature bytes
        /// 0–31, and EdPointMath.V writes S into bytes 32–63.
        /// </summary>
        private static void SignEd25519(byte[] message, int offset, int length, byte[] publicKey, byte[] secretKey, byte[] signature) {

            if (secretKey.Length != 32 || publicKey.Length != 32) throw new CryptographicException("Bad key parameter length");
            if (signature.Length < 64) throw new CryptographicException("Bad signature parameter length");
            ScalarValue noncePoint = new ScalarValue();
            System.Security.Cryptography.HashAlgorithm sha512 = CryptoProvider.E("SHA512");
            byte[] expandedKey = sha512.ComputeHash(secretKey, 0, secretKey.Length);
            // Clamping: & 248 clears the low three bits of byte 0, and (& 63) | 64 clears the top
            // bit of byte 31 and sets the bit below it.
            expandedKey[0] = (byte)(expandedKey[0] & 248);
            expandedKey[31] = (byte)((expandedKey[31] & 63) | 64);
            // Resets the hash object after ComputeHash so the same instance can take the
            // incremental nonce input.
            sha512.Initialize();
            // Bytes 32–63 of the expansion are the secret prefix; the message follows them in the
            // same hash.
            sha512.TransformBlock(expandedKey, 32, 32, expandedKey, 32);
            sha512.TransformFinalBlock(message, offset, length);
            byte[] nonce = CryptoProvider.s(sha512);
            // Each 64-byte digest passes through EdPointMath.p before it is used as a scalar; the
            // challenge gets the same treatment.
            EdPointMath.p(nonce);
            EdPointMath.G(ref noncePoint, nonce);
            EdPointMath.u(signature, noncePoint);
            sha512.Initialize();
            // The challenge input is R (signature bytes 0–31), then the public key, then the
            // message; every verifier hashes in this same order.
            sha512.TransformBlock(signature, 0, 32, signature, 0);
            sha512.TransformBlock(publicKey, 0, 32, publicKey, 0);
            sha512.TransformFinalBlock(message, offset, length);
            byte[] challenge = CryptoProvider.s(sha512);
            EdPointMath.p(challenge);
            EdPointMath.V(signature, 32, challenge, expandedKey, nonce);
        }

        /// <summary>
        /// Same steps as SignEd25519, but both hashes start with the Ed25519ContextDomain bytes,
        /// the context length from ByteBufferHelper.b and the context itself. Context must be 1 to
        /// 255 bytes, since an empty context is routed to the plain signer.
        /// </summary>
        private static void SignEd25519Context(byte[] message, int offset, int length, byte[] context, byte[] publicKey, byte[] secretKey, byte[] signature) {

            if (secretKey.Length != 32 || publicKey.Length != 32) throw new CryptographicException("Bad key parameter length");
            if (context.Length < 1 || 255 < context.Length) throw new CryptographicException("Bad context parameter length");
            if (signature.Length < 64) throw new CryptographicException("Bad signature parameter length");
            ScalarValue noncePoint = new ScalarValue();
            System.Security.Cryptography.HashAlgorithm sha512 = CryptoProvider.E("SHA512");
            byte[] expandedKey = sha512.ComputeHash(secretKey);
            expandedKey[0] = (byte)(expandedKey[0] & 248);
            expandedKey[31] = (byte)((expandedKey[31] & 63) | 64);
            sha512.Initialize();
            sha512.TransformBlock(Ed25519ContextDomain, 0, Ed25519ContextDomain.Length, Ed25519ContextDomain, 0);
            byte[] contextLength = ByteBufferHelper.b(context.Length);
            sha512.TransformBlock(contextLength, 0, contextLength.Length, contextLength, 0);
            sha512.TransformBlock(context, 0, context.Length, context, 0);
            sha512.TransformBlock(expandedKey, 32, 32, expandedKey, 32);
            sha512.TransformFinalBlock(message, offset, length);
            byte[] nonce = CryptoProvider.s(sha512);
            EdPointMath.p(nonce);
            EdPointMath.G(ref noncePoint, nonce);
            EdPointMath.u(signature, noncePoint);
            sha512.Initialize();
            sha512.TransformBlock(Ed25519ContextDomain, 0, Ed25519ContextDomain.Length, Ed25519ContextDomain, 0);
            sha512.TransformBlock(contextLength, 0, contextLength.Length, contextLength, 0);
            sha512.TransformBlock(context, 0, context.Length, context, 0);
            sha512.TransformBlock(signature, 0, 32, signature, 0);
            sha512.TransformBlock(publicKey, 0, 32, publicKey, 0);
            sha512.TransformFinalBlock(message, offset, length);
            byte[] challenge = CryptoProvider.s(sha512);
            EdPointMath.p(challenge);
            EdPointMath.V(signature, 32, challenge, expandedKey, nonce);
        }

        /// <summary>
        /// Ed25519ph. The message is first reduced to a 64-byte SHA-512 value, or must already be
        /// exactly 64 bytes when isPrehashed. Both later hashes start with the Ed25519PrehashDomain
        /// bytes, the context length and the context, and take the message hash in place of the
        /// message. Unlike the context signer, an empty context is allowed.
        /// </summary>
        private static void SignEd25519Prehashed(byte[] message, int offset, int length, bool isPrehashed, byte[] context, byte[] publicKey, byte[] secretKey, byte[] signature) {

            if (secretKey.Length != 32 || publicKey.Length != 32) throw new CryptographicException("Bad key parameter length");
            if (context.Length > 255) throw new CryptographicException("Bad context parameter length");
            if (signature.Length < 64) throw new CryptographicException("Bad signature parameter length");
            ScalarValue noncePoint = new ScalarValue();
            System.Security.Cryptography.HashAlgorithm sha512 = CryptoProvider.E("SHA512");
            byte[] messageHash;
            if (isPrehashed) {
                if (length != 64) throw new CryptographicException("Bad message hash length");
                messageHash = new byte[length];
                System.Array.Copy(message, offset, messageHash, 0, length);
            } else {
                messageHash = sha512.ComputeHash(message, offset, length);
                // Reset after hashing the message so the key expansion below starts from a fresh
                // state.
                sha512.Initialize();
            }
            byte[] expandedKey = sha512.ComputeHash(secretKey, 0, secretKey.Length);
            expandedKey[0] = (byte)(expandedKey[0] & 248);
            expandedKey[31] = (byte)((expandedKey[31] & 63) | 64);
            sha512.Initialize();
            sha512.TransformBlock(Ed25519PrehashDomain, 0, Ed25519PrehashDomain.Length, Ed25519PrehashDomain, 0);
            byte[] contextLength = ByteBufferHelper.b(context.Length);
            sha512.TransformBlock(contextLength, 0, contextLength.Length, contextLength, 0);
            sha512.TransformBlock(context, 0, context.Length, context, 0);
            sha512.TransformBlock(expandedKey, 32, 32, expandedKey, 32);
            sha512.TransformFinalBlock(messageHash, 0, messageHash.Length);
            byte[] nonce = CryptoProvider.s(sha512);
            EdPointMath.p(nonce);
            EdPointMath.G(ref noncePoint, nonce);
            EdPointMath.u(signature, noncePoint);
            sha512.Initialize();
            sha512.TransformBlock(Ed25519PrehashDomain, 0, Ed25519PrehashDomain.Length, Ed25519PrehashDomain, 0);
            sha512.TransformBlock(contextLength, 0, contextLength.Length, contextLength, 0);
            sha512.TransformBlock(context, 0, context.Length, context, 0);
            sha512.TransformBlock(signature, 0, 32, signature, 0);
            sha512.TransformBlock(publicKey, 0, 32, publicKey, 0);
            sha512.TransformFinalBlock(messageHash, 0, messageHash.Length);
            byte[] challenge = CryptoProvider.s(sha512);
            EdPointMath.p(challenge);
            EdPointMath.V(signature, 32, challenge, expandedKey, nonce);
        }

        /// <summary>
        /// Rejects a signature whose last byte has any of its top three bits set (mask 224), and a
        /// public key EdPointMath.s cannot decode. It then recomputes the challenge from R, key and
        /// message, and lets EdPointMath.Q combine challenge, public point and S. The result is
        /// accepted only if its 32-byte encoding from EdPointMath.l matches R byte for byte.
        /// </summary>
        private static bool VerifyEd25519(byte[] message, int offset, int length, byte[] publicKey, byte[] signature) {

            if (publicKey.Length != 32) throw new CryptographicException("Bad public key parameter length");
            if (signature.Length != 64) throw new CryptographicException("Bad signature parameter length");
            ScalarValue publicPoint = new ScalarValue();
            ReducedScalar checkPoint = new ReducedScalar();
            System.Security.Cryptography.HashAlgorithm sha512 = CryptoProvider.E("SHA512");
            if ((byte)(signature[63] & 224) != 0 || !EdPointMath.s(ref publicPoint, publicKey)) {
                return false;
            }
            byte[] sPart = new byte[32];
            System.Array.Copy(signature, 32, sPart, 0, 32);
            sha512.TransformBlock(signature, 0, 32, signature, 0);
            sha512.TransformBlock(publicKey, 0, 32, publicKey, 0);
            sha512.TransformFinalBlock(message, offset, length);
            byte[] challenge = CryptoProvider.s(sha512);
            EdPointMath.p(challenge);
            EdPointMath.Q(ref checkPoint, challenge, publicPoint, sPart);
            byte[] encoded = new byte[32];
            EdPointMath.l(encoded, checkPoint);
            // Returns at the first differing byte of the re-encoded point and R.
            for (int i = 0; i < 32; ++i) {
                if (encoded[i] != signature[i]) return false;
            }
            return true;
        }

        /// <summary>
        /// Context variant of VerifyEd25519. The challenge hash is prefixed with
        /// Ed25519ContextDomain, the context length and the context, exactly as SignEd25519Context
        /// hashes them, and context length must be 1 to 255.
        /// </summary>
        private static bool VerifyEd25519Context(byte[] message, int offset, int length, byte[] context, byte[] publicKey, byte[] signature) {

            if (publicKey.Length != 32) throw new CryptographicException("Bad public key parameter length");
            if (signature.Length != 64) throw new CryptographicException("Bad signature parameter length");
            if (context.Length < 1 || 255 < context.Length) throw new CryptographicException("Bad context parameter length");
            ScalarValue publicPoint = new ScalarValue();
            ReducedScalar checkPoint = new ReducedScalar();
            System.Security.Cryptography.HashAlgorithm sha512 = CryptoProvider.E("SHA512");
            if ((byte)(signature[63] & 224) != 0 || !EdPointMath.s(ref publicPoint, publicKey)) {
                return false;
            }
            byte[] sPart = new byte[32];
            System.Array.Copy(signature, 32, sPart, 0, 32);
            byte[] contextLength = ByteBufferHelper.b(context.Length);
            sha512.TransformBlock(Ed25519ContextDomain, 0, Ed25519ContextDomain.Length, Ed25519ContextDomain, 0);
            sha512.TransformBlock(contextLength, 0, contextLength.Length, contextLength, 0);
            sha512.TransformBlock(context, 0, context.Length, context, 0);
            sha512.TransformBlock(signature, 0, 32, signature, 0);
            sha512.TransformBlock(publicKey, 0, 32, publicKey, 0);
            sha512.TransformFinalBlock(message, offset, length);
            byte[] challenge = CryptoProvider.s(sha512);
            EdPointMath.p(challenge);
            EdPointMath.Q(ref checkPoint, challenge, publicPoint, sPart);
            byte[] encoded = new byte[32];
            EdPointMath.l(encoded, checkPoint);
            for (int i = 0; i < 32; ++i) {
                if (encoded[i] != signature[i]) return false;
            }
            return true;
        }

        /// <summary>
        /// Prehash variant of VerifyEd25519. The message is hashed first, or must already be a
        /// 64-byte hash, and the challenge is prefixed with Ed25519PrehashDomain, context length
        /// and context, matching SignEd25519Prehashed.
        /// </summary>
        private static bool VerifyEd25519Prehashed(byte[] message, int offset, int length, bool isPrehashed, byte[] context, byte[] publicKey, byte[] signature) {

            if (publicKey.Length != 32) throw new CryptographicException("Bad public key parameter length");
            if (signature.Length != 64) throw new CryptographicException("Bad signature parameter length");
            if (context.Length > 255) throw new CryptographicException("Bad context parameter length");
            ScalarValue publicPoint = new ScalarValue();
            ReducedScalar checkPoint = new ReducedScalar();
            if ((byte)(signature[63] & 224) != 0 || !EdPointMath.s(ref publicPoint, publicKey)) return false;
            System.Security.Cryptography.HashAlgorithm sha512 = CryptoProvider.E("SHA512");
            byte[] messageHash;
            if (isPrehashed) {
                if (length != 64) throw new CryptographicException("Bad message hash length");
                messageHash = new byte[length];
                System.Array.Copy(message, offset, messageHash, 0, length);
            } else {
                messageHash = sha512.ComputeHash(message, offset, length);
                sha512.Initialize();
            }
            byte[] sPart = new byte[32];
            System.Array.Copy(signature, 32, sPart, 0, 32);
            byte[] contextLength = ByteBufferHelper.b(context.Length);
            sha512.TransformBlock(Ed25519PrehashDomain, 0, Ed25519PrehashDomain.Length, Ed25519PrehashDomain, 0);
            sha512.TransformBlock(contextLength, 0, contextLength.Length, contextLength, 0);
            sha512.TransformBlock(context, 0, context.Length, context, 0);
            sha512.TransformBlock(signature, 0, 32, signature, 0);
            sha512.TransformBlock(publicKey, 0, 32, publicKey, 0);
            sha512.TransformFinalBlock(messageHash, 0, messageHash.Length);
            byte[] challenge = CryptoProvider.s(sha512);
            EdPointMath.p(challenge);
            EdPointMath.Q(ref checkPoint, challenge, publicPoint, sPart);
            byte[] encoded = new byte[32];
            EdPointMath.l(encoded, checkPoint);
            for (int i = 0; i < 32; ++i) {
                if (encoded[i] != signature[i]) return false;
            }
            return true;
        }

        /// <summary>
        /// Ed448 signing with SHAKE256 configured through P(912). The 57-byte secret expands into a
        /// clamped scalar half (bytes 0–56) and a prefix half (bytes 57–113). Every hash starts
        /// with Ed448ContextDomain, the context length and the context, even when the context is
        /// empty. R fills signature bytes 0–56, S fills 57–112, and byte 113 is set to zero.
        /// </summary>
        private static void SignEd448(byte[] message, int offset, int length, byte[] context, byte[] publicKey, byte[] secretKey, byte[] signature) {

            if (secretKey.Length != 57 || publicKey.Length != 57) throw new CryptographicException("Bad key parameter length");
            if (context.Length > 255) throw new CryptographicException("Bad context parameter length");
            if (signature.Length != 114) throw new CryptographicException("Bad signature parameter length");
            ExtendedPoint noncePoint = new ExtendedPoint();
            Shake256Hash shake = new Shake256Hash();
            shake.P(912);
            byte[] expandedKey = shake.ComputeHash(secretKey, 0, 57);
            // Clamping: & 252 clears the two low bits of byte 0, and | 128 sets the top bit of
            // byte 55.
            expandedKey[0] = (byte)(expandedKey[0] & 252);
            expandedKey[55] = (byte)(expandedKey[55] | 128);
            uint[] secretScalar = new uint[14];
            EdPointMath.oE(ref secretScalar, expandedKey);
            // Each reuse of the SHAKE object pairs Initialize with P(912), so every hash runs with
            // the same setting.
            shake.Initialize();
            shake.P(912);
            shake.TransformBlock(Ed448ContextDomain, 0, Ed448ContextDomain.Length, Ed448ContextDomain, 0);
            byte[] contextLength = ByteBufferHelper.b(context.Length);
            shake.TransformBlock(contextLength, 0, contextLength.Length, contextLength, 0);
            shake.TransformBlock(context, 0, context.Length, context, 0);
            shake.TransformBlock(expandedKey, 57, 57, expandedKey, 57);
            shake.TransformFinalBlock(message, offset, length);
            byte[] nonceHash = CryptoProvider.s(shake);
            uint[] nonce = new uint[14];
            EdPointMath.yJ(ref nonce, nonceHash, nonceHash.Length);
            EdPointMath.To(noncePoint, nonce);
            EdPointMath.ou(signature, noncePoint);
            shake.Initialize();
            shake.P(912);
            shake.TransformBlock(Ed448ContextDomain, 0, Ed448ContextDomain.Length, Ed448ContextDomain, 0);
            shake.TransformBlock(contextLength, 0, contextLength.Length, contextLength, 0);
            shake.TransformBlock(context, 0, context.Length, context, 0);
            shake.TransformBlock(signature, 0, 57, signature, 0);
            shake.TransformBlock(publicKey, 0, 57, publicKey, 0);
            shake.TransformFinalBlock(message, offset, length);
            byte[] challengeHash = CryptoProvider.s(shake);
            uint[] challenge = new uint[14];
            EdPointMath.yJ(ref challenge, challengeHash, challengeHash.Length);
            // Nonce, challenge and secret scalar are each 14 words. EdPointMath.V combines them
            // into S inside the nonce array, and yu then writes it out as 56 bytes.
            EdPointMath.V(ref nonce, 14, challenge, 14, secretScalar, 14, -1);
            byte[] sBytes = new byte[56];
            EdPointMath.yu(ref sBytes, nonce, 56);
            System.Array.Copy(sBytes, 0, signature, 57, 56);
            signature[113] = 0;
        }

        /// <summary>
        /// Ed448ph. When not prehashed, the message is hashed into messageHash with SHAKE256 set by
        /// P(512); when prehashed it must already be 64 bytes. The rest matches SignEd448, except
        /// that Ed448PrehashDomain replaces Ed448ContextDomain and messageHash replaces the
        /// message.
        /// </summary>
        private static void SignEd448Prehashed(byte[] message, int offset, int length, bool isPrehashed, byte[] context, byte[] publicKey, byte[] secretKey, byte[] signature) {

            if (secretKey.Length != 57 || publicKey.Length != 57) throw new CryptographicException("Bad key parameter length");
            if (context.Length > 255) throw new CryptographicException("Bad context parameter length");
            if (signature.Length != 114) throw new CryptographicException("Bad signature parameter length");
            ExtendedPoint noncePoint = new ExtendedPoint();
            Shake256Hash shake = new Shake256Hash();
            byte[] messageHash;
            if (isPrehashed) {
                if (length != 64) throw new CryptographicException("Bad message hash length");
                messageHash = new byte[length];
                System.Array.Copy(message, offset, messageHash, 0, length);
            } else {
                shake.P(512);
                messageHash = shake.ComputeHash(message, offset, length);
            }
            shake.Initialize();
            shake.P(912);
            byte[] expandedKey = shake.ComputeHash(secretKey, 0, 57);
            expandedKey[0] = (byte)(expandedKey[0] & 252);
            expandedKey[55] = (byte)(expandedKey[55] | 128);
            uint[] secretScalar = new uint[14];
            EdPointMath.oE(ref secretScalar, expandedKey);
            shake.Initialize();
            shake.P(912);
            shake.TransformBlock(Ed448PrehashDomain, 0, Ed448PrehashDomain.Length, Ed448PrehashDomain, 0);
            byte[] contextLength = ByteBufferHelper.b(context.Length);
            shake.TransformBlock(contextLength, 0, contextLength.Length, contextLength, 0);
            shake.TransformBlock(context, 0, context.Length, context, 0);
            shake.TransformBlock(expandedKey, 57, 57, expandedKey, 57);
            shake.TransformFinalBlock(messageHash, 0, messageHash.Length);
            byte[] nonceHash = CryptoProvider.s(shake);
            uint[] nonce = new uint[14];
            EdPointMath.yJ(ref nonce, nonceHash, nonceHash.Length);
            EdPointMath.To(noncePoint, nonce);
            EdPointMath.ou(signature, noncePoint);
            shake.Initialize();
            shake.P(912);
            shake.TransformBlock(Ed448PrehashDomain, 0, Ed448PrehashDomain.Length, Ed448PrehashDomain, 0);
            shake.TransformBlock(contextLength, 0, contextLength.Length, contextLength, 0);
            shake.TransformBlock(context, 0, context.Length, context, 0);
            shake.TransformBlock(signature, 0, 57, signature, 0);
            shake.TransformBlock(publicKey, 0, 57, publicKey, 0);
            shake.TransformFinalBlock(messageHash, 0, messageHash.Length);
            byte[] challengeHash = CryptoProvider.s(shake);
            uint[] challenge = new uint[14];
            EdPointMath.yJ(ref challenge, challengeHash, challengeHash.Length);
            EdPointMath.V(ref nonce, 14, challenge, 14, secretScalar, 14, -1);
            byte[] sBytes = new byte[56];
            EdPointMath.yu(ref sBytes, nonce, 56);
            System.Array.Copy(sBytes, 0, signature, 57, 56);
            signature[113] = 0;
        }

        /// <summary>
        /// Returns false for a nonzero final signature byte, a public key or R that EdPointMath.oq
        /// cannot decode, and an S for which EdPointMath.oE returns 0. It then recomputes the
        /// challenge from context, R, key and message exactly as SignEd448 does. One side is built
        /// from S with EdPointMath.yd, the other from the public point, challenge and R, and oK
        /// compares them after both pass through w.
        /// </summary>
        private static bool VerifyEd448(byte[] message, int offset, int length, byte[] context, byte[] publicKey, byte[] signature) {

            if (publicKey.Length != 57) throw new CryptographicException("Bad public key parameter length");
            if (signature.Length != 114) throw new CryptographicException("Bad signature parameter length");
            if (context.Length > 255) throw new CryptographicException("Bad context parameter length");
            FieldLimbs rightSide = new FieldLimbs();
            FieldLimbs rLimbs = new FieldLimbs();
            FieldLimbs leftSide = new FieldLimbs();
            ProjectivePoint rProjective = new ProjectivePoint();
            ExtendedPoint publicPoint = new ExtendedPoint();
            ExtendedPoint rPoint = new ExtendedPoint();
            if ((byte)(signature[113]) != 0 || !EdPointMath.oq(ref publicPoint, publicKey) || !EdPointMath.oq(ref rPoint, signature)) {
                return false;
            }
            byte[] sBytes = new byte[57];
            uint[] sScalar = new uint[14];
            System.Array.Copy(signature, 57, sBytes, 0, 57);
            if (EdPointMath.oE(ref sScalar, sBytes) == 0) {
                return false;
            }
            Shake256Hash shake = new Shake256Hash();
            shake.P(912);
            shake.TransformBlock(Ed448ContextDomain, 0, Ed448ContextDomain.Length, Ed448ContextDomain, 0);
            byte[] contextLength = ByteBufferHelper.b(context.Length);
            shake.TransformBlock(contextLength, 0, contextLength.Length, contextLength, 0);
            shake.TransformBlock(context, 0, context.Length, context, 0);
            shake.TransformBlock(signature, 0, 57, signature, 0);
            shake.TransformBlock(publicKey, 0, 57, publicKey, 0);
            shake.TransformFinalBlock(message, offset, length);
            byte[] challengeHash = CryptoProvider.s(shake);
            uint[] challenge = new uint[14];
            EdPointMath.yJ(ref challenge, challengeHash, challengeHash.Length);
            uint[] rScalar = new uint[14];
            EdPointMath.oE(ref rScalar, signature);
            EdPointMath.yd(ref leftSide, sScalar, 448);
            EdPointMath.oi(ref rightSide, publicPoint);
            EdPointMath.TT(ref rightSide, challenge);
            EdPointMath.oi(ref rLimbs, rPoint);
            EdPointMath.os(ref rProjective, rLimbs);
            EdPointMath.ow(ref rightSide, rProjective);
            EdPointMath.w(leftSide);
            EdPointMath.w(rightSide);
            return EdPointMath.oK(rightSide, leftSide);
        }

        /// <summary>
        /// Same checks and comparison as VerifyEd448, but the challenge uses Ed448PrehashDomain and
        /// a 64-byte message hash, computed with P(512) when the caller did not prehash.
        /// </summary>
        private static bool VerifyEd448Prehashed(byte[] message, int offset, int length, bool isPrehashed, byte[] context, byte[] publicKey, byte[] signature) {

            if (publicKey.Length != 57) throw new CryptographicException("Bad public key parameter length");
            if (signature.Length != 114) throw new CryptographicException("Bad signature parameter length");
            if (context.Length > 255) throw new CryptographicException("Bad context parameter length");
            FieldLimbs rightSide = new FieldLimbs();
            FieldLimbs rLimbs = new FieldLimbs();
            FieldLimbs leftSide = new FieldLimbs();
            ProjectivePoint rProjective = new ProjectivePoint();
            ExtendedPoint publicPoint = new ExtendedPoint();
            ExtendedPoint rPoint = new ExtendedPoint();
            if ((byte)(signature[113]) != 0 || !EdPointMath.oq(ref publicPoint, publicKey) || !EdPointMath.oq(ref rPoint, signature)) return false;
            byte[] sBytes = new byte[57];
            uint[] sScalar = new uint[14];
            System.Array.Copy(signature, 57, sBytes, 0, 57);
            if (EdPointMath.oE(ref sScalar, sBytes) == 0) return false;
            Shake256Hash shake = new Shake256Hash();
            byte[] messageHash;
            if (isPrehashed) {
                if (length != 64) throw new CryptographicException("Bad message hash length");
                messageHash = new byte[length];
                System.Array.Copy(message, offset, messageHash, 0, length);
            } else {
                shake.P(512);
                messageHash = shake.ComputeHash(message, offset, length);
            }
            shake.Initialize();
            shake.P(912);
            shake.TransformBlock(Ed448PrehashDomain, 0, Ed448PrehashDomain.Length, Ed448PrehashDomain, 0);
            byte[] contextLength = ByteBufferHelper.b(context.Length);
            shake.TransformBlock(contextLength, 0, contextLength.Length, contextLength, 0);
            shake.TransformBlock(context, 0, context.Length, context, 0);
            shake.TransformBlock(signature, 0, 57, signature, 0);
            shake.TransformBlock(publicKey, 0, 57, publicKey, 0);
            shake.TransformFinalBlock(messageHash, 0, messageHash.Length);
            byte[] challengeHash = CryptoProvider.s(shake);
            uint[] challenge = new uint[14];
            EdPointMath.yJ(ref challenge, challengeHash, challengeHash.Length);
            uint[] rScalar = new uint[14];
            EdPointMath.oE(ref rScalar, signature);
            EdPointMath.yd(ref leftSide, sScalar, 448);
            EdPointMath.oi(ref rightSide, publicPoint);
            EdPointMath.TT(ref rightSide, challenge);
            EdPointMath.oi(ref rLimbs, rPoint);
            EdPointMath.os(ref rProjective, rLimbs);
            EdPointMath.ow(ref rightSide, rProjective);
            EdPointMath.w(leftSide);
            EdPointMath.w(rightSide);
            return EdPointMath.oK(rightSide, leftSide);
        }

        /// <summary>
        /// Standard object identifier for elliptic-curve public keys.
        /// </summary>
        public static string EcPublicKeyOid = "1.2.840.10045.2.1";
        /// <summary>
        /// Key-derivation function names spelled as CNG spells them.
        /// </summary>
        public static string HashKdfName = "HASH";
        public static string HmacKdfName = "HMAC";
        public static string TlsPrfKdfName = "TLS_PRF";
        public static string ConcatKdfName = "SP800_56A_CONCAT";
        /// <summary>
        /// Numeric ids, in order: none, the three ECDSA curves by size, then Ed25519 and Ed448.
        /// They start one higher than keyData.B, where the 256-bit curve is 0.
        /// </summary>
        public static int AlgorithmIdNone = 0;
        public static int AlgorithmIdP256 = 1;
        public static int AlgorithmIdP384 = 2;
        public static int AlgorithmIdP521 = 3;
        public static int AlgorithmIdEd25519 = 4;
        public static int AlgorithmIdEd448 = 5;
        /// <summary>
        /// Key kind codes, numbered after the algorithm ids.
        /// </summary>
        public static int KeyKindEcdsa = 8;
        public static int KeyKindEdDsa = 9;
        public static int KeyKindEcdh = 10;
        public static int KeyKindMixed = 11;
        public static int KeyKindOther = 12;

        /// <summary>
        /// Hashed first in every Ed25519 context-variant hash, signing and verifying alike. It
        /// matches Ed25519PrehashDomain except for the final byte, 0 here and 1 there, which keeps
        /// context and prehash signatures apart.
        /// </summary>
        private static byte[] Ed25519ContextDomain = new byte[] {
            83,
            105,
            103,
            69,
            100,
            50,
            53,
            53,
            49,
            57,
            32,
            110,
            111,
            32,
            69,
            100,
            50,
            53,
            53,
            49,
            57,
            32,
            99,
            111,
            108,
            108,
            105,
            115,
            105,
            111,
            110,
            115,
            0
        };

        /// <summary>
        /// Prefix for every Ed25519ph hash; only its final byte, 1, differs from the context
        /// prefix.
        /// </summary>
        private static byte[] Ed25519PrehashDomain = new byte[] {
            83,
            105,
            103,
            69,
            100,
            50,
            53,
            53,
            49,
            57,
            32,
            110,
            111,
            32,
            69,
            100,
            50,
            53,
            53,
            49,
            57,
            32,
            99,
            111,
            108,
            108,
            105,
            115,
            105,
            111,
            110,
            115,
            1
        };

        /// <summary>
        /// Prefix for every non-prehash Ed448 hash, including those with an empty context; final
        /// byte 0.
        /// </summary>
        private static byte[] Ed448ContextDomain = new byte[] {
            83,
            105,
            103,
            69,
            100,
            52,
            52,
            56,
            0
        };

        /// <summary>
        /// Prefix for Ed448ph hashes; same bytes as Ed448ContextDomain except the final 1.
        /// </summary>
        private static byte[] Ed448PrehashDomain = new byte[] {
            83,
            105,
            103,
            69,
            100,
            52,
            52,
            56,
            1
        };
    }
}
