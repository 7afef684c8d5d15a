/*
 * Bit flags marking which optional fields an SFTP attribute block carries; EXTENDED is the top
 * bit, which needs the uint base type.
 */
using System;

namespace Valrador.Net.Ssh
{
    [Flags]
    public enum SSH_FILEXFER_ATTR : uint
    {
        SSH_FILEXFER_ATTR_SIZE = 0x1,
        SSH_FILEXFER_ATTR_UIDGID = 0x2,
        SSH_FILEXFER_ATTR_PERMISSIONS = 0x4,
        SSH_FILEXFER_ATTR_ACMODTIME = 0x8,
        SSH_FILEXFER_ATTR_EXTENDED = 0x80000000
    }
}
