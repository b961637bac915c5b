/*
 * The CRM reset the configuration page runs, written from its caller over the two reset routines
 * of the source that take the caller's transaction: first the support tables' lead references are
 * cleared, then the commercial configuration is emptied. The caller commits or rolls back.
 */
using System.Data;
using System.Threading.Tasks;
using EnlaceComercialPro.Modulos.Soporte.Datos;

namespace EnlaceComercialPro.Modulos.Crm.Datos;

public static class EcpTransaccionesResetDatos
{
    public static async Task ResetCrmAsync(IDbConnection db, IDbTransaction tx)
    {
        await SoporteReferenciasDatos.ResetearAsync(db, tx);
        await ConfiguracionCrmDatos.ResetearAsync(db, tx);
    }
}
