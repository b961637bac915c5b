/*
 * What SynoBex's RevisarLote piece (the batch review of clock-ins and the payroll check of a closing) calls and
 * that stands in no part, written from its calls: the day context of the review (today's, for the
 * centre rights it carries), the caller's user id, the text and batch limits (the 250 of a Txt250
 * field is its name; the batch size is chosen) and the amount of a closing's PD text, read from the
 * same lines ConceptosDePD reads (the concept at positions 1-3, the amount after it).
 */
using System.Data;
using System.Globalization;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController
{
    private Task<ContextoGestion> ContextoDiaAsync(IDbConnection db) => ContextoDiaAsync(db, DateTime.Today, DateTime.Today);

    private long? ObtenerUsuarioId() => User.ObtenerUsuarioId();

    private static class App
    {
        private static readonly Dictionary<string, int> Maximos = new() { ["Txt250"] = 250, ["LoteRevision"] = 500 };
        public static int Max(string campo) => Maximos[campo];
    }

    private static decimal ImporteDePD(string? pd)
    {
        decimal total = 0m;
        foreach (var linea in (pd ?? "").Replace("\r", "").Split('\n'))
        {
            var l = linea.TrimEnd();
            if (l.Length > 4 && int.TryParse(l.Substring(1, 3).Trim(), out var id) && id > 0
                && decimal.TryParse(l[4..].Trim(), NumberStyles.Number, CultureInfo.InvariantCulture, out var importe))
                total += importe;
        }
        return total;
    }
}
