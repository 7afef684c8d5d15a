/*
 * Checks an ssh-ed25519 host key signature for a finished key exchange and formats an MD5
 * fingerprint of a key blob. Confirm reads the name and key from K_S, then the name and signature
 * from signH. It returns false on any name or size mismatch before it runs Ed25519 verification
 * over the exchange hash.
 */
using System;
using System.Security.Cryptography;
using Org.BouncyCastle.Math.EC.Rfc8032;

namespace Valrador.Net.Ssh
{
    /// <summary>
    /// ssh-ed25519 (RFC 8709): the key blob holds the 32-byte public key, the signature blob the
    /// 64-byte signature over the exchange hash itself.
    /// </summary>
    public class SshEd25519 : IHostKeyAlgorithm
    {
        public string Name => "ssh-ed25519";
        public string HostKeyName => "ssh-ed25519";

        public bool Confirm(KeyExchangeResult r)
        {
            // l is the read cursor that each ReadString and ReadBytes call advances.
            int l = 0;
            var alg = BufferUtil.ReadString(r.K_S, ref l);
            if (alg != HostKeyName)
                return false;
            var pk = BufferUtil.ReadBytes(r.K_S, ref l);

            // The cursor goes back to zero because signH is parsed from its own start.
            l = 0;
            var alg2 = BufferUtil.ReadString(r.signH, ref l);
            if (alg2 != Name)
                return false;
            var sign = BufferUtil.ReadBytes(r.signH, ref l);
            // Verify reads a fixed 32-byte key and 64-byte signature from offset 0, so wrong
            // lengths are rejected first.
            if (pk.Length != Ed25519.PublicKeySize || sign.Length != Ed25519.SignatureSize)
                return false;

            return Ed25519.Verify(sign, 0, pk, 0, r.ExchangeHash, 0, r.ExchangeHash.Length);
        }

        public string GetFingerPrint(byte[] keyblob)
        {
            int l = 0;
            var alg = BufferUtil.ReadString(keyblob, ref l);
            if (alg != HostKeyName)
                throw new Exception();
            var pk = BufferUtil.ReadBytes(keyblob, ref l);

            MD5 md5 = new MD5CryptoServiceProvider();
            // The digest covers the whole key blob, algorithm name included, and pk only supplies
            // the bit count.
            var hash = md5.ComputeHash(keyblob);

            // For a 32-byte key this gives "ssh-ed25519 256 " followed by 16 hex pairs joined by
            // colons.
            string ret = $"{HostKeyName} {pk.Length * 8} {hash[0]:x2}";
            for (int i = 1; i < hash.Length; i++)
                ret += $":{hash[i]:x2}";

            return ret;
        }
    }
}
