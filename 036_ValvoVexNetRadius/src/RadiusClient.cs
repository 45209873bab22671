/*
 * Sends a RADIUS Access-Request for a user name and password over UDP and reports whether the
 * server accepted or rejected it. AuthenticateUser builds the request packet and then hands it to
 * QueryRadius. QueryRadius resends it until a well-formed response with a matching authenticator
 * arrives or the attempt limit is reached. QueryRadiusX performs one DNS lookup, send and timed
 * receive per attempt. The text forms of the last request and response are kept for inspection.
 */
using System;
using System.Net;
using System.Net.Sockets;
using System.Security.Permissions;

namespace ValvoVex.Net.Radius
{
	public class RadiusClient
	{
		/// <summary>
		/// Shared by every instance and pre-incremented per request, then truncated to a byte, so
		/// identifiers run 1 to 255 and then wrap (256 becomes 0).
		/// </summary>
		private static int globalId = 0;

		private string hostname;
		private int    port;
		private string sharedSecret;
		/// <summary>
		/// Total sends per request, including the first; a value of zero or less still allows one
		/// send, because the limit is checked only after a failure.
		/// </summary>
		private int    maxAttempts  = 5;
		private int    timeoutSecs  = 2;

		private string lastRequest  = string.Empty;
		private string lastResponse = string.Empty;

		public string LastRequest 
		{
			get 
			{
				return lastRequest;
			}
		} // public string LastRequest


		public string LastResponse 
		{
			get 
			{
				return lastResponse;
			}
		} // public string LastResponse


		public int MaxAttempts 
		{
			get 
			{
				return maxAttempts;
			}
			set 
			{
				maxAttempts = value;
			}
		} // public int MaxAttempts


		public int TimeoutSecs 
		{
			get 
			{
				return timeoutSecs;
			}
			set 
			{
				timeoutSecs = value;
			} 
		} // public int TimeoutSecs


		public RadiusClient(string hostname, int port, string sharedSecret)
		{
			this.hostname     = hostname;
			this.port         = port;
			this.sharedSecret = sharedSecret;
		} // public RadiusClient


        [DnsPermissionAttribute(SecurityAction.Demand, Unrestricted = true)]
        [SocketPermissionAttribute(SecurityAction.Demand, Unrestricted = true)]
        public bool AuthenticateUser(string username, string password, out bool denied, ref RadiusPacket responsePacket) {
			bool rc = false;
			denied  = false;

			try
			{
				// Cleared first so that after an exception these hold only what this call reached.
				lastRequest  = string.Empty;
				lastResponse = string.Empty;

				RadiusPacket requestPacket = new RadiusPacket();
				// The secret and the random request authenticator must both be set before
				// AddPasswordAttribute, which hides the password with them, and before the packet
				// is serialized.
				requestPacket.SetSecret(sharedSecret);
				requestPacket.Code       = RadiusPacket.RadiusCode_AccessRequest;
				requestPacket.Identifier = (byte)(++RadiusClient.globalId);
				requestPacket.CreateRequestAuthenticator();
				requestPacket.AddAttribute (RadiusPacket.AttrType_UserName, username);
				requestPacket.AddPasswordAttribute (password);

				lastRequest = requestPacket.ToString();
				responsePacket = QueryRadius(requestPacket);
				lastResponse = responsePacket.ToString();

				// Any response code other than accept or reject leaves both results false.
				rc     = (responsePacket.Code == RadiusPacket.RadiusCode_AccessAccept);
				denied = (responsePacket.Code == RadiusPacket.RadiusCode_AccessReject);
			}
			catch(Exception ex)
			{
				throw ex;
			}
			return rc;
		} // public bool AuthenticateUser


		public bool AuthenticateUser(string username, string password, out bool denied)
		{
			RadiusPacket pkt = null;
			// The response packet is discarded by this overload.
			return AuthenticateUser(username, password, out denied, ref pkt);
		} // public bool AuthenticateUser


		private RadiusPacket QueryRadius(RadiusPacket requestPacket) 
		{
			int tryCount = 0;
			bool retry;
			byte[] receiveBytes;
			RadiusPacket responsePacket = null;

			do 
			{
				// Each failure, whether network, parse or authenticator mismatch, resends the same
				// bytes with the same identifier and authenticator; the last failure is rethrown
				// once tryCount reaches maxAttempts.
				retry = false;
				tryCount ++;
				
				try
				{
					receiveBytes = QueryRadiusX(requestPacket.ToBytes());

					responsePacket = new RadiusPacket();
					responsePacket.SetSecret (sharedSecret);
                    
					if (!responsePacket.FromBytes(receiveBytes))
					{
						throw new ApplicationException ("Incorrectly formatted RADIUS packet received.");
					}

					// validate authenticator
					if (!responsePacket.IsValidResponse(requestPacket.Authenticator))
					{
						throw new ApplicationException ("Invalid authenticator in RADIUS packet - shared secret may be incorrect.");
					}
                 
				}
				catch(Exception e)
				{
					// try again
					retry = true;
					if (tryCount >= maxAttempts)
					{
						// too many attempts
						throw e;
					}
				}  
			} 
			while (retry);
			return responsePacket;
		} // private RadiusPacket QueryRadius


		private byte [] QueryRadiusX(byte[] requestBytes) 
		{
			byte[]		receiveData;
			EndPoint	rad_end;
			IPEndPoint	endpt;
				
			Socket s = null;
				
			try
			{
				try
				{
					// Only the first resolved address is used.
					rad_end = new IPEndPoint(Dns.GetHostEntry(hostname).AddressList[0], port);
					endpt = (IPEndPoint)rad_end;
				}
				catch(Exception e)
				{
					throw new ApplicationException(string.Format("Could not resolve {0} into an ip address", hostname), e);
				}
				s = new Socket(endpt.AddressFamily, 
								  SocketType.Dgram, 
								  ProtocolType.Udp);
				s.Connect(endpt);
				
				s.Send(requestBytes);

				// Poll takes microseconds, so timeoutSecs 2 waits up to 2,000,000 µs; the timeout
				// error is then treated by QueryRadius as a retryable failure.
				if (!s.Poll(timeoutSecs*1000000, SelectMode.SelectRead)) 
				{
					throw new SocketException ((int)SocketError.TimedOut);
				}
                 
				// The buffer is sized from the bytes already queued when Poll returns.
				receiveData = new byte[s.Available];
				s.Receive(receiveData);
               
				return receiveData;
			}
			catch(Exception e)
			{
				throw e;
            
			}
			finally 
			{
				// Runs on every path, so the socket is closed even after a timeout or send error.
				if (s != null)
				{
					if (s.Connected)
					{
						s.Shutdown(SocketShutdown.Both);
					}
					s.Close();
				}
            
			}
		} // private byte [] QueryRadiusX
	} // public class RadiusClient
} // namespace ValvoVex.Net.Radius
