/*
 * Contract for a named MAC algorithm that builds a keyed converter from a key.
 */
using System.Security.Cryptography;

namespace Valrador.Net.Ssh
{
    public interface IMacAlgorightm
    {
        string Name { get; }
        int KeySizeByte { get; }
        IMacConverter GetMacConverter(byte[] key);
    }
}
