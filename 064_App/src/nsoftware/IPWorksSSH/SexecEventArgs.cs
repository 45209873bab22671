using System;
using nsoftware.IPWorksSSH;

namespace nsoftware.IPWorksSSH {
	///<summary>Provides data for the Sexec.Connected event.</summary>
	public class SexecConnectedEventArgs : System.EventArgs {
	
		/// <summary>
		/// The component sets this just before raising the event. Arguments built elsewhere leave
		/// it null.
		/// </summary>
		string _Charset;
		///<summary>The character set currently being used by the component.</summary>
		public string Charset {
			get { return _Charset; }
			set { _Charset = value; } }
	

		/// <summary>
		/// The internal fields are filled only by code in this assembly; handlers see read-only
		/// values.
		/// </summary>
		internal int _StatusCode;
		///<summary>The status code for the connection event.</summary>
		public int StatusCode {
			get { return _StatusCode; }
		}

		internal string _Description;
		///<summary>A description of the connection status.</summary>
		public string Description {
			get { return _Description; }
		}

		public SexecConnectedEventArgs() {}
	
	}

	///<summary>Provides data for the Sexec.ConnectionStatus event.</summary>
	public class SexecConnectionStatusEventArgs : System.EventArgs {
	
		string _Charset;
		///<summary>The character set currently being used by the component.</summary>
		public string Charset {
			get { return _Charset; }
			set { _Charset = value; } }
	

		/// <summary>
		/// Unlike the status fields, this has a public setter, but Sexec does not read the value
		/// back after the handler returns.
		/// </summary>
		internal string _ConnectionEvent;
		///<summary>The requested connection event.</summary>
		public string ConnectionEvent {
			get { return _ConnectionEvent; }
			set { _ConnectionEvent = value; }
		}

		internal int _StatusCode;
		///<summary>The status code for the requested connection event.</summary>
		public int StatusCode {
			get { return _StatusCode; }
		}

		internal string _Description;
		///<summary>A description of the requested connection status.</summary>
		public string Description {
			get { return _Description; }
		}

		public SexecConnectionStatusEventArgs() {}
	
	}

	///<summary>Provides data for the Sexec.Disconnected event.</summary>
	public class SexecDisconnectedEventArgs : System.EventArgs {
	
		string _Charset;
		///<summary>The character set currently being used by the component.</summary>
		public string Charset {
			get { return _Charset; }
			set { _Charset = value; } }
	

		internal int _StatusCode;
		///<summary>The status code for the connection event.</summary>
		public int StatusCode {
			get { return _StatusCode; }
		}

		internal string _Description;
		///<summary>A description of the connection status.</summary>
		public string Description {
			get { return _Description; }
		}

		public SexecDisconnectedEventArgs() {}
	
	}

	///<summary>Provides data for the Sexec.Error event.</summary>
	public class SexecErrorEventArgs : System.EventArgs {
	
		string _Charset;
		///<summary>The character set currently being used by the component.</summary>
		public string Charset {
			get { return _Charset; }
			set { _Charset = value; } }
	

		/// <summary>
		/// When the error comes from a failing handler, this is -1.
		/// </summary>
		internal int _ErrorCode;
		///<summary>The ErrorCode returned.</summary>
		public int ErrorCode {
			get { return _ErrorCode; }
		}

		internal string _Description;
		///<summary>A description of the error.</summary>
		public string Description {
			get { return _Description; }
		}

		public SexecErrorEventArgs() {}
	
	}

	///<summary>Provides data for the Sexec.Log event.</summary>
	public class SexecLogEventArgs : System.EventArgs {
	
		string _Charset;
		///<summary>The character set currently being used by the component.</summary>
		public string Charset {
			get { return _Charset; }
			set { _Charset = value; } }
	

		internal int _LogLevel;
		///<summary>An integer indicating the log level of the message.</summary>
		public int LogLevel {
			get { return _LogLevel; }
		}

		internal string _Message;
		///<summary>Indicates the message being logged.</summary>
		public string Message {
			get { return _Message; }
		}

		internal string _LogType;
		///<summary>Shows what component log message is coming from.</summary>
		public string LogType {
			get { return _LogType; }
		}

		public SexecLogEventArgs() {}
	
	}

	///<summary>Provides data for the Sexec.SSHCustomAuth event.</summary>
	public class SexecSSHCustomAuthEventArgs : System.EventArgs {
	
		string _Charset;
		///<summary>The character set currently being used by the component.</summary>
		public string Charset {
			get { return _Charset; }
			set { _Charset = value; } }
	

		/// <summary>
		/// Sexec copies this value back after the handler returns, so setting it changes the packet
		/// that is sent.
		/// </summary>
		internal string _Packet;
		///<summary>The packet to be sent to the server (in BASE64 encoded format).</summary>
		public string Packet {
			get { return _Packet; }
			set { _Packet = value; }
		}

		public SexecSSHCustomAuthEventArgs() {}
	
	}

	///<summary>Provides data for the Sexec.SSHKeyboardInteractive event.</summary>
	public class SexecSSHKeyboardInteractiveEventArgs : System.EventArgs {
	
		string _Charset;
		///<summary>The character set currently being used by the component.</summary>
		public string Charset {
			get { return _Charset; }
			set { _Charset = value; } }
	

		internal string _Name;
		///<summary>The name of the request.</summary>
		public string Name {
			get { return _Name; }
		}

		internal string _Instructions;
		///<summary>Instructions that accompany the request.</summary>
		public string Instructions {
			get { return _Instructions; }
		}

		internal string _Prompt;
		///<summary>The prompt for the user.</summary>
		public string Prompt {
			get { return _Prompt; }
		}

		/// <summary>
		/// Sexec copies this back after the handler returns; the value left here becomes the answer
		/// to the prompt.
		/// </summary>
		internal string _Response;
		///<summary>The response to the server request.</summary>
		public string Response {
			get { return _Response; }
			set { _Response = value; }
		}

		internal bool _EchoResponse;
		///<summary>A flag showing whether the client's response should be echoed.</summary>
		public bool EchoResponse {
			get { return _EchoResponse; }
		}

		public SexecSSHKeyboardInteractiveEventArgs() {}
	
	}

	///<summary>Provides data for the Sexec.SSHServerAuthentication event.</summary>
	public class SexecSSHServerAuthenticationEventArgs : System.EventArgs {
	
		string _Charset;
		///<summary>The character set currently being used by the component.</summary>
		public string Charset {
			get { return _Charset; }
			set { _Charset = value; } }
	

		/// <summary>
		/// The same array the engine passed in is exposed without copying.
		/// </summary>
		internal byte[] _HostKeyB;
		///<summary>The associated data with the hostKey.</summary>
		public byte[] HostKeyB {
			get { return _HostKeyB; }
		}
		/// <summary>The associated data with the hostKey.</summary>
		public string HostKey {
			// The raw key bytes are decoded with the component charset. Arbitrary binary data may
			// not survive the conversion, so HostKeyB is the form to compare.
			get { return App.Cryptography.CharsetEncoder.GetString(_HostKeyB, _Charset); }
		}

		internal string _Fingerprint;
		///<summary>A string containing the fingerprint hex-encoded.</summary>
		public string Fingerprint {
			get { return _Fingerprint; }
		}

		internal string _KeyAlgorithm;
		///<summary>A string containing the name of the key algorithm.</summary>
		public string KeyAlgorithm {
			get { return _KeyAlgorithm; }
		}

		internal string _CertSubject;
		///<summary>A string containing the subject for certificate-based host keys.</summary>
		public string CertSubject {
			get { return _CertSubject; }
		}

		internal string _CertIssuer;
		///<summary>A string containing the issuer for certificate-based host keys.</summary>
		public string CertIssuer {
			get { return _CertIssuer; }
		}

		internal string _Status;
		///<summary>As reported by the certificate manager that was passed in.</summary>
		public string Status {
			get { return _Status; }
		}

		/// <summary>
		/// Sexec copies this value back to the engine after the handler, so setting it decides
		/// whether the host key is accepted.
		/// </summary>
		internal bool _Accept;
		///<summary>A flag indicating whether the user accepts the server's host key.</summary>
		public bool Accept {
			get { return _Accept; }
			set { _Accept = value; }
		}

		public SexecSSHServerAuthenticationEventArgs() {}
	
	}

	///<summary>Provides data for the Sexec.SSHStatus event.</summary>
	public class SexecSSHStatusEventArgs : System.EventArgs {
	
		string _Charset;
		///<summary>The character set currently being used by the component.</summary>
		public string Charset {
			get { return _Charset; }
			set { _Charset = value; } }
	

		internal string _Message;
		///<summary>A status message.</summary>
		public string Message {
			get { return _Message; }
		}

		public SexecSSHStatusEventArgs() {}
	
	}

	///<summary>Provides data for the Sexec.Stderr event.</summary>
	public class SexecStderrEventArgs : System.EventArgs {
	
		string _Charset;
		///<summary>The character set currently being used by the component.</summary>
		public string Charset {
			get { return _Charset; }
			set { _Charset = value; } }
	

		internal byte[] _TextB;
		///<summary>The data received from the remote host.</summary>
		public byte[] TextB {
			get { return _TextB; }
		}
		/// <summary>The data received from the remote host.</summary>
		public string Text {
			// The bytes are decoded with the charset captured when the event fired. A null charset
			// passes null to the decoder.
			get { return App.Cryptography.CharsetEncoder.GetString(_TextB, _Charset); }
		}

		public SexecStderrEventArgs() {}
	
	}

	///<summary>Provides data for the Sexec.Stdout event.</summary>
	public class SexecStdoutEventArgs : System.EventArgs {
	
		string _Charset;
		///<summary>The character set currently being used by the component.</summary>
		public string Charset {
			get { return _Charset; }
			set { _Charset = value; } }
	

		internal byte[] _TextB;
		///<summary>The data received from the remote host.</summary>
		public byte[] TextB {
			get { return _TextB; }
		}
		/// <summary>The data received from the remote host.</summary>
		public string Text {
			// The bytes are decoded the same way as in the Stderr arguments. TextB keeps the exact
			// bytes when the charset cannot represent them.
			get { return App.Cryptography.CharsetEncoder.GetString(_TextB, _Charset); }
		}

		public SexecStdoutEventArgs() {}
	
	}

}
