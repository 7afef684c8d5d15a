/*
 * Bundles a key exchange's shared secret, exchange hash, host key and signature bytes.
 */
using Valrador.Numerics;

namespace Valrador.Net.Ssh
{
    public class KeyExchangeResult
    {
        public UBigInteger SharedSecret;
        public byte[] ExchangeHash;
        public byte[] K_S;
        public byte[] signH;
    }//KeyExchangeResult
}
