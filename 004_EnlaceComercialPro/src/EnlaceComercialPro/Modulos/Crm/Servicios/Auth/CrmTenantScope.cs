/*
 * Keeps each company's CRM data apart using the active company stored in HttpContext.Items under
 * CrmRequestItems.EmpresaActivaKey. Listing code binds that value as @FiltroEmpresa, falling back
 * to a sentinel that matches no row. It splices the SqlPropio, SqlProspecto, SqlPorIdEmpresa or
 * SqlPorIdProspecto fragments into its WHERE, so the query must bind that parameter. Inserts use
 * EmpresaActivaCrm, which yields null instead of the sentinel. Before changing a prospect, client
 * firm or contract, callers run the EnEmpresaActivaAsync checks; all of them go through
 * ScalarBoolAsync and answer false for an unknown id, another company's row or no active company.
 */
using EnlaceComercialPro.Services.Crm;
using Dapper;
using Microsoft.AspNetCore.Http;
using Microsoft.Extensions.DependencyInjection;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Auth;

/// <summary>
/// Filtro de empresa ("tenant") del Quick CRM, derivado de la empresa activa
/// de la petición (resuelta en <c>HttpContext.Items</c>).
///
/// La columna <c>EmpresaOrigen</c> de las tablas CRM aísla el catálogo y las
/// operaciones de cada empresa.
///
/// Helpers (fragmentos para el <c>WHERE</c> dinámico que construyen los
/// repositorios):
///   – <see cref="FiltroEmpresaCrm(HttpContext)"/> : valor de <c>@FiltroEmpresa</c> para listados.
///   – <see cref="VisibleEnEmpresa"/> : visibilidad en memoria de un registro
///     ya leído (Acción/Nota/Adjunto que pertenecen a un prospecto).
///   – <see cref="ProspectoEnEmpresaActivaAsync(HttpContext, int)"/> :
///     verificación dura antes de MUTAR recursos hijos de <c>crm.Prospectos</c>.
///   – <see cref="EmpresaCrmEnEmpresaActivaAsync"/> / <see cref="ContratoEnEmpresaActivaAsync"/> :
///     la misma verificación sobre las raíces de Post Venta.
/// </summary>
public static class CrmTenantScope
{
    /// <summary>
    /// Centinela que no coincide con ninguna empresa: sin empresa activa el
    /// listado queda sin filas en vez de listar TODO sin aislamiento.
    /// </summary>
    public const string SinEmpresa = "~SIN_EMPRESA_ACTIVA~";

    /// <summary>
    /// Valor de <c>@FiltroEmpresa</c> para listados/conteos: la empresa activa
    /// de la petición, o <see cref="SinEmpresa"/> si no hay.
    /// </summary>
    public static string FiltroEmpresaCrm(this HttpContext? ctx)
        => ctx?.Items[CrmRequestItems.EmpresaActivaKey] as string ?? SinEmpresa;

    /// <summary>
    /// Empresa activa para inserts: la de la petición si no está vacía; de lo
    /// contrario null.
    /// </summary>
    public static string? EmpresaActivaCrm(this HttpContext? ctx)
    {
        // Any exception while reading Items becomes null, the same as having no active company.
        try
        {
            var empresa = ctx?.Items[CrmRequestItems.EmpresaActivaKey] as string;
            // Blank or whitespace becomes null; otherwise the value is trimmed, so " X " is stored
            // as "X".
            return string.IsNullOrWhiteSpace(empresa) ? null : empresa.Trim();
        }
        catch
        {
            return null;
        }
    }

    /// <summary>
    /// Predicado de empresa sobre el alias de tabla que use el repositorio
    /// (p. ej. <c>SqlPropio("p")</c>).
    /// </summary>
    public static string SqlPropio(string alias) =>
        $"({alias}.EmpresaOrigen = @FiltroEmpresa)";

    /// <summary>
    /// Igual que <see cref="SqlPropio(string)"/>, excluyendo registros eliminados.
    /// </summary>
    public static string SqlProspecto(string alias) =>
        $"({alias}.EmpresaOrigen = @FiltroEmpresa) AND {alias}.Eliminado = 0";

    /// <summary>
    /// Predicado: la empresa CRM referida por la columna pertenece a la empresa activa.
    /// </summary>
    public static string SqlPorIdEmpresa(string colIdEmpresa) =>
        $"EXISTS (SELECT 1 FROM crm.EmpresaCRM x WHERE x.IdEmpresa = {colIdEmpresa} AND x.EmpresaOrigen = @FiltroEmpresa)";

    /// <summary>Predicado: el prospecto referido por la columna pertenece a la empresa activa.</summary>
    public static string SqlPorIdProspecto(string colIdProspecto) =>
        $"EXISTS (SELECT 1 FROM crm.Prospectos x WHERE x.IDPROSPECTO = {colIdProspecto} AND x.EmpresaOrigen = @FiltroEmpresa)";

    /// <summary>
    /// Visibilidad de un registro en memoria: <c>true</c> sin filtro, cuando el
    /// registro no tiene empresa, o cuando pertenece a la empresa del filtro.
    /// </summary>
    public static bool VisibleEnEmpresa(string? empresaOrigenRegistro, string? filtro)
    {
        // No filter means the caller sees every company, so every record is visible.
        if (filtro is null) return true;
        // Records without a company stay visible under any filter.
        if (string.IsNullOrWhiteSpace(empresaOrigenRegistro)) return true;
        // Compares the trimmed record value to the filter, ignoring case: record " ab " with
        // filter "AB" is visible. The filter itself is not trimmed.
        return empresaOrigenRegistro.Trim().Equals(filtro, StringComparison.OrdinalIgnoreCase);
    }

    /// <summary>
    /// Verificación DURA: que el prospecto pertenezca a la empresa activa.
    /// Se llama ANTES de cualquier mutación sobre recursos hijos (acciones,
    /// notas, pagos, adjuntos). ID desconocido o de otra empresa →
    /// <c>false</c>. Ignora soft-deleted.
    /// </summary>
    public static Task<bool> ProspectoEnEmpresaActivaAsync(
        this HttpContext ctx, int idProspecto)
        => ScalarBoolAsync(
            ctx,
            "SELECT COUNT(1) FROM crm.Prospectos WHERE IDPROSPECTO = @id AND Eliminado = 0 AND EmpresaOrigen = @FiltroEmpresa",
            new { id = idProspecto });

    /// <summary>
    /// Verificación dura para la raíz de post venta <c>crm.EmpresaCRM</c>:
    /// la fila debe pertenecer a la empresa activa. Ignora soft-deleted
    /// (<c>Eliminado = '0'</c>).
    /// </summary>
    public static Task<bool> EmpresaCrmEnEmpresaActivaAsync(
        this HttpContext ctx, int idEmpresa)
        => ScalarBoolAsync(
            ctx,
            "SELECT COUNT(1) FROM crm.EmpresaCRM WHERE IdEmpresa = @id AND Eliminado = '0' AND EmpresaOrigen = @FiltroEmpresa",
            new { id = idEmpresa });

    /// <summary>
    /// Igual que <see cref="EmpresaCrmEnEmpresaActivaAsync"/> pero sobre la
    /// tabla de contratos (<c>crm.Contratos</c>, columna <c>IDCONTRATO</c>),
    /// sin exigir <c>Eliminado = '0'</c>.
    /// </summary>
    public static Task<bool> ContratoEnEmpresaActivaAsync(
        this HttpContext ctx, int idContrato)
        => ScalarBoolAsync(
            ctx,
            "SELECT COUNT(1) FROM crm.Contratos WHERE IDCONTRATO = @id AND EmpresaOrigen = @FiltroEmpresa",
            new { id = idContrato });

    /// <summary>
    /// Shared by the three ownership checks. It returns false when no company is active or no
    /// ICrmDbContext is registered, so callers treat either case as not owned instead of getting an
    /// exception.
    /// </summary>
    internal static async Task<bool> ScalarBoolAsync(
        HttpContext ctx, string sql, object args)
    {
        // No sentinel is used here; a missing company ends the check before the database is
        // touched.
        var empresa = ctx.Items[CrmRequestItems.EmpresaActivaKey] as string;
        if (string.IsNullOrWhiteSpace(empresa)) return false;

        // Resolved from the request's service provider because these static extension methods have
        // no constructor to inject into.
        var db = ctx.RequestServices?.GetService(typeof(ICrmDbContext)) as ICrmDbContext;
        if (db is null) return false;

        using var conn = db.OpenConnection();
        // Copies the caller's anonymous object, holding the @id value, into a parameter bag. It
        // then adds FiltroEmpresa so every query can bind it; the bound value is the untrimmed
        // Items entry.
        var p = new DynamicParameters(args);
        p.Add("FiltroEmpresa", empresa);
        // Each query is a COUNT(1), so any positive count means the row exists under the active
        // company. An id belonging to another company counts 0 and returns false.
        var n = await conn.ExecuteScalarAsync<int>(sql, p);
        return n > 0;
    }
}
