using System;
using System.Collections.Generic;
using System.IO;
using System.Security.Cryptography;
using System.Net.Sockets;

namespace Valrador.Net.Ssh
{
	/// <summary>
	/// SSH Communication Secure File Transfer Protocol Client
	/// SSH通信用ファイル転送プロトコルのクライアント
	/// </summary>
    public class SftpClient : IDisposable
    {
        SshConnection sshcon = null;
        SshChannel sshchan = null;
        byte[] bytebuffer;
        int bytebufferpos = 0;
        Dictionary<string, string> extentions = new Dictionary<string, string>();
        uint version = 0;

        // must change this value when you changed connect parameter.
        private int MaxReceivePacketSize
        {
            // Leaves 16 bytes of room below the receive buffer size for the header and other data
            // that come with each reply. With the 128KB buffer this is 131072 - 16 = 131056 bytes.
            // SendRead caps every read request at this value so that the reply fits in bytebuffer.
            get { return bytebuffer.Length - 16; } // packet max - additional data
        }

        /// <summary>
        /// Receive rejects any reply whose 4-byte length prefix plus payload is larger than
        /// bytebuffer. The buffer size therefore bounds both the largest reply and the largest read
        /// request.
        /// </summary>
        public SftpClient()
        {
			// set buffersize 128KB 
            bytebuffer = new byte[128 * 1024];

			// initialize sshConnection connect parameters
            sshcon = new SshConnection();
            // Each list offers only one or two algorithms. If the server supports none of them,
            // negotiation has nothing else to fall back on.
            sshcon.KeyExchangeAlgorithms = new string[] { "diffie-hellman-group14-sha256" };
            sshcon.HostKeyAlgorithms = new string[] { "ssh-rsa", "ssh-dss" };
            sshcon.EncriptionAlgorithmsClientToServer = new string[] { "aes128-ctr" };
            sshcon.EncriptionAlgorithmsServerToClient = new string[] { "aes128-ctr" };
            sshcon.MacAlgorithmsClientToServer = new string[] { "hmac-sha1" };
            sshcon.MacAlgorithmsServerToClient = new string[] { "hmac-sha1" };
        }

		/// <summary>
		/// Get sshConnection that for SFTP session.
		/// </summary>
		/// <value>The base ssh connection.</value>
		public SshConnection BaseSshConnection
		{
			// This exposes the underlying connection so callers can change its algorithm lists
			// before Connect.
			get { return sshcon; }
		}

		/// <summary>
		/// Get selected protocol version.
		/// </summary>
		/// <value>The server version.</value>
        public uint ServerVersion
        {
            // This stays 0 until Authenticate has received the server's version packet.
            get { return version; }
        }
        #region Connection

		/// <summary>
		/// Connect to the specified server.
		/// 指定したアドレスのポートサーバーに接続する
		/// </summary>
		/// <param name="address">Address to connect.</param>
		/// <param name="port">Port number to connect.</param>
        public void Connect(string address, int port)
        {
            // Authenticate must be called after either Connect overload, before any file command.
            sshcon.Connect(address, port);
        }

		/// <summary>
		/// Use specified NetworkStream as basestream.
		/// 指定したストリームを接続に使用する。
		/// </summary>
        /// <param name="basestream">Basestream.</param>
        public void Connect(NetworkStream basestream)
        {
            // The stream is bound as it is. The SSH handshake then runs over it instead of a new
            // socket.
            sshcon.BindStream(basestream);
        }

		/// <summary>
		/// Authenticate the specifid user and Initialize this session to SFTP session.
		/// 指定したユーザーで認証し、SFTPセッションを初期化する。
		/// </summary>
		/// <param name="user">User.</param>
		/// <param name="password">Password.</param>
        public void Authenticate(string user, string password)
        {
            // authentigate user
            sshcon.AuthenticateUser(user, password);

            // open session channel and start subsystem
            sshchan = sshcon.OpenChannel("session", 0x00050000, 0x00008000, null);
            // The SFTP init packet is sent only after the "sftp" subsystem has started. Sent any
            // earlier, it would reach the session channel rather than the file transfer server.
            sshchan.SetSubSystemSession("sftp");

            // send version packet
            SendInit(3);

            // receive version packet
            byte[] versionpacket = Receive();
            // The first reply to the init packet must be a version packet. Any other reply type
            // ends the session setup with an exception.
            if(versionpacket[0] != (byte)SSH_FXP.SSH_FXP_VERSION)
                throw new Exception();

            // The value stored here is the version the server returned. ReceiveName accepts only
            // version 3, so any other value makes directory listing fail.
            version = ReceiveVersion(versionpacket);
        }

		/// <summary>
		/// Close all channels and connections.
		/// </summary>
        public void Close()
        {
            // The null checks let Close run before Authenticate has opened a channel. The channel
            // is closed before the connection that carries it.
            if (sshchan != null)
                sshchan.Close();
            if (sshcon != null)
                sshcon.Close();

        }
        #endregion

        #region Command

		/// <summary>
		/// Get the information of the directory files and folders.
		/// 指定したディレクトリ内のファイルの情報を返す。
		/// </summary>
		/// <returns>The directory.</returns>
		/// <param name="path">Path to the directory.</param>
        public SftpFileInfo[] GetDirectory(string path)
        {
            // Every request in this class uses id 0. Each public method sends one request and
            // reads exactly one reply before returning, so replies are matched by order.
            SendOpenDir(0, path);
            ReturnStatus retstatus;
            byte[] returnpacket = Receive();
            if (returnpacket[0] == (byte)SSH_FXP.SSH_FXP_STATUS)
            {
                retstatus = ReceiveStatus(returnpacket);
                throw new Exception();
            }
            if (returnpacket[0] != (byte)SSH_FXP.SSH_FXP_HANDLE)
                throw new Exception();

            SftpHandle handle = ReceiveHandle(returnpacket);

            // Entries from every NAME reply build up here until the server sends something other
            // than a NAME packet.
            List<SftpFileInfo> files = new List<SftpFileInfo>();
            while(true)
            {
                // READDIR is repeated on the same handle. Each reply adds the next batch of
                // entries.
                SendReadDir(0, handle);
                returnpacket = Receive();
                if (returnpacket[0] != (byte)SSH_FXP.SSH_FXP_NAME)
                    break;
                ReceiveName(returnpacket, files);
            }
            // An EOF status is the normal end of the listing. Any other status is thrown as an
            // SftpException, and a packet of any other type throws.
            if(returnpacket[0] == (byte)SSH_FXP.SSH_FXP_STATUS)
            {
                retstatus = ReceiveStatus(returnpacket);
                if (retstatus.ErrorCode != SSH_FX.SSH_FX_EOF)
                {
                    throw new SftpException(retstatus.ErrorCode, retstatus.Message);
                }
            }
            else
                throw new Exception();

            // CLOSE REQUEST
            SendCloseHandle(0, handle);
            // The directory handle is closed only after the listing has ended with EOF.
            returnpacket = Receive();
            if (returnpacket[0] == (byte)SSH_FXP.SSH_FXP_STATUS)
            {
                retstatus = ReceiveStatus(returnpacket);
                if (retstatus.ErrorCode != SSH_FX.SSH_FX_OK)
                {
                    throw new SftpException(retstatus.ErrorCode, retstatus.Message);
                }
            }
            else
                throw new Exception();

            return files.ToArray();
        }

		/// <summary>
		/// Get the information of the specified file.
		/// 指定したファイルの情報を取得する。
		/// </summary>
		/// <returns>The file attributes.</returns>
		/// <param name="path">Path to the file.</param>
		public SftpFileAttrs GetFileAttrs(string path)
		{
			// STAT
			SendFileStat(0, path);
			byte[] returnpacket = Receive();
			// An ATTRS reply holds the attributes. A STATUS reply here always means failure, so it
			// is thrown whatever its code.
			if (returnpacket[0] == (byte)SSH_FXP.SSH_FXP_ATTRS)
			{
				return ReceiveAttrs(returnpacket);
			}
			else if (returnpacket[0] == (byte)SSH_FXP.SSH_FXP_STATUS)
			{
				ReturnStatus retstatus = ReceiveStatus(returnpacket);
				throw new SftpException(retstatus.ErrorCode, retstatus.Message);
			}
			else
				throw new Exception();

		}

		/// <summary>
		/// Get the information of the specified file handle.
		/// </summary>
		/// <returns>The file attributes.</returns>
		/// <param name="handle">Handle of the file.</param>
		public SftpFileAttrs GetFileAttrs(SftpHandle handle)
		{
			// FSTAT
			SendFileStat(0, handle);
			byte[] returnpacket = Receive();
			// This is the same reply handling as the path overload, but the request names an open
			// handle (FSTAT) instead.
			if (returnpacket[0] == (byte)SSH_FXP.SSH_FXP_ATTRS)
			{
				return ReceiveAttrs(returnpacket);
			}
			else if (returnpacket[0] == (byte)SSH_FXP.SSH_FXP_STATUS)
			{
				ReturnStatus retstatus = ReceiveStatus(returnpacket);
				throw new SftpException(retstatus.ErrorCode, retstatus.Message);
			}
			else
				throw new Exception();

		}

		/// <summary>
		/// Set the attributes of the specified file.
		/// 指定したファイルの属性を設定する。
		/// </summary>
		/// <param name="path">Path to the file.</param>
		/// <param name="attrs">File attributes.</param>
		public void SetFileAttrs(string path, SftpFileAttrs attrs)
		{
			// SETSTAT
			SendSetStat(0, path, attrs);
			byte[] returnpacket = Receive();
			// SETSTAT replies only with a status. OK is success and any other code throws.
			if (returnpacket[0] == (byte)SSH_FXP.SSH_FXP_STATUS)
			{
				ReturnStatus retstatus = ReceiveStatus(returnpacket);
				if (retstatus.ErrorCode != SSH_FX.SSH_FX_OK)
				{
					throw new SftpException(retstatus.ErrorCode, retstatus.Message);
				}

			}
			else
				throw new Exception();

		}

		/// <summary>
		/// Set the attributes of the specified file handle.
		/// </summary>
		/// <param name="handle">Handle of the file.</param>
		/// <param name="attrs">File attributes.</param>
		public void SetFileAttrs(SftpHandle handle, SftpFileAttrs attrs)
		{
			// FSETSTAT
			SendSetStat(0, handle, attrs);
			byte[] returnpacket = Receive();
			// FSETSTAT replies only with a status. OK is success and any other code throws.
			if (returnpacket[0] == (byte)SSH_FXP.SSH_FXP_STATUS)
			{
				ReturnStatus retstatus = ReceiveStatus(returnpacket);
				if (retstatus.ErrorCode != SSH_FX.SSH_FX_OK)
				{
					throw new SftpException(retstatus.ErrorCode, retstatus.Message);
				}

			}
			else
				throw new Exception();

		}

		/// <summary>
		/// Open the specifi file.
		/// 指定したファイルを開く。
		/// </summary>
		/// <returns>File handle.</returns>
		/// <param name="path">Path to the file.</param>
		/// <param name="flags">Flags.</param>
		/// <param name="attrs">Attributes.</param>
		public SftpHandle OpenFile(string path, SSH_FXF flags, SftpFileAttrs attrs)
		{
			SendOpen(0, path, flags, attrs);
			byte[] returnpacket = Receive();
			// The returned handle stays open on the server until CloseFile is called with it.
			if (returnpacket[0] == (byte)SSH_FXP.SSH_FXP_HANDLE)
			{
				return ReceiveHandle(returnpacket);
			}
			if (returnpacket[0] == (byte)SSH_FXP.SSH_FXP_STATUS)
			{
				ReturnStatus retstatus = ReceiveStatus(returnpacket);
				throw new SftpException(retstatus.ErrorCode, retstatus.Message);

			}

			throw new Exception();
		}

		/// <summary>
		/// Close the specifi file.
		/// 指定したファイルを閉じる。
		/// </summary>
		/// <param name="handle">File handle.</param>
		public void CloseFile(SftpHandle handle)
		{
			SendCloseHandle(0, handle);
			byte[] returnpacket = Receive();
			// A status of OK is the only success. Other codes throw with the server's message.
			if (returnpacket[0] == (byte)SSH_FXP.SSH_FXP_STATUS)
			{
				ReturnStatus retstatus = ReceiveStatus(returnpacket);
				if (retstatus.ErrorCode != SSH_FX.SSH_FX_OK)
				{
					throw new SftpException(retstatus.ErrorCode, retstatus.Message);
				}

			}
			else
				throw new Exception();

		}

		/// <summary>
		/// Read the specified file.
		/// 指定したファイルを読み取る
		/// </summary>
		/// <returns>The read data.</returns>
		/// <param name="handle">File handle.</param>
		/// <param name="offset">Offset.</param>
		/// <param name="length">Length.</param>
		public byte[] Read(SftpHandle handle, ulong offset, uint length)
		{
			// SendRead caps length at MaxReceivePacketSize. The returned array can also be shorter
			// than requested, so callers must use its actual length.
			SendRead(0, handle, offset, length);
			byte[] returnpacket = Receive();
			if (returnpacket[0] == (byte)SSH_FXP.SSH_FXP_DATA)
			{
				return ReceiveData(returnpacket);
			}
			else if (returnpacket[0] == (byte)SSH_FXP.SSH_FXP_STATUS)

			{
				ReturnStatus retstatus = ReceiveStatus(returnpacket);
				// Reading at or past end of file returns an empty array instead of throwing. An
				// empty result is the end-of-file signal for callers.
				if (retstatus.ErrorCode == SSH_FX.SSH_FX_EOF) // SSH_FX_EOF
				{
					return new byte[0];
				}
				throw new SftpException(retstatus.ErrorCode, retstatus.Message);
			}
			else
				throw new Exception();

		}

		/// <summary>
		/// Write the specified file.
		/// 指定したファイルに書き込む。
		/// </summary>
		/// <param name="handle">File handle.</param>
		/// <param name="offset">Offset.</param>
		/// <param name="data">Data.</param>
		public void Write(SftpHandle handle, ulong offset, byte[] data)
		{
			ReturnStatus retstatus;
			int datapos = 0;
			// write in 32KB chunks
			int tosend = 32768;

			// Data is sent in pieces of at most 32768 bytes, each at offset + datapos. For
			// example, 70000 bytes go as 32768, 32768 and 4464. Because this is a do-while loop,
			// an empty array still sends one zero-length write.
			do
			{
				// Only the last piece is shortened, to whatever bytes remain.
				if (datapos + tosend > data.Length)
				{
					tosend = data.Length - datapos;
				}

				// 送るバイト配列を生成
				byte[] towrite = new byte[tosend];
				Array.Copy(data, datapos, towrite, 0, tosend);

				// 指定したファイルに書き込む
				SendWrite(0, handle, offset + (ulong)datapos, towrite);
				// Each piece waits for its own OK status before the next one is sent, so a failure
				// stops the write at that piece.
				byte[] returnpacket = Receive();
				if (returnpacket[0] == (byte)SSH_FXP.SSH_FXP_STATUS)
				{
					retstatus = ReceiveStatus(returnpacket);
					if (retstatus.ErrorCode != SSH_FX.SSH_FX_OK)
					{
						throw new SftpException(retstatus.ErrorCode, retstatus.Message);
					}
				}
				else
					throw new Exception();

				// offset を加算
				datapos += tosend;

			} while (datapos < data.Length);

		}


		/// <summary>
		/// Create specified directory with specified attributes.
		/// 指定した属性で指定したディレクトリを作成する。
		/// </summary>
		/// <param name="path">Path to the directory.</param>
		/// <param name="attrs">Attributes.</param>
		public void CreateDirectory(string path, SftpFileAttrs attrs)
		{
			// SSH_FXP_MKDIR
			SendCreateDir(0, path, attrs);
			ReturnStatus retstatus;
			byte[] returnpacket = Receive();
			// MKDIR replies only with a status, and any code other than OK throws.
			if (returnpacket[0] == (byte)SSH_FXP.SSH_FXP_STATUS)
			{
				retstatus = ReceiveStatus(returnpacket);
				if (retstatus.ErrorCode != SSH_FX.SSH_FX_OK)
				{
					throw new SftpException(retstatus.ErrorCode, retstatus.Message);
				}
			}
			else
				throw new Exception();

		}

		/// <summary>
		/// Delete the specified directory.
		/// 指定したディレクトリを削除する。
		/// </summary>
		/// <param name="path">Path to the directory.</param>
		public void DeleteDirectory(string path)
		{
			// SSH_FXP_RMDIR
			SendDeleteDir(0, path);
			ReturnStatus retstatus;
			byte[] returnpacket = Receive();
			// RMDIR replies only with a status, and any code other than OK throws.
			if (returnpacket[0] == (byte)SSH_FXP.SSH_FXP_STATUS)
			{
				retstatus = ReceiveStatus(returnpacket);
				if (retstatus.ErrorCode != SSH_FX.SSH_FX_OK)
				{
					throw new SftpException(retstatus.ErrorCode, retstatus.Message);
				}
			}
			else
				throw new Exception();

		}

		/// <summary>
		/// Delete the specified file.
		/// 指定したファイルを削除する。
		/// </summary>
		/// <param name="path">Path to the file.</param>
		public void DeleteFile(string path)
		{
			SendDeleteFile(0, path);
			ReturnStatus retstatus;
			byte[] returnpacket = Receive();
			// REMOVE replies only with a status, and any code other than OK throws.
			if (returnpacket[0] == (byte)SSH_FXP.SSH_FXP_STATUS)
			{
				retstatus = ReceiveStatus(returnpacket);
				if (retstatus.ErrorCode != SSH_FX.SSH_FX_OK)
				{
					throw new SftpException(retstatus.ErrorCode, retstatus.Message);
				}
			}
			else
				throw new Exception();

		}

		/// <summary>
		/// Rename or move the specified file.
		/// 指定したファイルを移動または名前を変更する。
		/// </summary>
		/// <param name="oldpath">Old path to the file.</param>
		/// <param name="newpath">New path to the file.</param>
		public void Rename(string oldpath, string newpath)
		{
			SendRenameFile(0, oldpath, newpath);
			ReturnStatus retstatus;
			byte[] returnpacket = Receive();
			// RENAME replies only with a status, and any code other than OK throws.
			if (returnpacket[0] == (byte)SSH_FXP.SSH_FXP_STATUS)
			{
				retstatus = ReceiveStatus(returnpacket);
				if (retstatus.ErrorCode != SSH_FX.SSH_FX_OK)
				{
					throw new SftpException(retstatus.ErrorCode, retstatus.Message);
				}
			}
			else
				throw new Exception();
		}

		#endregion

		#region Send Packet

		/// <summary>
		/// Send the specifed packet with ssh packet format.
		/// </summary>
		/// <param name="type">Type.</param>
		/// <param name="id">Identifier.</param>
		/// <param name="data">Data.</param>
		void Send(SSH_FXP type, uint id, byte[] data)
		{
			// The body is laid out as the type byte, the 4-byte request id, then the payload.
			List<byte> buf = new List<byte>();
			BufferUtil.WriteByte(buf, (byte)type);
			BufferUtil.WriteUint32(buf, id);
			if (data != null)
				buf.AddRange(data);

            // The frame is a 4-byte big-endian length of the body, followed by the body. For
            // example, a 10-byte payload gives a 15-byte body and a 19-byte frame.
            byte[] packet = new byte[buf.Count + 4];
            byte[] count = BitConverter.GetBytes(buf.Count);
            // BitConverter uses host byte order. Reversing on little-endian hosts puts the length
            // in network (big-endian) order.
            if (BitConverter.IsLittleEndian) Array.Reverse(count);
            Array.Copy(count, 0, packet, 0, 4);
            Array.Copy(buf.ToArray(), 0, packet, 4, buf.Count);
			sshchan.Write(packet, 0, packet.Length);
		}


		void SendInit(uint version)
		{
            List<byte> buf = new List<byte>();
            // The init packet is type SSH_FXP_INIT followed straight by the version. Unlike other
            // requests it has no request id, which is why it does not go through Send.
            BufferUtil.WriteByte(buf, (byte)SSH_FXP.SSH_FXP_INIT);
            BufferUtil.WriteUint32(buf, version);

            byte[] packet = new byte[buf.Count + 4];
            byte[] count = BitConverter.GetBytes(buf.Count);
            if (BitConverter.IsLittleEndian) Array.Reverse(count);
            Array.Copy(count, 0, packet, 0, 4);
            Array.Copy(buf.ToArray(), 0, packet, 4, buf.Count);
			sshchan.Write(packet, 0, packet.Length);
		}

		void SendFileStat(uint id, string path)
		{
			List<byte> payload = new List<byte>();
			BufferUtil.WriteString(payload, path);
			Send(SSH_FXP.SSH_FXP_STAT, id, payload.ToArray());
		}

		void SendFileStat(uint id, SftpHandle handle)
		{
			List<byte> payload = new List<byte>();
			// The handle is written back exactly as the server sent it, as length-prefixed bytes.
			BufferUtil.WriteBytes(payload, handle.rawhandlestring);
			Send(SSH_FXP.SSH_FXP_FSTAT, id, payload.ToArray());
		}

		void SendSetStat(uint id, string path, SftpFileAttrs attrs)
		{
			List<byte> payload = new List<byte>();
			BufferUtil.WriteString(payload, path);
			WriteAttrsV3(payload, attrs);
			Send(SSH_FXP.SSH_FXP_SETSTAT, id, payload.ToArray());
		}

		void SendSetStat(uint id, SftpHandle handle, SftpFileAttrs attrs)
		{
			List<byte> payload = new List<byte>();
			BufferUtil.WriteBytes(payload, handle.rawhandlestring);
			WriteAttrsV3(payload, attrs);
			Send(SSH_FXP.SSH_FXP_FSETSTAT, id, payload.ToArray());
		}
		void SendOpen(uint id, string path, SSH_FXF flags, SftpFileAttrs attrs)
		{
			List<byte> payload = new List<byte>();
			BufferUtil.WriteString(payload, path);
			BufferUtil.WriteUint32(payload, (uint)flags);
			WriteAttrsV3(payload, attrs);
			Send(SSH_FXP.SSH_FXP_OPEN, id, payload.ToArray());
		}

		void SendOpenDir(uint id, string path)
		{
			List<byte> payload = new List<byte>();
			BufferUtil.WriteString(payload, path);
			Send(SSH_FXP.SSH_FXP_OPENDIR, id, payload.ToArray());
		}

		void SendCloseHandle(uint id, SftpHandle handle)
		{
			List<byte> payload = new List<byte>();
			BufferUtil.WriteBytes(payload, handle.rawhandlestring);
			Send(SSH_FXP.SSH_FXP_CLOSE, id, payload.ToArray());
		}

		void SendReadDir(uint id, SftpHandle handle)
		{
			List<byte> payload = new List<byte>();
			BufferUtil.WriteBytes(payload, handle.rawhandlestring);
			Send(SSH_FXP.SSH_FXP_READDIR, id, payload.ToArray());
		}

		void SendRead(uint id, SftpHandle handle, ulong offset, uint length)
		{
			// 指定したバイトをオーバーする場合は最大値に統制する。
			if (length > MaxReceivePacketSize)
				length = (uint)MaxReceivePacketSize;
			List<byte> payload = new List<byte>();
			BufferUtil.WriteBytes(payload, handle.rawhandlestring);
			BufferUtil.WriteUint64(payload, offset);
			BufferUtil.WriteUint32(payload, length);
			Send(SSH_FXP.SSH_FXP_READ, id, payload.ToArray());
		}

		void SendWrite(uint id, SftpHandle handle, ulong offset, byte[] data)
		{
			List<byte> payload = new List<byte>();
			BufferUtil.WriteBytes(payload, handle.rawhandlestring);
			BufferUtil.WriteUint64(payload, offset);
			BufferUtil.WriteBytes(payload, data);
			Send(SSH_FXP.SSH_FXP_WRITE, id, payload.ToArray());
		}

		void SendCreateDir(uint id, string path, SftpFileAttrs attrs)
		{
			List<byte> payload = new List<byte>();
			BufferUtil.WriteString(payload, path);
			WriteAttrsV3(payload, attrs);
			Send(SSH_FXP.SSH_FXP_MKDIR, id, payload.ToArray());
		}

		void SendDeleteDir(uint id, string path)
		{
			List<byte> payload = new List<byte>();
			BufferUtil.WriteString(payload, path);
			Send(SSH_FXP.SSH_FXP_RMDIR, id, payload.ToArray());
		}

		void SendDeleteFile(uint id, string path)
		{
			List<byte> payload = new List<byte>();
			BufferUtil.WriteString(payload, path);
			Send(SSH_FXP.SSH_FXP_REMOVE, id, payload.ToArray());
		}

		void SendRenameFile(uint id, string oldpath, string newpath)
		{
			List<byte> payload = new List<byte>();
			BufferUtil.WriteString(payload, oldpath);
			BufferUtil.WriteString(payload, newpath);
			Send(SSH_FXP.SSH_FXP_RENAME, id, payload.ToArray());
		}

		#endregion

		/// <summary>
		/// Writes attributes in the version 3 layout: a flags word, then only the fields whose flag
		/// is set, in this fixed order. The reader expects the fields in exactly this order.
		/// </summary>
		private static void WriteAttrsV3(List<byte> buf, SftpFileAttrs attrs)
		{
			// A null attrs becomes a default instance with no flags set. Only the 4-byte flags
			// word, all zero, is written.
			if (attrs == null)
				attrs = new SftpFileAttrs();

			BufferUtil.WriteUint32(buf, (uint)attrs.validattrib);

			if ((attrs.validattrib & SSH_FILEXFER_ATTR.SSH_FILEXFER_ATTR_SIZE) != 0)
				BufferUtil.WriteUint64(buf, attrs.size);

			if ((attrs.validattrib & SSH_FILEXFER_ATTR.SSH_FILEXFER_ATTR_UIDGID) != 0)
			{
				BufferUtil.WriteUint32(buf, attrs.uid);
				BufferUtil.WriteUint32(buf, attrs.gid);
			}

			if ((attrs.validattrib & SSH_FILEXFER_ATTR.SSH_FILEXFER_ATTR_PERMISSIONS) != 0)
				BufferUtil.WriteUint32(buf, attrs.permissions);

			if ((attrs.validattrib & SSH_FILEXFER_ATTR.SSH_FILEXFER_ATTR_ACMODTIME) != 0)
			{
				BufferUtil.WriteUint32(buf, attrs.atime);
				BufferUtil.WriteUint32(buf, attrs.mtime);
			}

			if ((attrs.validattrib & SSH_FILEXFER_ATTR.SSH_FILEXFER_ATTR_EXTENDED) != 0)
			{
				BufferUtil.WriteUint32(buf, attrs.extendedcount);

				foreach (string key in attrs.extentions.Keys)
				{
					BufferUtil.WriteString(buf, key);
					BufferUtil.WriteString(buf, attrs.extentions[key]);

				}
			}
		}

		/// <summary>
		/// Receive ssh packet and return the payload.
		/// </summary>
		/// <returns>The data.</returns>
		byte[] Receive()
		{
			// ペイロード長を取得する
			while(bytebufferpos < 4)
			{
				// Reads only up to the 4 length bytes, so no bytes of the payload are taken early.
				int recv = sshchan.Read(bytebuffer, bytebufferpos, 4 - bytebufferpos);
				if (recv <= 0) throw new IOException();
				bytebufferpos += recv;
			}
			int idx = 0;
			// The prefix is the payload length, which does not count the 4 prefix bytes
			// themselves.
			uint payloadlen = BufferUtil.ReadUint32(bytebuffer, ref idx);
			
			// ペイロードの最大値を超えている場合は例外を発生させる
			if (payloadlen + 4> bytebuffer.Length)
				throw new Exception("too long packet length:" + payloadlen.ToString());

			// ペイロード長分の配列を確保し、完了するまで受信する
			byte[] payloadraw = new byte[payloadlen];
			// Each read asks only for the bytes still missing from this packet, so bytebufferpos
			// never goes past 4 + payloadlen.
			while (bytebufferpos < 4 + payloadlen)
			{
				int recv = sshchan.Read(bytebuffer, bytebufferpos, 4 + (int)payloadlen - bytebufferpos);
				if (recv <= 0) throw new IOException();

				bytebufferpos += recv;
			}
			
			// ペイロードデータを抽出し、残りのデータを前に詰める。
			Array.Copy(bytebuffer, 4, payloadraw, 0, payloadraw.Length);
			// Moves any bytes after this packet to the front of the buffer. bytebufferpos then
			// counts only those bytes, which is 0 when the packet ended exactly at bytebufferpos.
			Array.Copy(bytebuffer, 4 + payloadlen, bytebuffer, 0, bytebuffer.Length - 4 - payloadlen);
			bytebufferpos = bytebufferpos - 4 - (int)payloadlen;
			
			return payloadraw;
		}
		/// <summary>
		/// Receives the version packet.
		/// </summary>
		/// <returns>The version.</returns>
		/// <param name="packet">Response packet payload.</param>
		uint ReceiveVersion(byte[] packet)
		{
			// Index 1 skips the type byte. A version packet has no request id, so the version
			// number comes next.
			int idx = 1;
			uint serververs = BufferUtil.ReadUint32(packet, ref idx);

			// Everything after the version is name/data extension pairs until the payload ends. A
			// repeated extension name makes Dictionary.Add throw.
			while (idx < packet.Length)
			{
				string extname = BufferUtil.ReadString(packet, ref idx);
				string extdata = BufferUtil.ReadString(packet, ref idx);
				extentions.Add(extname, extdata);
			}

			return serververs;
		}


		/// <summary>
		/// Receives the status packet.
		/// ステータスパケットを受信する
		/// </summary>
		/// <returns>The status.</returns>
		/// <param name="packet">Response packet payload.</param>
		static ReturnStatus ReceiveStatus(byte[] packet)
		{
			// Index 1 skips the type byte. The request id is read only to move past it.
			int idx = 1;
			uint reqID = BufferUtil.ReadUint32(packet, ref idx);
			SSH_FX code = (SSH_FX)BufferUtil.ReadUint32(packet, ref idx);
			string message = BufferUtil.ReadString(packet, ref idx);
			// The language tag is read to move past it and is then dropped. Only the code and the
			// message are kept.
			string iso10646 = BufferUtil.ReadString(packet, ref idx);


			return new ReturnStatus(code, message);
		}

		/// <summary>
		/// Receives the handle.
		/// </summary>
		/// <returns>The handle.</returns>
		/// <param name="packet">Response packet payload.</param>
		static SftpHandle ReceiveHandle(byte[] packet)
		{
			// Index 1 skips the type byte, and the request id is read only to move the index on.
			int idx = 1;
			uint reqID = BufferUtil.ReadUint32(packet, ref idx);
			// The handle bytes are kept opaque and sent back unchanged in later requests.
			byte[] handle = BufferUtil.ReadBytes(packet, ref idx);
			return new SftpHandle(handle);
		}
		/// <summary>
		/// Receives the name and attributes.
		/// </summary>
		/// <returns><c>true</c>, if packet was EOF, <c>false</c> otherwise.</returns>
		/// <param name="packet">Response packet payload.</param>
		/// <param name="files">Response data.</param>
		bool ReceiveName(byte[] packet, List<SftpFileInfo> files)
		{
			int idx = 1;
			uint reqID = BufferUtil.ReadUint32(packet, ref idx);
			uint count = BufferUtil.ReadUint32(packet, ref idx);
			// The long name field is read only under version 3. Any other version throws at the
			// first entry.
			for (int n = 0; n < count; n++)
			{
				string name = BufferUtil.ReadString(packet, ref idx);
				if (version == 3)
				{
					string longname = BufferUtil.ReadString(packet, ref idx);
					SftpFileAttrs attrs = ReadAttrs(packet, ref idx);
					files.Add(new SftpFileInfo(name, longname, attrs));
				}
				else
					throw new Exception();
			}
			// If the payload has no end-of-list byte, this counts as end of list. GetDirectory
			// ignores this result and keeps calling READDIR until a non-NAME reply arrives.
			if (idx >= packet.Length)
				return true;
			
			return BufferUtil.ReadBoolean(packet, ref idx);
		}
		/// <summary>
		/// Receives the data.
		/// </summary>
		/// <returns>The data.</returns>
		/// <param name="packet">Response packet payload.</param>
		static byte[] ReceiveData(byte[] packet)
		{
			// Index 1 skips the type byte. The data follows the request id as a length-prefixed
			// byte string.
			int idx = 1;
			uint reqID = BufferUtil.ReadUint32(packet, ref idx);
			return BufferUtil.ReadBytes(packet, ref idx);
		}
		/// <summary>
		/// Receives the file attributes.
		/// </summary>
		/// <returns>The attrs.</returns>
		/// <param name="packet">Response packet payload.</param>
		static SftpFileAttrs ReceiveAttrs(byte[] packet)
		{
			int idx = 1;
			// Index 1 skips the type byte. The attribute block follows the request id.
			uint reqID = BufferUtil.ReadUint32(packet, ref idx); // メッセージID
			return ReadAttrs(packet, ref idx);
		}
		#region IDisposable Support

		/// <summary>
		/// Releases unmanaged and - optionally - managed resources.
		/// <param name="disposing"><c>true</c> to release both managed and unmanaged resources; <c>false</c> to release only unmanaged resources.</param>
		/// </summary>
        protected virtual void Dispose(bool disposing)
        {
            // disposedValue makes repeated Dispose calls do nothing after the first.
            if (!disposedValue)
            {
                if (disposing)
                {
                    // Close is called only when disposing is true, so managed connections are
                    // closed only on an explicit Dispose.
                    Close();
                }

                disposedValue = true;
            }
        }

        bool disposedValue = false; // 重複する呼び出しを検出するには
        // このコードは、破棄可能なパターンを正しく実装できるように追加されました。
		/// <summary>
		/// Releases unmanaged and managed resources.
		/// </summary>
        void IDisposable.Dispose()
        {
            // このコードを変更しないでください。クリーンアップ コードを上の Dispose(bool disposing) に記述します。
            Dispose(true);
        }
        #endregion

        #region PreReadingFunctions

		/// <summary>
		/// Read the name-data pair from the specified buffer.
		/// </summary>
		/// <returns>The extension pair.</returns>
		/// <param name="buf">Buffer.</param>
		/// <param name="offset">Offset.</param>
		static string[] ReadExtensionPair(byte[] buf, ref int offset)
		{
			string name = BufferUtil.ReadString(buf, ref offset);
			string data = BufferUtil.ReadString(buf, ref offset);
			return new string[] { name, data };
		}

		/// <summary>
		/// Reads the attributes.
		/// </summary>
		/// <returns>The attributes.</returns>
		/// <param name="buf">Buffer.</param>
		/// <param name="offset">Offset.</param>
		static SftpFileAttrs ReadAttrs(byte[] buf, ref int offset)
		{
			// Fields are read in the same flag order that WriteAttrsV3 writes them. Fields whose
			// flag is clear keep their default of 0.
			SftpFileAttrs ret = new SftpFileAttrs();
			ret.validattrib = (SSH_FILEXFER_ATTR)BufferUtil.ReadUint32(buf, ref offset);

			if ((ret.validattrib & SSH_FILEXFER_ATTR.SSH_FILEXFER_ATTR_SIZE) != 0)
			{
				ret.size = BufferUtil.ReadUint64(buf, ref offset);
			}
			if ((ret.validattrib & SSH_FILEXFER_ATTR.SSH_FILEXFER_ATTR_UIDGID) != 0)
			{
				ret.uid = BufferUtil.ReadUint32(buf, ref offset);
				ret.gid = BufferUtil.ReadUint32(buf, ref offset);
			}
			if ((ret.validattrib & SSH_FILEXFER_ATTR.SSH_FILEXFER_ATTR_PERMISSIONS) != 0)
			{
				ret.permissions = BufferUtil.ReadUint32(buf, ref offset);
			}
			if ((ret.validattrib & SSH_FILEXFER_ATTR.SSH_FILEXFER_ATTR_ACMODTIME) != 0)
			{
				ret.atime = BufferUtil.ReadUint32(buf, ref offset);
				ret.mtime = BufferUtil.ReadUint32(buf, ref offset);
			}
			if ((ret.validattrib & SSH_FILEXFER_ATTR.SSH_FILEXFER_ATTR_EXTENDED) != 0)
			{
				ret.extendedcount = BufferUtil.ReadUint32(buf, ref offset);
			}

			ret.extentions.Clear();
			// extendedcount stays 0 unless the extended flag was set, and it sets how many
			// name/data pairs follow. A repeated name makes Dictionary.Add throw.
			for (int n = 0; n < ret.extendedcount; n++)
			{
				string name = BufferUtil.ReadString(buf, ref offset);
				string data = BufferUtil.ReadString(buf, ref offset);
				ret.extentions.Add(name, data);
			}
			return ret;
		}

		#endregion

		/// <summary>
		/// The status code and message returned by the server.
		/// </summary>
		private class ReturnStatus
		{
			public SSH_FX ErrorCode { get; private set; }
			public string Message { get; private set; }

			/// <summary>
			/// Holds only the code and message from a STATUS reply. The request id and language tag
			/// are dropped.
			/// </summary>
			public ReturnStatus(SSH_FX code, string message)
			{
				ErrorCode = code;
				Message = message;
			}
		}
	}
}
