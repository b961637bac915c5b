/*
 * Pieces of Despacho written from their callers (BuzonOCService.FacturasCandidatas.cs, the PO inbox's candidate invoices and
 * invoice follow-up), found in no Despacho file: each is the call of the Ventas data class that holds the step.
 */
using System.Collections.Generic;
using System.Data;
using System.Threading.Tasks;
using EnlaceComercialPro.Modulos.Ventas.Datos;
using EnlaceComercialPro.Modulos.Ventas.Modelos;

internal static partial class Despacho
{
    internal static Task<bool> EsquemaSeguimientoOcAsync(IDbConnection a, IDbTransaction? b, int c) => c switch
    {
        1 => BuzonOCSeguimientoDatos.ColumnaCancelacionAsync(a, b!),
        2 => BuzonOCSeguimientoDatos.TablaEnviosAsync(a, b!),
        _ => BuzonOCSeguimientoDatos.TablaFacturasAsync(a, b!)
    };

    internal static Task<bool> ExtrasBuzonOcListoAsync(IDbConnection a, IDbTransaction? b, int c) => BuzonOCLigarDatos.ExtrasListoAsync(a, b!);

    internal static Task<(string Proveedor, int? BussinessEntityId, string Oc, decimal? Subtotal, DateTime Fecha, long? DocBase, decimal? SubIntento)> EntradaCandidatasOcAsync(IDbConnection a, bool b, int c, int d)
        => BuzonOCLigarDatos.EntradaCandidatasAsync(a, b, c);

    internal static Task<IEnumerable<BuzonFacturaCandidata>> FacturasCandidatasOcAsync(IDbConnection a, int? b, int c, string d, long? e, decimal? f, decimal? g, DateTime h, int i)
        => BuzonOCLigarDatos.CandidatasAsync(a, b, c, d, e, f, g, h);

    internal static Task<IEnumerable<BuzonFacturaSeguimiento>> FacturasDeEntradasOcAsync(IDbConnection a, List<int>? b, bool c, bool d, IDbTransaction? e, int f)
        => BuzonOCSeguimientoDatos.FacturasDeEntradasAsync(a, b!, c, d, e!);
}
