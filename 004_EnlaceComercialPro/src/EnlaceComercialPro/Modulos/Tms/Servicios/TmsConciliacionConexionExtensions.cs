/*
 * The connection extensions TmsConciliacionService calls, joined to TmsConciliacionDatos, which
 * holds the reconciliation SQL. The CFDI lookups take the metadata database as their "token": here
 * that is the database the commercial connection names.
 */
using System.Data;
using EnlaceComercialPro.Modulos.Tms.Datos;
using EnlaceComercialPro.Modulos.Tms.Modelos;

namespace EnlaceComercialPro.Modulos.Tms.Servicios;

internal static class TmsConciliacionConexionExtensions
{
    public static Task<TmsViaje?> GetViajeAsync(this IDbConnection c, int viajeId) => TmsConciliacionDatos.ViajeAsync(c, viajeId);
    public static Task<List<TmsGastoPorConciliar>> GetGastosDeViajeAsync(this IDbConnection c, int viajeId) => TmsConciliacionDatos.GastosPorConciliarAsync(c, viajeId);
    public static Task<string> GetRfcTenantAsync(this IDbConnection c) => TmsConciliacionDatos.RfcEmpresaAsync(c);
    public static Task<List<string>> UuidsYaUsadosAsync(this IDbConnection c) => TmsConciliacionDatos.UuidsYaConciliadosAsync(c);

    /// <summary>Base de metadatos de CFDI a consultar: la que nombra la conexión abierta.</summary>
    public static Task<string> GetTokenAsync(this IDbConnection c, string rfc) => Task.FromResult(c.Database ?? "");

    public static Task<List<TmsCfdiCandidato>> RecibidosEnRangoAsync(this IDbConnection c, string token, string rfc, DateTime d1, DateTime d2,
        decimal minImp, decimal maxImp, DateTime fechaRef) => TmsConciliacionDatos.CandidatosPorMontoAsync(c, token, rfc, d1, d2, minImp, maxImp, fechaRef);

    public static Task<List<TmsCfdiCandidato>> RecibidosPorUuidsAsync(this IDbConnection c, string token, string rfc, string[] uuids)
        => TmsConciliacionDatos.CandidatosPorUuidAsync(c, token, rfc, uuids);

    public static Task<TmsCfdiCandidato?> ObtenerPorUuidAsync(this IDbConnection c, string token, string rfc, string uuid)
        => TmsConciliacionDatos.CfdiPorUuidAsync(c, token, rfc, uuid);

    public static Task VincularCfdiAsync(this IDbConnection c, int gastoId, string uuid, string rfc, string? folio, decimal? subtotal, decimal? iva, string? nota)
        => TmsConciliacionDatos.MarcarConciliadoAsync(c, gastoId, uuid, rfc, folio, subtotal, iva, nota);

    public static Task<int> QuitarCfdiGastoAsync(this IDbConnection c, int gastoId) => TmsConciliacionDatos.DesconciliarAsync(c, gastoId);

    public static Task<int> VincularCfdiConTotalAsync(this IDbConnection c, int gastoId, string uuid, string rfc, string? folio, decimal total,
        decimal? subtotal, decimal? iva, string? nota) => TmsConciliacionDatos.ConciliarPorUuidAsync(c, gastoId, uuid, rfc, folio, total, subtotal, iva, nota);
}

/// <summary>Conexión con que se leen los CFDI recibidos: la misma conexión comercial.</summary>
internal static class EnlaceConnHelper
{
    public static string SplitComercial(string comercial) => comercial;
}
