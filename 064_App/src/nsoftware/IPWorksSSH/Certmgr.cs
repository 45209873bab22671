/*
 * Declares the exception type and the event-argument classes of the certificate manager component.
 * Each args class exposes read-only properties over internal fields, so only code in the same
 * assembly can fill them in before raising an event. Where a certificate is carried, CertEncoded
 * is derived on each read from the raw CertEncodedB bytes and the Charset field instead of being
 * stored.
 */
using nsoftware.IPWorksSSH;
using System;
using App.Cryptography;

namespace nsoftware.IPWorksSSH {
/// <summary>
///   The exception thrown for errors that occur in Certmgr.
/// </summary>
[System.Serializable]
public class IPWorksSSHCertmgrException : IPWorksSSHException {
  public IPWorksSSHCertmgrException() 
      : base() {
  }

  public IPWorksSSHCertmgrException(string msg)
      : base(msg) {
  }

  public IPWorksSSHCertmgrException(string msg, Exception e)
      : base(msg, e) { 
  }

  /// <summary>
  /// The serialization constructor and GetObjectData only pass through to the base class, since the
  /// type adds no fields of its own.
  /// </summary>
  protected IPWorksSSHCertmgrException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) : base(info, context) { }

  [System.Security.SecurityCritical]
  public override void GetObjectData(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) { base.GetObjectData(info, context); }
  /// <summary>
  /// Internal, so only this assembly can wrap an SshException in this type.
  /// </summary>
  internal IPWorksSSHCertmgrException(App.Cryptography.SshException e) : base(e) { }
}

public class CertmgrCertChainEventArgs : EventArgs {

  /// <summary>
  /// Internal and unset by default; CertEncoded passes it along with the raw bytes when decoding.
  /// </summary>
  internal string Charset = null;

  public byte[] CertEncodedB {
    get { return _CertEncodedB; }
  }
  internal byte[] _CertEncodedB = null;

  public string CertEncoded {
    get { return App.Cryptography.CharsetEncoder.e(CertEncodedB, Charset); }
  }

  public string CertSubject {
    get { return _CertSubject; }
  }
  internal string _CertSubject = null;

  public string CertIssuer {
    get { return _CertIssuer; }
  }
  internal string _CertIssuer = null;

  public string CertSerialNumber {
    get { return _CertSerialNumber; }
  }
  internal string _CertSerialNumber = null;

  /// <summary>
  /// Stays 0 until the internal field is assigned, as does TrustInfo.
  /// </summary>
  public int TrustStatus {
    get { return _TrustStatus; }
  }
  internal int _TrustStatus = 0;

  public int TrustInfo {
    get { return _TrustInfo; }
  }
  internal int _TrustInfo = 0;
  
  public CertmgrCertChainEventArgs() : base() {
  }
}

public class CertmgrCertListEventArgs : EventArgs {

  internal string Charset = null;

  public byte[] CertEncodedB {
    get { return _CertEncodedB; }
  }
  internal byte[] _CertEncodedB = null;

  public string CertEncoded {
    get { return App.Cryptography.CharsetEncoder.e(CertEncodedB, Charset); }
  }

  public string CertSubject {
    get { return _CertSubject; }
  }
  internal string _CertSubject = null;

  public string CertIssuer {
    get { return _CertIssuer; }
  }
  internal string _CertIssuer = null;

  public string CertSerialNumber {
    get { return _CertSerialNumber; }
  }
  internal string _CertSerialNumber = null;

  /// <summary>
  /// False unless the internal field is set before the event is raised.
  /// </summary>
  public bool HasPrivateKey {
    get { return _HasPrivateKey; }
  }
  internal bool _HasPrivateKey = false;
  
  public CertmgrCertListEventArgs() : base() {
  }
}

public class CertmgrErrorEventArgs : EventArgs {

  internal string Charset = null;

  public int ErrorCode {
    get { return _ErrorCode; }
  }
  internal int _ErrorCode = 0;

  public string Description {
    get { return _Description; }
  }
  internal string _Description = null;
  
  public CertmgrErrorEventArgs() : base() {
  }
}

public class CertmgrKeyListEventArgs : EventArgs {

  internal string Charset = null;

  public string KeyContainer {
    get { return _KeyContainer; }
  }
  internal string _KeyContainer = null;

  public int KeyType {
    get { return _KeyType; }
  }
  internal int _KeyType = 0;

  public string AlgId {
    get { return _AlgId; }
  }
  internal string _AlgId = null;

  public int KeyLen {
    get { return _KeyLen; }
  }
  internal int _KeyLen = 0;
  
  public CertmgrKeyListEventArgs() : base() {
  }
}

} // End nsoftware.IPWorksSSH namespace
