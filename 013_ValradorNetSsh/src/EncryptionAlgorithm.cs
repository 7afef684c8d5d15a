/*
 * Wraps .NET block ciphers as SSH stream transformers. Each algorithm class checks the key and IV
 * lengths, builds a raw ECB transform from RijndaelManaged or TripleDESCryptoServiceProvider, and
 * hands it to a CTR or CBC transformer that does the chaining by hand. The transformer keeps its
 * counter or chaining vector between Transform calls, so one instance must process one direction's
 * data in order and must not be shared between directions. Each transformer owns its ECB transform
 * and disposes it in Dispose. The "none" algorithm returns input unchanged.
 */
using System;
using System.Security.Cryptography;

namespace Valrador.Net.Ssh
{
    public interface IEncryptionAlgorithm
    {
        string Name { get; }
        int KeySizeByte { get; }
        int BlockSizeByte { get; }
        /// <summary>
        /// Each call yields a new transformer whose chaining state starts from IV, independent of
        /// earlier transformers.
        /// </summary>
        IEncryptionTransformer GetEncryptor(byte[] IV, byte[] key);
        IEncryptionTransformer GetDecryptor(byte[] IV, byte[] key);
    }

    /// <summary>
    /// Counter mode on an encrypting ECB transform: each block's keystream is the cipher of the
    /// counter XORed into the data, so the same class serves encryption and decryption.
    /// </summary>
    public class CtrTransformer : IEncryptionTransformer
    {
        private ICryptoTransform c;
        /// <summary>
        /// Starts as a copy of the IV, zero-filled at the end if the IV is shorter than a block,
        /// and advances once per block across all calls.
        /// </summary>
        private byte[] counter;

        public int BlockSize => c.InputBlockSize;

        public CtrTransformer(ICryptoTransform c, byte[] iv)
        {
            this.c = c;
            this.counter = new byte[c.InputBlockSize];
            // An IV longer than the block makes Array.Copy throw; the CTR algorithm classes resize
            // the IV to the block size first.
            Array.Copy(iv, counter, iv.Length);
        }

        public byte[] Transform(byte[] buffer)
        {
            // Partial blocks are rejected, so callers must pass whole blocks; an empty buffer
            // passes the check and yields an empty array.
            if (buffer.Length % c.InputBlockSize != 0)
                throw new Exception();

            var ret = new byte[buffer.Length];

            for (int i = 0; i < buffer.Length; i += c.InputBlockSize)
            {
                // Writes E(counter) into ret at this block's offset; the XOR loop below then turns
                // that keystream into output in place.
                c.TransformBlock(counter, 0, c.InputBlockSize, ret, i);
                for (int j = c.InputBlockSize - 1; j >= 0; j--)
                    ret[i + j] = (byte)(ret[i + j] ^ buffer[i + j]);

                // Big-endian increment with carry. For example, ...0x01 0xFF becomes ...0x02 0x00,
                // because the loop steps left only while a byte has wrapped to zero. A counter of
                // all 0xFF wraps to all zeros and stops when k drops below zero.
                int k = c.InputBlockSize - 1;
                do
                    counter[k]++;
                while (counter[k--] == 0 && k >= 0);
            }

            return ret;
        }

        public void Dispose()
        {
            c.Dispose();
        }
    }

    /// <summary>
    /// CBC chaining done by hand on an ECB transform; iv holds the previous ciphertext block, so
    /// consecutive Transform calls continue one chain.
    /// </summary>
    public class CbcTransformer : IEncryptionTransformer
    {
        private ICryptoTransform c;
        private bool isdecryptor;
        private byte[] iv;

        public int BlockSize => c.InputBlockSize;

        /// <summary>
        /// Scratch block for the decrypt path; 16 bytes fit both the 8-byte and 16-byte block sizes
        /// used in this file.
        /// </summary>
        private byte[] dummy;

        public CbcTransformer(ICryptoTransform c, byte[] iv, bool isdecryptor)
        {
            this.c = c;
            this.iv = new byte[c.InputBlockSize];
            Array.Copy(iv, this.iv, iv.Length);
            this.isdecryptor = isdecryptor;
            dummy = new byte[16];
        }

        public byte[] Transform(byte[] buffer)
        {
            if (buffer.Length % c.InputBlockSize != 0)
                throw new Exception();

            byte[] ret = new byte[buffer.Length];

            for (int i = 0; i < buffer.Length; i += c.InputBlockSize)
            {
                if (isdecryptor)
                {
                    // With its default padding, the decrypting ECB transform holds back the last
                    // block it receives. The first call therefore only queues this ciphertext
                    // block, and any output lands in dummy and is ignored. The second call, fed
                    // dummy, releases the queued block's decryption into ret.
                    c.TransformBlock(buffer, i, c.InputBlockSize, dummy, 0);
                    c.TransformBlock(dummy, 0, c.InputBlockSize, ret, i);
                    // Plaintext = D(C) XOR previous ciphertext; the vector update must come after
                    // this XOR, because it overwrites the vector the XOR reads.
                    for (int j = c.InputBlockSize - 1; j >= 0; j--)
                        ret[i + j] = (byte)(ret[i + j] ^ iv[j]);
                    Array.Copy(buffer, i, iv, 0, c.InputBlockSize);
                }
                else
                {
                    // Encryption XORs the plaintext into iv in place, encrypts that block into
                    // ret, then keeps the new ciphertext as the next block's vector.
                    for (int j = c.InputBlockSize - 1; j >= 0; j--)
                        iv[j] = (byte)(buffer[i + j] ^ iv[j]);
                    c.TransformBlock(iv, 0, c.InputBlockSize, ret, i);
                    Array.Copy(ret, i, iv, 0, c.InputBlockSize);
                }
            }

            return ret;
        }

        public void Dispose()
        {
            c.Dispose();
        }
    }

    /// <summary>
    /// The "none" cipher: its transformers return the very buffer passed in, not a copy, and the
    /// 8-byte sizes it reports are not used by any key or IV.
    /// </summary>
    public class NoEncryptionAlgorithm : IEncryptionAlgorithm
    {
        public int BlockSizeByte => 8;
        public int KeySizeByte => 8;
        public string Name => "none";

        public IEncryptionTransformer GetEncryptor(byte[] IV, byte[] key)
        {
            return new NoEncryptionTransformer();
        }


        public IEncryptionTransformer GetDecryptor(byte[] IV, byte[] key)
        {
            return new NoEncryptionTransformer();
        }

        private class NoEncryptionTransformer : IEncryptionTransformer
        {
            public int BlockSize => 8;

            public byte[] Transform(byte[] buffer)
            {
                return buffer;
            }

            public void Dispose()
            {
            }
        }
    }

    /// <summary>
    /// Shared AES counter-mode setup; subclasses supply only the key size and name, and the block
    /// is fixed at 16 bytes.
    /// </summary>
    public abstract class AesCtrAlgorithm : IEncryptionAlgorithm
    {
        public int BlockSizeByte => 16;

        public abstract int KeySizeByte { get; }

        public abstract string Name { get; }

        /// <summary>
        /// CTR needs only the forward cipher, so the decryptor uses CreateEncryptor. Inputs longer
        /// than needed are accepted and cut to size here.
        /// </summary>
        public IEncryptionTransformer GetDecryptor(byte[] IV, byte[] key)
        {
            if (key.Length < KeySizeByte)
                throw new ArgumentOutOfRangeException();
            if (IV.Length < BlockSizeByte)
                throw new ArgumentOutOfRangeException();
            // Array.Resize keeps the leading bytes in the local reference, so a 32-byte key for
            // aes128-ctr keeps its first 16 and the caller's arrays are not changed.
            Array.Resize(ref key, KeySizeByte);
            Array.Resize(ref IV, BlockSizeByte);
            // The created transform leaves the using block inside the returned transformer, which
            // disposes it later.
            using (RijndaelManaged r = new RijndaelManaged())
            {
                r.KeySize = KeySizeByte * 8;
                r.BlockSize = BlockSizeByte * 8;
                // ECB supplies only the raw block cipher, so the null IV is not used; all counter
                // handling lives in CtrTransformer.
                r.Mode = CipherMode.ECB;
                return new CtrTransformer(r.CreateEncryptor(key, null), IV);
            }
        }


        public IEncryptionTransformer GetEncryptor(byte[] IV, byte[] key)
        {
            // Both directions apply the same keystream XOR, so encryption reuses the decryptor
            // construction.
            return GetDecryptor(IV, key);
        }
    }

    public class Aes128CtrAlgorithm : AesCtrAlgorithm
    {
        public override int KeySizeByte => 16;
        public override string Name => "aes128-ctr";
    }

    public class Aes192CtrAlgorithm : AesCtrAlgorithm
    {
        public override int KeySizeByte => 24;
        public override string Name => "aes192-ctr";
    }

    public class Aes256CtrAlgorithm : AesCtrAlgorithm
    {
        public override int KeySizeByte => 32;
        public override string Name => "aes256-ctr";
    }

    /// <summary>
    /// Unlike the CTR classes, key and IV must match the sizes exactly and are never truncated; a
    /// decrypting or encrypting ECB transform is wrapped in AesCbcTransformer.
    /// </summary>
    public abstract class AesCbcAlgorithm : IEncryptionAlgorithm
    {
        public int BlockSizeByte => 16;
        public abstract int KeySizeByte { get; }
        public abstract string Name { get; }

        public IEncryptionTransformer GetDecryptor(byte[] IV, byte[] key)
        {
            if (key.Length != KeySizeByte)
                throw new ArgumentOutOfRangeException();
            if (IV.Length != BlockSizeByte)
                throw new ArgumentOutOfRangeException();
            using (RijndaelManaged r = new RijndaelManaged())
            {
                r.KeySize = KeySizeByte * 8;
                r.BlockSize = BlockSizeByte * 8;
                r.Mode = CipherMode.ECB;
                return new AesCbcTransformer(r.CreateDecryptor(key, null), IV, true);
            }
        }

        public IEncryptionTransformer GetEncryptor(byte[] IV, byte[] key)
        {
            if (key.Length != KeySizeByte)
                throw new ArgumentOutOfRangeException();
            if (IV.Length != BlockSizeByte)
                throw new ArgumentOutOfRangeException();
            using (RijndaelManaged r = new RijndaelManaged())
            {
                r.KeySize = KeySizeByte * 8;
                r.BlockSize = BlockSizeByte * 8;
                r.Mode = CipherMode.ECB;
                return new AesCbcTransformer(r.CreateEncryptor(key, null), IV, false);
            }
        }

        /// <summary>
        /// Same chaining and two-call decrypt step as CbcTransformer; Dispose also suppresses
        /// finalization of this object.
        /// </summary>
        public class AesCbcTransformer : IEncryptionTransformer
        {
            private ICryptoTransform c;
            private bool isdecryptor;
            private byte[] iv;

            public int BlockSize => c.InputBlockSize;

            private byte[] dummy;

            public AesCbcTransformer(ICryptoTransform c, byte[] iv, bool isdecryptor)
            {
                this.c = c;
                this.iv = new byte[c.InputBlockSize];
                Array.Copy(iv, this.iv, iv.Length);
                this.isdecryptor = isdecryptor;
                dummy = new byte[16];
            }

            public byte[] Transform(byte[] buffer)
            {
                if (buffer.Length % c.InputBlockSize != 0)
                    throw new Exception();

                byte[] ret = new byte[buffer.Length];

                for (int i = 0; i < buffer.Length; i += c.InputBlockSize)
                {
                    if (isdecryptor)
                    {
                        c.TransformBlock(buffer, i, c.InputBlockSize, dummy, 0);
                        c.TransformBlock(dummy, 0, c.InputBlockSize, ret, i);
                        for (int j = c.InputBlockSize - 1; j >= 0; j--)
                            ret[i + j] = (byte)(ret[i + j] ^ iv[j]);
                        Array.Copy(buffer, i, iv, 0, c.InputBlockSize);
                    }
                    else
                    {
                        for (int j = c.InputBlockSize - 1; j >= 0; j--)
                            iv[j] = (byte)(buffer[i + j] ^ iv[j]);
                        c.TransformBlock(iv, 0, c.InputBlockSize, ret, i);
                        Array.Copy(ret, i, iv, 0, c.InputBlockSize);
                    }
                }

                return ret;
            }

            public void Dispose()
            {
                c.Dispose();
                GC.SuppressFinalize(this);
            }
        }
    }

    public class Aes128CbcAlgorithm : AesCbcAlgorithm
    {
        public override int KeySizeByte => 16;
        public override string Name => "aes128-cbc";
    }

    public class Aes192CbcAlgorithm : AesCbcAlgorithm
    {
        public override int KeySizeByte => 24;
        public override string Name => "aes192-cbc";
    }

    public class Aes256CbcAlgorithm : AesCbcAlgorithm
    {
        public override int KeySizeByte => 32;
        public override string Name => "aes256-cbc";
    }

    /// <summary>
    /// Triple DES in CBC mode with a 24-byte key and 8-byte block; exact lengths are required, and
    /// it reuses CbcTransformer.
    /// </summary>
    public class TDesCbcAlgorithm : IEncryptionAlgorithm
    {
        public int BlockSizeByte => 8;
        public int KeySizeByte => 24;
        public string Name => "3des-cbc";

        public IEncryptionTransformer GetDecryptor(byte[] IV, byte[] key)
        {
            if (key.Length != KeySizeByte)
                throw new ArgumentOutOfRangeException();
            if (IV.Length != BlockSizeByte)
                throw new ArgumentOutOfRangeException();
            using (TripleDESCryptoServiceProvider t = new TripleDESCryptoServiceProvider())
            {
                t.KeySize = KeySizeByte * 8;
                t.BlockSize = BlockSizeByte * 8;
                t.Mode = CipherMode.ECB;
                return new CbcTransformer(t.CreateDecryptor(key, null), IV, true);
            }
        }

        public IEncryptionTransformer GetEncryptor(byte[] IV, byte[] key)
        {
            if (key.Length != KeySizeByte)
                throw new ArgumentOutOfRangeException();
            if (IV.Length != BlockSizeByte)
                throw new ArgumentOutOfRangeException();
            using (TripleDESCryptoServiceProvider r = new TripleDESCryptoServiceProvider())
            {
                r.KeySize = KeySizeByte * 8;
                r.BlockSize = BlockSizeByte * 8;
                r.Mode = CipherMode.ECB;
                return new CbcTransformer(r.CreateEncryptor(key, null), IV, false);
            }
        }
    }

    /// <summary>
    /// Triple DES counter mode; like the AES CTR classes, longer key or IV input is cut to 24 and 8
    /// bytes.
    /// </summary>
    public class TDesCtrAlgorithm : IEncryptionAlgorithm
    {
        public int BlockSizeByte => 8;
        public int KeySizeByte => 24;
        public string Name => "3des-ctr";

        public IEncryptionTransformer GetDecryptor(byte[] IV, byte[] key)
        {
            if (key.Length < KeySizeByte)
                throw new ArgumentOutOfRangeException();
            if (IV.Length < BlockSizeByte)
                throw new ArgumentOutOfRangeException();
            Array.Resize(ref key, KeySizeByte);
            Array.Resize(ref IV, BlockSizeByte);
            using (TripleDESCryptoServiceProvider t = new TripleDESCryptoServiceProvider())
            {
                t.KeySize = KeySizeByte * 8;
                t.BlockSize = BlockSizeByte * 8;
                t.Mode = CipherMode.ECB;
                return new CtrTransformer(t.CreateEncryptor(key, null), IV);
            }
        }

        public IEncryptionTransformer GetEncryptor(byte[] IV, byte[] key)
        {
            return GetDecryptor(IV, key);
        }
    }
}
