/*
 * Finds the company behind a help-desk ticket or a prospect, then reads that company's current
 * policy or licences through stored procedures. Each public method opens and disposes its own
 * connection, and the private helpers reuse it, so resolving the company and checking the policy
 * happen on one connection per call. When soloDe is given, a stored-procedure check must return
 * exactly 1 or the result becomes null or an empty list, never an exception. When soloDe is null,
 * the check never runs.
 */
using System.Collections.Generic;
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Servicios;
using EnlaceComercialPro.Modulos.Crm.Servicios.Empresas;
using EnlaceComercialPro.Modulos.Soporte.Modelos;
using System;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using EnlaceComercialPro.Services.Crm;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.PolizaLicencia;
/// <summary>
/// Poliza vigente y licencias de la Empresa del Cliente de un Ticket o de un
/// Prospecto, consultadas en CrmDB por Dapper (stpSoporte*).
/// </summary>
public class PolizaLicenciaService : IPolizaLicenciaService
{
    private readonly ICrmDbContext _db;
    private readonly IEmpresaResolver _empresaResolver;

    public PolizaLicenciaService(ICrmDbContext db, IEmpresaResolver empresaResolver)
    {
        _db = db;
        _empresaResolver = empresaResolver;
    }

    /// <summary>Empresa del prospecto del Cliente del Ticket sobre una conexion
    /// abierta; null si el Ticket no tiene prospecto.</summary>
    private async Task<int?> ResolverEmpresaDelTicketAsync(IDbConnection c, int idTicket)
    {
        int? idProspecto = await c.ExecuteScalarAsync<int?>(
            "SELECT idProspecto FROM dbo.TicketsClientes WHERE idTicket = @id",
            new { id = idTicket });
        // A ticket with no row, or whose prospect is null, zero or negative, yields null without
        // calling the resolver; for example, idProspecto 0 gives null.
        return idProspecto is > 0 ? await _empresaResolver.ResolverAsync(c, idProspecto.Value) : null;
    }

    /// <summary>
    /// Poliza vigente VINCULADA al prospecto del Ticket, resuelta por el
    /// procedimiento SQL con la Empresa y el tenant indicados.
    /// </summary>
    private async Task<bool> PolizaVigenteAsync(IDbConnection c, int idTicket, int idEmp, string? soloDe)
    {
        // Only a scalar of exactly 1 counts as current; 0 or any other value returns false.
        return await c.ExecuteScalarAsync<int>(
                "EXEC stpSoportePolizaVigenteDelTicket @id,@e,@u",
                new { id = idTicket, e = idEmp, u = soloDe })
            == 1;
    }

    /// <summary>true si no se filtra por tenant; si no, si el prospecto
    /// pertenece al tenant indicado.</summary>
    public async Task<bool> ProspectoPerteneceAsync(int idProspecto, string? soloDe)
    {
        // A null tenant means no filtering, so any id, even 0 or negative, passes before a
        // connection is opened.
        if (soloDe is null) return true;
        if (idProspecto <= 0) return false;
        using var c = _db.OpenConnection();
        int? empA = await _empresaResolver.ResolverAsync(c, idProspecto);
        // If the resolver finds no company, the procedure receives 0 as the company id.
        return await c.ExecuteScalarAsync<int>(
                "EXEC stpSoporteProspectoEsDelTenant @p,@e,@u",
                new { p = idProspecto, e = empA ?? 0, u = soloDe })
            == 1;
    }

    /// <summary>Empresa del prospecto del Cliente del Ticket; null si el
    /// Ticket no tiene prospecto.</summary>
    public async Task<int?> EmpresaDelTicketAsync(int idTicket)
    {
        using var c = _db.OpenConnection();
        return await ResolverEmpresaDelTicketAsync(c, idTicket);
    }

    public async Task<PolizaTicketItem?> ObtenerPolizaActivaPorTicketAsync(int idTicket, string? soloDe = null)
    {
        using var c = _db.OpenConnection();
        int? idEmp = await ResolverEmpresaDelTicketAsync(c, idTicket);
        if (idEmp is null) return null;

        // The link check runs only after a company is found; without soloDe, the company's current
        // policy is read even if the ticket's prospect has no linked policy.
        if (soloDe is not null && !await PolizaVigenteAsync(c, idTicket, idEmp.Value, soloDe))
            return null;

        // Returns null when the procedure yields no row.
        return await c.QueryFirstOrDefaultAsync<PolizaTicketItem>(
            "EXEC stpSoportePolizaVigenteItem @e", new { e = idEmp.Value });
    }

    public async Task<IReadOnlyList<LicenciaTicketItem>> ListarLicenciasPorTicketAsync(int idTicket, string? soloDe = null)
    {
        using var c = _db.OpenConnection();
        int? idEmp = await ResolverEmpresaDelTicketAsync(c, idTicket);
        if (idEmp is null) return new List<LicenciaTicketItem>();

        // Si se filtra por tenant, la Poliza vinculada debe ser VIGENTE;
        // si no lo es, sin licencias.
        if (soloDe is not null && !await PolizaVigenteAsync(c, idTicket, idEmp.Value, soloDe))
            return new List<LicenciaTicketItem>();

        var licenciasEmp = await c.QueryAsync<LicenciaTicketItem>(
            "EXEC stpSoporteLicenciasDeEmpresa @e", new { e = idEmp.Value });
        // Rows are copied into a list to satisfy the read-only list return type.
        return licenciasEmp.ToList();
    }

    public async Task<IReadOnlyList<LicenciaTicketItem>> ListarLicenciasPorProspectoAsync(int idProspecto, string? soloDe = null)
    {
        using var c = _db.OpenConnection();
        // Non-positive prospect ids skip the resolver and yield an empty list, matching the ticket
        // path.
        int? idEmp = idProspecto > 0 ? await _empresaResolver.ResolverAsync(c, idProspecto) : null;
        if (idEmp is null) return new List<LicenciaTicketItem>();

        if (soloDe is not null)
        {
            // Unlike the ticket methods, the check is keyed by the prospect, not a ticket, so the
            // prospect id goes to the procedure along with the company and tenant.
            bool vigente = await c.ExecuteScalarAsync<int>(
                    "EXEC stpSoportePolizaVigentePorProspecto @p,@e,@u",
                    new { p = idProspecto, e = idEmp.Value, u = soloDe })
                == 1;
            if (!vigente) return new List<LicenciaTicketItem>();
        }

        var licenciasEmp = await c.QueryAsync<LicenciaTicketItem>(
            "EXEC stpSoporteLicenciasDeEmpresa @e", new { e = idEmp.Value });
        return licenciasEmp.ToList();
    }
}
