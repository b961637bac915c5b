/*
 * Piece of nsg while nsg.4.cs is out of the build: dick carries only its arms that need nothing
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
    internal static System.Threading.Tasks.Task dick(System.Func<System.Threading.Tasks.Task> a, int b)
        => b switch
        {
            0 => System.Threading.Tasks.Task.Run(a),
            _ => System.Threading.Tasks.Task.Run(a),
        };
}
