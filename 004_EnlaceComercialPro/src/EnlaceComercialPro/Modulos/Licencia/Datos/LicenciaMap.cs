/*
 * Licensing look-ups against the licence database (LicenciaMap.Instance, read by the invoicing API's
 * optional-module check). The statement text is not in the source: it is a compile-only "", so the
 * look-up fails and the caller counts the module as inactive.
 */
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Licencia;

public sealed class LicenciaMap
{
    public static LicenciaMap Instance { get; } = new();

    internal static string SqlEmpresaModuloOpcionalActivo => "";

    public Task<int> EmpresaModuloOpcionalActivoAsync(SqlConnection db, int moduleId, DateTime fecha) =>
        db.ExecuteScalarAsync<int>(SqlEmpresaModuloOpcionalActivo, new { moduleId, fecha });
}
