/*
 * Sequential-layout mirrors of two Windows CryptoAPI structures, a name blob given as a byte count
 * plus a pointer and a key provider description, for passing to native calls.
 */
using System;
using System.Runtime.InteropServices;

namespace WELROFEN.XEngineNETWrapper
{
    [StructLayout(LayoutKind.Sequential)]
    public struct CERT_NAME_BLOB
    {
        public uint cbData;
        public IntPtr pbData;
    }

    /// <summary>
    /// CharSet.Unicode marshals the string fields as wide-character pointers.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    public struct CRYPT_KEY_PROV_INFO
    {
        public string pwszContainerName;
        public string pwszProvName;
        public uint dwProvType;
        public uint dwFlags;
        public uint cProvParam;
        public IntPtr rgProvParam;
        public uint dwKeySpec;
    }
}
