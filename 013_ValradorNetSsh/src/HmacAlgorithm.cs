/*
 * Supplies the MAC algorithms an SSH connection can negotiate. Each algorithm class reports its
 * wire name and the key length it wants, and GetMacConverter binds a key to a converter that
 * computes the tag for a buffer and reports the tag length. The "none" algorithm returns an empty
 * tag whatever the key. The HMAC converters build one HMAC object per key in their constructor and
 * reuse it for every ComputeMac call. The -96 variants keep only the first 12 bytes of the full
 * HMAC.
 */
using System;
using System.Security.Cryptography;

namespace Valrador.Net.Ssh
{
	/// <summary>
	/// Asks for a 1-byte key, but GetMacConverter ignores the key, so no key material affects the
	/// zero-length tag.
	/// </summary>
	public class NoMacAlgorithm : IMacAlgorightm
	{
		public int KeySizeByte
		{
			get { return 1; }
		}
		public string Name
		{
			get { return "none"; }
		}
		public IMacConverter GetMacConverter(byte[] key)
		{
			return new NoMacConverter();
		}

		class NoMacConverter : IMacConverter
		{
			public byte[] ComputeMac(byte[] buffer)
			{
				// A fresh empty array is returned for each call, so callers can append it to a
				// packet without a special case for the missing MAC.
				return new byte[0];
			}
			public int MacSizeByte
			{
				get { return 0; }
			}

			public void Dispose()
			{
				
			}
		}

	}
	public class HmacSha1Algorithm : IMacAlgorightm
	{
		public int KeySizeByte
		{
			// For SHA-1 the key length matches the 20-byte tag length.
			get { return 20; }
		}
		public string Name
		{
			get { return "hmac-sha1"; }
		}
		public IMacConverter GetMacConverter(byte[] key)
		{
			return new HmacSha1Converter(key);
		}


		class HmacSha1Converter : IMacConverter
		{
			public int MacSizeByte
			{
				get { return 20; }
			}
			private HMAC hmac;
			public HmacSha1Converter(byte[] key)
			{
				hmac = new HMACSHA1(key);
			}
			/// <summary>
			/// ComputeHash hashes the whole buffer in one call and resets the HMAC afterwards, so
			/// the one instance can serve every packet in turn.
			/// </summary>
			public byte[] ComputeMac(byte[] buffer)
			{
				return hmac.ComputeHash(buffer);
			}
			public void Dispose()
			{
				
			}
		}
	}
	public class HmacSha1_96Algorithm : IMacAlgorightm
	{
		public int KeySizeByte
		{
			get { return 20; }
		}
		public string Name
		{
			get { return "hmac-sha1-96"; }
		}
		public IMacConverter GetMacConverter(byte[] key)
		{
			return new HmacSha1_96Converter(key);
		}
		

		class HmacSha1_96Converter : IMacConverter
		{
			public int MacSizeByte
			{
				// The tag length is fixed at 12 even though SHA-1 yields 20 bytes, so callers
				// sizing packets from MacSizeByte see the truncated length.
				get { return 12; }
			}

			private HMAC hmac;
			public HmacSha1_96Converter(byte[] key)
			{
				hmac = new HMACSHA1(key);
			}
			public byte[] ComputeMac(byte[] buffer)
			{
				byte[] ret = hmac.ComputeHash(buffer);
				byte[] res = new byte[MacSizeByte];
				// Copies res.Length bytes from the start. For example, a 20-byte SHA-1 result
				// keeps bytes 0 to 11 and drops the last 8.
				Array.Copy(ret, res, res.Length);
				return res;
			}
			public void Dispose()
			{
				
			}
		}
	}
	public class HmacMd5Algorithm : IMacAlgorightm
	{
		public int KeySizeByte
		{
			get { return 16; }
		}
		public string Name
		{
			get { return "hmac-md5"; }
		}
		public IMacConverter GetMacConverter(byte[] key)
		{
			return new HmacMd5Converter(key);
		}
		

		class HmacMd5Converter : IMacConverter
		{
			public int MacSizeByte
			{
				get { return 16; }
			}
			private HMAC hmac;
			public HmacMd5Converter(byte[] key)
			{
				hmac = new HMACMD5(key);
			}
			public byte[] ComputeMac(byte[] buffer)
			{
				return hmac.ComputeHash(buffer);
			}
			public void Dispose()
			{
				
			}
		}
	}
	public class HmacMd5_96Algorithm : IMacAlgorightm
	{
		public int KeySizeByte
		{
			get { return 16; }
		}
		public string Name
		{
			get { return "hmac-md5-96"; }
		}
		public IMacConverter GetMacConverter(byte[] key)
		{
			return new HmacMd5_96Converter(key);
		}
		

		class HmacMd5_96Converter : IMacConverter
		{
			public int MacSizeByte
			{
				get { return 12; }
			}
			private HMAC hmac;
			public HmacMd5_96Converter(byte[] key)
			{
				hmac = new HMACMD5(key);
			}
			public byte[] ComputeMac(byte[] buffer)
			{
				byte[] ret = hmac.ComputeHash(buffer);
				byte[] res = new byte[MacSizeByte];
				// MD5 yields 16 bytes, so this keeps the first 12 and drops the last 4.
				Array.Copy(ret, res, res.Length);
				return res;
			}
			public void Dispose()
			{
				
			}
		}
	}


	public class HmacSha256Algorithm : IMacAlgorightm
	{
		public int KeySizeByte
		{
			// For SHA-256 the key and tag are both 32 bytes.
			get { return 32; }
		}
		public string Name
		{
			get { return "hmac-sha2-256"; }
		}
		public IMacConverter GetMacConverter(byte[] key)
		{
			return new HmacSha256Converter(key);
		}
		
		class HmacSha256Converter : IMacConverter
		{
			public int MacSizeByte
			{
				get { return 32; }
			}
			private HMAC hmac;
			public HmacSha256Converter(byte[] key)
			{
				hmac = new HMACSHA256(key);
			}
			public byte[] ComputeMac(byte[] buffer)
			{
				return hmac.ComputeHash(buffer);
			}
			public void Dispose()
			{
				
			}
		}
	}
	public class HmacSha512Algorithm : IMacAlgorightm
	{
		public int KeySizeByte
		{
			// For SHA-512 the key and tag are both 64 bytes.
			get { return 64; }
		}
		public string Name
		{
			get { return "hmac-sha2-512"; }
		}
		public IMacConverter GetMacConverter(byte[] key)
		{
			return new HmacSha512Converter(key);
		}
		
		class HmacSha512Converter : IMacConverter
		{
			public int MacSizeByte
			{
				get { return 64; }
			}
			private HMAC hmac;
			public HmacSha512Converter(byte[] key)
			{
				hmac = new HMACSHA512(key);
			}
			public byte[] ComputeMac(byte[] buffer)
			{
				return hmac.ComputeHash(buffer);
			}
			public void Dispose()
			{
				
			}
		}
	}
	
}
