/*
 * Decides the mode in order: a gate check, a weighted majority over one row set, then a state and
 * municipality match on the first row of another set; anything undecided falls to the default
 * pair.
 */
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Authorization;
using Microsoft.Data.SqlClient;
using System.Security.Claims;
using EnlaceComercialPro.Data;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;
using Dapper;
namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController : ControllerBase {

    /// <summary>
    /// ¿La ubicación es zona fronteriza? → (modo, texto para el aviso IMSS).
    /// </summary>
    private async Task<(string modo, string texto)> RevisarFronteraAsync(SqlConnection db)
    {
        if (!await Despacho.ExisteTablaAsync(db, (int)nsh.dltr(1366)))
            return (nsj.dltz(12840), nsj.dltz(12840));
        var bas = await Despacho.ZonasSalarioAsync(db, 0);
        // Matching rows must weigh more than half the total: with a total of 10 and a matching
        // weight of 6, 12 > 10 selects the border pair. A zero total skips this test.
        if (bas.Sum(x => x.Item2) > 0
            && bas.Where(x => Despacho.TextosDistintos(x.Item1, nsj.dltz(12935), 1)).Sum(x => x.Item2) * 2 > bas.Sum(x => x.Item2))
            return (nsj.dltz(22320), nsj.dltz(33272));
        // An empty result yields the default tuple, whose zero Item3 skips the location match.
        var geo = (await Despacho.RegistrosPatronalesAsync(db, 0)).FirstOrDefault();
        if (geo.Item3 > 0)
        {
            // The state is trimmed before lookup, and the municipality is compared without
            // accents.
            if (EstadosFrontera.Contains((geo.Item2 ?? nsj.dltz(24)).Trim())
                && MunicipiosFrontera.Contains(SinAcentos(geo.Item1)))
                return (nsj.dltz(22320), $"{nsj.dltz(33273)}{geo.Item1.Trim()}{nsj.dltz(3701)}{geo.Item2.Trim()}{nsj.dltz(33274)}");
        }
        return (nsj.dltz(12840), nsj.dltz(33275));
    }
}
