/*
 * Runs the server side of one SSH connection: key exchange (classic, group-exchange and
 * elliptic-curve Diffie-Hellman), user authentication, channel opening and port-forward requests,
 * with decisions and events passed to the owning SshServer. ProcessPacket sends packets to
 * ProcessKeyExchangePacket until keyExchangeState is 4, then handles service and global requests
 * itself and passes the rest to the base session. ResetForReconnect runs the handshake, then
 * Authenticate under the zs lock. Authenticate loops on user-auth requests and asks the server
 * through ReportAuthResult, which fills one-element bool[] and string[] arrays as out parameters.
 * SendBytes, ReceiveBytes, SendMpInt and ReceiveMpInt store both sides' public values in
 * base-class fields that OnKeyExchangeStart and HandleDhKeyInit read.
 */
namespace App.Cryptography {
/// <summary>
/// Server-side session; Clone is overridden only to throw, so a connection cannot be duplicated
/// through ICloneable.
/// </summary>
internal class SshServerConnection : SshSessionBase, System.ICloneable {
/// <summary>
/// Set only when the owner passed to the constructor is an SshServer; most callbacks below
/// dereference it without a null check.
/// </summary>
private SshServer server = null;
protected internal string ConnectionId = null;
  /// <summary>
  /// Failed authentication requests allowed before Authenticate disconnects; zero or a negative
  /// value removes the limit.
  /// </summary>
  private int maxAuthAttempts = 3;
  /// <summary>
  /// Returned by GetHostKeyAlgorithms and passed to KexAlgorithms.W when the GSSAPI mechanism is
  /// chosen.
  /// </summary>
  private int flags = 0;
  /// <summary>
  /// Returned by iC, which AuthenticateGssapi uses as the target name when context.s() is true.
  /// </summary>
  private string banner = "";
  /// <summary>
  /// Comma-separated list of allowed authentication methods; Authenticate copies it into
  /// methods[0], which the handler may overwrite and which is sent in every failure reply.
  /// </summary>
  private string authMethods = "";
  /// <summary>
  /// Set by SetCompressionAlgorithms, normally from inside an authentication callback;
  /// CheckAuthentication sends it as a banner and then clears it.
  /// </summary>
  private string authMessage = "";
  /// <summary>
  /// Keyboard-interactive prompts filled by ParseOptions; when the list is empty, the server's list
  /// is used instead.
  /// </summary>
  private ObjectList prompts = new ObjectList();
internal SshServerConnection (object owner, System.Net.Sockets.Socket socket, string connectionId) : base(owner, socket, connectionId) {
if (owner is SshServer) {
server = (SshServer) owner; 
}
this.ConnectionId = connectionId; 
}
public string GetConnectionId () {
return this.ConnectionId; 
}
public string GetAddress () {
return ip(); 
}
public int GetHostKeyAlgorithms() {
return flags; 
}
public void SetFlags(int value) {
flags = value; 
}
  public string GetUsername() {
    return authMethods;
  }
  public void SetUsername(string value) {
    authMethods = value;
  }
  public override string iC() {
    return banner;
  }
  public void SetBanner(string value) {
    banner = value;
  }
  public string GetAuthMessage() {
    return authMessage;
  }
  public void SetCompressionAlgorithms(string value) {
    authMessage = value;
  }
  public void SetMaxAuthAttempts(int value) {
    maxAuthAttempts = value;
  }
  /// <summary>
  /// Open state comes from the owning server, not from this connection's socket.
  /// </summary>
  public override bool IsOpen() {
    return server.iV();
  }
  public override void UJ(int timeout) {
    // Zero passes this check; only negative values are rejected.
    if (timeout < 0) {
      throw new SshException(202, "Timeout must be a positive value.");
    }
    base.UJ(timeout);
  }
  /// <summary>
  /// Full handshake and login: base reset, then Authenticate under the zs lock so no other send can
  /// interleave with the user-auth exchange. Any exception, including too many failed attempts, is
  /// logged and followed by D(false, false); an SshException thrown there is ignored so the
  /// original failure is the one reported.
  /// </summary>
  protected internal override void ResetForReconnect() {
    try {
      this.UB(true);
      base.ResetForReconnect();
      lock (zs) {
        Authenticate();
      }
      this.UB();
    } catch (System.Exception ex) {
      string message = "SSH handshake failed: " + SshException.Q(ex);
      LogInfo(message);
      try {
        D(false, false);
      } catch (SshException) {
      }
    }
  }
  /// <summary>
  /// Stores the server's classic DH public value; HandleDhKeyInit writes it into the reply through
  /// GetDhLocalValue.
  /// </summary>
  public override void SendMpInt(BigNumber value) {
    dhLocalValue = value;
  }
  /// <summary>
  /// Stores the client's classic DH public value for OnKeyExchangeStart.
  /// </summary>
  public override void ReceiveMpInt(BigNumber value) {
    dhRemoteValue = value;
  }
  /// <summary>
  /// ECDH path: holds the server's own ephemeral public key (set from ReadAlgorithmList), later
  /// written into the key exchange reply.
  /// </summary>
  public override void SendBytes(byte[] value) {
    clientIvSeed = value;
  }
  /// <summary>
  /// ECDH path: holds the client's ephemeral public key received in HandleDhKeyInit.
  /// </summary>
  public override void ReceiveBytes(byte[] value) {
    serverIvSeed = value;
  }
  /// <summary>
  /// Computes sharedSecret. For ECDH the client key is wrapped in a CngKeyData that reuses the
  /// server key's B value and is combined with the server's private part. Curve25519 sets the raw
  /// bytes directly, while NIST curves load them through y. Classic DH combines the client's value
  /// with dhPrivate and dhPrime.
  /// </summary>
  public override void OnKeyExchangeStart() {
    if (KexAlgorithms.y(keyExchangeAlgorithm)) {
      byte[] secret = null;
      CngKeyData remoteKey = new CngKeyData();
      remoteKey.B = hostKeyParams.B;
      if (keyExchangeAlgorithm.Equals("curve25519-sha256") || keyExchangeAlgorithm.Equals("curve25519-sha256@libssh.org")) {
        remoteKey.fi = serverIvSeed;
        try {
          secret = CngCurveAlgorithm.DeriveSecret(hostKeyParams.fn, remoteKey, false);
        } catch (System.Exception ex) {
          // On failure q is called with 1038 and secret stays null, which the BigNumber
          // constructor below then receives.
          q(1038, SshException.Q(ex));
        }
      } else {
        remoteKey.y(serverIvSeed);
        try {
          secret = CngCurveAlgorithm.DeriveSecret(hostKeyParams.fa, remoteKey, false);
        } catch (System.Exception ex) {
          q(1038, SshException.Q(ex));
        }
      }
      // Sign argument 1 makes the secret bytes read as a non-negative integer.
      sharedSecret = new BigNumber(1, secret);
    } else {
      sharedSecret = dhRemoteValue.w(dhPrivate, dhPrime);
    }
  }
  public override void SetLocalVersion(string value) {
    serverIdentification = value;
  }
  public override void SetRemoteVersion(string value) {
    clientIdentification = value;
  }
  /// <summary>
  /// Returns the stored client identification string.
  /// </summary>
  public override string GetHostKeyName() {
    return clientIdentification;
  }
  public override void SetEncryptionIv(byte[] value) {
    serverKexPayload = value;
  }
  public override void SetCookie(byte[] value) {
    clientKexPayload = value;
  }
  public string GetLocalCertificate() {
    return server.GetKerberosSpn();
  }
  public ObjectList GetEncryptionAlgorithms() {
    // Falls back to the server-wide prompt list when this connection has none, so a per-connection
    // list always takes precedence.
    if (!(prompts == null || prompts.m() <= 0)) return prompts; else return server.GetExtraBanners();
  }
  /// <summary>
  /// Writes the prompt list in the text format that ParseOptions reads: entries separated by ';',
  /// each entry being the prompt text, then ",echo=true" or ",echo=false". Backslash, comma and
  /// semicolon inside the text get a leading backslash. For example, prompts "Code, please" (echo)
  /// and "PIN" (no echo) give "Code\, please,echo=true;PIN,echo=false".
  /// </summary>
  public string GetCompressionAlgorithms() {
    OptionWriter builder;
    int i;
    PromptEntry prompt;
    string text;
    int j;
    char c;
    if (!(prompts != null || prompts.m() != 0)) return ""; else {
      builder = new OptionWriter();
      for (i = 0; i < prompts.m(); i++) {
        if (i > 0) builder.K(';');
        prompt = (PromptEntry) prompts.c(i);
        text = prompt.GetText();
        for (j = 0; j < text.Length; j++) {
          c = text[j];
          if (c == '\\' || c == ',' || c == ';') builder.K('\\');
          builder.K(c);
        }
        builder.y(",echo=" + (prompt.GetFlag() ? "true" : "false"));
      }
      return builder.f();
    }
  }
  /// <summary>
  /// Three-state scanner over the format GetCompressionAlgorithms writes. State 0 collects prompt
  /// text until an unescaped ',', state 1 collects the option name until '=', and state 2 collects
  /// the value until ';'. Old prompts are cleared first. A name that fails the "echo" check or a
  /// value other than true/false stops parsing, keeping the entries already added.
  /// </summary>
  public void ParseOptions(string value) {
    prompts.Clear();
    if (ByteBufferHelper.EW(value)) return;
    value = value.Trim();
    if (value.Length == 0) return;
    OptionWriter text = new OptionWriter();
    OptionWriter option = new OptionWriter();
    int state = 0;
    for (int index = 0; index < value.Length; index++) {
      char c = value[index];
      switch (state) {
        case 0:
          // A backslash takes the next character literally; a backslash as the final character is
          // kept as ordinary text.
          if (c == '\\' && index < value.Length - 1) {
            index++;
            text.K(value[index]);
          }
          else if (c == ',') {
            state = 1;
          }
          else {
            text.K(c);
          }
          break;

        case 1:
          if (c != '=') {
            option.K(c);
          }
          else {
            option.k();
            option.t();
            if (!option.r("echo")) return;
            option.l();
            state = 2;
          }
          break;

        case 2:
          if (c != ';') {
            option.K(c);
          }
          else {
            option.k();
            option.t();
            if(!(option.r("true") || option.r("false"))) return;
            prompts.Add(new PromptEntry(text.f(), option.r("true")));
            text.l();
            option.l();
            state = 0;
          }
          break;
      }
    }
    // The last entry needs no trailing ';', so it is added here when the scan ends while reading a
    // valid value.
    if ((option.r("true") || option.r("false")) && state == 2) {
      prompts.Add(new PromptEntry(text.f(), option.r("true")));
    }
  }
  /// <summary>
  /// Passes the client's list in the first position, the reverse of the parameter order, because
  /// the server is the remote side's responder.
  /// </summary>
  protected internal override string NegotiateAlgorithm(string[] localList, string[] remoteList) {
    return SshSessionBase.FindMatchingAlgorithm(remoteList, localList);
  }
  /// <summary>
  /// After the base class reads the algorithm lists, ECDH methods get their curve and matching hash
  /// and an ephemeral key pair, whose public part is stored through SendBytes. Classic DH generates
  /// its parameters now, while group exchange waits for the client's group request in
  /// SendPacketWithFlag.
  /// </summary>
  protected internal override void ReadAlgorithmList(SftpPacket packet) {
    base.ReadAlgorithmList(packet);
    if (KexAlgorithms.y(keyExchangeAlgorithm)) {
      try {
        CngCurveAlgorithm curve = (CngCurveAlgorithm) CryptoProvider.r("ecdh");
        if (keyExchangeAlgorithm.Equals("ecdh-sha2-nistp256")) {
          curve.SetCurveId(0);
          exchangeHashAlgorithm = CryptoProvider.E("SHA256");
        }
        else if (keyExchangeAlgorithm.Equals("ecdh-sha2-nistp384")) {
          curve.SetCurveId(1);
          exchangeHashAlgorithm = CryptoProvider.E("SHA384");
        }
        else if (keyExchangeAlgorithm.Equals("ecdh-sha2-nistp521")) {
          curve.SetCurveId(2);
          exchangeHashAlgorithm = CryptoProvider.E("SHA512");
        }
        else if (keyExchangeAlgorithm.Equals("curve25519-sha256") || keyExchangeAlgorithm.Equals("curve25519-sha256@libssh.org")) {
          curve.SetCurveId(5);
          exchangeHashAlgorithm = CryptoProvider.E("SHA256");
        }
        // A curve name not matched above leaves the curve id unchanged and still exports a key.
        hostKeyParams = curve.ExportKeyData(true);
        byte[] publicKey = IEngineBase.a;
        if (keyExchangeAlgorithm.Equals("curve25519-sha256") || keyExchangeAlgorithm.Equals("curve25519-sha256@libssh.org")) {
          publicKey = hostKeyParams.fi;
        }
        else {
          publicKey = hostKeyParams.d(false);
        }
        this.SendBytes(publicKey);
      } catch (System.Exception ex) {
        // UB(false) runs before the wrapped exception is thrown as code 1038.
        this.UB(false);
        throw new SshException(1038, SshException.Q(ex));
      }
    }
    else {
      if (!KexAlgorithms.u(keyExchangeAlgorithm)) {
        GenerateDhParameters();
      }
    }
  }
  /// <summary>
  /// Answers a group-exchange request: message 30 carries only the preferred size n, while message
  /// 34 carries min, n and max. The old form gets fixed bounds of 1024 and 8192. The first table
  /// group with size of at least n is chosen. If none qualifies, n below 1024 takes group 0 and
  /// anything larger takes the last group. The prime and generator 2 go back as message 31
  /// (SSH_MSG_KEX_DH_GEX_GROUP).
  /// </summary>
  protected internal void SendPacketWithFlag(SftpPacket packet, bool oldRequest) {
    omitWindowSizes = oldRequest;
    // These base fields hold min, preferred and max group sizes here, despite their window/packet
    // names, as the log line below shows.
    initialWindowSize = oldRequest ? 1024 : packet.E();
    windowSizeField = packet.E();
    initialPacketSize = oldRequest ? 8192 : packet.E();
    int groupIndex = -1;
    LogInfo("Received Diffie-Hellman group exchange request (" + initialWindowSize + "<" + windowSizeField + "<" + initialPacketSize + ").");
    for (int i = 0; i < KexAlgorithms.bcf.Length; i++) {
      if (KexAlgorithms.bcf[i] >= windowSizeField) {
        groupIndex = i;
        break;
      }
    }
    if (groupIndex < 0) {
      if (windowSizeField < 1024) {
        groupIndex = 0;
      }
      else {
        groupIndex = KexAlgorithms.bcf.Length - 1;
      }
    }
    dhPrime = new BigNumber(KexAlgorithms.bcg[groupIndex], 16);
    dhGenerator = new BigNumber("2", 10);
    int bits = dhPrime.P();
    // Generates the server's private value and public value for the chosen prime before the group
    // is sent, so HandleDhKeyInit can reply at once.
    this.SetDhGroup(dhPrime.P());
    LogInfo("Sending Diffie-Hellman group exchange init message. Server selected safe prime with order of " + bits + " bits.");
    packet = SshSessionBase.CreatePacket(31);
    packet.vi(dhPrime.f());
    packet.vi(dhGenerator.f());
    base.SendPacketWithFlag(packet, true);
  }
  /// <summary>
  /// Selects SHA-256 when the negotiated method equals KexAlgorithms.r and SHA-1 otherwise. Then it
  /// draws bits/8 random bytes as the private exponent source; for a 2048-bit prime that is 256
  /// bytes.
  /// </summary>
  protected internal void SetDhGroup(int bits) {
    try {
      if (keyExchangeAlgorithm.Equals(KexAlgorithms.r)) {
        exchangeHashAlgorithm = CryptoProvider.E("SHA256");
      }
      else {
        exchangeHashAlgorithm = CryptoProvider.E("SHA1");
      }
      this.SendDhValue(new BigNumber(CryptoProvider.D(bits / 8)));
    }
    catch (System.Security.Cryptography.CryptographicException ex) {
      string message = "Cannot set diffie-hellman group: " + SshException.Q(ex);
      throw new SshException(1006, message);
    }
  }
  /// <summary>
  /// Handles the client's DH or ECDH init. It stores the client's public value, computes the
  /// exchange hash, and replies with the host key blob, the server's public value and a signature
  /// over the hash. Then it derives session keys. The reply type is 31 (SSH_MSG_KEXDH_REPLY) or 33
  /// (SSH_MSG_KEX_DH_GEX_REPLY) for group exchange.
  /// </summary>
  protected internal void HandleDhKeyInit(SftpPacket packet) {
    byte[] keyBlob = this.GetSignatureKeyBlob(serverHostKeyAlgorithm);
    byte replyType = 31;
    this.SetLocalHostKeyBlob(keyBlob);
    SftpPacket reply;
    string message;
    if (KexAlgorithms.y(keyExchangeAlgorithm)) {
      this.ReceiveBytes(packet.W());
    }
    else {
      this.ReceiveMpInt(new BigNumber(1, packet.W()));
    }
    // The exchange hash must be computed after the client value is stored and before it is signed
    // into the reply.
    ComputeExchangeHash();
    try {
      if (KexAlgorithms.u(keyExchangeAlgorithm)) {
        replyType = 33;
      }
      reply = SshSessionBase.CreatePacket(replyType);
      reply.vi(keyBlob);
      if (KexAlgorithms.y(keyExchangeAlgorithm)) {
        reply.vi(clientIvSeed);
      }
      else {
        reply.vi(GetDhLocalValue().f());
      }
      WriteSignature(reply, GetExchangeHash(), serverHostKeyAlgorithm);
      LogInfo("Sending Diffie-Hellman key exchange reply.");
      base.SendPacketWithFlag(reply, true);
      LogInfo("Diffie-Hellman key exchange complete.");
      DeriveKeys();
      // Unless the session is set to wait for the client's NEWKEYS first, the server sends its own
      // NEWKEYS right after the reply.
      if (!sendLocalKeysAfterRemote) {
        OnNewKeysReceived();
      }
    }
    catch (System.Exception ex) {
      message = "Diffie-Hellman key exchange failed: " + SshException.Q(ex);
      throw new SshException(1000, message);
    }
  }
  /// <summary>
  /// Runs when the client's NEWKEYS arrives; from then on incoming packets use client-to-server
  /// keys.
  /// </summary>
  protected internal override void OnNewKeysSent() {
    LogInfo("Received new key packet from client. Setting client keys.");
    SetupDecryption(clientCipherName, ivClientToServer, encryptionKeyClientToServer, clientMacName, integrityKeyClientToServer, clientCompressionName);
  }
  protected internal override void OnNewKeysReceived() {
    LogInfo("Sending new key packet to client. Setting server keys.");
    // NEWKEYS (21) is sent before outgoing encryption switches, so this packet itself goes out
    // under the old keys.
    base.SendPacketWithFlag(SshSessionBase.CreatePacket(21), true);
    SetupEncryption(serverCipherName, ivServerToClient, encryptionKeyServerToClient, serverMacName, integrityKeyServerToClient, serverCompressionName);
  }
  /// <summary>
  /// Starts the search at the last id used and steps forward modulo GetMaxChannelCount until it
  /// finds an id with no channel. For example, with a count of 4, lastChannelId 2, and ids 2 and 3
  /// in use, id 0 is picked. Returning to the start id means every slot is taken, and the method
  /// throws 1020.
  /// </summary>
  public override ISubsystemHandler AllocateChannel(string channelType) {
    int id = lastChannelId;
    while (ThreadHelper.n(channels, "" + id) != null) {
      id = (id + 1) % this.GetMaxChannelCount();
      if (id == lastChannelId) {
        throw new SshException(1020, "No channels available.");
      }
    }
    lastChannelId = id;
    string key = "" + lastChannelId;
    string channelName = this.ConnectionId + "." + key;
    LogInfo("Attempting to open \"" + channelType + "\" channel [" + channelName + "].");
    ISubsystemHandler channel = this.CreateChannelInstance(this, channelType, channelName);
    channel.K(lastChannelId, GetMaxWindowSize(), GetMaxPacketSize());
    ThreadHelper.t(channels, key, channel);
    return channel;
  }
  /// <summary>
  /// Same free-id search as AllocateChannel, but a full table leads to a refusal packet instead of
  /// an exception. lastChannelId is updated even when the request is then refused.
  /// </summary>
  protected internal override void HandleChannelOpen(SftpPacket packet) {
    int id = lastChannelId;
    bool noChannels = false;
    while (ThreadHelper.n(channels, "" + id) != null) {
      id = (id + 1) % this.GetMaxChannelCount();
      if (id == lastChannelId) {
        noChannels = true;
        break;
      }
    }
    lastChannelId = id;
    string key = "" + lastChannelId;
    string channelName = this.ConnectionId + "." + key;
    string channelType = packet.Q();
    int remoteId = packet.E();
    long remoteWindow = packet.E();
    int remotePacketSize = packet.E();
    // Everything after the standard open fields is passed to the handler as channel-type-specific
    // data.
    byte[] extraData = packet.v(packet.p(), packet.N() - packet.p());
    bool[] accept = new bool[1] {
      false
    };
    // The handler is not consulted when no id is free, so accept stays false.
    if (!noChannels) {
      OnChannelOpenRequest(channelName, channelType, extraData, accept);
    }
    if (!accept[0]) {
      // SSH_MSG_CHANNEL_OPEN_FAILURE with reason 4 (resource shortage) or 2 (connect failed),
      // followed by an empty language tag.
      packet = SshSessionBase.CreatePacket(92);
      packet.vq(remoteId);
      if (noChannels) {
        packet.vq(4);
        packet.vB("No channels available.");
      }
      else {
        packet.vq(2);
        packet.vB("Connection denied by software.");
      }
      packet.vB("");
    }
    else {
      ISubsystemHandler channel = this.CreateChannelInstance(this, channelType, channelName);
      // Local window of 1 MiB and maximum packet of 16384 bytes for channels the client opens;
      // client-side limits are recorded separately by W.
      channel.K(lastChannelId, 1048576, 16384);
      channel.W(remoteId, remoteWindow, remotePacketSize);
      ThreadHelper.t(channels, key, channel);
      // SSH_MSG_CHANNEL_OPEN_CONFIRMATION; the server is told about the channel only after it is
      // stored in channels.
      packet = SshSessionBase.CreatePacket(91);
      packet.vq(channel.mm());
      packet.vq(channel.j());
      packet.vq(channel.o());
      packet.vq(channel.Z());
      this.OnChannelOpened(channel);
    }
    this.SendPacket(packet);
  }
  /// <summary>
  /// The server accepts or refuses a service request through accept[0]. A refusal disconnects with
  /// reason 7 (service not available) instead of replying.
  /// </summary>
  private void HandleServiceRequest(SftpPacket packet) {
    string service = packet.Q();
    bool[] accept;
    SftpPacket reply;
    bool[] result = new bool[1] {
      false
    };
    accept = result;
    server.OnServiceRequest(this.ConnectionId, service, accept);
    if (accept[0]) {
      reply = SshSessionBase.CreatePacket(6);
      reply.vB(service);
      this.SendPacket(reply);
    }
    else {
      Disconnect(7, "Service \"" + service + "\" is not available.");
    }
  }
  /// <summary>
  /// Loops on SSH_MSG_USERAUTH_REQUEST (50) until a method succeeds or the attempt limit is
  /// reached. Each method fills accepted, partial and methods through CheckAuthentication. Success
  /// sends 52 and returns; failure sends 51 with the current method list.
  /// </summary>
  private void Authenticate() {
    int attempts = 0;
    while (true) {
      SftpPacket request = WaitForPacketType(50);
      string user = null;
      if (server.GetUtf8AuthEnabled()) {
        user = request.vd("UTF-8");
      }
      else {
        user = request.Q();
      }
      string service = request.Q();
      string method = request.Q().ToLower();
      string[] methods = new string[1] {
        GetUsername()
      };
      bool[] accepted = new bool[1] {
        false
      };
      bool[] partial = new bool[1] {
        false
      };
      // A "none" request that fails gets a failure reply listing the methods, and the next request
      // is read in its place without counting an attempt. The method name re-read here is not
      // lower-cased.
      if (ByteBufferHelper.R(method, "none")) {
        CheckAuthentication(user, service, method, "", accepted, partial, methods, "");
        if (!accepted[0]) {
          SendAuthFailure(methods, false);
          request = WaitForPacketType(50);
          if (server.GetUtf8AuthEnabled()) {
            user = request.vd("UTF-8");
          }
          else {
            user = request.Q();
          }
          service = request.Q();
          method = request.Q();
        }
      }
      if (!ByteBufferHelper.R(method, "none")) {
        string[] allowed = ByteBufferHelper.j(methods[0], ",");
        bool hasSignature = false;
        // A method not in the allowed list is left unaccepted, so the failure branch below sends
        // the one failure reply for this request.
        if (!ByteBufferHelper.w(allowed, method)) {
          accepted[0] = false;
        }
        else if (ByteBufferHelper.R(method, "password")) {
          // For password this flag is the change-password bit; it is read only to move past it.
          hasSignature = request.u();
          string password = null;
          if (server.GetUtf8AuthEnabled()) {
            password = request.vd("UTF-8");
          }
          else {
            password = request.Q();
          }
          CheckAuthentication(user, service, method, password, accepted, partial, methods, "");
        }
        else if (ByteBufferHelper.R(method, "publickey")) {
          hasSignature = request.u();
          string keyAlgorithm = request.Q();
          byte[] keyBlob = request.W();
          string keyText = null;
          // The key blob is rewrapped as a PEM-style text block (certificate or SSH2 public key)
          // before it is handed to the handler.
          if (SshSessionBase.IsX509Algorithm(keyAlgorithm)) {
            keyText = ByteBufferHelper.Er(ByteBufferHelper.J(keyBlob, "CERTIFICATE", 4));
          }
          else {
            keyText = ByteBufferHelper.Er(ByteBufferHelper.J(keyBlob, "SSH2 PUBLIC KEY", 4));
          }
          CheckAuthentication(user, service, method, keyText, accepted, partial, methods, keyAlgorithm);
          if (accepted[0]) {
            // A query without a signature is answered with SSH_MSG_USERAUTH_PK_OK (60). The
            // client's follow-up request is then fully re-parsed and checked again, and it must
            // also be publickey.
            if (!hasSignature) {
              SftpPacket keyOk = SshSessionBase.CreatePacket(60);
              keyOk.vB(keyAlgorithm);
              keyOk.vi(keyBlob);
              request = SendAndWaitForReply(keyOk, (byte) 50);
              if (server.GetUtf8AuthEnabled()) {
                user = request.vd("UTF-8");
              }
              else {
                user = request.Q();
              }
              service = request.Q();
              method = request.Q().ToLower();
              hasSignature = request.u();
              keyAlgorithm = request.Q();
              keyBlob = request.W();
              if (SshSessionBase.IsX509Algorithm(keyAlgorithm)) {
                keyText = ByteBufferHelper.Er(ByteBufferHelper.J(keyBlob, "CERTIFICATE", 4));
              }
              else {
                keyText = ByteBufferHelper.Er(ByteBufferHelper.J(keyBlob, "SSH2 PUBLIC KEY", 4));
              }
              accepted[0] = false;
              if (ByteBufferHelper.R(method, "publickey")) {
                CheckAuthentication(user, service, method, keyText, accepted, partial, methods, keyAlgorithm);
              }
            }
            if (hasSignature && accepted[0]) {
              CertificateData key;
              if (SshSessionBase.IsX509Algorithm(keyAlgorithm)) {
                key = new CertificateData(keyBlob);
              }
              else {
                key = new CertificateData(10, keyBlob, "", "*");
              }
              SftpPacket signedData = new SftpPacket();
              // The signed data is the session id followed by the request bytes up to the current
              // read position, which now sits just before the signature field.
              signedData.vi(GetSessionId());
              signedData.W(request.v(0, request.p()));
              byte[] data = signedData.m();
              byte[] signature = request.W();
              accepted[0] = VerifySignature(key, keyAlgorithm, signature, data);
            }
            else {
              accepted[0] = false;
            }
          }
        }
        else if (ByteBufferHelper.R(method, "keyboard-interactive")) {
          // promptIndex counts prompts sent and answerCount counts answers accepted. Each answer
          // is checked as "keyboard-interactive-1", "-2", and so on. A new round is sent only if
          // the prompt list grew during the checks. Once every prompt is answered, a final check
          // with method "keyboard-interactive" and an empty credential decides the result.
          int promptIndex = 0;
          int answerCount = 0;
          do {
            // SSH_MSG_USERAUTH_INFO_REQUEST: empty name, the server's GetKerberosSpn text as
            // instruction, and an empty language tag, followed by only the prompts not yet sent.
            SftpPacket infoRequest = SshSessionBase.CreatePacket(60);
            infoRequest.D("", "UTF-8");
            infoRequest.D(GetLocalCertificate(), "UTF-8");
            infoRequest.vB("");
            ObjectList promptList = GetEncryptionAlgorithms();
            infoRequest.vq(promptList.m() - promptIndex);
            for (; promptIndex < promptList.m(); promptIndex++) {
              PromptEntry prompt = (PromptEntry) promptList.c(promptIndex);
              infoRequest.D(prompt.GetText(), "UTF-8");
              infoRequest.x(prompt.GetFlag());
            }
            request = SendAndWaitForReply(infoRequest, (byte) 61);
            int responseCount = request.E();
            for (int i = 0; i < responseCount; i++) {
              string response = request.vd("UTF-8");
              CheckAuthentication(user, service, "keyboard-interactive-" + (answerCount + 1), response, accepted, partial, methods, "");
              if (!accepted[0]) break;
              answerCount++;
            }
            // Fewer accepted answers than prompts sent, for example 1 answer for 2 prompts, fails
            // the attempt.
            if (answerCount < promptIndex) accepted[0] = false;
            if (accepted[0]) {
              if (promptIndex >= GetEncryptionAlgorithms().m()) {
                CheckAuthentication(user, service, "keyboard-interactive", "", accepted, partial, methods, "");
              }
            }
            else {
              break;
            }
          } while (promptIndex < GetEncryptionAlgorithms().m());
        }
        else if (IEngineBase.zn && ByteBufferHelper.R(method, "gssapi-with-mic")) {
          this.AuthenticateGssapi(user, service, request, accepted, partial, methods);
        }
      }
      if (accepted[0]) {
        SendPacket(SshSessionBase.CreatePacket(52));
        // Delayed compression starts only after authentication succeeds, so the compression state
        // is reset at this point.
        if (clientCompressionName.Equals("zlib@openssh.com")) ResetCompression();
        acceptChannelOpen = true;
        return;
      }
      else {
        SendAuthFailure(methods, partial[0]);
        acceptChannelOpen = false;
        // With the default limit of 3, the third failed request disconnects with reason 11 and
        // throws 1300, which ResetForReconnect catches.
        if (maxAuthAttempts > 0 && ++attempts >= maxAuthAttempts) {
          Disconnect(11, "The maximum number of authentication attempts has been reached.");
          throw new SshException(1300, "Could not authenticate client.");
        }
      }
    }
  }
  /// <summary>
  /// Sends the chosen mechanism OID (message 60), then exchanges tokens with the client (message
  /// 61) until the context needs no more. Next it verifies the MIC (66) over session id, byte 50,
  /// user, service and method name. The user name the context reports replaces the claimed one. The
  /// context's token handle goes to the handler as an uppercase hex string, for example 6700
  /// becomes "1A2C".
  /// </summary>
  private void AuthenticateGssapi(string user, string service, SftpPacket packet, bool[] accepted, bool[] partial, string[] methods) {
    string mechanism = KexAlgorithms.W(packet, this.GetHostKeyAlgorithms());
    GssapiContext context = new GssapiContext();
    context.l(mechanism);
    LogInfo("Starting GSSAPI authentication for user " + user + " using " + mechanism + ".");
    SftpPacket response = SshSessionBase.CreatePacket(60);
    string oid = context.s() ? "1.2.840.113554.1.2.2" : "1.3.6.1.4.1.311.2.2.10";
    GssapiOid encodedOid = new GssapiOid();
    encodedOid.vv(oid);
    response.vi(encodedOid.fq());
    string spn = context.s() ? this.iC() : "";
    bool continueNeeded = true;
    while (continueNeeded) {
      packet = SendAndWaitForReply(response, (byte) 61);
      byte[] clientToken = packet.W();
      byte[] serverToken = null;
      LogInfo("Calling AcceptSecurityContext. Client token has " + clientToken.Length + " bytes.");
      // A nonempty final token is sent directly, because the loop ends; earlier tokens go out with
      // the next SendAndWaitForReply.
      continueNeeded = context.s(spn, false, true, clientToken, out serverToken);
      if (serverToken != null && serverToken.Length > 0) {
        response = SshSessionBase.CreatePacket(61);
        response.vi(serverToken);
        if (!continueNeeded) {
          this.SendPacket(response);
        }
      }
    }
    packet = WaitForPacketType(66);
    SftpPacket micData = new SftpPacket();
    micData.vi(this.GetSessionId());
    micData.k(50);
    micData.D(user, "UTF-8");
    micData.D(service, "US-ASCII");
    micData.vB("gssapi-with-mic");
    LogInfo("Processing GSSAPI MIC packet.");
    context.m(micData.m(), packet.W());
    user = context.G();
    LogInfo("GSSAPI authentication for user " + user + " was successful.");
    System.IntPtr token = context.K();
    try {
      string tokenText = token.ToInt64().ToString("X");
      // Calls ReportAuthResult directly, so no auth banner is sent for this method; the handle is
      // released in finally even if the handler throws.
      this.ReportAuthResult(user, service, "gssapi-with-mic", tokenText, accepted, partial, methods, "");
    }
    finally {
      context.K(token);
    }
  }
  protected internal override bool IsKeyExchangeComplete() {
    // A pending re-exchange counts as incomplete even when the base class reports completion.
    return base.IsKeyExchangeComplete() && !keyReexchangeRequested;
  }
  /// <summary>
  /// SSH_MSG_USERAUTH_FAILURE with the current comma-separated method list and the partial-success
  /// flag.
  /// </summary>
  private void SendAuthFailure(string[] methods, bool partialSuccess) {
    SftpPacket packet = SshSessionBase.CreatePacket(51);
    packet.vB(methods[0]);
    packet.x(partialSuccess);
    SendPacket(packet);
  }
  /// <summary>
  /// Asks the server for a decision, then sends any message the handler set through
  /// SetCompressionAlgorithms as SSH_MSG_USERAUTH_BANNER (53). A newline is appended when the text
  /// does not end in one, and authMessage is cleared so the text is sent only once.
  /// </summary>
  private void CheckAuthentication(string user, string service, string method, string credential, bool[] accepted, bool[] partial, string[] methods, string keyAlgorithm) {
    authMessage = "";
    this.ReportAuthResult(user, service, method, credential, accepted, partial, methods, keyAlgorithm);
    SftpPacket bannerPacket;
    if (authMessage.Length > 0) {
      if (!authMessage.EndsWith("\n")) authMessage += "\n";
      bannerPacket = SshSessionBase.CreatePacket(53);
      bannerPacket.vi(ByteBufferHelper.Ek(authMessage));
      bannerPacket.vB("us-en");
      authMessage = "";
      SendPacket(bannerPacket);
    }
  }
  protected internal override void OnChannelEof(ISubsystemHandler channel, int code) {
    base.OnChannelEof(channel, code);
    byte[] data;
    // The channel lock keeps data from the channel's b() and its sending from interleaving with
    // SendChannelWindowed on the same channel.
    lock (channel) {
      data = channel.b();
      SendChannelBuffer(channel, data);
    }
  }
  protected internal override bool ProcessPacket(SftpPacket packet) {
    // Until key exchange reaches state 4, all packets go to the key exchange handler. After that
    // only service requests (5) and global requests (80) are handled here.
    if (!(keyExchangeState == 4)) return ProcessKeyExchangePacket(packet); else switch (SshSessionBase.GetMessageType(packet)) {
        case 5:
          HandleServiceRequest(packet);
          break;

        case 80:
          HandleGlobalRequest(packet);
          break;

        default:
          return base.ProcessPacket(packet);
      }
    return true;
  }
  /// <summary>
  /// State 1 waits for the client's init or group request, 2 means the group was sent, and 3 means
  /// the reply was sent. Message 30 means GEX_REQUEST_OLD under group exchange but KEXDH_INIT
  /// otherwise. A wrongly guessed first packet is dropped once when the algorithms mismatched,
  /// unless it is message 2 (SSH_MSG_IGNORE).
  /// </summary>
  private bool ProcessKeyExchangePacket(SftpPacket packet) {
    string message;
    if (keyExchangeState == 1 && algorithmMismatch && SshSessionBase.GetMessageType(packet) != 2) {
      algorithmMismatch = false;
      LogInfo("Drop the first key exchanging packet.");
      return true;
    }
    if (KexAlgorithms.u(keyExchangeAlgorithm)) {
      switch (SshSessionBase.GetMessageType(packet)) {
        case 30:
          if (keyExchangeState != 1) {
            message = "Received unexpected message SSH_MSG_KEX_DH_GEX_REQUEST_OLD from client.";
            throw new SshException(13003, message);
          }
          this.SendPacketWithFlag(packet, true);
          keyExchangeState = 2;
          break;

        case 34:
          if (keyExchangeState != 1) {
            message = "Received unexpected message SSH_MSG_KEX_DH_GEX_REQUEST from client.";
            throw new SshException(13003, message);
          }
          this.SendPacketWithFlag(packet, false);
          keyExchangeState = 2;
          break;

        case 32:
          if (keyExchangeState != 2) {
            message = "Received unexpected message SSH_MSG_KEX_DH_GEX_INIT from client.";
            throw new SshException(13003, message);
          }
          this.HandleDhKeyInit(packet);
          keyExchangeState = 3;
          break;

        default:
          return base.ProcessPacket(packet);
      }
    }
    else {
      switch (SshSessionBase.GetMessageType(packet)) {
        case 30:
          if (keyExchangeState != 1) {
            message = "Received unexpected message SSH_MSG_KEXDH_INIT from client.";
            throw new SshException(13003, message);
          }
          LogInfo("Received Diffie-Hellman key exchange initialization request from client.");
          this.HandleDhKeyInit(packet);
          keyExchangeState = 3;
          break;

        default:
          return base.ProcessPacket(packet);
      }
    }
    return true;
  }
  /// <summary>
  /// For tcpip-forward the port is passed in a one-element array so the handler can write back the
  /// port it bound. For example, a request for port 0 can be answered with the assigned port in
  /// reply 81. Cancel requests are always answered with success, and unknown requests with failure
  /// (82), when a reply is wanted.
  /// </summary>
  protected internal void HandleGlobalRequest(SftpPacket packet) {
    string requestName = packet.Q();
    bool wantReply = packet.u();
    if (requestName.Equals("tcpip-forward")) {
      string address = packet.Q();
      int[] port = new int[1] {
        packet.E()
      };
      bool[] accept = new bool[1] {
        false
      };
      this.RegisterForward(address, port, accept);
      if (accept[0]) {
        if (wantReply) {
          SftpPacket reply = SshSessionBase.CreatePacket(81);
          reply.vq(port[0]);
          this.SendPacket(reply);
        }
      }
      else {
        if (wantReply) {
          this.SendPacket(SshSessionBase.CreatePacket(82));
        }
      }
    }
    else if (requestName.Equals("cancel-tcpip-forward")) {
      string cancelAddress = packet.Q();
      int cancelPort = packet.E();
      this.CancelForward(cancelAddress, cancelPort);
      if (wantReply) {
        this.SendPacket(SshSessionBase.CreatePacket(81));
      }
    }
    else {
      if (wantReply) {
        this.SendPacket(SshSessionBase.CreatePacket(82));
      }
    }
  }
  /// <summary>
  /// Sends data in chunks whose size channel.I derives from the remaining length and the maximum
  /// packet size, each under the zs lock. When channel.my() is 0 or channel.K() is true, the unsent
  /// remainder starting at offset plus sent is handed to channel.Q under the channel lock, and the
  /// method returns.
  /// </summary>
  protected internal override void SendChannelWindowed(ISubsystemHandler channel, byte[] data, int offset, int length) {
    int sent = 0;
    int chunk = 0;
    while (sent < length) {
      if (channel.my() == 0L || channel.K()) {
        lock (channel) {
          channel.Q(data, offset + sent, length - sent);
        }
        return;
      }
      lock (zs) {
        chunk = channel.I(length - sent, this.GetMaxPacketSize());
        this.SendChannelDataChunk(channel, data, offset + sent, chunk);
        sent += chunk;
      }
    }
  }
  public override void OnErrorMessage(int code, string message) {
    ((ConnectionEngine) server).v(this.ConnectionId, code, message);
  }
  public override void OnLogMessage(int code, string message) {
    // Channel opens are refused from this point on, before the server is notified.
    acceptChannelOpen = false;
    if (server != null) {
      server.t(this.ConnectionId, code, message);
    }
  }
  /// <summary>
  /// Virtual hook through which every authentication decision reaches the server;
  /// CheckAuthentication and AuthenticateGssapi both call it.
  /// </summary>
  protected internal virtual void ReportAuthResult(string user, string service, string method, string credential, bool[] accepted, bool[] partial, string[] methods, string keyAlgorithm) {
    server.OnUserAuthRequest(this.ConnectionId, user, service, method, credential, accepted, partial, methods, keyAlgorithm);
  }
  protected internal override void OnChannelOpened(ISubsystemHandler channel) {
    server.OnChannelOpened(this.ConnectionId, channel);
  }
  protected internal override void OnChannelClosed(ISubsystemHandler channel) {
    server.OnChannelClosed(this.ConnectionId, channel);
  }
  protected internal override void OnChannelData(ISubsystemHandler channel, SftpPacket packet) {
    server.OnChannelDataIn(this.ConnectionId, channel.N(), packet.W());
  }
  protected internal override void HandleChannelRequest(ISubsystemHandler channel, string requestType, SftpPacket packet, bool[] accept) {
    server.OnChannelRequest(this.ConnectionId, channel.N(), requestType, packet.m(), accept);
  }
  protected internal override void OnChannelRequest(ISubsystemHandler channel, string requestType, SftpPacket packet) {
    server.OnChannelRequested(this.ConnectionId, channel.N(), requestType, packet.m());
  }
  protected internal override void OnDebugMessage(string message) {
    server.OnStatus(this.ConnectionId, message);
  }
  public override void R(int level, string message, string logType) {
    server.OnLog(this.ConnectionId, level, message, logType);
  }
  protected internal override void OnChannelEofReceived(ISubsystemHandler channel) {
    server.OnChannelEof(this.ConnectionId, channel.N());
  }
  protected internal override void OnChannelOpenRequest(string channelName, string channelType, byte[] extraData, bool[] accept) {
    server.OnChannelOpenRequest(this.ConnectionId, channelName, channelType, extraData, accept);
  }
  protected internal override void OnChannelReady(ISubsystemHandler channel) {
    // The name follows the connection-id "." channel-id pattern that AllocateChannel and
    // HandleChannelOpen use.
    server.OnChannelReadyToSend(this.ConnectionId, this.ConnectionId + "." + channel.j());
  }
  /// <summary>
  /// port is a one-element array so the handler can replace the requested port with the one it
  /// actually uses.
  /// </summary>
  public virtual void RegisterForward(string address, int[] port, bool[] accept) {
    server.OnPortForwardRequest(this.ConnectionId, address, port, accept);
  }
  public virtual void CancelForward(string address, int port) {
    server.OnPortForwardData(this.ConnectionId, address, port);
  }
  public object Clone() {
    throw new SshException(702, "Clone is not supported by SSHConnection.");
  }
}
}
