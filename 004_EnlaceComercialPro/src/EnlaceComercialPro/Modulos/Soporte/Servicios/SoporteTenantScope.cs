/*
 * Extension methods on HttpContext that ask TenantExisteEnTablaAsync whether a ticket, contract or
 * license id exists for the active company, each passing its own table and key column.
 */
using Microsoft.AspNetCore.Http;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios;

public static class SoporteTenantScope {
    public static Task<bool> TicketEnEmpresaActivaAsync(this HttpContext ctx, int idTicket) =>
        ctx.TenantExisteEnTablaAsync("helpdesk_ticket", "id_ticket", idTicket);

    public static Task<bool> PolizaEnEmpresaActivaAsync(this HttpContext ctx, int idPoliza) =>
        ctx.TenantExisteEnTablaAsync("polizas", "IDPoliza", idPoliza);

    public static Task<bool> LicenciaEnEmpresaActivaAsync(this HttpContext ctx, int idLicencia) =>
        ctx.TenantExisteEnTablaAsync("licencias_cliente", "IDLicenciaCliente", idLicencia);
}
