/*
 * The active company's RFC as the accounting page reads it (ContabilizacionController): the
 * owned entity's RFC in the commercial database (EmpresaPropiaDatos). Written from its caller.
 */
using EnlaceComercialPro.Modulos.Plataforma.Datos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Contabilidad;

public static class EmpresaActiva
{
    public static async Task<string> ObtenerRfcAsync(string connectionString)
    {
        await using var db = new SqlConnection(connectionString);
        return await EmpresaPropiaDatos.RfcPropioAsync(db) ?? "";
    }
}
