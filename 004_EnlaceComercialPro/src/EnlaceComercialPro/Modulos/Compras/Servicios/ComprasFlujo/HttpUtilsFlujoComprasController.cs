/*
 * Link and address helpers of the purchase-order e-mail (EnviarOcPorCorreo, ObtenerEstadoOcEnviado),
 * written from their callers and joined to the public-link store the /oc/{token} page reads
 * (OcEnlacePublico, table dbo.OC_EnlacePublico). Marking the order itself as sent runs a statement
 * that is not in the source (ComprasFlujoSql.OcMarcarEnviada, compile-only).
 */
using Dapper;
using EnlaceComercialPro.Modulos.Compras.Servicios;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

internal sealed class OcEnlaceSeguimiento
{
    public string? Destinatario { get; set; }
    public DateTime Creado { get; set; }
    public string? CreadoPor { get; set; }
    public DateTime Expira { get; set; }
    public bool Revocado { get; set; }
    public int Vistas { get; set; }
    public DateTime? PrimeraVista { get; set; }
    public DateTime? UltimaVista { get; set; }
    public string? Respuesta { get; set; }
    public string? RespuestaNombre { get; set; }
    public string? RespuestaMotivo { get; set; }
    public DateTime? RespuestaFecha { get; set; }
}

internal static class HttpUtilsFlujoComprasController
{
    /// <summary>URL pública del portal (AppSettings:PublicBaseUrl) o, sin ella, la de la petición.</summary>
    internal static string Base(HttpRequest req, IConfiguration cfg)
    {
        var conf = (cfg["AppSettings:PublicBaseUrl"] ?? "").Trim();
        return conf.Length > 0 ? conf : $"{req.Scheme}://{req.Host}{req.PathBase}";
    }

    internal static Task RevocarOcEnlaceAsync(string cs, string token) => OcEnlacePublico.RevocarTokenAsync(cs, token);

    internal static async Task RegistrarEnviadaOcAsync(string cs, string empresaId, long ocId, string token)
    {
        await using var cn = new SqlConnection(cs);
        await cn.ExecuteAsync(ComprasFlujoSql.OcMarcarEnviada, new { e = empresaId, oc = ocId, h = OcEnlacePublico.Hash(token) });
    }

    /// <summary>Último enlace de la OC (vigente o no); null si nunca se envió.</summary>
    internal static async Task<OcEnlaceSeguimiento?> ObtenerOcEnlaceActivoAsync(string cs, string empresaId, long ocId)
    {
        await using var cn = new SqlConnection(cs);
        return await cn.QueryFirstOrDefaultAsync<OcEnlaceSeguimiento>(@"
            SELECT TOP (1) Destinatario, FechaGeneracion AS Creado, UsuarioGenero AS CreadoPor, FechaExpira AS Expira,
                   CAST(CASE WHEN Estatus = 'Revocado' THEN 1 ELSE 0 END AS bit) AS Revocado, ISNULL(NumeroVisitas, 0) AS Vistas,
                   FechaPrimeraVisita AS PrimeraVista, FechaUltimaVisita AS UltimaVista, RespuestaProveedor AS Respuesta,
                   NombreProveedorResolvio AS RespuestaNombre, MotivoOtro AS RespuestaMotivo, FechaResolucion AS RespuestaFecha
            FROM dbo.OC_EnlacePublico
            WHERE EmpresaId = @e AND OcId = @oc
            ORDER BY Id DESC", new { e = empresaId, oc = ocId });
    }
}
