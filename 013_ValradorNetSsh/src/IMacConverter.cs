/*
 * Keyed, disposable MAC calculator that computes a tag over a buffer and reports the tag size.
 */
using System;
using System.Security.Cryptography;

namespace Valrador.Net.Ssh
{
    public interface IMacConverter : IDisposable
    {
        int MacSizeByte { get; }
        byte[] ComputeMac(byte[] buffer);
    }
}
