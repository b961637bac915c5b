/*
 * Piece of nsg while nsg.4.cs is out of the build: dida carries only its arms that need nothing
 * outside the build (copied from nsg.4.cs). Delete this file when nsg.4.cs comes in.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Security.Cryptography;
using System.Text;
internal static partial class nsg
{
    internal static System.Guid dida(int a)
        => a switch
        {
            0 => System.Guid.NewGuid(),
            _ => System.Guid.NewGuid(),
        };
}
