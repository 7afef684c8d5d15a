/*
 * Verifies the server's signature over the key exchange hash and formats host key fingerprints for
 * DSA and RSA keys. Confirm parses the host key blob K_S (a name, then mpints) and the signature
 * blob signH (a name, then signature bytes). It returns false on either name mismatch, imports the
 * public key, and checks the signature against a SHA-1, SHA-256 or SHA-512 digest of ExchangeHash.
 * GetFingerPrint throws on a name mismatch instead and returns the name, the key size and an MD5
 * of the whole blob.
 */
using System;
using System.Security.Cryptography;

namespace Valrador.Net.Ssh
{
    public interface IHostKeyAlgorithm
    {
        string Name { get; }
        string HostKeyName { get; }
        bool Confirm(KeyExchangeResult r);
        string GetFingerPrint(byte[] keyblob);
    }

    public class SshDss : IHostKeyAlgorithm
    {
        public string Name => "ssh-dss";
        public string HostKeyName => "ssh-dss";

        public bool Confirm(KeyExchangeResult r)
        {
            int l = 0;
            var alg = BufferUtil.ReadString(r.K_S, ref l);
            if (alg != HostKeyName)
                return false;
            // Fields are read in ssh-dss blob order p, q, g, y, and each read advances l past the
            // field.
            var p = BufferUtil.ReadMpint(r.K_S, ref l);
            var q = BufferUtil.ReadMpint(r.K_S, ref l);
            var g = BufferUtil.ReadMpint(r.K_S, ref l);
            var y = BufferUtil.ReadMpint(r.K_S, ref l);

            // The signature is a separate blob, so the offset restarts at zero.
            l = 0;
            var alg2 = BufferUtil.ReadString(r.signH, ref l);
            if (alg2 != Name)
                return false;
            var sign = BufferUtil.ReadBytes(r.signH, ref l);

            DSAParameters dsaParameters = new DSAParameters
            {
                P = BufferUtil.GetBytes(p),
                Q = BufferUtil.GetBytes(q),
                G = BufferUtil.GetBytes(g),
                Y = BufferUtil.GetBytes(y),
            };

            // Only public parameters are imported, so this provider can verify but not sign.
            DSACryptoServiceProvider dsa = new DSACryptoServiceProvider();
            dsa.ImportParameters(dsaParameters);

            DSASignatureDeformatter dsaDef = new DSASignatureDeformatter(dsa);
            dsaDef.SetHashAlgorithm("SHA1");
            SHA1Managed sha1 = new SHA1Managed();
            // The deformatter expects a digest, so ExchangeHash is hashed with SHA-1 here, and the
            // hash name set above must match.
            var hash = sha1.ComputeHash(r.ExchangeHash);
            return dsaDef.VerifySignature(hash, sign);
        }

        public string GetFingerPrint(byte[] keyblob)
        {
            int l = 0;
            var alg = BufferUtil.ReadString(keyblob, ref l);
            if (alg != HostKeyName)
                throw new Exception();
            var p = BufferUtil.ReadMpint(keyblob, ref l);
            var q = BufferUtil.ReadMpint(keyblob, ref l);
            var g = BufferUtil.ReadMpint(keyblob, ref l);
            var y = BufferUtil.ReadMpint(keyblob, ref l);
            MD5 md5 = new MD5CryptoServiceProvider();
            var hash = md5.ComputeHash(keyblob);

            // The result has the form "ssh-dss N hh:hh:…": N is p.BitLength(), then the 16 MD5
            // bytes as lowercase two-digit hex joined by 15 colons.
            string ret = $"{HostKeyName} {p.BitLength()} {hash[0]:x2}";
            for (int i = 1; i < hash.Length; i++)
                ret += $":{hash[i]:x2}";

            return ret;
        }
    }

    public class SshRsa : IHostKeyAlgorithm
    {
        public string Name => "ssh-rsa";
        public string HostKeyName => "ssh-rsa";

        public bool Confirm(KeyExchangeResult r)
        {
            int l = 0;
            var alg = BufferUtil.ReadString(r.K_S, ref l);
            if (alg != HostKeyName)
                return false;
            // An ssh-rsa blob carries the exponent e before the modulus n.
            var e = BufferUtil.ReadMpint(r.K_S, ref l);
            var n = BufferUtil.ReadMpint(r.K_S, ref l);

            l = 0;
            var alg2 = BufferUtil.ReadString(r.signH, ref l);
            // Here the signature name and the key type are both ssh-rsa.
            if (alg2 != Name)
                return false;
            var sign = BufferUtil.ReadBytes(r.signH, ref l);

            RSAParameters p = new RSAParameters
            {
                Modulus = BufferUtil.GetBytes(n),
                Exponent = BufferUtil.GetBytes(e),
            };

            RSACryptoServiceProvider rsa = new RSACryptoServiceProvider();
            rsa.ImportParameters(p);

            RSAPKCS1SignatureDeformatter rsaDef = new RSAPKCS1SignatureDeformatter(rsa);
            rsaDef.SetHashAlgorithm("SHA1");
            SHA1Managed sha1 = new SHA1Managed();
            var hash = sha1.ComputeHash(r.ExchangeHash);
            return rsaDef.VerifySignature(hash, sign);
        }

        public string GetFingerPrint(byte[] keyblob)
        {
            int l = 0;
            var alg = BufferUtil.ReadString(keyblob, ref l);
            if (alg != HostKeyName)
                throw new Exception();
            var e = BufferUtil.ReadMpint(keyblob, ref l);
            var n = BufferUtil.ReadMpint(keyblob, ref l);

            MD5 md5 = new MD5CryptoServiceProvider();
            var hash = md5.ComputeHash(keyblob);

            // The size shown is BitLength() of the modulus n, not of the exponent.
            string ret = $"{HostKeyName} {n.BitLength()} {hash[0]:x2}";
            for (int i = 1; i < hash.Length; i++)
                ret += $":{hash[i]:x2}";

            return ret;
        }
    }

    /// <summary>
    /// Uses an ssh-rsa host key but expects signatures named rsa-sha2-256, so the two name checks
    /// compare against different strings.
    /// </summary>
    public class RsaSha2_256 : IHostKeyAlgorithm
    {
        public string Name => "rsa-sha2-256";
        public string HostKeyName => "ssh-rsa";

        public bool Confirm(KeyExchangeResult r)
        {
            int l = 0;
            var alg = BufferUtil.ReadString(r.K_S, ref l);
            if (alg != HostKeyName)
                return false;
            var e = BufferUtil.ReadMpint(r.K_S, ref l);
            var n = BufferUtil.ReadMpint(r.K_S, ref l);

            l = 0;
            var alg2 = BufferUtil.ReadString(r.signH, ref l);
            if (alg2 != Name)
                return false;
            var sign = BufferUtil.ReadBytes(r.signH, ref l);

            RSAParameters p = new RSAParameters
            {
                Modulus = BufferUtil.GetBytes(n),
                Exponent = BufferUtil.GetBytes(e),
            };

            RSACryptoServiceProvider rsa = new RSACryptoServiceProvider();
            rsa.ImportParameters(p);

            RSAPKCS1SignatureDeformatter rsaDef = new RSAPKCS1SignatureDeformatter(rsa);
            // The deformatter hash name and the digest computed below must agree, SHA-256 in this
            // class.
            rsaDef.SetHashAlgorithm("SHA256");
            SHA256Managed sha256 = new SHA256Managed();
            var hash = sha256.ComputeHash(r.ExchangeHash);
            return rsaDef.VerifySignature(hash, sign);
        }

        public string GetFingerPrint(byte[] keyblob)
        {
            int l = 0;
            var alg = BufferUtil.ReadString(keyblob, ref l);
            if (alg != HostKeyName)
                throw new Exception();
            var e = BufferUtil.ReadMpint(keyblob, ref l);
            var n = BufferUtil.ReadMpint(keyblob, ref l);

            MD5 md5 = new MD5CryptoServiceProvider();
            var hash = md5.ComputeHash(keyblob);

            // Only HostKeyName enters the text, so for the same blob this fingerprint equals
            // SshRsa's.
            string ret = $"{HostKeyName} {n.BitLength()} {hash[0]:x2}";
            for (int i = 1; i < hash.Length; i++)
                ret += $":{hash[i]:x2}";

            return ret;
        }
    }

    /// <summary>
    /// Same as RsaSha2_256 but with rsa-sha2-512 signatures and SHA-512 digests.
    /// </summary>
    public class RsaSha2_512 : IHostKeyAlgorithm
    {
        public string Name => "rsa-sha2-512";
        public string HostKeyName => "ssh-rsa";

        public bool Confirm(KeyExchangeResult r)
        {
            int l = 0;
            var alg = BufferUtil.ReadString(r.K_S, ref l);
            if (alg != HostKeyName)
                return false;
            var e = BufferUtil.ReadMpint(r.K_S, ref l);
            var n = BufferUtil.ReadMpint(r.K_S, ref l);

            l = 0;
            var alg2 = BufferUtil.ReadString(r.signH, ref l);
            if (alg2 != Name)
                return false;
            var sign = BufferUtil.ReadBytes(r.signH, ref l);

            RSAParameters p = new RSAParameters
            {
                Modulus = BufferUtil.GetBytes(n),
                Exponent = BufferUtil.GetBytes(e),
            };

            RSACryptoServiceProvider rsa = new RSACryptoServiceProvider();
            rsa.ImportParameters(p);

            RSAPKCS1SignatureDeformatter rsaDef = new RSAPKCS1SignatureDeformatter(rsa);
            rsaDef.SetHashAlgorithm("SHA512");
            SHA512Managed sha512 = new SHA512Managed();
            var hash = sha512.ComputeHash(r.ExchangeHash);
            return rsaDef.VerifySignature(hash, sign);
        }

        public string GetFingerPrint(byte[] keyblob)
        {
            int l = 0;
            var alg = BufferUtil.ReadString(keyblob, ref l);
            if (alg != HostKeyName)
                throw new Exception();
            var e = BufferUtil.ReadMpint(keyblob, ref l);
            var n = BufferUtil.ReadMpint(keyblob, ref l);

            MD5 md5 = new MD5CryptoServiceProvider();
            var hash = md5.ComputeHash(keyblob);

            string ret = $"{HostKeyName} {n.BitLength()} {hash[0]:x2}";
            for (int i = 1; i < hash.Length; i++)
                ret += $":{hash[i]:x2}";

            return ret;
        }
    }

}
