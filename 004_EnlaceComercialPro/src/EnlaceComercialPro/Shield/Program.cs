/*
 * Defines the byte-sized opcode set for a small interpreter that pushes constants, compares,
 * branches and ends at Halt.
 */
using System.Threading.RateLimiting;
using Microsoft.AspNetCore.HttpOverrides;
using Microsoft.AspNetCore.RateLimiting;

namespace EnlaceComercialPro.Shield
{
    internal enum EnlaceOpCode : byte
    {
        PushConst = 0x01,

        CheckLicense = 0x02,

        CompareEq = 0x03,

        JmpTrue = 0x04,

        UnlockBridge = 0x05,

        Halt = 0xFF
    }
}
