/*
 * Runs one client-side curve25519-sha256 key exchange over an SshConnection. It makes an ephemeral
 * X25519 key pair and sends its public point in a KEX_ECDH_INIT packet. It then parses the
 * server's reply, derives the shared secret and hashes the transcript into the exchange hash. The
 * returned KeyExchangeResult carries the host key blob and the signature unchecked, and a host key
 * algorithm such as SshEd25519.Confirm verifies them.
 */
using Valrador.Numerics;
using System;
using System.Collections.Generic;
using System.Security.Cryptography;
using Org.BouncyCastle.Math.EC.Rfc7748;

namespace Valrador.Net.Ssh
{
	/// <summary>
	/// 鍵交換アルゴリズム curve25519-sha256 (RFC 8731)
	/// </summary>
	class Curve25519Sha256 : IKeyExchangeMethod
	{
		#region プロパティ
		// アルゴリズム名
		public string Name { get { return "curve25519-sha256"; } }
		#endregion
		#region メソッド
		// ハッシュ関数
		public byte[] ComputeHash(byte[] buffer)
		{
			using (var hashProvider=new SHA256Managed())
			{
				return hashProvider.ComputeHash(buffer);
			}
		}
		public bool CanUseHostKeyAlgorithm(string hostkeyalgorithmname)
		{
			// Returns true for every name, so this exchange never narrows the choice of host key
			// algorithm.
			return true;
		}
		// 鍵交換
		public KeyExchangeResult KeyExchange(SshConnection con)
		{
			// ephemeral key pair; X25519 clamps the scalar itself
			var x=new byte[X25519.ScalarSize];
			con.SecureRNG.GetBytes(x);
			var Q_C=new byte[X25519.PointSize];
			X25519.ScalarMultBase(x, 0, Q_C, 0);

			var buffer=new List<byte>();
			BufferUtil.WriteByte(buffer, (byte)SSH_MSG.SSH_MSG_KEX_ECDH_INIT);
			BufferUtil.WriteBytes(buffer, Q_C);
			con.SendPacket(buffer.ToArray());

			var packet=con.ReceivePacket_Layer1(true);
			// Any other message type at this point aborts the exchange with a bare Exception.
			if (packet[0]!=(byte)SSH_MSG.SSH_MSG_KEX_ECDH_REPLY){throw new Exception();}
			int p=1;
			var K_S=BufferUtil.ReadBytes(packet, ref p);
			var Q_S=BufferUtil.ReadBytes(packet, ref p);
			// Only a 32-byte server point gets to the agreement, which reads exactly that many
			// bytes from offset 0.
			if (Q_S.Length!=X25519.PointSize){throw new Exception();}
			var signH=BufferUtil.ReadBytes(packet, ref p);

			// K: the 32 bytes of X25519(x, Q_S) read as an unsigned big-endian integer
			var k=new byte[X25519.PointSize];
			// A failed agreement aborts before any secret or hash is built.
			if (!X25519.CalculateAgreement(x, 0, Q_S, 0, k, 0)){throw new Exception();}
			Array.Reverse(k);
			var sharedSecret=new UBigInteger(k);

			//{V_C, V_S, I_C, I_S, K_S, Q_C, Q_S, K}
			var hash=new List<byte>();
			BufferUtil.WriteString(hash, con.ClientId);
			BufferUtil.WriteString(hash, con.ServerId);
			BufferUtil.WriteBytes(hash, con.ClientKexPayload);
			BufferUtil.WriteBytes(hash, con.ServerKexPayload);
			BufferUtil.WriteBytes(hash, K_S);
			BufferUtil.WriteBytes(hash, Q_C);
			BufferUtil.WriteBytes(hash, Q_S);
			// K goes in as an mpint, while Q_C and Q_S go in as length-prefixed strings. The field
			// order and encodings must match the server's transcript byte for byte, or the
			// signature over the exchange hash will not verify.
			BufferUtil.WriteMpint(hash, sharedSecret);

			var result=new KeyExchangeResult();
			result.SharedSecret=sharedSecret;
			// SHA-256 turns the transcript into the 32-byte exchange hash that the server's
			// signature covers.
			result.ExchangeHash=ComputeHash(hash.ToArray());
			result.K_S=K_S;
			result.signH=signH;

			return result;
		}
		#endregion
	}
}
