namespace EnlaceComercialPro.Modulos.Facturacion.Datos;

/// <summary>
/// Writing of payment journal entries (written from its callers): the application-lock resource that
/// serializes the sync of one entry, in the form of the module's other lock resources.
/// </summary>
public static partial class PagosPolizaEscrituraDatos
{
    public static string RecursoSincronizar(long polizaId) => $"PolizaSync:{polizaId}";
}
