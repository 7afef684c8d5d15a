/*
 * Runs the client side of SSH Diffie-Hellman key exchange in two forms: a fixed-group family whose
 * moduli are parsed from hex strings once, and a group-exchange family that asks the server for a
 * modulus and generator. In both, KeyExchange picks a random secret x, sends g^x mod p, reads the
 * server's host key blob, g^y and signature, computes the shared secret (g^y)^x mod p, and hashes
 * the transcript fields in a fixed order. Subclasses supply only the algorithm name and the hash
 * algorithm, and for fixed groups which modulus to use. KeyExchange reads the identification
 * strings and KEXINIT payloads already held by the SshConnection, so those must be in place before
 * it runs.
 */
using Valrador.Numerics;
using System;
using System.Collections.Generic;
using System.Security.Cryptography;

namespace Valrador.Net.Ssh
{
	/// <summary>
	/// 鍵交換アルゴリズム 基底
	/// </summary>
	public abstract class DiffieHellmanBase : IKeyExchangeMethod
	{
		#region 静的フィールド
		// 有限体の位数str
		static string modp1536_str =
			"FFFFFFFFFFFFFFFFC90FDAA22168C234C4C6628B80DC1CD129024E088A67CC74" + "020BBEA63B139B22514A08798E3404DDEF9519B3CD3A431B302B0A6DF25F14374" + "FE1356D6D51C245E485B576625E7EC6F44C42E9A637ED6B0BFF5CB6F406B7EDEE" + "386BFB5A899FA5AE9F24117C4B1FE649286651ECE65381FFFFFFFFFFFFFFFF";
		static string modp2048_str =
			"FFFFFFFFFFFFFFFFC90FDAA22168C234C4C6628B80DC1CD129024E088A67CC74" + "020BBEA63B139B22514A08798E3404DDEF9519B3CD3A431B302B0A6DF25F14374" + "FE1356D6D51C245E485B576625E7EC6F44C42E9A637ED6B0BFF5CB6F406B7EDEE" + "386BFB5A899FA5AE9F24117C4B1FE649286651ECE45B3DC2007CB8A163BF0598D" + "A48361C55D39A69163FA8FD24CF5F83655D23DCA3AD961C62F356208552BB9ED" + "529077096966D670C354E4ABC9804F1746C08CA18217C32905E462E36CE3BE39" + "E772C180E86039B2783A2EC07A28FB5C55DF06F4C52C9DE2BCBF695581718399" + "5497CEA956AE515D2261898FA051015728E5A8AACAA68FFFFFFFFFFFFFFFF";
		static string modp3072_str =
			"FFFFFFFFFFFFFFFFC90FDAA22168C234C4C6628B80DC1CD129024E088A67CC74" + "020BBEA63B139B22514A08798E3404DDEF9519B3CD3A431B302B0A6DF25F14374" + "FE1356D6D51C245E485B576625E7EC6F44C42E9A637ED6B0BFF5CB6F406B7EDEE" + "386BFB5A899FA5AE9F24117C4B1FE649286651ECE45B3DC2007CB8A163BF0598D" + "A48361C55D39A69163FA8FD24CF5F83655D23DCA3AD961C62F356208552BB9ED" + "529077096966D670C354E4ABC9804F1746C08CA18217C32905E462E36CE3BE39" + "E772C180E86039B2783A2EC07A28FB5C55DF06F4C52C9DE2BCBF695581718399" + "5497CEA956AE515D2261898FA051015728E5A8AAAC42DAD33170D04507A33A85" + "521ABDF1CBA64ECFB850458DBEF0A8AEA71575D060C7DB3970F85A6E1E4C7ABF" + "5AE8CDB0933D71E8C94E04A25619DCEE3D2261AD2EE6BF12FFA06D98A0864D87" + "602733EC86A64521F2B18177B200CBBE117577A615D6C770988C0BAD946E208E" + "24FA074E5AB3143DB5BFCE0FD108E4B82D120A93AD2CAFFFFFFFFFFFFFFFF";
		static string modp4096_str =
			"FFFFFFFFFFFFFFFFC90FDAA22168C234C4C6628B80DC1CD129024E088A67CC74" + "020BBEA63B139B22514A08798E3404DDEF9519B3CD3A431B302B0A6DF25F14374" + "FE1356D6D51C245E485B576625E7EC6F44C42E9A637ED6B0BFF5CB6F406B7EDEE" + "386BFB5A899FA5AE9F24117C4B1FE649286651ECE45B3DC2007CB8A163BF0598D" + "A48361C55D39A69163FA8FD24CF5F83655D23DCA3AD961C62F356208552BB9ED" + "529077096966D670C354E4ABC9804F1746C08CA18217C32905E462E36CE3BE39" + "E772C180E86039B2783A2EC07A28FB5C55DF06F4C52C9DE2BCBF695581718399" + "5497CEA956AE515D2261898FA051015728E5A8AAAC42DAD33170D04507A33A85" + "521ABDF1CBA64ECFB850458DBEF0A8AEA71575D060C7DB3970F85A6E1E4C7ABF" + "5AE8CDB0933D71E8C94E04A25619DCEE3D2261AD2EE6BF12FFA06D98A0864D87" + "602733EC86A64521F2B18177B200CBBE117577A615D6C770988C0BAD946E208E" + "24FA074E5AB3143DB5BFCE0FD108E4B82D120A92108011A723C12A787E6D788" + "719A10BDBA5B2699C327186AF4E23C1A946834B6150BDA2583E9CA2AD44CE8DB" + "BBC2DB04DE8EF92E8EFC141FBECAA6287C59474E6BC05D99B2964FA090C3A22" + "33BA186515BE7ED1F612970CEE2D7AFB81BDD762170481CD0069127D5B05AA99" + "3B4EA988D8FDDC186FFB7DC90A6C08F4DF435C934063199FFFFFFFFFFFFFFFF";
		static string modp6144_str =
			"FFFFFFFFFFFFFFFFC90FDAA22168C234C4C6628B80DC1CD129024E088A67CC74" + "020BBEA63B139B22514A08798E3404DDEF9519B3CD3A431B302B0A6DF25F14374" + "FE1356D6D51C245E485B576625E7EC6F44C42E9A637ED6B0BFF5CB6F406B7EDEE" + "386BFB5A899FA5AE9F24117C4B1FE649286651ECE45B3DC2007CB8A163BF0598D" + "A48361C55D39A69163FA8FD24CF5F83655D23DCA3AD961C62F356208552BB9ED" + "529077096966D670C354E4ABC9804F1746C08CA18217C32905E462E36CE3BE39" + "E772C180E86039B2783A2EC07A28FB5C55DF06F4C52C9DE2BCBF695581718399" + "5497CEA956AE515D2261898FA051015728E5A8AAAC42DAD33170D04507A33A85" + "521ABDF1CBA64ECFB850458DBEF0A8AEA71575D060C7DB3970F85A6E1E4C7ABF" + "5AE8CDB0933D71E8C94E04A25619DCEE3D2261AD2EE6BF12FFA06D98A0864D87" + "602733EC86A64521F2B18177B200CBBE117577A615D6C770988C0BAD946E208E" + "24FA074E5AB3143DB5BFCE0FD108E4B82D120A92108011A723C12A787E6D788" + "719A10BDBA5B2699C327186AF4E23C1A946834B6150BDA2583E9CA2AD44CE8DB" + "BBC2DB04DE8EF92E8EFC141FBECAA6287C59474E6BC05D99B2964FA090C3A22" + "33BA186515BE7ED1F612970CEE2D7AFB81BDD762170481CD0069127D5B05AA99" + "3B4EA988D8FDDC186FFB7DC90A6C08F4DF435C93402849236C3FAB4D27C7026C" + "1D4DCB2602646DEC9751E763DBA37BDF8FF9406AD9E530EE5DB382F413001AEB" + "06A53ED9027D831179727B0865A8918DA3EDBEBCF9B14ED44CE6CBACED4BB1BD" + "B7F1447E6CC254B332051512BD7AF426FB8F401378CD2BF5983CA01C64B92ECF" + "032EA15D1721D03F482D7CE6E74FEF6D55E702F46980C82B5A84031900B1C9E5" + "9E7C97FBEC7E8F323A97A7E36CC88BE0F1D45B7FF585AC54BD407B22B4154AAC" + "C8F6D7EBF48E1D814CC5ED20F8037E0A79715EEF29BE32806A1D58BB7C5DA76F" + "550AA3D8A1FBFF0EB19CCB1A313D55CDA56C9EC2EF29632387FE8D76E3C04680" + "43E8F663F4860EE12BF2D5B0B7474D6E694F91E6DCC4024FFFFFFFFFFFFFFFF";
		static string modp8192_str =
			"FFFFFFFFFFFFFFFFC90FDAA22168C234C4C6628B80DC1CD129024E088A67CC74" + "020BBEA63B139B22514A08798E3404DDEF9519B3CD3A431B302B0A6DF25F14374" + "FE1356D6D51C245E485B576625E7EC6F44C42E9A637ED6B0BFF5CB6F406B7EDEE" + "386BFB5A899FA5AE9F24117C4B1FE649286651ECE45B3DC2007CB8A163BF0598D" + "A48361C55D39A69163FA8FD24CF5F83655D23DCA3AD961C62F356208552BB9ED" + "529077096966D670C354E4ABC9804F1746C08CA18217C32905E462E36CE3BE39" + "E772C180E86039B2783A2EC07A28FB5C55DF06F4C52C9DE2BCBF695581718399" + "5497CEA956AE515D2261898FA051015728E5A8AAAC42DAD33170D04507A33A85" + "521ABDF1CBA64ECFB850458DBEF0A8AEA71575D060C7DB3970F85A6E1E4C7ABF" + "5AE8CDB0933D71E8C94E04A25619DCEE3D2261AD2EE6BF12FFA06D98A0864D87" + "602733EC86A64521F2B18177B200CBBE117577A615D6C770988C0BAD946E208E" + "24FA074E5AB3143DB5BFCE0FD108E4B82D120A92108011A723C12A787E6D788" + "719A10BDBA5B2699C327186AF4E23C1A946834B6150BDA2583E9CA2AD44CE8DB" + "BBC2DB04DE8EF92E8EFC141FBECAA6287C59474E6BC05D99B2964FA090C3A22" + "33BA186515BE7ED1F612970CEE2D7AFB81BDD762170481CD0069127D5B05AA99" + "3B4EA988D8FDDC186FFB7DC90A6C08F4DF435C93402849236C3FAB4D27C7026C" + "1D4DCB2602646DEC9751E763DBA37BDF8FF9406AD9E530EE5DB382F413001AEB" + "06A53ED9027D831179727B0865A8918DA3EDBEBCF9B14ED44CE6CBACED4BB1BD" + "B7F1447E6CC254B332051512BD7AF426FB8F401378CD2BF5983CA01C64B92ECF" + "032EA15D1721D03F482D7CE6E74FEF6D55E702F46980C82B5A84031900B1C9E5" + "9E7C97FBEC7E8F323A97A7E36CC88BE0F1D45B7FF585AC54BD407B22B4154AAC" + "C8F6D7EBF48E1D814CC5ED20F8037E0A79715EEF29BE32806A1D58BB7C5DA76F" + "550AA3D8A1FBFF0EB19CCB1A313D55CDA56C9EC2EF29632387FE8D76E3C04680" + "43E8F663F4860EE12BF2D5B0B7474D6E694F91E6DBE115974A3926F12FEE5E43" + "8777CB6A932DF8CD8BEC4D073B931BA3BC832B68D9DD300741FA7BF8AFC47ED25" + "76F6936BA424663AAB639C5AE4F5683423B4742BF1C978238F16CBE39D652DE3" + "FDB8BEFC848AD922222E04A4037C0713EB57A81A23F0C73473FC646CEA306B4B" + "CBC8862F8385DDFA9D4B7FA2C087E879683303ED5BDD3A062B3CF5B3A278A66D" + "2A13F83F44F82DDF310EE074AB6A364597E899A0255DC164F31CC50846851DF9" + "AB48195DED7EA1B1D510BD7EE74D73FAF36BC31ECFA268359046F4EB879F9240" + "09438B481C6CD7889A002ED5EE382BC9190DA6FC026E479558E4475677E9AA9E" + "3050E2765694DFC81F56E880B96E7160C980DD98EDD3DFFFFFFFFFFFFFFFFF";
		#endregion
		#region 静的プロパティ
		// 有限体上の位数p
		protected static UBigInteger modp1536;
		protected static UBigInteger modp2048;
		protected static UBigInteger modp3072;
		protected static UBigInteger modp4096;
		protected static UBigInteger modp6144;
		protected static UBigInteger modp8192;
		#endregion
		#region 静的メソッド
		/// <summary>
		/// Runs once, the first time the class or any subclass is used, so every fixed-group
		/// subclass shares these parsed moduli through its ModP override instead of parsing on each
		/// exchange.
		/// </summary>
		static DiffieHellmanBase()
		{
			modp1536 = ReadBigInteger(modp1536_str);
			modp2048 = ReadBigInteger(modp2048_str);
			modp3072 = ReadBigInteger(modp3072_str);
			modp4096 = ReadBigInteger(modp4096_str);
			modp6144 = ReadBigInteger(modp6144_str);
			modp8192 = ReadBigInteger(modp8192_str);
		}
		/// <summary>
		/// Turns a big-endian hex string into a little-endian byte array and wraps it in a
		/// UBigInteger; for example "01FF" becomes [0xFF, 0x01].
		/// </summary>
		public static UBigInteger ReadBigInteger(string str)
		{
			var data=new List<byte>();
			data.Clear();
			// Steps backward two characters at a time from the end of the string, so the first
			// byte added is the least significant one.
			for (int i=str.Length-2;i>=0;i-=2)
			{
				// byte.Parse with HexNumber throws FormatException if a pair is not hex digits, so
				// a bad string fails in the static constructor.
				data.Add(byte.Parse(str.Substring(i,2),System.Globalization.NumberStyles.HexNumber));
			}
			// Adds a 0x00 byte above a most significant byte of 128 or more, so "80" gives [0x80,
			// 0x00] rather than [0x80]; an empty string has no bytes, and data[-1] throws
			// ArgumentOutOfRangeException here.
			if (data[data.Count-1]>=128){data.Add((byte)0);}

			return new UBigInteger(data.ToArray());
		}

		#endregion
		#region プロパティ
		// 有限体上の位数p
		protected abstract UBigInteger ModP { get; }
		// アルゴリズム名
		public abstract string Name { get; }
		#endregion
		#region メソッド
		// 発展先のクラスで量産できる
		protected abstract HashAlgorithm GetHashAlgorithm();
		// ハッシュ関数
		public byte[] ComputeHash(byte[] buffer)
		{
			// A new hash object is created and disposed on each call, so ComputeHash keeps no
			// state between exchanges.
			using (var hashProvider=GetHashAlgorithm())
			{
				return hashProvider.ComputeHash(buffer);
			}
		}
		// 不適切なホスト鍵アルゴリズムが通知されてないかどうか
		public bool CanUseHostKeyAlgorithm(string hostkeyalgorithmname)
		{
			// とくになし、どんなホスト鍵アルゴリズムも使って
			return true;
		}
		// 鍵交換
		public KeyExchangeResult KeyExchange(SshConnection con)
		{
			UBigInteger x;
			// Sizes the random buffer to the modulus width rounded up to whole bytes, for example
			// 2048 bits gives (2048+7)/8 = 256 bytes.
			byte[] rand_array=new byte[(ModP.BitLength()+7)/8];
			// Draws again until x is below ModP and x*100 is at least ModP, so x lies in
			// [ModP/100, ModP); each pass uses fresh bytes from the connection's secure generator.
			do
			{
				con.SecureRNG.GetBytes(rand_array);
				x=new UBigInteger(rand_array);
			} while (x>=ModP || (x*100)<ModP);
			// The generator is fixed at 2 for every fixed group; this g^x is sent as e and is also
			// hashed later.
			var g_x=UBigInteger.ModPow(2, x, ModP);

			// サーバに送信する
			var buffer=new List<byte>();
			// The KEXDH_INIT packet is the message type byte followed by e encoded as an mpint.
			BufferUtil.WriteByte(buffer, (byte)SSH_MSG.SSH_MSG_KEXDH_INIT);
			BufferUtil.WriteMpint(buffer, g_x);
			con.SendPacket(buffer.ToArray());

			// 応答を受信する
			var packet=con.ReceivePacket_Layer1(true);
			// Any other message type aborts the exchange with a bare Exception; the reply is read
			// by ReceivePacket_Layer1 with the same flag the group-exchange path uses.
			if (packet[0]!=(byte)SSH_MSG.SSH_MSG_KEXDH_REPLY){throw new Exception();}
			// The read offset starts at 1 to skip the message type byte; each Read call advances
			// it past the field it consumed.
			int p=1;
			// The reply fields are read in the order host key blob, f, then signature, and the
			// order cannot change because each read depends on the offset left by the previous
			// one.
			var K_S=BufferUtil.ReadBytes(packet, ref p);
			var g_y=BufferUtil.ReadMpint(packet, ref p);
			// Rejects f values of 0, 1, p-1 or larger, which are outside the range 1 < f < p-1 and
			// so are refused before the secret is computed.
			if (g_y<=1 || g_y>=ModP-1){throw new Exception();}
			var signH=BufferUtil.ReadBytes(packet, ref p);

			// K=(g^y)^x mod p を計算
			var sharedSecret= UBigInteger.ModPow(g_y, x, ModP);

			// キー交換ハッシュの計算
			//{V_C, V_S, I_C, I_S, K_S, e, f, K}
			var hash=new List<byte>();
			// The exchange hash input must follow exactly the order V_C, V_S, I_C, I_S, K_S, e, f,
			// K; any change in order or encoding yields a different hash than the server's.
			BufferUtil.WriteString(hash, con.ClientId);
			BufferUtil.WriteString(hash, con.ServerId);
			BufferUtil.WriteBytes(hash, con.ClientKexPayload);
			BufferUtil.WriteBytes(hash, con.ServerKexPayload);
			BufferUtil.WriteBytes(hash, K_S);
			BufferUtil.WriteMpint(hash, g_x);
			BufferUtil.WriteMpint(hash, g_y);
			// The shared secret K is written as an mpint, so it is encoded like e and f.
			BufferUtil.WriteMpint(hash, sharedSecret);

			// The result carries the raw K_S and signature blobs exactly as received, together
			// with K and the hash computed by the subclass's algorithm.
			var result=new KeyExchangeResult();
			result.SharedSecret=sharedSecret;
			result.ExchangeHash=ComputeHash(hash.ToArray());
			result.K_S=K_S;
			result.signH=signH;

			return result;
		}
		#endregion
	}

	/// <summary>
	/// 鍵交換アルゴリズム diffie-hellman-group1-sha1
	/// </summary>
	class DiffieHellmanGroup1Sha1 : DiffieHellmanBase
	{
		#region プロパティ
		// アルゴリズム名
		public override string Name { get { return "diffie-hellman-group1-sha1"; } }
		// 有限体上の位数p
		protected override UBigInteger ModP { get { return DiffieHellmanBase.modp1536; } }
		#endregion
		#region メソッド
		// ハッシュ関数
		protected override HashAlgorithm GetHashAlgorithm()
		{
			// The returned object is disposed by the using block in ComputeHash, so callers of
			// GetHashAlgorithm must not keep it.
			return new SHA1CryptoServiceProvider();
		}
		#endregion
	}

	/// <summary>
	/// 鍵交換アルゴリズム diffie-hellman-group14-sha1
	/// </summary>
	class DiffieHellmanGroup14Sha1 : DiffieHellmanBase
	{
		#region プロパティ
		// アルゴリズム名
		public override string Name { get { return "diffie-hellman-group14-sha1"; } }
		// 有限体上の位数p
		protected override UBigInteger ModP { get { return DiffieHellmanBase.modp2048; } }
		#endregion
		#region メソッド
		// ハッシュ関数
		protected override HashAlgorithm GetHashAlgorithm()
		{
			// Same hash as DiffieHellmanGroup1Sha1; only the modulus differs.
			return new SHA1CryptoServiceProvider();
		}
		#endregion
	}

	/// <summary>
	/// 鍵交換アルゴリズム diffie-hellman-group14-sha256
	/// </summary>
	class DiffieHellmanGroup14Sha256 : DiffieHellmanBase
	{
		#region プロパティ
		// アルゴリズム名
		public override string Name { get { return "diffie-hellman-group14-sha256"; } }
		// 有限体上の位数p
		protected override UBigInteger ModP { get { return DiffieHellmanBase.modp2048; } }
		#endregion
		#region メソッド
		// ハッシュ関数
		protected override HashAlgorithm GetHashAlgorithm()
		{
			// Shares modp2048 with DiffieHellmanGroup14Sha1, so the only difference between the
			// two is this hash.
			return new SHA256Managed();
		}
		#endregion
	}

	/// <summary>
	/// 鍵交換アルゴリズム diffie-hellman-group15-sha512
	/// </summary>
	class DiffieHellmanGroup15Sha512 : DiffieHellmanBase
	{
		#region プロパティ
		// アルゴリズム名
		public override string Name { get { return "diffie-hellman-group15-sha512"; } }
		// 有限体上の位数p
		protected override UBigInteger ModP { get { return DiffieHellmanBase.modp3072; } }
		#endregion
		#region メソッド
		// ハッシュ関数
		protected override HashAlgorithm GetHashAlgorithm()
		{
			// Groups 15 through 18 all use SHA-512 and differ only in which static modulus ModP
			// returns.
			return new SHA512Managed();
		}
		#endregion
	}

	/// <summary>
	/// 鍵交換アルゴリズム diffie-hellman-group16-sha512
	/// </summary>
	class DiffieHellmanGroup16Sha512 : DiffieHellmanBase
	{
		#region プロパティ
		// アルゴリズム名
		public override string Name { get { return "diffie-hellman-group16-sha512"; } }
		// 有限体上の位数p
		protected override UBigInteger ModP { get { return DiffieHellmanBase.modp4096; } }
		#endregion
		#region メソッド
		// ハッシュ関数
		protected override HashAlgorithm GetHashAlgorithm()
		{
			return new SHA512Managed();
		}
		#endregion
	}

	/// <summary>
	/// 鍵交換アルゴリズム diffie-hellman-group17-sha512
	/// </summary>
	class DiffieHellmanGroup17Sha512 : DiffieHellmanBase
	{
		#region プロパティ
		// アルゴリズム名
		public override string Name { get { return "diffie-hellman-group17-sha512"; } }
		// 有限体上の位数p
		protected override UBigInteger ModP { get { return DiffieHellmanBase.modp6144; } }
		#endregion
		#region メソッド
		// ハッシュ関数
		protected override HashAlgorithm GetHashAlgorithm()
		{
			return new SHA512Managed();
		}
		#endregion
	}

	/// <summary>
	/// 鍵交換アルゴリズム diffie-hellman-group18-sha512
	/// </summary>
	class DiffieHellmanGroup18Sha512 : DiffieHellmanBase
	{
		#region プロパティ
		// アルゴリズム名
		public override string Name { get { return "diffie-hellman-group18-sha512"; } }
		// 有限体上の位数p
		protected override UBigInteger ModP { get { return DiffieHellmanBase.modp8192; } }
		#endregion
		#region メソッド
		// ハッシュ関数
		protected override HashAlgorithm GetHashAlgorithm()
		{
			return new SHA512Managed();
		}
		#endregion
	}

	/// <summary>
	/// 鍵交換アルゴリズム(フレキシブル版) 基底
	/// </summary>
	public abstract class DiffieHellmanGroupExchangeBase : IKeyExchangeMethod
	{
		#region プロパティ
		// アルゴリズム名
		public abstract string Name { get; }
		#endregion
		#region メソッド
		// 発展先のクラスで量産できる
		protected abstract HashAlgorithm GetHashAlgorithm();
		// ハッシュ関数
		public byte[] ComputeHash(byte[] buffer)
		{
			using (var hashProvider=GetHashAlgorithm())
			{
				return hashProvider.ComputeHash(buffer);
			}
		}
		// 不適切なホスト鍵アルゴリズムが通知されてないかどうか
		public bool CanUseHostKeyAlgorithm(string hostkeyalgorithmname)
		{
			// とくになし、どんなホスト鍵アルゴリズムも使って
			return true;
		}
		// 鍵交換
		public KeyExchangeResult KeyExchange(SshConnection con)
		{
			// サーバに送信する
			var buffer=new List<byte>();
			// 1024bitは欲しい
			uint min=1024;
			// 基本的に2048bitでいいなら2048ビットにしておけ。(2048bitが最も安全できりの良い数字なので)
			uint n=2048;
			// min, n and max are sent in the request and written again into the exchange hash, so
			// they must keep the same values in both places.
			uint max=8192;
			buffer.Clear();
			// The request is the message type byte followed by the three limits as uint32 values,
			// in the order min, n, max.
			BufferUtil.WriteByte(buffer, (byte)SSH_MSG.SSH_MSG_KEX_DH_GEX_REQUEST);
			BufferUtil.WriteUint32(buffer, min);
			BufferUtil.WriteUint32(buffer, n);
			BufferUtil.WriteUint32(buffer, max);
			con.SendPacket(buffer.ToArray());

			// 応答を受信する
			var packet=con.ReceivePacket_Layer1(true);
			// Only a GEX_GROUP reply is accepted here; any other message type aborts the exchange.
			if (packet[0]!=(byte)SSH_MSG.SSH_MSG_KEX_DH_GEX_GROUP){throw new Exception();}
			int p=1;
			// The group reply holds the modulus first and then the generator, both as mpints read
			// from offset 1.
			UBigInteger modP=BufferUtil.ReadMpint(packet, ref p);
			UBigInteger g=BufferUtil.ReadMpint(packet, ref p);
			var modPBits=modP.BitLength();
			// Rejects a modulus narrower than 1024 or wider than 8192 bits, measured by BitLength;
			// for example, a 1023-bit modulus throws.
			if (modPBits<min || modPBits>max) { throw new Exception(); }
			// The generator must satisfy 1 < g < p-1, which rules out 0, 1 and p-1.
			if (g<=1 || g>=modP-1) { throw new Exception(); }


			// 応答を送信する
			UBigInteger x;
			// The buffer width follows the server's modulus, so a 3072-bit modulus gives 384
			// random bytes.
			byte[] rand_array=new byte[(modP.BitLength()+7)/8];
			// Keeps drawing until 1 < x < (p-1)/2; with a toy p of 23, x would have to lie in 2 to
			// 10.
			do
			{
				con.SecureRNG.GetBytes(rand_array);
				x=new UBigInteger(rand_array);
			} while (x<=1 || x>=(modP-1)/2);
			// Uses the server's generator and modulus, unlike the fixed-group path, which always
			// uses 2.
			var g_x=UBigInteger.ModPow(g, x, modP);
			buffer.Clear();
			BufferUtil.WriteByte(buffer, (byte)SSH_MSG.SSH_MSG_KEX_DH_GEX_INIT);
			BufferUtil.WriteMpint(buffer, g_x);
			con.SendPacket(buffer.ToArray());

			// 応答を受信する
			packet=con.ReceivePacket_Layer1(true);
			// The second reply must be GEX_REPLY, with the same layout as the fixed-group reply.
			if (packet[0]!=(byte)SSH_MSG.SSH_MSG_KEX_DH_GEX_REPLY) { throw new Exception(); }
			// Reuses the offset variable, reset to 1 to skip the new packet's type byte.
			p=1;
			var K_S=BufferUtil.ReadBytes(packet, ref p);
			var g_y=BufferUtil.ReadMpint(packet, ref p);
			// Same range check on f as the fixed-group path, but against the server-supplied
			// modulus.
			if (g_y<=1 || g_y>=modP-1) { throw new Exception(); }
			var signH=BufferUtil.ReadBytes(packet, ref p);

			// K=(g^y)^x mod p を計算
			var sharedSecret= UBigInteger.ModPow(g_y, x, modP);

			// 交換ハッシュを計算
			//{V_C, V_S, I_C, I_S, K_S, min, n, max, p, g, e, f, K}
			var hash=new List<byte>();
			BufferUtil.WriteString(hash, con.ClientId);
			BufferUtil.WriteString(hash, con.ServerId);
			BufferUtil.WriteBytes(hash, con.ClientKexPayload);
			BufferUtil.WriteBytes(hash, con.ServerKexPayload);
			BufferUtil.WriteBytes(hash, K_S);
			// Here the hash order is V_C, V_S, I_C, I_S, K_S, min, n, max, p, g, e, f, K; the
			// request values go in as uint32 and the group values as mpints.
			BufferUtil.WriteUint32(hash, min);
			BufferUtil.WriteUint32(hash, n);
			BufferUtil.WriteUint32(hash, max);
			// The modulus and generator are hashed as received, so both sides hash the same group.
			BufferUtil.WriteMpint(hash, modP);
			BufferUtil.WriteMpint(hash, g);
			BufferUtil.WriteMpint(hash, g_x);
			BufferUtil.WriteMpint(hash, g_y);
			BufferUtil.WriteMpint(hash, sharedSecret);

			// The result has the same shape as the fixed-group result, so callers can handle both
			// families alike.
			var result=new KeyExchangeResult();
			result.SharedSecret=sharedSecret;
			result.ExchangeHash=ComputeHash(hash.ToArray());
			result.K_S=K_S;
			result.signH=signH;

			return result;
		}
		#endregion
	}

	/// <summary>
	/// 鍵交換アルゴリズム(フレキシブル版) diffie-hellman-group-exchange-sha1
	/// </summary>
	class DiffieHellmanGroupExchangeSha1 : DiffieHellmanGroupExchangeBase
	{
		#region プロパティ
		// アルゴリズム名
		public override string Name { get { return "diffie-hellman-group-exchange-sha1"; } }
		#endregion
		#region メソッド
		// ハッシュ関数
		protected override HashAlgorithm GetHashAlgorithm()
		{
			// This SHA-1 hash is used only to hash the group-exchange transcript built above.
			return new SHA1CryptoServiceProvider();
		}
		#endregion
	}

	/// <summary>
	/// 鍵交換アルゴリズム(フレキシブル版) diffie-hellman-group-exchange-sha256
	/// </summary>
	class DiffieHellmanGroupExchangeSha256 : DiffieHellmanGroupExchangeBase
	{
		#region プロパティ
		// アルゴリズム名
		public override string Name { get { return "diffie-hellman-group-exchange-sha256"; } }
		#endregion
		#region メソッド
		// ハッシュ関数
		protected override HashAlgorithm GetHashAlgorithm()
		{
			// Differs from DiffieHellmanGroupExchangeSha1 only in this hash and in the name it
			// reports.
			return new SHA256Managed();
		}
		#endregion
	}
}
