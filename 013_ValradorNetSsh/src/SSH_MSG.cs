/*
 * Message numbers for the one-byte type that opens each SSH packet payload, covering the
 * transport, authentication and connection layers.
 */
namespace Valrador.Net.Ssh
{
    // ReSharper disable InconsistentNaming
    public enum SSH_MSG : byte
    {
        SSH_MSG_DISCONNECT = 1,
        SSH_MSG_IGNORE = 2,
        SSH_MSG_UNIMPLEMENTED = 3,
        SSH_MSG_DEBUG = 4,
        SSH_MSG_SERVICE_REQUEST = 5,
        SSH_MSG_SERVICE_ACCEPT = 6,
        SSH_MSG_KEXINIT = 20,
        SSH_MSG_NEWKEYS = 21,

        //Diffie-Hellman Key Agreement
        SSH_MSG_KEXDH_INIT = 30,
        SSH_MSG_KEXDH_REPLY = 31,

        //Group Key Exchange
        SSH_MSG_KEX_DH_GEX_REQUEST_OLD = 30,
        /// <summary>
        /// These group exchange names reuse 30 and 31 from the plain DH messages, and the ECDH pair
        /// below reuses them again. Because members share values, Enum.ToString of 30 or 31 may
        /// return any alias, so the meaning must come from the negotiated key exchange method.
        /// </summary>
        SSH_MSG_KEX_DH_GEX_GROUP = 31,
        SSH_MSG_KEX_DH_GEX_INIT = 32,
        SSH_MSG_KEX_DH_GEX_REPLY = 33,
        SSH_MSG_KEX_DH_GEX_REQUEST = 34,

        //Elliptic Curve Key Agreement
        SSH_MSG_KEX_ECDH_INIT = 30,
        SSH_MSG_KEX_ECDH_REPLY = 31,

        /// <summary>
        /// Numbers 50 to 53 are user authentication messages, and 80 and above cover global
        /// requests and channel traffic.
        /// </summary>
        SSH_MSG_USERAUTH_REQUEST = 50,
        SSH_MSG_USERAUTH_FAILURE = 51,
        SSH_MSG_USERAUTH_SUCCESS = 52,
        SSH_MSG_USERAUTH_BANNER = 53,

        SSH_MSG_GLOBAL_REQUEST = 80,
        SSH_MSG_REQUEST_SUCCESS = 81,
        SSH_MSG_REQUEST_FAILURE = 82,
        SSH_MSG_CHANNEL_OPEN = 90,
        SSH_MSG_CHANNEL_OPEN_CONFIRMATION = 91,
        SSH_MSG_CHANNEL_OPEN_FAILURE = 92,
        SSH_MSG_CHANNEL_WINDOW_ADJUST = 93,
        SSH_MSG_CHANNEL_DATA = 94,
        SSH_MSG_CHANNEL_EXTENDED_DATA = 95,
        SSH_MSG_CHANNEL_EOF = 96,
        SSH_MSG_CHANNEL_CLOSE = 97,
        SSH_MSG_CHANNEL_REQUEST = 98,
        SSH_MSG_CHANNEL_SUCCESS = 99,
        SSH_MSG_CHANNEL_FAILURE = 100,
    }
}
