/*
 * Written from its caller (ExpedientesPersonalController.VincularNomina): the payroll identity index
 * and its lookup, joined to NominaVinculo (CargarAsync reads dbo.NominasEmpleados; Buscar tries NSS,
 * then CURP, then RFC).
 */
using System.Data;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

public static class NominaIdentidad
{
    public static Task<IndiceNomina> IndexacionAsync(IDbConnection cn) => NominaVinculo.CargarAsync(cn);

    public static (string? Codigo, string? Por) Coincidencia(IndiceNomina ix, string? curp, string? rfc, string? nss) =>
        NominaVinculo.Buscar(ix, nss, curp, rfc);
}
