/*
 * Piece of nsg while nsg.4.cs is out of the build: didt carries only its arms that need nothing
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
    internal static string didt(Microsoft.Extensions.Configuration.IConfiguration a, string b, int c)
        => c switch
        {
            0 => EnlaceComercialPro.Services.ConfigurationExtensions.GetSecureValue(a, b),
            1 => EnlaceComercialPro.Services.ConfigurationExtensions.GetSecureConnectionString(a, b),
            2 => Microsoft.Extensions.Configuration.ConfigurationExtensions.GetConnectionString(a, b),
            4 => EnlaceComercialPro.Services.Maestra.BaseMaestra.NombreParaSetup(a, b),
            _ => EnlaceComercialPro.Services.ConfigurationExtensions.GetSecureValue(a, b),
        };
}
