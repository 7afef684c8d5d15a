/*
 * Contract for a key exchange method: runs the exchange over an SshConnection, reports compatible
 * host key algorithms, and exposes its hash.
 */
using Valrador.Numerics;


namespace Valrador.Net.Ssh
{
    public interface IKeyExchangeMethod
    {
        string Name { get; }
        bool CanUseHostKeyAlgorithm(string hostkeyalgorithmname);
        KeyExchangeResult KeyExchange(SshConnection con);
        byte[] ComputeHash(byte[] buffer);
    }
}
