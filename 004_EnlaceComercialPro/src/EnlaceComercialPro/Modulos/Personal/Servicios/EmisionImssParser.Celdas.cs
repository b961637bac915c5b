/*
 * The cell readers EmisionImssParser calls (Texto, Normalizar, Decimal), written from its callers:
 * the text of a cell, a worker's name as printed, and an amount (blank or dash = 0).
 */
using System.Globalization;
using System.Text.RegularExpressions;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

public static partial class EmisionImssParser
{
    /// <summary>Texto de la celda sin espacios a los lados; vacía o nula = "".</summary>
    private static string Texto(object? celda) =>
        celda is null || celda is DBNull ? "" : (Convert.ToString(celda, CultureInfo.InvariantCulture) ?? "").Trim();

    /// <summary>Nombre en mayúsculas con un solo espacio entre palabras.</summary>
    private static string Normalizar(string s) =>
        Regex.Replace(SuaTexto.NormNombre(s ?? ""), @"\s+", " ").ToUpperInvariant();

    /// <summary>Importe de la celda; lo que no es número cuenta 0.</summary>
    private static double Decimal(object? celda)
    {
        var v = SuaTexto.ParseMoney(celda is DBNull ? null : celda);
        return double.IsNaN(v) ? 0 : v;
    }
}
