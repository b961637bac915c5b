/*
 * Builds SQL text fragments that embed table and database names, checking each name against a
 * fixed pattern before interpolating it and throwing ArgumentException otherwise.
 */
using System.Text.RegularExpressions;
namespace EnlaceComercialPro.Modulos.Plataforma.Datos;

public static class NominaSql
{
    public const string PrefijoBasePortal = "Enlace_";
    /// <summary>
    /// Accepts only the dbo or CPQ schema followed by letters, digits and underscores:
    /// "CPQ.cpqEje_Datos" passes, while "CPQ.x;--" and "sales.x" fail; null is tested as empty and
    /// fails.
    /// </summary>
    private static readonly Regex _nombreTabla = new(@"^(?:dbo|CPQ)\.[A-Za-z0-9_]+$");
    private static readonly Regex _nombreBase = new(@"^[A-Za-z0-9_]+$");

    private static string Tabla(string tabla)
        => _nombreTabla.IsMatch(tabla ?? "") ? tabla!
           : throw new ArgumentException($"Nombre de tabla no válido: {tabla}");

    public static string Existe(string tabla)
        => $"SELECT OBJECT_ID(N'{Tabla(tabla)}', N'U')";

    public static string Real(string tabla)
        => $"(SELECT OBJECT_ID(N'{Tabla(tabla)}', N'U') AS TablaId, N'{tabla}' AS TipoId)";

    public static string Columna(string tabla, string columna)
        => $"(SELECT CAST(c.column_id AS int) AS ValorColumna FROM sys.columns c INNER JOIN sys.types ty ON ty.user_type_id = c.user_type_id WHERE c.object_id = OBJECT_ID(N'{Tabla(tabla)}') AND c.name = N'{(_nombreBase.IsMatch(columna ?? "") ? columna : throw new ArgumentException($"Nombre de columna no válido: {columna}"))}')";

    public static string NombreBasePortal(string db)
    {
        if (!_nombreBase.IsMatch(db ?? "")) throw new ArgumentException("Nombre de base no válido");
        return $"{PrefijoBasePortal}{db}";
    }
    /// <summary>
    /// True for names beginning with "CPQ." in any case, or for exactly "CPQ"; null gives false.
    /// </summary>
    public static bool EsTablaCpq(string tabla) => Regex.IsMatch(tabla ?? "", @"^CPQ\.", RegexOptions.IgnoreCase)
        || string.Equals(tabla, "CPQ", StringComparison.OrdinalIgnoreCase);
}
