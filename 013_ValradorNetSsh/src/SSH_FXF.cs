/*
 * SFTP file open flags, combined with bitwise OR, for example READ | WRITE | CREAT.
 */
using System;

namespace Valrador.Net.Ssh
{
    [Flags]
    public enum SSH_FXF : uint
    {
        SSH_FXF_READ = 0x1,
        SSH_FXF_WRITE = 0x2,
        SSH_FXF_APPEND = 0x4,
        SSH_FXF_CREAT = 0x8,
        SSH_FXF_TRUNC = 0x10,
        SSH_FXF_EXCL = 0x20
    }
}
