/*
 * Holds the static catalogue of key exchange, host key, cipher and MAC implementations, built once
 * in a static constructor, and returns their names as arrays. Each list's names come back in the
 * order the list was filled. It also turns a text host key entry into a fingerprint by finding the
 * host key algorithm whose Name equals the entry's first word. Of the two data classes, one holds
 * an array of names per negotiable category and the other a single name per category.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Valrador.Numerics;

namespace Valrador.Net.Ssh
{
    /// <summary>
    /// Each negotiable category has its own name array, with separate entries for each direction of
    /// cipher, MAC, compression and language.
    /// </summary>
    public class KeyExchangeInformation
    {
        public string[] KexAlgorithms;
        public string[] HostKeyAlgorithms;
        public string[] EncryptionAlgorithmsClientToServer;
        public string[] EncryptionAlgorithmsServerToClient;
        public string[] MacAlgorithmsClientToServer;
        public string[] MacAlgorithmsServerToClient;
        public string[] Compression_algorithmsClientToServer;
        public string[] Compression_algorithmsServerToClient;
        public string[] LanguagesClientToServer;
        public string[] LanguagesServerToClient;
    }//KeyExchangeInformation

    /// <summary>
    /// This class covers the same categories as KeyExchangeInformation, with one name each instead
    /// of an array.
    /// </summary>
    public class KeyExchangeInfoSelected
    {
        public string KexAlgorithms;
        public string HostKeyAlgorithms;
        public string EncryptionAlgorithmsClientToServer;
        public string EncryptionAlgorithmsServerToClient;
        public string MacAlgorithmsClientToServer;
        public string MacAlgorithmsServerToClient;
        public string Compression_algorithmsClientToServer;
        public string Compression_algorithmsServerToClient;
        public string LanguagesClientToServer;
        public string LanguagesServerToClient;
    }//KeyExchangeInfoSelected

    public class SshUtil
    {
        /// <summary>
        /// The static constructor fills these registries, and the shown code only reads them
        /// afterward.
        /// </summary>
        private static List<IKeyExchangeMethod> kexs;
        private static List<IHostKeyAlgorithm> hostkeys;
        private static List<IEncryptionAlgorithm> encryptions;
        private static List<IMacAlgorightm> macs;

        /// <summary>
        /// This runs once before the first use of SshUtil, so every getter sees fully built lists.
        /// </summary>
        static SshUtil()
        {
            kexs = new List<IKeyExchangeMethod>();
            DiffieHellmanGroup1Sha1 dhgsha1 = new DiffieHellmanGroup1Sha1();
            DiffieHellmanGroup14Sha1 dhgsha1_14 = new DiffieHellmanGroup14Sha1();
            DiffieHellmanGroup14Sha256 dhgsha2_14 = new DiffieHellmanGroup14Sha256();
            DiffieHellmanGroup15Sha512 dhgsha2_15 = new DiffieHellmanGroup15Sha512();
            DiffieHellmanGroup16Sha512 dhgsha2_16 = new DiffieHellmanGroup16Sha512();
            DiffieHellmanGroup17Sha512 dhgsha2_17 = new DiffieHellmanGroup17Sha512();
            DiffieHellmanGroup18Sha512 dhgsha2_18 = new DiffieHellmanGroup18Sha512();
            DiffieHellmanGroupExchangeSha1 dhgexsha1 = new DiffieHellmanGroupExchangeSha1();
            DiffieHellmanGroupExchangeSha256 dhgexsha256 = new DiffieHellmanGroupExchangeSha256();
            Curve25519Sha256 curve25519 = new Curve25519Sha256();

            // Key exchange order runs from group exchange with SHA-256 first to curve25519 last.
            kexs.Add(dhgexsha256);
            kexs.Add(dhgsha2_14);
            kexs.Add(dhgsha1_14);
            kexs.Add(dhgexsha1);
            kexs.Add(dhgsha1);
            kexs.Add(dhgsha2_18);
            kexs.Add(dhgsha2_17);
            kexs.Add(dhgsha2_16);
            kexs.Add(dhgsha2_15);
            kexs.Add(curve25519);

            hostkeys = new List<IHostKeyAlgorithm>();
            SshEd25519 hostkey_ed25519 = new SshEd25519();
            RsaSha2_512 hostkey_rsa_512 = new RsaSha2_512();
            RsaSha2_256 hostkey_rsa_256 = new RsaSha2_256();
            SshRsa hostkey_rsa = new SshRsa();
            SshDss hostkey_dss = new SshDss();

            // Host key order is Ed25519, then RSA with SHA-2 512 and 256, then plain RSA, then
            // DSS.
            hostkeys.Add(hostkey_ed25519);
            hostkeys.Add(hostkey_rsa_512);
            hostkeys.Add(hostkey_rsa_256);
            hostkeys.Add(hostkey_rsa);
            hostkeys.Add(hostkey_dss);

            encryptions = new List<IEncryptionAlgorithm>();
            NoEncryptionAlgorithm noencryption = new NoEncryptionAlgorithm();
            Aes128CtrAlgorithm aes128ctr = new Aes128CtrAlgorithm();
            Aes192CtrAlgorithm aes192ctr = new Aes192CtrAlgorithm();
            Aes256CtrAlgorithm aes256ctr = new Aes256CtrAlgorithm();
            Aes128CbcAlgorithm aes128cbc = new Aes128CbcAlgorithm();
            Aes192CbcAlgorithm aes192cbc = new Aes192CbcAlgorithm();
            Aes256CbcAlgorithm aes256cbc = new Aes256CbcAlgorithm();
            TDesCbcAlgorithm tdescbc = new TDesCbcAlgorithm();
            TDesCtrAlgorithm tdesctr = new TDesCtrAlgorithm();

            // Cipher order runs from 256-bit down to 128-bit AES, CTR before CBC at each size,
            // then 3DES CTR, then no encryption last.
            encryptions.Add(aes256ctr);
            encryptions.Add(aes256cbc);
            encryptions.Add(aes192ctr);
            encryptions.Add(aes192cbc);
            encryptions.Add(aes128ctr);
            encryptions.Add(aes128cbc);
            encryptions.Add(tdesctr);
            encryptions.Add(noencryption);

            macs = new List<IMacAlgorightm>();
            NoMacAlgorithm nomac = new NoMacAlgorithm();
            HmacSha1Algorithm hmacsha1 = new HmacSha1Algorithm();
            HmacSha1_96Algorithm hmacsha1_96 = new HmacSha1_96Algorithm();
            HmacMd5Algorithm hmacmd5 = new HmacMd5Algorithm();
            HmacMd5_96Algorithm hmacmd5_96 = new HmacMd5_96Algorithm();
            HmacSha256Algorithm hmacsha256 = new HmacSha256Algorithm();
            HmacSha512Algorithm hmacsha512 = new HmacSha512Algorithm();

            // MAC order runs from HMAC-SHA-512 down to MD5-96, with no MAC last.
            macs.Add(hmacsha512);
            macs.Add(hmacsha256);
            macs.Add(hmacsha1);
            macs.Add(hmacsha1_96);
            macs.Add(hmacmd5);
            macs.Add(hmacmd5_96);
            macs.Add(nomac);
        }//static SshUtil

      
        public static string GetFingerprint(string hostkey)
        {
            if (hostkey == null)
                return null;
            // The expected form is '<algorithm name> <base64 key>', and any further words are
            // ignored; RemoveEmptyEntries collapses runs of spaces.
            var token = hostkey.Split(new char[] { ' ' },
                    StringSplitOptions.RemoveEmptyEntries);
            // Fewer than two words means there is no key to fingerprint, so the result is null.
            if (token.Length < 2)
                return null;
            int keyentryindex;
            // The loop leaves keyentryindex at the first exact, case-sensitive name match, or at
            // Count if none matches.
            for (keyentryindex = 0; keyentryindex < hostkeys.Count;keyentryindex++ )
            {
                if (hostkeys[keyentryindex].Name == token[0])
                    break;
            }//for
            if (keyentryindex >= hostkeys.Count)
                return null;
            // A key field that is not valid Base64 makes Convert.FromBase64String throw
            // FormatException rather than return null.
            return hostkeys[keyentryindex].GetFingerPrint(Convert.FromBase64String(token[1]));
        }//GetFingerprint

        public static string[] GetSupportedKeyExchangeMethods()
        {
            // A new array is built on each call, so callers may change it without affecting the
            // registry.
            List<string> methods = new List<string>();
            foreach (var kex in kexs)
                methods.Add(kex.Name);
            return methods.ToArray();
        }//GetSupportedKeyExchangeMethods

        public static string[] GetSupportedHostKeyAlgorithms()
        {
            List<string> methods = new List<string>();
            foreach (var hostkey in hostkeys)
                methods.Add(hostkey.Name);
            return methods.ToArray();
        }//GetSupportedHostKeyAlgorithms

        public static string[] GetSupportedCiphers()
        {
            List<string> methods = new List<string>();
            foreach (var cipher in encryptions)
                methods.Add(cipher.Name);
            return methods.ToArray();
        }//GetSupportedCiphers

        public static string[] GetSupportedMacs()
        {
            List<string> methods = new List<string>();
            foreach (var mac in macs)
                methods.Add(mac.Name);
            return methods.ToArray();
        }//GetSupportedMacs
    }//SshUtil
}
