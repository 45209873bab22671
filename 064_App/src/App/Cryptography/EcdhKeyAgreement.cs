namespace App.Cryptography {
	/// <summary>Implements the key agreement using elliptic curves.</summary>
	/// <remarks>Two endpoints use it to establish a shared secret over an insecure medium, without any
	/// prior knowledge of each other.</remarks>
	internal sealed class EcdhKeyAgreement : KeyAgreement
	{
		/// <summary>
		/// peerKey holds both the curve choice and the other endpoint's public key, so it must
		/// exist before the local key can be generated.
		/// </summary>
		private CngKeyData localKey = null;
		private CngKeyData peerKey = null;

		/// <exclude />
		public override byte[] ExportPublicValue()
		{
			// The exported form depends on the key data's mode: either its encoded form or its raw
			// fi bytes.
			if (this.localKey.G()) {
				return this.localKey.d(false);
			} else {
				return this.localKey.fi;
			}
		}

		/// <exclude />
		public override byte[] GetPaddedPublicValue()
		{
			// Curve public values have a length set by the curve, so they are not padded to
			// KeyBits.
			return ExportPublicValue();
		}

		/// <exclude />
		public override void AssignFirstValue(BigNumber value)
		{

		}

		/// <exclude />
		public override void AssignSecondValue(BigNumber value)
		{

		}

		/// <exclude />
		public override void ComputeSharedSecret()
		{

		}

		/// <exclude />
		public override void GenerateRandomPrivate(int bits)
		{
			// Ignores bits; the key size comes from the curve held in peerKey.
			GetGeneratorBytes();
		}

		/// <exclude />
		public override byte[] GetSharedSecretValue()
		{
			// Nothing is cached here; each call derives the secret again from the current keys.
			if (this.localKey == null)
				throw new System.Security.Cryptography.CryptographicException("Private key is missing. Should not happen.");
			// Both keys must have the same curve id. A null peerKey fails here with a null
			// reference, not with this exception.
			if (localKey.B != peerKey.B)
				throw new System.Security.Cryptography.CryptographicException("Not on the same curve. Should not happen.");

			return CngCurveAlgorithm.DeriveSecret(localKey.G() ? localKey.fa : localKey.fn, peerKey, false);
		}

		/// <exclude />
		public override byte[] GetPaddedSharedSecret()
		{
			return GetSharedSecretValue();	// Curve algorithms are always normalized.
		}

		/// <summary>Generates a new key pair on the current curve.</summary>
		public new void GetGeneratorBytes()
		{
			// The curve id has to be set from peerKey before the export, so SetCurveId or
			// LoadEcParameters must run first.
			CngCurveAlgorithm curve = (CngCurveAlgorithm)CryptoProvider.r("ecdh");
			curve.SetCngMode(false);
			curve.SetCurveId(peerKey.B);
			this.localKey = curve.ExportKeyData(true);
		}

		/// <summary>Sets the local endpoint's key pair.</summary>
		public void SetKeyPair(CngKeyData key)
		{
			localKey = key;
		}

		/// <summary>Sets the other endpoint's public key.</summary>
		public override void SetPeerPublicValue(byte[] value)
		{
			if (peerKey.G()) {
				peerKey.y(value);
				// In this mode KeyBits is set to a length in bytes, not bits. It becomes 0 when no
				// x value is present.
				base.KeyBits = peerKey.x == null ? 0 : peerKey.x.Length;
			} else {
				peerKey.fi = value;
				base.KeyBits = value.Length;
			}
		}

		/// <exclude />
		public void LoadEcParameters(CngKeyData parameters)
		{
			if (peerKey == null)
				peerKey = new CngKeyData();

			this.peerKey.I(parameters, false);
			// The key length is taken from the loaded parameters, replacing any value set earlier.
			base.KeyBits = peerKey.O();
		}

		/// <exclude />
		public void SetCurveId(int curveId)
		{
			if (peerKey == null)
				peerKey = new CngKeyData();

			this.peerKey.B = curveId;
		}

		/// <exclude />
		public void SetTlsCurve(int tlsCurveId, bool setGroupSize)
		{
			int curveId = FromTlsCurveId(tlsCurveId);
			SetCurveId(curveId);

			if (setGroupSize)
			{
				// For curves RequestedGroupSize holds the TLS curve number, not a size in bits.
				this.RequestedGroupSize = tlsCurveId;
			}
		}

		/// <exclude />
		public int GetTlsCurveId()
		{
			return ToTlsCurveId(peerKey.B);
		}

		/// <exclude />
		public static int ToTlsCurveId(int curveId)
		{
			// Ids 3 and 5 both map to TLS 29, and 4 and 6 both map to 30, so converting back
			// always gives 5 or 6.
			switch (curveId) {
				case 0: return 23;
				case 1: return 24;
				case 2: return 25;
				case 3:
				case 5: return 29;
				case 4:
				case 6: return 30;
				default:
					throw new SshException("Unknown ECC curve algorithm.");
			}
		}

		/// <exclude />
		public static int FromTlsCurveId(int tlsCurveId)
		{
			switch (tlsCurveId) {
				case 23: return 0;
				case 24: return 1;
				case 25: return 2;
				case 29: return 5;
				case 30: return 6;
				default:
					throw new SshException("Unknown TLS ECC curve id.");
			}
		}
	}
}
