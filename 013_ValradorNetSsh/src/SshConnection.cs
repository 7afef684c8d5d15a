/*
 * Implements the client side of an SSH transport connection. It exchanges version lines,
 * negotiates algorithms, runs the initial key exchange and later re-keys, frames, encrypts and
 * MACs outgoing packets, and decrypts and verifies incoming ones. Password authentication and
 * channel routing sit on top of that transport. Incoming data climbs from ReceivePacket (raw
 * framing) to ReceivePacket_Layer1 (connection-level messages), then InternalUpdatePacketBuffer
 * (key exchange and global requests), then ReceivePacket_Layer2 and RouteOnePacket, which hand
 * channel messages to SshChannel buffers. Outgoing data goes through SendPacket, which meters
 * traffic and starts a re-key when the volume or time budget runs out. Connect or BindStream must
 * complete before AuthenticateUser, OpenChannel or any routing call.
 */
using System;
using System.Net.Sockets;
using System.Text;
using System.Collections.Generic;
using System.Security.Cryptography;
using System.IO;

namespace Valrador.Net.Ssh
{
	/// <summary>
	/// Owns the socket, both cipher/MAC directions and the list of open channels; each SshChannel
	/// it creates holds a reference back to this connection and is fed through Channels.
	/// </summary>
	public class SshConnection : IDisposable
	{
		/// <summary>
		/// Byte copies of the channel message numbers, so RouteOnePacket can treat the span from
		/// WINDOW_ADJUST to FAILURE as one contiguous range of channel-bound messages.
		/// </summary>
		internal const byte SSH_MSG_CHANNEL_WINDOW_ADJUST = (byte)SSH_MSG.SSH_MSG_CHANNEL_WINDOW_ADJUST, SSH_MSG_CHANNEL_DATA = (byte)SSH_MSG.SSH_MSG_CHANNEL_DATA, SSH_MSG_CHANNEL_EXTENDED_DATA = (byte)SSH_MSG.SSH_MSG_CHANNEL_EXTENDED_DATA,
			SSH_MSG_CHANNEL_EOF = (byte)SSH_MSG.SSH_MSG_CHANNEL_EOF, SSH_MSG_CHANNEL_REQUEST = (byte)SSH_MSG.SSH_MSG_CHANNEL_REQUEST, SSH_MSG_CHANNEL_SUCCESS = (byte)SSH_MSG.SSH_MSG_CHANNEL_SUCCESS, SSH_MSG_CHANNEL_FAILURE = (byte)SSH_MSG.SSH_MSG_CHANNEL_FAILURE;
		/// <summary>
		/// Set only by Connect; when BindStream is used directly, the caller keeps ownership of the
		/// socket.
		/// </summary>
		TcpClient _tcpclient = null;
		/// <summary>
		/// Set by BindStream and set back to null when a disconnect is sent or received;
		/// ReceivePacket_Layer1 returns null once it is null.
		/// </summary>
		NetworkStream basestream = null;

		string serverid = null;
		string clientid = null;
		/// <summary>
		/// Both sequence numbers are prefixed to each packet when computing its MAC and count
		/// packets since the version exchange; key exchange does not reset them, and as uint they
		/// wrap at 2^32.
		/// </summary>
		uint send_sequence_number = 0;
		uint receive_sequence_number = 0;
		/// <summary>
		/// Supplies the KEXINIT cookie and packet padding, and is handed to key-exchange methods
		/// through SecureRNG.
		/// </summary>
		RNGCryptoServiceProvider rnd = new RNGCryptoServiceProvider();

		/// <summary>
		/// KEXINIT payloads of the current round, exposed to key-exchange methods through internal
		/// properties; a non-null client payload means our KEXINIT for this round was already sent,
		/// so it is not sent twice. Both are cleared when the round ends.
		/// </summary>
		byte[] _clientkexpayload = null;
		byte[] _serverkexpayload = null;

		/// <summary>
		/// Exchange hash of the first key exchange only; it stays fixed across re-keys and is mixed
		/// into every key derivation in CalcKeyIV.
		/// </summary>
		byte[] _sessionid = null;

		/// <summary>
		/// Payload bytes sent under the current keys; -1 switches off the re-key check in
		/// SendPacket, which is how the version exchange and a running key exchange avoid starting
		/// another one.
		/// </summary>
		long totalsendbytes;
		/// <summary>
		/// Deadline for the current keys, set to now plus keyavailableperiod at the end of each key
		/// exchange.
		/// </summary>
		DateTime keyexpirestime;
		long keyavailabletransfer = 1000000000;//1GB
		/// <summary>
		/// One hour, one minute and one second, per the TimeSpan(hours, minutes, seconds)
		/// constructor.
		/// </summary>
		TimeSpan keyavailableperiod = new TimeSpan(1, 1, 1);

		/// <summary>
		/// Number of valid bytes at the front of bytebuffer; bytes past the current packet belong
		/// to the next one.
		/// </summary>
		int bytebufferpos = 0;
		/// <summary>
		/// Raw received ciphertext; its size caps a packet's length field plus MAC at 65536 bytes.
		/// </summary>
		byte[] bytebuffer = new byte[65536];
		/// <summary>
		/// Decrypted first block of a packet whose remainder has not arrived yet, kept so a resumed
		/// non-blocking read does not push the same ciphertext through the decryptor a second time.
		/// </summary>
		byte[] pendingfirstblock = null;

		/// <summary>
		/// FIFO of decoded packets not yet consumed, filled by InternalUpdatePacketBuffer and by a
		/// re-key that meets unrelated messages, drained by ReceivePacket_Layer2.
		/// </summary>
		List<byte[]> packetbuffer = new List<byte[]>();
		/// <summary>
		/// Open channels, matched by clientchannelid against the recipient id of incoming channel
		/// messages.
		/// </summary>
		List<SshChannel> Channels = new List<SshChannel>();

		/// <summary>
		/// Result of the latest key exchange, holding the server host key blob, shared secret and
		/// exchange hash.
		/// </summary>
		KeyExchangeResult kexres = null;
		/// <summary>
		/// kexinfo holds the server's offered name-lists; kexinfos holds the single names chosen
		/// from them.
		/// </summary>
		KeyExchangeInformation kexinfo = null;
		KeyExchangeInfoSelected kexinfos = null;

		/// <summary>
		/// The _c objects encrypt and MAC outgoing packets and the _s objects handle incoming ones;
		/// all four start as the "none" algorithms.
		/// </summary>
		IEncryptionTransformer ienc_c = null;
		IEncryptionTransformer ienc_s = null;
		IMacConverter imac_c = null;
		IMacConverter imac_s = null;
		/// <summary>
		/// Staged replacements built during key exchange; SendNewKey swaps in the outgoing pair and
		/// ReceiveNewKey the incoming pair.
		/// </summary>
		IEncryptionTransformer new_ienc_c = null;
		IEncryptionTransformer new_ienc_s = null;
		IMacConverter new_imac_c = null;
		IMacConverter new_imac_s = null;

		/// <summary>
		/// Every algorithm implementation this connection can use; the name arrays below choose
		/// which of them are offered and in what order.
		/// </summary>
		List<IKeyExchangeMethod> registeredkexmethods;
		List<IHostKeyAlgorithm> registeredhostkey;
		List<IEncryptionAlgorithm> registeredencryption;
		List<IMacAlgorightm> registeredmac;

		/// <summary>
		/// Preference-ordered names sent in our KEXINIT; during negotiation the first name here
		/// that the server also offers wins.
		/// </summary>
		string[] _KeyExchangeAlgorithms;
		string[] _HostKeyAlgorithms;
		string[] _EncriptionAlgorithmsClientToServer;
		string[] _EncriptionAlgorithmsServerToClient;
		string[] _MacAlgorithmsClientToServer;
		string[] _MacAlgorithmsServerToClient;
		string[] _CompressionAlgorithmsClientToServer;
		string[] _CompressionAlgorithmsServerToClient;

		public string ServerId { get { return serverid; } }
		public string ClientId { get { return clientid; } }

		/// <summary>
		/// The setter keeps the caller's order but drops unregistered names and repeats, so {A,
		/// unknown, A} becomes {A}. An empty result makes the next negotiation throw, and the
		/// change only takes effect in the next KEXINIT we send.
		/// </summary>
		public string[] KeyExchangeAlgorithms { get { return _KeyExchangeAlgorithms; }
			set
			{
				List<string> safe_names = new List<string>();
				for (int i = 0; i < value.Length; i++)
				{
					if (IsRegisteredKeyExchangeMethod(value[i]) && !safe_names.Contains(value[i]))
					{
						safe_names.Add(value[i]);
					}
				}
				_KeyExchangeAlgorithms = safe_names.ToArray();
			}
		}
		/// <summary>
		/// Filtered like KeyExchangeAlgorithms; a host key algorithm is chosen only if the chosen
		/// kex method also reports it can use it.
		/// </summary>
		public string[] HostKeyAlgorithms { get { return _HostKeyAlgorithms; }
			set
			{
				List<string> safe_names = new List<string>();
				for (int i = 0; i < value.Length; i++)
				{
					if (IsRegisteredHostKeyAlgorithm(value[i]) && !safe_names.Contains(value[i]))
					{
						safe_names.Add(value[i]);
					}
				}
				_HostKeyAlgorithms = safe_names.ToArray();
			}
		}
		/// <summary>
		/// Filtered against the registered encryption algorithms; negotiated independently of the
		/// server-to-client direction.
		/// </summary>
		public string[] EncriptionAlgorithmsClientToServer { get { return _EncriptionAlgorithmsClientToServer; }
			set
			{
				List<string> safe_names = new List<string>();
				for (int i = 0; i < value.Length; i++)
				{
					if (IsRegisteredEncryptionAlgorithm(value[i]) && !safe_names.Contains(value[i]))
					{
						safe_names.Add(value[i]);
					}
				}
				_EncriptionAlgorithmsClientToServer = safe_names.ToArray();
			}
		}
		/// <summary>
		/// Same filtering as the client-to-server list, applied to the incoming direction.
		/// </summary>
		public string[] EncriptionAlgorithmsServerToClient { get { return _EncriptionAlgorithmsServerToClient; }
			set
			{
				List<string> safe_names = new List<string>();
				for (int i = 0; i < value.Length; i++)
				{
					if (IsRegisteredEncryptionAlgorithm(value[i]) && !safe_names.Contains(value[i]))
					{
						safe_names.Add(value[i]);
					}
				}
				_EncriptionAlgorithmsServerToClient = safe_names.ToArray();
			}
		}
		/// <summary>
		/// Filtered against the registered MAC algorithms; the chosen one authenticates outgoing
		/// packets.
		/// </summary>
		public string[] MacAlgorithmsClientToServer { get { return _MacAlgorithmsClientToServer; }
			set
			{
				List<string> safe_names = new List<string>();
				for (int i = 0; i < value.Length; i++)
				{
					if (IsRegisteredMacAlgorithm(value[i]) && !safe_names.Contains(value[i]))
					{
						safe_names.Add(value[i]);
					}
				}
				_MacAlgorithmsClientToServer = safe_names.ToArray();
			}
		}
		/// <summary>
		/// Same filtering, for the MAC that incoming packets are checked against.
		/// </summary>
		public string[] MacAlgorithmsServerToClient { get { return _MacAlgorithmsServerToClient; }
			set
			{
				List<string> safe_names = new List<string>();
				for (int i = 0; i < value.Length; i++)
				{
					if (IsRegisteredMacAlgorithm(value[i]) && !safe_names.Contains(value[i]))
					{
						safe_names.Add(value[i]);
					}
				}
				_MacAlgorithmsServerToClient = safe_names.ToArray();
			}
		}
		/// <summary>
		/// Compression has no setter; both directions offer only "none", and negotiation records
		/// "none" without checking the server's list.
		/// </summary>
		public string[] CompressionAlgorithmsClientToServer { get { return _CompressionAlgorithmsClientToServer; } }
		public string[] CompressionAlgorithmsServerToClient { get { return _CompressionAlgorithmsServerToClient; } }

		/// <summary>
		/// Names come out in registration order, not preference order, and include algorithms
		/// registered but not currently offered.
		/// </summary>
		public string[] GetAvailableKeyExchangeAlgorithms()
		{
			List<string> names = new List<string>();
			foreach (var a in registeredkexmethods)
			{
				names.Add(a.Name);
			}
			return names.ToArray();
		}
		public string[] GetAvailableHostKeyAlgorithms()
		{
			List<string> names = new List<string>();
			foreach (var a in registeredhostkey)
			{
				names.Add(a.Name);
			}
			return names.ToArray();
		}
		public string[] GetAvailableEncryptionAlgorithms()
		{
			List<string> names = new List<string>();
			foreach (var a in registeredencryption)
			{
				names.Add(a.Name);
			}
			return names.ToArray();
		}
		public string[] GetAvailableMacAlgorithms()
		{
			List<string> names = new List<string>();
			foreach (var a in registeredmac)
			{
				names.Add(a.Name);
			}
			return names.ToArray();
		}

		/// <summary>
		/// Exact, case-sensitive name match by linear scan; each setter above uses one of these
		/// four checks.
		/// </summary>
		bool IsRegisteredKeyExchangeMethod(string name)
		{
			foreach (var a in registeredkexmethods)
			{
				if (a.Name == name)
				{
					return true;
				}
			}
			return false;
		}
		bool IsRegisteredHostKeyAlgorithm(string name)
		{
			foreach (var a in registeredhostkey)
			{
				if (a.Name == name)
				{
					return true;
				}
			}
			return false;
		}
		bool IsRegisteredEncryptionAlgorithm(string name)
		{
			foreach (var a in registeredencryption)
			{
				if (a.Name == name)
				{
					return true;
				}
			}
			return false;
		}
		bool IsRegisteredMacAlgorithm(string name)
		{
			foreach (var a in registeredmac)
			{
				if (a.Name == name)
				{
					return true;
				}
			}
			return false;
		}

		/// <summary>
		/// Null until a key exchange has completed; afterwards it is the raw host key blob from the
		/// latest exchange.
		/// </summary>
		public byte[] HostKey { get { if (kexres == null) { return null; } return kexres.K_S; } }
		public KeyExchangeInformation KeyExchangeInformation { get { return kexinfo; } }
		public KeyExchangeInfoSelected KeyExchangeInfoSelected { get { return kexinfos; } }
		public NetworkStream BaseStream { get { return basestream; } }
		public byte[] SessionID { get { return _sessionid; } }
		internal byte[] ClientKexPayload { get { return _clientkexpayload; } }
		internal byte[] ServerKexPayload { get { return _serverkexpayload; } }
		internal RNGCryptoServiceProvider SecureRNG { get { return rnd; } }

		/// <summary>
		/// Uses a fixed identification string; it is sent verbatim, followed by CR LF.
		/// </summary>
		public SshConnection()
			: this("SSH-2.0-Valrador.SSH_1.0.0")
		{
		}
		/// <summary>
		/// Registers the algorithm implementations, sets the default preference lists and installs
		/// the "none" cipher and MAC, since the version exchange and first KEXINIT travel
		/// unprotected. Names registered but not listed here can still be enabled through the
		/// setters.
		/// </summary>
		public SshConnection(string clientid)
		{
			if (clientid == null) { throw new ArgumentNullException("clientid"); }

			this.clientid = clientid;
			serverid = null;
			send_sequence_number = 0;
			receive_sequence_number = 0;
			_sessionid = null;



			// Order in this list does not affect negotiation; only the _KeyExchangeAlgorithms
			// array below does.
			registeredkexmethods = new List<IKeyExchangeMethod>();
			var diffieHellmanGroup1Sha1 = new DiffieHellmanGroup1Sha1();
			var diffieHellmanGroup14Sha1 = new DiffieHellmanGroup14Sha1();
			var diffieHellmanGroup14Sha256 = new DiffieHellmanGroup14Sha256();
			var diffieHellmanGroup15Sha512 = new DiffieHellmanGroup15Sha512();
			var diffieHellmanGroup16Sha512 = new DiffieHellmanGroup16Sha512();
			var diffieHellmanGroup17Sha512 = new DiffieHellmanGroup17Sha512();
			var diffieHellmanGroup18Sha512 = new DiffieHellmanGroup18Sha512();
			var DiffieHellmanGroupExchangeSha1 = new DiffieHellmanGroupExchangeSha1();
			var DiffieHellmanGroupExchangeSha256 = new DiffieHellmanGroupExchangeSha256();
			var curve25519Sha256 = new Curve25519Sha256();
			registeredkexmethods.Add(diffieHellmanGroup1Sha1);
			registeredkexmethods.Add(diffieHellmanGroup14Sha1);
			registeredkexmethods.Add(diffieHellmanGroup14Sha256);
			registeredkexmethods.Add(diffieHellmanGroup15Sha512);
			registeredkexmethods.Add(diffieHellmanGroup16Sha512);
			registeredkexmethods.Add(diffieHellmanGroup17Sha512);
			registeredkexmethods.Add(diffieHellmanGroup18Sha512);
			registeredkexmethods.Add(DiffieHellmanGroupExchangeSha1);
			registeredkexmethods.Add(DiffieHellmanGroupExchangeSha256);
			registeredkexmethods.Add(DiffieHellmanGroupExchangeSha256);
			registeredkexmethods.Add(curve25519Sha256);
			// Default preference: the curve method first, then group exchange, then the fixed
			// groups from largest to smallest.
			_KeyExchangeAlgorithms = new string[]
			{
				curve25519Sha256.Name, 
				DiffieHellmanGroupExchangeSha256.Name, 
				DiffieHellmanGroupExchangeSha1.Name, 
				diffieHellmanGroup18Sha512.Name,
				diffieHellmanGroup17Sha512.Name,
				diffieHellmanGroup16Sha512.Name,
				diffieHellmanGroup15Sha512.Name,
				diffieHellmanGroup14Sha256.Name, 
				diffieHellmanGroup14Sha1.Name, 
				diffieHellmanGroup1Sha1.Name, 
			};

			// Host key preference below puts ed25519 first and the plain RSA name last.
			registeredhostkey = new List<IHostKeyAlgorithm>();
			var ed25519 = new SshEd25519();
			var dss = new SshDss();
			var rsa = new SshRsa();
			var rsa2_512 = new RsaSha2_512();
			var rsa2_256 = new RsaSha2_256();
			registeredhostkey.Add(ed25519);
			registeredhostkey.Add(dss);
			registeredhostkey.Add(rsa);
			registeredhostkey.Add(rsa2_512);
			registeredhostkey.Add(rsa2_256);
			_HostKeyAlgorithms = new string[]
			{
				ed25519.Name, rsa2_512.Name, rsa2_256.Name, dss.Name, rsa.Name
			};


			// Only CTR modes and aes128cbc are offered by default; the other registered names must
			// be chosen through the setters.
			registeredencryption = new List<IEncryptionAlgorithm>();
			var none_enc = new NoEncryptionAlgorithm();
			var aes128ctr = new Aes128CtrAlgorithm();
			var aes192ctr = new Aes192CtrAlgorithm();
			var aes256ctr = new Aes256CtrAlgorithm();
			var aes128cbc = new Aes128CbcAlgorithm();
			var aes192cbc = new Aes192CbcAlgorithm();
			var aes256cbc = new Aes256CbcAlgorithm();
			var tdescbc = new TDesCbcAlgorithm();
			var tdesctr = new TDesCtrAlgorithm();
			registeredencryption.Add(none_enc);
			registeredencryption.Add(aes128ctr);
			registeredencryption.Add(aes192ctr);
			registeredencryption.Add(aes256ctr);
			registeredencryption.Add(aes128cbc);
			registeredencryption.Add(aes192cbc);
			registeredencryption.Add(aes256cbc);
			registeredencryption.Add(tdesctr);
			_EncriptionAlgorithmsClientToServer = new string[]
			{
				aes256ctr.Name,aes192ctr.Name,aes128ctr.Name,aes128cbc.Name
			};
			_EncriptionAlgorithmsServerToClient = new string[]
			{
				aes256ctr.Name,aes192ctr.Name,aes128ctr.Name,aes128cbc.Name
			};

			// By default only SHA-2 and SHA-1 HMACs are offered, in that order.
			registeredmac = new List<IMacAlgorightm>();
			var no_mac = new NoMacAlgorithm();
			var hmacsha1 = new HmacSha1Algorithm();
			var hmacsha1_96 = new HmacSha1_96Algorithm();
			var hmacmd5 = new HmacMd5Algorithm();
			var hmacmd5_96 = new HmacMd5_96Algorithm();
			var hmacsha256 = new HmacSha256Algorithm();
			var hmacsha512 = new HmacSha512Algorithm();
			registeredmac.Add(no_mac);
			registeredmac.Add(hmacsha1);
			registeredmac.Add(hmacsha1_96);
			registeredmac.Add(hmacmd5);
			registeredmac.Add(hmacmd5_96);
			registeredmac.Add(hmacsha256);
			registeredmac.Add(hmacsha512);
			_MacAlgorithmsClientToServer = new string[]
			{
				hmacsha256.Name, hmacsha512.Name,hmacsha1.Name
			};
			_MacAlgorithmsServerToClient = new string[]
			{
				hmacsha256.Name, hmacsha512.Name,hmacsha1.Name
			};

			_CompressionAlgorithmsClientToServer = new string[]
			{
				 "none" };
			_CompressionAlgorithmsServerToClient = new string[]
			{
			"none" };

			// The "none" algorithms receive null IV and key and pass data through until the first
			// NEWKEYS swaps them out.
			ienc_c = none_enc.GetEncryptor(null, null);
			ienc_s = none_enc.GetDecryptor(null, null);

			imac_c = no_mac.GetMacConverter(null);
			imac_s = no_mac.GetMacConverter(null);
		}

		/// <summary>
		/// Blocks until the TCP connect, version exchange and first key exchange have all finished.
		/// </summary>
		public void Connect(string host, int port)
		{
			_tcpclient = new TcpClient();
			_tcpclient.Connect(host, port);
			NetworkStream nwstream = _tcpclient.GetStream();
			BindStream(nwstream);
		}
		/// <summary>
		/// The version exchange must come before the key exchange, because the first binary packet
		/// is only valid after both identification lines.
		/// </summary>
		public void BindStream(NetworkStream stream)
		{
			basestream = stream;

			//protocol version exchange
			ProtocolVersionExchange();

			//initial key exchange
			KeyExchange(true);
		}


		/// <summary>
		/// Sends clientid with CR LF, then reads lines until one starts with "SSH-"; earlier lines
		/// are discarded. CR bytes are dropped and LF ends a line; a line longer than 35000 bytes
		/// is cut there and its rest read as the next line. End of stream throws IOException.
		/// </summary>
		void ProtocolVersionExchange()
		{
			byte[] buf = System.Text.Encoding.UTF8.GetBytes(clientid + "\r\n");
			basestream.Write(buf, 0, buf.Length);

			buf = new byte[35000];
			do
			{
				int i = 0;
				while (i < buf.Length)
				{
					int b = basestream.ReadByte();
					if (b < 0)
					{
						throw new IOException();
					}
					if (b == 13)
					{
					}
					else if (b == 10)
					{
						break;
					}
					else
					{
						buf[i++] = (byte)b;
					}
				}
				serverid = System.Text.Encoding.UTF8.GetString(buf, 0, i);
			} while (!serverid.StartsWith("SSH-"));

			// Sequence numbers start at zero with the first binary packet after the identification
			// lines.
			send_sequence_number = 0;
			receive_sequence_number = 0;
			// Keeps SendPacket from metering or re-keying until KeyExchange sets the counter to 0
			// at its end.
			totalsendbytes = -1;
		}
		/// <summary>
		/// Sends our KEXINIT unless already sent this round, then waits for the server's. Other
		/// messages in the key-exchange range 20–49 cause a protocol-error disconnect. Anything
		/// else is answered with UNIMPLEMENTED on the first exchange, or queued in packetbuffer
		/// during a re-key so the upper layers still see it.
		/// </summary>
		void KeyExchange(bool initial)
		{
			if (_clientkexpayload == null)
			{
				SendKeyExchangeInit();
			}

			while (true)
			{
				// A null result means the stream was closed, for example by a received DISCONNECT.
				byte[] buf = ReceivePacket_Layer1(true);
				if (buf == null)
				{
					throw new Exception();
				}

				if (buf[0] == (byte)SSH_MSG.SSH_MSG_KEXINIT)
				{
					ReceiveKeyExchangeInit(buf);
					break;
				}
				else if (buf[0] >= 20 && buf[0] < 50)
				{
					SendDisconnect(SSH_DISCONNECT.SSH_DISCONNECT_PROTOCOL_ERROR, "", "");
					throw new Exception();
				}
				else
				{
					if (initial)
					{
						SendUnimplemented();
					}
					else
					{
						packetbuffer.Add(buf);
					}
				}
			}

		}

		/// <summary>
		/// Finds the registered host key algorithm by the negotiated name and returns its
		/// HostKeyName, a space and the base64 blob; null if no exchange has run or the name is not
		/// registered.
		/// </summary>
		public string GetHostKey()
		{
			if (kexinfos == null) { return null; }
			var hk = HostKey;
			if (hk == null) { return null; }

			int j = 0;
			for (; j < registeredhostkey.Count; j++)
			{
				if (registeredhostkey[j].Name == kexinfos.HostKeyAlgorithms)
				{
					break;
				}
			}
			if (j >= registeredhostkey.Count)
			{
				return null;
			}
			return registeredhostkey[j].HostKeyName + " " + Convert.ToBase64String(hk);
		}

		/// <summary>
		/// Requests the "ssh-userauth" service, waits for SERVICE_ACCEPT, then sends one password
		/// request for the "ssh-connection" service. It returns on USERAUTH_SUCCESS and throws on
		/// USERAUTH_FAILURE; any other packet in between is answered with UNIMPLEMENTED.
		/// </summary>
		public void AuthenticateUser(string user, string password)
		{
			SendServiceRequest("ssh-userauth");

			string servicename = "ssh-connection";

			//receive acceptable service
			byte[] packet;
			while (true)
			{
				packet = ReceivePacket_Layer2();
				if (packet[0] == (byte)SSH_MSG.SSH_MSG_SERVICE_ACCEPT)
				{
					break;
				}
				SendUnimplemented();
			}

			//send service request packet
			var packetdata = new List<byte>();
			packetdata.Clear();
			// Request layout: message type, user name, service name, method "password", FALSE (not
			// a password change), then the password itself.
			BufferUtil.WriteByte(packetdata, (byte)SSH_MSG.SSH_MSG_USERAUTH_REQUEST);
			BufferUtil.WriteString(packetdata, user);
			BufferUtil.WriteString(packetdata, servicename);
			BufferUtil.WriteString(packetdata, "password");
			BufferUtil.WriteBoolean(packetdata, false);
			BufferUtil.WriteString(packetdata, password);
			SendPacket(packetdata.ToArray());

			//receive negotiate
			while (true)
			{
				packet = ReceivePacket_Layer2();
				if (packet[0] == (byte)SSH_MSG.SSH_MSG_USERAUTH_SUCCESS)
				{
					break;
				}
				if (packet[0] == (byte)SSH_MSG.SSH_MSG_USERAUTH_FAILURE)
				{
					throw new Exception("user auth failure");
				}
				SendUnimplemented();
			}
		}

		/// <summary>
		/// Reads one full binary packet from bytebuffer. It first buffers one cipher block and
		/// decrypts it to learn the length, then buffers the rest plus the MAC, decrypts the rest,
		/// checks the MAC over sequence number and plaintext, and strips length, padding byte and
		/// padding. In non-blocking mode it returns null when no data is ready, keeping partial
		/// bytes for the next call.
		/// </summary>
		byte[] ReceivePacket(bool block)
		{
			int c;

			while (bytebufferpos < ienc_s.BlockSize)
			{
				if (!block && !basestream.DataAvailable)
				{
					return null;
				}
				c = basestream.Read(bytebuffer, bytebufferpos, bytebuffer.Length - bytebufferpos);
				if (c <= 0)
				{
					throw new IOException();
				}
				bytebufferpos += c;
			}

			// Example with block size 16 and a 32-byte MAC: length 28 gives end = 4 + 28 + 32 =
			// 64, the first 16 bytes are already decrypted, and 64 - 32 - 16 = 16 more ciphertext
			// bytes are decrypted below.
			int nowpos = ienc_s.BlockSize;
			byte[] firstblock = new byte[ienc_s.BlockSize];
			Array.Copy(bytebuffer, 0, firstblock, 0, ienc_s.BlockSize);
			if (pendingfirstblock == null)
			{
				pendingfirstblock = ienc_s.Transform(firstblock);
			}
			byte[] dpacket = pendingfirstblock;

			int index = 0;
			uint length = BufferUtil.ReadUint32(dpacket, ref index);

			// The length field plus its own 4 bytes and the MAC must fit in bytebuffer.
			if ((long)length + 4L + imac_s.MacSizeByte > bytebuffer.Length)
			{
				throw new Exception("too long packet length:" + length);
			}
			// The packet must cover at least the block already decrypted, and length 5 is the
			// least that holds the padding-length byte plus four padding bytes.
			if ((long)length + 4L < dpacket.Length || length < 5)
			{
				throw new Exception("too short packet length:" + length);
			}

			int end = (int)(4L + length + imac_s.MacSizeByte);
			while (bytebufferpos < end)
			{
				if (!block && !basestream.DataAvailable)
				{
					return null;
				}
				c = basestream.Read(bytebuffer, bytebufferpos, bytebuffer.Length - bytebufferpos);
				if (c <= 0)
				{
					throw new IOException();
				}
				bytebufferpos += c;
			}
			// Cleared only once the whole packet is buffered, so an early null return above leaves
			// it for the retry.
			pendingfirstblock = null;
			firstblock = new byte[end - imac_s.MacSizeByte - dpacket.Length];
			Array.Copy(bytebuffer, nowpos, firstblock, 0, firstblock.Length);
			nowpos += firstblock.Length;
			byte[] p = ienc_s.Transform(firstblock);
			byte[] tmpdppacket = new byte[dpacket.Length + p.Length];
			Array.Copy(dpacket, 0, tmpdppacket, 0, dpacket.Length);
			Array.Copy(p, 0, tmpdppacket, dpacket.Length, p.Length);

			byte[] mac = new byte[imac_s.MacSizeByte];
			Array.Copy(bytebuffer, nowpos, mac, 0, mac.Length);
			nowpos += mac.Length;

			// MAC input is the uint32 sequence number followed by the entire decrypted packet,
			// including the length field, padding-length byte and padding.
			var hash = new List<byte>();
			BufferUtil.WriteUint32(hash, receive_sequence_number);
			hash.AddRange(tmpdppacket);
			byte[] localmac = imac_s.ComputeMac(hash.ToArray());
			if (mac.Length != localmac.Length)
			{
				throw new Exception("broken mac");
			}
			int i;
			for (i = 0; i < mac.Length; i++)
			{
				if (mac[i] != localmac[i])
				{
					throw new Exception("broken mac");
				}
			}
			// Offset 4 skips the length field; the payload starts right after the padding-length
			// byte at offset 5.
			index = 4;
			byte paddinglength = BufferUtil.ReadByte(tmpdppacket, ref index);
			// Ensures at least one payload byte remains, so callers can always read data[0].
			// Example: length 28 with padding 10 leaves 28 - 10 - 1 = 17 payload bytes.
			if ((long)paddinglength + 1L >= length)
			{
				throw new Exception("invalid padding length:" + paddinglength);
			}
			int datalength = (int)length - paddinglength - 1;
			byte[] packetdata = new byte[datalength];
			Array.Copy(tmpdppacket, 5, packetdata, 0, datalength);

			// Moves any bytes already read past this packet, the start of the next one, to the
			// front of the buffer.
			Array.Copy(bytebuffer, nowpos, bytebuffer, 0, bytebufferpos - nowpos);
			bytebufferpos -= nowpos;


			// Only advanced for packets that passed every check; an exception above leaves it
			// unchanged.
			receive_sequence_number++;

			return packetdata;
		}
		/// <summary>
		/// Consumes connection-level messages (disconnect, ignore, debug, unimplemented) and
		/// returns the first other packet. It returns null when the stream is gone or a
		/// non-blocking read has nothing ready. After a DISCONNECT the stream is null, so the next
		/// loop pass returns null.
		/// </summary>
		public byte[] ReceivePacket_Layer1(bool block)
		{
			while (true)
			{
				if (basestream == null)
				{
					return null;
				}
				byte[] data = ReceivePacket(block);
				if (data == null)
				{
					return null;

				}
				if (data[0] == (byte)SSH_MSG.SSH_MSG_DISCONNECT)
				{
					ReceiveDisconnect(data);
				}
				else if (data[0] == (byte)SSH_MSG.SSH_MSG_IGNORE)
				{
					ReceiveIgnore(data);
				}
				else if (data[0] == (byte)SSH_MSG.SSH_MSG_DEBUG)
				{
					ReceiveDebug(data);
				}
				else if (data[0] == (byte)SSH_MSG.SSH_MSG_UNIMPLEMENTED)
				{
					ReceiveUnimplemented(data);
				}
				else
				{
					return data;
				}
			}
		}


		/// <summary>
		/// Stores the server KEXINIT, sends ours if this round has not yet done so, then parses the
		/// server's name-lists starting at index 17 (one type byte plus a 16-byte cookie). For each
		/// category it picks our first-preference name that the server also lists, runs the key
		/// exchange, derives new keys and swaps them in through NEWKEYS.
		/// </summary>
		void ReceiveKeyExchangeInit(byte[] packet)
		{
			_serverkexpayload = packet;

			if (_clientkexpayload == null)
			{
				SendKeyExchangeInit();
			}

			int index = 17;
			kexinfo = new KeyExchangeInformation();
			kexinfo.KexAlgorithms = BufferUtil.ReadNamelist(_serverkexpayload, ref index);
			kexinfo.HostKeyAlgorithms = BufferUtil.ReadNamelist(_serverkexpayload, ref index);
			kexinfo.EncryptionAlgorithmsClientToServer = BufferUtil.ReadNamelist(_serverkexpayload, ref index);
			kexinfo.EncryptionAlgorithmsServerToClient = BufferUtil.ReadNamelist(_serverkexpayload, ref index);
			kexinfo.MacAlgorithmsClientToServer = BufferUtil.ReadNamelist(_serverkexpayload, ref index);
			kexinfo.MacAlgorithmsServerToClient = BufferUtil.ReadNamelist(_serverkexpayload, ref index);
			kexinfo.Compression_algorithmsClientToServer = BufferUtil.ReadNamelist(_serverkexpayload, ref index);
			kexinfo.Compression_algorithmsServerToClient = BufferUtil.ReadNamelist(_serverkexpayload, ref index);
			kexinfo.LanguagesClientToServer = BufferUtil.ReadNamelist(_serverkexpayload, ref index);
			kexinfo.LanguagesServerToClient = BufferUtil.ReadNamelist(_serverkexpayload, ref index);
			bool firsts_guess = BufferUtil.ReadBoolean(_serverkexpayload, ref index);
			BufferUtil.ReadUint32(_serverkexpayload, ref index);//Reserved for future extension (32 bit)

			IKeyExchangeMethod kex = null;
			IHostKeyAlgorithm hk = null;
			IEncryptionAlgorithm enc_c = null;
			IEncryptionAlgorithm enc_s = null;
			IMacAlgorightm mac_c = null;
			IMacAlgorightm mac_s = null;
			bool guessright = false;

			int i, j, k, m, n, l;
			// For each of our kex names in order, it looks for it in the server's list and then
			// for our first host key name that the server offers and that kex can use. If none
			// fits, j runs to the end and the next kex name is tried.
			for (i = 0; i < _KeyExchangeAlgorithms.Length; i++)
			{
				for (j = 0; j < kexinfo.KexAlgorithms.Length; j++)
				{
					if (_KeyExchangeAlgorithms[i] == kexinfo.KexAlgorithms[j])
					{
						for (k = 0; k < registeredkexmethods.Count; k++)
						{
							if (registeredkexmethods[k].Name == _KeyExchangeAlgorithms[i])
							{
								break;
							}
						}
						//served hostkey priority
						for (m = 0; m < _HostKeyAlgorithms.Length; m++)
						{
							for (n = 0; n < kexinfo.HostKeyAlgorithms.Length; n++)
							{
								if (_HostKeyAlgorithms[m] == kexinfo.HostKeyAlgorithms[n])
								{
									break;
								}
							}
							if (n < kexinfo.HostKeyAlgorithms.Length && registeredkexmethods[k].CanUseHostKeyAlgorithm(_HostKeyAlgorithms[m]))
							{
								break;
							}
						}

						if (m < _HostKeyAlgorithms.Length)
						{
							for (l = 0; l < registeredhostkey.Count; l++)
							{
								if (registeredhostkey[l].Name == _HostKeyAlgorithms[m])
								{
									break;
								}
							}
							kex = registeredkexmethods[k];
							hk = registeredhostkey[l];
							break;
						}
					}
				}
				if (j < kexinfo.KexAlgorithms.Length)
				{
					// The server's guess was right only if its first kex name is the one chosen.
					guessright = (j == 0);
					break;
				}
			}
			if (kex == null)
			{
				throw new Exception("no supported key exchange methods.");
			}

			int o;
			// The four loops below share one rule: our first name that the server also lists wins,
			// and no match throws.
			for (i = 0; i < _EncriptionAlgorithmsClientToServer.Length; i++)
			{
				for (j = 0; j < kexinfo.EncryptionAlgorithmsClientToServer.Length; j++)
				{
					if (_EncriptionAlgorithmsClientToServer[i] == kexinfo.EncryptionAlgorithmsClientToServer[j])
					{
						for (o = 0; o < registeredencryption.Count; o++)
						{
							if (registeredencryption[o].Name == _EncriptionAlgorithmsClientToServer[i])
							{
								break;
							}
						}
						enc_c = registeredencryption[o];
						break;
					}
				}
				if (j < kexinfo.EncryptionAlgorithmsClientToServer.Length)
				{
					break;
				}
			}
			if (enc_c == null)
			{
				throw new Exception("no supported client to server encryption algorithms.");
			}

			int p;
			for (i = 0; i < _EncriptionAlgorithmsServerToClient.Length; i++)
			{
				for (j = 0; j < kexinfo.EncryptionAlgorithmsServerToClient.Length; j++)
				{
					if (_EncriptionAlgorithmsServerToClient[i] == kexinfo.EncryptionAlgorithmsServerToClient[j])
					{
						for (p = 0; p < registeredencryption.Count; p++)
						{
							if (registeredencryption[p].Name == _EncriptionAlgorithmsServerToClient[i])
							{
								break;
							}
						}
						enc_s = registeredencryption[p];
						break;
					}
				}
				if (j < kexinfo.EncryptionAlgorithmsServerToClient.Length)
				{
					break;
				}
			}
			if (enc_s == null)
			{
				throw new Exception("no supported server to client encryption algorithms.");
			}

			int q;
			for (i = 0; i < _MacAlgorithmsClientToServer.Length; i++)
			{
				for (j = 0; j < kexinfo.MacAlgorithmsClientToServer.Length; j++)
				{
					if (_MacAlgorithmsClientToServer[i] == kexinfo.MacAlgorithmsClientToServer[j])
					{
						for (q = 0; q < registeredmac.Count; q++)
						{
							if (registeredmac[q].Name == _MacAlgorithmsClientToServer[i])
							{
								break;
							}
						}
						mac_c = registeredmac[q];
						break;
					}
				}
				if (j < kexinfo.MacAlgorithmsClientToServer.Length)
				{
					break;
				}
			}
			if (mac_c == null)
			{
				throw new Exception("no supported client to server mac algorithms.");
			}

			int r;
			for (i = 0; i < _MacAlgorithmsServerToClient.Length; i++)
			{
				for (j = 0; j < kexinfo.MacAlgorithmsServerToClient.Length; j++)
				{
					if (_MacAlgorithmsServerToClient[i] == kexinfo.MacAlgorithmsServerToClient[j])
					{
						for (r = 0; r < registeredmac.Count; r++)
						{
							if (registeredmac[r].Name == _MacAlgorithmsServerToClient[i])
							{
								break;
							}
						}
						mac_s = registeredmac[r];
						break;
					}
				}
				if (j < kexinfo.MacAlgorithmsServerToClient.Length)
				{
					break;
				}
			}
			if (mac_s == null)
			{
				throw new Exception("no supported server to client mac algorithms.");
			}

			kexinfos = new KeyExchangeInfoSelected();
			kexinfos.KexAlgorithms = kex.Name;
			kexinfos.HostKeyAlgorithms = hk.Name;
			kexinfos.EncryptionAlgorithmsClientToServer = enc_c.Name;
			kexinfos.EncryptionAlgorithmsServerToClient = enc_s.Name;
			kexinfos.MacAlgorithmsClientToServer = mac_c.Name;
			kexinfos.MacAlgorithmsServerToClient = mac_s.Name;
			kexinfos.Compression_algorithmsClientToServer = "none";
			kexinfos.Compression_algorithmsServerToClient = "none";
			kexinfos.LanguagesClientToServer = "";
			kexinfos.LanguagesServerToClient = "";

			// When the server announced a guessed first kex packet and the guess was wrong, that
			// packet is read and discarded before the real exchange starts.
			if (!guessright)
			{
				if (firsts_guess)
				{
					ReceivePacket(true);
				}
			}

			// The method runs its own message exchange over this connection; the host key
			// algorithm then verifies the server's signature on the result.
			kexres = kex.KeyExchange(this);
			if (!hk.Confirm(kexres))
			{
				throw new Exception("invalid server signature");
			}

			// Only the first exchange sets the session id; re-keys keep it.
			if (_sessionid == null)
			{
				_sessionid = kexres.ExchangeHash;
			}

			// The derivation input is the shared secret encoded as an mpint followed by the
			// exchange hash.
			byte[] hashbase;
			var temphashbase = new List<byte>();
			BufferUtil.WriteMpint(temphashbase, kexres.SharedSecret);
			temphashbase.AddRange(kexres.ExchangeHash);
			hashbase = temphashbase.ToArray();

			// Letters A–F select client and server IVs, then client and server keys, then client
			// and server MAC keys, each sized for its algorithm.
			byte[] newiv_c = CalcKeyIV(hashbase, (byte)'A', _sessionid, kex, enc_c.BlockSizeByte);
			byte[] newiv_s = CalcKeyIV(hashbase, (byte)'B', _sessionid, kex, enc_s.BlockSizeByte);
			byte[] newkey_c = CalcKeyIV(hashbase, (byte)'C', _sessionid, kex, enc_c.KeySizeByte);
			byte[] newkey_s = CalcKeyIV(hashbase, (byte)'D', _sessionid, kex, enc_s.KeySizeByte);
			byte[] mackey_sb = CalcKeyIV(hashbase, (byte)'E', _sessionid, kex, mac_c.KeySizeByte);
			byte[] mackey_bs = CalcKeyIV(hashbase, (byte)'F', _sessionid, kex, mac_s.KeySizeByte);


			// Staged only; traffic keeps using the old objects until the NEWKEYS swaps.
			new_ienc_c = enc_c.GetEncryptor(newiv_c, newkey_c);
			new_ienc_s = enc_s.GetDecryptor(newiv_s, newkey_s);

			new_imac_c = mac_c.GetMacConverter(mackey_sb);
			new_imac_s = mac_s.GetMacConverter(mackey_bs);

			// Our NEWKEYS goes out under the old keys before the outgoing side switches. The loop
			// then waits for the server's NEWKEYS, ignoring a repeated KEXINIT and answering other
			// packets with UNIMPLEMENTED.
			SendNewKey();
			while (true)
			{
				var newkeypacket = ReceivePacket_Layer1(true);
				if (newkeypacket[0] == (byte)SSH_MSG.SSH_MSG_KEXINIT)
				{
					continue;
				}
				else if (newkeypacket[0] == (byte)SSH_MSG.SSH_MSG_NEWKEYS)
				{
					ReceiveNewKey();
					break;
				}
				else
				{
					SendUnimplemented();
				}
			}

			// Restarts the byte and time budgets for the new keys, and clears both payloads so the
			// next round sends a fresh KEXINIT.
			totalsendbytes = 0;
			keyexpirestime = DateTime.Now + keyavailableperiod;

			_clientkexpayload = null;
			_serverkexpayload = null;
		}
		/// <summary>
		/// Computes K1 = HASH(kh, x, session id) and then K(n) = HASH(kh, K1..K(n-1)) until the
		/// output is long enough, then truncates. Example: a 32-byte hash and length 48 take two
		/// hashes (64 bytes) cut down to 48.
		/// </summary>
		byte[] CalcKeyIV(byte[] kh, byte x, byte[] sessionid, IKeyExchangeMethod kex, int length)
		{
			var iv = new List<byte>();
			var hashbase = new List<byte>();
			hashbase.AddRange(kh);
			hashbase.Add(x);
			hashbase.AddRange(sessionid);
			iv.AddRange(kex.ComputeHash(hashbase.ToArray()));
			while (iv.Count < length)
			{
				hashbase.Clear();
				hashbase.AddRange(kh);
				hashbase.AddRange(iv);
				iv.AddRange(kex.ComputeHash(hashbase.ToArray()));
			}
			if (iv.Count > length)
			{
				iv.RemoveRange(length, iv.Count - length);
			}
			return iv.ToArray();
		}

		/// <summary>
		/// Reads and discards the reason code, description and language tag, then closes the
		/// stream; nothing is sent back.
		/// </summary>
		void ReceiveDisconnect(byte[] packet)
		{
			int i = 1;//skip command
			BufferUtil.ReadUint32(packet, ref i);
			BufferUtil.ReadString(packet, ref i);
			BufferUtil.ReadString(packet, ref i);
			basestream.Close();
			basestream = null;
		}
		void ReceiveIgnore(byte[] packet)
		{
		}
		void ReceiveDebug(byte[] packet)
		{
			int i = 1;//skip command
			BufferUtil.ReadBoolean(packet, ref i);
			BufferUtil.ReadString(packet, ref i);
			BufferUtil.ReadString(packet, ref i);
		}
		void ReceiveUnimplemented(byte[] packet)
		{
			int i = 1;//skip command
			BufferUtil.ReadUint32(packet, ref i);
		}
		/// <summary>
		/// A NEWKEYS with no staged decryptor arrived outside a key exchange, which is treated as a
		/// protocol error. Otherwise the incoming cipher and MAC are replaced, so the very next
		/// packet is read with the new keys.
		/// </summary>
		void ReceiveNewKey()
		{
			if (new_ienc_s == null)
			{
				SendUnimplemented();
				SendDisconnect(SSH_DISCONNECT.SSH_DISCONNECT_PROTOCOL_ERROR, "", "");
				throw new Exception("server protocol error");
			}
			else
			{
				ienc_s.Dispose();
				ienc_s = new_ienc_s;
				new_ienc_s = null;

				imac_s.Dispose();
				imac_s = new_imac_s;
				new_imac_s = null;
			}
		}
		/// <summary>
		/// Every global request is refused; a REQUEST_FAILURE reply is sent only when the server
		/// asked for one.
		/// </summary>
		void ReceiveGlobalRequest(byte[] packet)
		{
			int i = 1;//skip command
			BufferUtil.ReadString(packet, ref i);
			bool wantreply = BufferUtil.ReadBoolean(packet, ref i);
			if (wantreply)
			{
				List<byte> packetdata1 = new List<byte>();//failure
				BufferUtil.WriteByte(packetdata1, (byte)SSH_MSG.SSH_MSG_REQUEST_FAILURE);
				SendPacket(packetdata1.ToArray());
			}
		}

		/// <summary>
		/// Padding keeps 5 + payload + padding a multiple of the block size with at least 4 padding
		/// bytes. Example: block 16, payload 10: (5 + 10 + 3) % 16 = 2, padding = 16 - 2 + 3 = 17,
		/// length = 1 + 10 + 17 = 28, total 32 bytes.
		/// </summary>
		internal void InnerSendPacket(byte[] buf)
		{
			byte paddinglength = (byte)(ienc_c.BlockSize - (5 + buf.Length + 3) % ienc_c.BlockSize + 3);
			uint length = (uint)(1 + buf.Length + paddinglength);

			byte[] paddingbase = new byte[paddinglength];
			rnd.GetBytes(paddingbase);

			byte[] packet = new byte[4 + length];
			// The length field is written big-endian, so the bytes are reversed on little-endian
			// machines.
			byte[] tmpbuf = BitConverter.GetBytes(length);
			if (BitConverter.IsLittleEndian)
			{
				Array.Reverse(tmpbuf);
			}
			Array.Copy(tmpbuf, 0, packet, 0, 4);
			packet[4] = paddinglength;
			Array.Copy(buf, 0, packet, 5, buf.Length);
			Array.Copy(paddingbase, 0, packet, 5 + buf.Length, paddinglength);
			// The whole packet is encrypted, while the MAC is computed over the plaintext with the
			// sequence number and sent after it unencrypted.
			byte[] encdata = ienc_c.Transform(packet);
			basestream.Write(encdata, 0, encdata.Length);

			List<byte> hash = new List<byte>();
			BufferUtil.WriteUint32(hash, send_sequence_number);
			hash.AddRange(packet);
			byte[] mac = imac_c.ComputeMac(hash.ToArray());
			basestream.Write(mac, 0, mac.Length);

			send_sequence_number++;
		}
		/// <summary>
		/// Counts payload bytes only, excluding padding and MAC. Once the count reaches
		/// keyavailabletransfer or keyexpirestime has passed, it re-keys synchronously inside this
		/// call. The -1 set first keeps the packets sent during that exchange from starting another
		/// one.
		/// </summary>
		internal void SendPacket(byte[] buf)
		{
			InnerSendPacket(buf);

			if (totalsendbytes >= 0)
			{
				totalsendbytes += buf.Length;
				if (totalsendbytes >= keyavailabletransfer || DateTime.Now > keyexpirestime)
				{
					totalsendbytes = -1;
					KeyExchange(false);
				}
			}
		}
		internal void SendIgnore()
		{
			var packetdata = new List<byte>();
			BufferUtil.WriteByte(packetdata, (byte)SSH_MSG.SSH_MSG_IGNORE);
			SendPacket(packetdata.ToArray());
		}
		internal void SendDebug(bool display,string message, string langtag)
		{
			var packetdata = new List<byte>();
			BufferUtil.WriteByte(packetdata, (byte)SSH_MSG.SSH_MSG_DEBUG);
			BufferUtil.WriteBoolean(packetdata, display);
			BufferUtil.WriteString(packetdata, message);
			BufferUtil.WriteString(packetdata, langtag);
			SendPacket(packetdata.ToArray());
		}
		/// <summary>
		/// Sends DISCONNECT and closes the stream at once; later receive calls then return null.
		/// </summary>
		internal void SendDisconnect(SSH_DISCONNECT reasoncode, string description, string langtag)
		{
			var packetdata = new List<byte>();
			BufferUtil.WriteByte(packetdata, (byte)SSH_MSG.SSH_MSG_DISCONNECT);
			BufferUtil.WriteUint32(packetdata, (uint)reasoncode);
			BufferUtil.WriteString(packetdata, description);
			BufferUtil.WriteString(packetdata, langtag);
			SendPacket(packetdata.ToArray());
			basestream.Close();
			basestream = null;
		}
		/// <summary>
		/// Reports the current receive_sequence_number, which is already advanced past the last
		/// packet read.
		/// </summary>
		internal void SendUnimplemented()
		{
			var packetdata = new List<byte>();
			BufferUtil.WriteByte(packetdata, (byte)SSH_MSG.SSH_MSG_UNIMPLEMENTED);
			BufferUtil.WriteUint32(packetdata, receive_sequence_number);
			SendPacket(packetdata.ToArray());
		}
		/// <summary>
		/// Builds KEXINIT: message type, 16 random cookie bytes, ten name-lists (the last two empty
		/// for languages), first_kex_packet_follows false and a zero reserved word. The payload is
		/// stored before sending so the key-exchange method can read it.
		/// </summary>
		void SendKeyExchangeInit()
		{
			var packetdata = new List<byte>();
			BufferUtil.WriteByte(packetdata, (byte)SSH_MSG.SSH_MSG_KEXINIT);
			var cookie = new byte[16];

			rnd.GetBytes(cookie);
			packetdata.AddRange(cookie);

			BufferUtil.WriteNamelist(packetdata, _KeyExchangeAlgorithms);
			BufferUtil.WriteNamelist(packetdata, _HostKeyAlgorithms);
			BufferUtil.WriteNamelist(packetdata, _EncriptionAlgorithmsClientToServer);
			BufferUtil.WriteNamelist(packetdata, _EncriptionAlgorithmsServerToClient);
			BufferUtil.WriteNamelist(packetdata, _MacAlgorithmsClientToServer);
			BufferUtil.WriteNamelist(packetdata, _MacAlgorithmsServerToClient);
			BufferUtil.WriteNamelist(packetdata, _CompressionAlgorithmsClientToServer);
			BufferUtil.WriteNamelist(packetdata, _CompressionAlgorithmsServerToClient);
			BufferUtil.WriteNamelist(packetdata, new string[] { });
			BufferUtil.WriteNamelist(packetdata, new string[] { });
			BufferUtil.WriteBoolean(packetdata, false);//NO First key exchange packet follows
			BufferUtil.WriteUint32(packetdata, 0);//Reserved for future extension
			_clientkexpayload = packetdata.ToArray();

			SendPacket(_clientkexpayload);
		}
		/// <summary>
		/// NEWKEYS must be sent before the swap, because it is the last packet protected by the old
		/// outgoing cipher and MAC.
		/// </summary>
		void SendNewKey()
		{
			var packet = new List<byte>();
			BufferUtil.WriteByte(packet, (byte)SSH_MSG.SSH_MSG_NEWKEYS);
			SendPacket(packet.ToArray());

			ienc_c.Dispose();
			ienc_c = new_ienc_c;
			new_ienc_c = null;

			imac_c.Dispose();
			imac_c = new_imac_c;
			new_imac_c = null;

		}

		internal void SendServiceRequest(string servicename)
		{
			var packetdata = new List<byte>();
			BufferUtil.WriteByte(packetdata, (byte)SSH_MSG.SSH_MSG_SERVICE_REQUEST);
			BufferUtil.WriteString(packetdata, servicename);
			SendPacket(packetdata.ToArray());
		}

		/// <summary>
		/// A non-blocking check; reading can process connection-level messages, global requests and
		/// even a server-started re-key before a packet is queued.
		/// </summary>
		public bool PacketAvailable				
		{
			get
			{
				if (packetbuffer.Count > 0)
				{
					return true;
				}
				InternalUpdatePacketBuffer(false);
				return packetbuffer.Count > 0;
			}
		}
		/// <summary>
		/// Returns queued packets first in arrival order, otherwise blocks for the next one; null
		/// means the stream is gone.
		/// </summary>
		public byte[] ReceivePacket_Layer2()
		{
			while (true)
			{
				if (packetbuffer.Count > 0)
				{
					byte[] data = packetbuffer[0];
					packetbuffer.RemoveAt(0);
					return data;
				}

				int c = InternalUpdatePacketBuffer(true);
				if (c <= 0)
				{
					return null;
				}
			}
		}
		/// <summary>
		/// Returns 1 after queuing one ordinary packet, or 0 when Layer1 returns null. KEXINIT runs
		/// a server-started re-key inline, other key-exchange-range messages cause a disconnect,
		/// and global requests are answered here.
		/// </summary>
		int InternalUpdatePacketBuffer(bool block)
		{
			int c = 0;
			while (true)
			{
				byte[] data = ReceivePacket_Layer1(block);
				if (data == null)
				{
					return c;
				}
				if (data[0] == (byte)SSH_MSG.SSH_MSG_KEXINIT)
				{
					ReceiveKeyExchangeInit(data);
				}
				else if (data[0] >= 20 && data[0] < 50)
				{
					SendDisconnect(SSH_DISCONNECT.SSH_DISCONNECT_PROTOCOL_ERROR, "", "");
					throw new Exception();
				}
				else if (data[0] == (byte)SSH_MSG.SSH_MSG_GLOBAL_REQUEST)
				{
					ReceiveGlobalRequest(data);
				}
				else
				{
					packetbuffer.Add(data);
					c++;
					return c;
				}
			}
		}

		/// <summary>
		/// The first call blocks for one packet; afterwards it keeps routing only while
		/// PacketAvailable finds more. Packets not taken by a channel get UNIMPLEMENTED. Returns
		/// how many packets were handled.
		/// </summary>
		internal int RouteAvailablePacket()
		{
			int cl = 0;
			while (true)
			{
				byte[] b = RouteOnePacket();
				if (b == null)
				{
					break;
				}
				else if (b.Length != 0)
				{
					SendUnimplemented();
				}
				cl++;
				if (!PacketAvailable)
				{
					break;
				}
			}
			return cl;
		}
		/// <summary>
		/// Returns null at end of stream, an empty array when the packet was consumed here, or the
		/// packet itself for the caller. OPEN_CONFIRMATION and OPEN_FAILURE fall outside the
		/// channel range, so they come back to OpenChannel.
		/// </summary>
		internal byte[] RouteOnePacket()
		{
			var packet = ReceivePacket_Layer2();
			if (packet == null)
			{
				return null;
			}
			// Channel opens started by the server are refused with UNIMPLEMENTED.
			if (packet[0] == (byte)SSH_MSG.SSH_MSG_CHANNEL_OPEN)
			{
				SendUnimplemented();
				return new byte[0];
			}
			if (packet[0] >= SSH_MSG_CHANNEL_WINDOW_ADJUST && packet[0] <= SSH_MSG_CHANNEL_FAILURE)
			{
				int index = 1;
				// In channel messages the recipient id is the id this side assigned, so it is
				// matched against clientchannelid.
				uint chid = BufferUtil.ReadUint32(packet, ref index);//SELF-ChannelId
				int i;
				for (i = 0; i < Channels.Count; i++)
				{
					if (Channels[i].clientchannelid == chid)
					{
						break;
					}
				}
				if (i >= Channels.Count)
				{
					SendUnimplemented();
					return new byte[0];
				}
				if (packet[0] == (byte)SSH_MSG.SSH_MSG_CHANNEL_CLOSE)
				{
					ReceiveChannelClose(packet);
				}
				else
				{
					Channels[i].receivepacketbuffer.Add(packet);
				}
				return new byte[0];
			}
			return packet;
		}


		/// <summary>
		/// Picks the lowest unused client channel id: with ids 0, 1 and 3 in use, the scan moves
		/// 0→1→2 and settles on 2. It sends CHANNEL_OPEN and routes packets until a confirmation. A
		/// failure disconnects the whole connection and throws. The channel joins Channels only
		/// after confirmation.
		/// </summary>
		public SshChannel OpenChannel(string channeltype, uint initialwindow, uint maxpacketsize,byte[] channeldata)
		{

			uint clientchid = 0;
			bool tmp;
			do
			{
				tmp = false;
				foreach (var ch in Channels)
				{
					if (clientchid == ch.clientchannelid)
					{
						clientchid++;
						tmp = true;
						break;
					}
				}
			} while (tmp);
			SendChannelOpen(clientchid, channeltype, initialwindow, maxpacketsize, channeldata);

			byte[] packet;
			while (true)
			{
				packet = RouteOnePacket();
				if (packet == null)
				{
					throw new Exception();
				}
				if (packet.Length > 0)
				{
					if (packet[0] == (byte)SSH_MSG.SSH_MSG_CHANNEL_OPEN_CONFIRMATION)
					{
						break;
					}
					if (packet[0] == (byte)SSH_MSG.SSH_MSG_CHANNEL_OPEN_FAILURE)
					{
						ReceiveOpenFailure(packet);
						SendDisconnect(SSH_DISCONNECT.SSH_DISCONNECT_BY_APPLICATION, "", "");
						throw new Exception("cannot open channel");
					}
					SendUnimplemented();
				}
			}
			SshChannel channel = new SshChannel(this, channeltype, initialwindow, maxpacketsize);
			channel.clientchannelid = clientchid;
			ReceiveOpenConfirmation(packet, channel);
			Channels.Add(channel);
			return channel;
		}
		/// <summary>
		/// Sends CLOSE at most once, marking serverchannelid -1; the channel stays in Channels
		/// until the server's CLOSE arrives in ReceiveChannelClose.
		/// </summary>
		internal void CloseChannel(SshChannel channel)
		{
			if (channel.serverchannelid >= 0)
			{
				SendChannelClose((uint)channel.serverchannelid);
				channel.serverchannelid = -1;
			}
		}
		/// <summary>
		/// Parses the failure fields but discards them; OpenChannel throws a generic message
		/// instead.
		/// </summary>
		void ReceiveOpenFailure(byte[] packet)
		{
			int index = 1;
			uint recipientChannel = BufferUtil.ReadUint32(packet, ref index);
			uint reason = BufferUtil.ReadUint32(packet, ref index);
			string description = BufferUtil.ReadString(packet, ref index);
			string language = BufferUtil.ReadString(packet, ref index);
		}
		/// <summary>
		/// Field order: our channel id, the server's channel id, its initial window and its maximum
		/// packet size.
		/// </summary>
		void ReceiveOpenConfirmation(byte[] packet, SshChannel session)
		{
			int index = 1;
			uint recipientChannel = BufferUtil.ReadUint32(packet, ref index);
			session.serverchannelid = BufferUtil.ReadUint32(packet, ref index);
			session.serverwindow = BufferUtil.ReadUint32(packet, ref index);
			session.servermaxpacketsize = BufferUtil.ReadUint32(packet, ref index);
		}
		/// <summary>
		/// Answers with our own CLOSE unless CloseChannel already sent one, then marks the channel
		/// closed and removes it; breaking right after Remove keeps the foreach from continuing
		/// over a modified list.
		/// </summary>
		void ReceiveChannelClose(byte[] packet)
		{
			int index = 1;
			uint chid = BufferUtil.ReadUint32(packet, ref index);
			foreach (var ch in Channels)
			{
				if (chid == ch.clientchannelid)
				{
					if (ch.serverchannelid >= 0)
					{
						SendChannelClose((uint)ch.serverchannelid);
						ch.serverchannelid = -1;
					}
					ch.clientchannelid = -1;
					Channels.Remove(ch);
					break;
				}
			}

		}
		/// <summary>
		/// channeldata is appended raw, so any type-specific fields must already be encoded by the
		/// caller.
		/// </summary>
		void SendChannelOpen(uint channel, string channeltype, uint windowsize, uint maxsize,byte[] channeldata)
		{
			var packetdata = new List<byte>();
			BufferUtil.WriteByte(packetdata, (byte)SSH_MSG.SSH_MSG_CHANNEL_OPEN);
			BufferUtil.WriteString(packetdata, channeltype);
			BufferUtil.WriteUint32(packetdata, channel);
			BufferUtil.WriteUint32(packetdata, windowsize);
			BufferUtil.WriteUint32(packetdata, maxsize);
			if (channeldata != null)
			{
				packetdata.AddRange(channeldata);
			}
			SendPacket(packetdata.ToArray());
		}
		internal void SendChannelClose(uint serverchannel)
		{
			var packetdata = new List<byte>();
			BufferUtil.WriteByte(packetdata, (byte)SSH_MSG.SSH_MSG_CHANNEL_CLOSE);
			BufferUtil.WriteUint32(packetdata, serverchannel);
			SendPacket(packetdata.ToArray());
		}

		/// <summary>
		/// Same as disposing; no DISCONNECT message is sent first.
		/// </summary>
		public void Close()
		{
			((IDisposable)this).Dispose();
		}

		#region IDisposable Support
		/// <summary>
		/// Makes repeated Dispose or Close calls do nothing after the first.
		/// </summary>
		private bool disposedValue = false;

		/// <summary>
		/// Closes the stream and then the TCP client when disposing; a bound stream that was not
		/// opened by Connect is closed as well.
		/// </summary>
		protected virtual void Dispose(bool disposing)
		{
			if (!disposedValue)
			{
				if (disposing)
				{
					if (basestream != null)
					{
						basestream.Close();
						basestream = null;
					}
					if (_tcpclient != null)
					{
						_tcpclient.Close();
						_tcpclient = null;
					}
				}
				disposedValue = true;
			}
		}

		void IDisposable.Dispose()
		{
			Dispose(true);
		}
		#endregion
	}
}
