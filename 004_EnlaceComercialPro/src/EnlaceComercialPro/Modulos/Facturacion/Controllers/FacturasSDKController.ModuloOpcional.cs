/*
 * Answers whether an optional module is active today for callers of the invoicing API, which must
 * pass the internal policy and the module attribute.
 */
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using EnlaceComercialPro.Filters;

namespace EnlaceComercialPro.Modulos.Facturacion.Controllers;

public partial class FacturasSDKController : ControllerBase
{
    /// <summary>
    /// Returns true only when the licensing lookup for today's date yields a count above zero.
    /// </summary>
    private async Task<bool> VerificarModuloOpcionalAsync(SqlConnection db, int moduleId)
    {
        try
        {
            // Query directa contra Licencia DB — independiente del tenant del caller.
            return await Licencia.LicenciaMap.Instance.EmpresaModuloOpcionalActivoAsync(
                db, moduleId, DateTime.Today) > 0;
        }
        catch
        {
            // Any exception, such as a failed query, counts as inactive, so callers never receive
            // an error.
            return false;
        }
    }
}
