/*
 * Written from its caller (Personal's RrhhNominaEmpresaController): stores the company chosen on
 * the HR screens where the rest of them read it, the payroll selection that NominaCompanyContext
 * (and through it PersonalContext) resolves on each request.
 */
using Microsoft.AspNetCore.Http;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class RrhhEmpresaScope
{
    public static void Apply(HttpContext ctx, string db)
        => EnlaceComercialPro.Modulos.Nomina.Servicios.NominaCompanySelectionFlow.SetSelectedDb(ctx, db);
}
