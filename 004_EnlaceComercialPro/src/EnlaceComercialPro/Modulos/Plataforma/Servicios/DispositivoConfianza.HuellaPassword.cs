/*
 * HuellaPasswordAsync, called by Despacho.PlataformaCuentas.cs (TextoPorCadenaConexionAsync, selector 1) with the connection string and the
 * user: a fingerprint of the user's stored password hash (CuentaTotpDatos.HashPasswordAsync), so a
 * remembered device stops counting once the password changes. An empty hash gives null.
 */
using System.Security.Cryptography;
using System.Text;
using EnlaceComercialPro.Modulos.Plataforma.Datos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static partial class DispositivoConfianza
{
    public static async Task<string?> HuellaPasswordAsync(string cadena, string usuario)
    {
        await using var cn = new SqlConnection(cadena);
        var hash = await CuentaTotpDatos.HashPasswordAsync(cn, usuario);
        return HuellaPassword(hash);
    }

    public static string? HuellaPassword(string hash) =>
        string.IsNullOrEmpty(hash) ? null : Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(hash)))[..16];
}
