using System.Globalization;

namespace EnlaceComercialPro.Modulos.Tms.Servicios;

/// <summary>Lectura flexible de valores que llegan de SQL como object.</summary>
internal static class ValorSqlExtensions
{
    /// <summary>bit, número distinto de cero o texto "1"/"true"/"s"/"si" dan true.</summary>
    public static bool DesdeBooleanoSql(this object valor) => valor switch
    {
        bool b => b,
        string s => s.Trim().ToLowerInvariant() is "1" or "true" or "s" or "si" or "sí",
        IConvertible c => c.ToDecimal(CultureInfo.InvariantCulture) != 0m,
        _ => false,
    };

    /// <summary>Entero de un número o de un texto numérico; lo que no se puede leer da 0.</summary>
    public static long EnteroFlex(this object valor)
    {
        if (valor is string s)
            return decimal.TryParse(s.Trim(), NumberStyles.Number, CultureInfo.InvariantCulture, out var d) ? (long)d : 0L;
        try { return Convert.ToInt64(valor, CultureInfo.InvariantCulture); } catch { return 0L; }
    }
}
