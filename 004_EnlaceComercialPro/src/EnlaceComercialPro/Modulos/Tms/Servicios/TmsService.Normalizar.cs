/*
 * Helpers of TmsService.ConfigGastos missing from every piece, written from their callers: a text value
 * trimmed and cut to a length (null when blank, so a blank phone counts as unregistered), and a
 * rate kept as a fraction like the other rates of TmsConfig (16 becomes 0.16).
 */
namespace EnlaceComercialPro.Modulos.Tms.Servicios;

public sealed partial class TmsService
{
    private static string? Normalizar(string? valor, int max)
    {
        var s = (valor ?? "").Trim();
        if (s.Length == 0) return null;
        return s.Length <= max ? s : s[..max];
    }

    private static decimal NormalizarTasa(decimal tasa) => tasa > 1m ? tasa / 100m : tasa;
}
