/*
 * Stateful cipher over whole blocks that owns a disposable cipher resource.
 */
using System;

namespace Valrador.Net.Ssh
{
    public interface IEncryptionTransformer : IDisposable
    {
        byte[] Transform(byte[] buffer);
        int BlockSize { get; }
    }
}
