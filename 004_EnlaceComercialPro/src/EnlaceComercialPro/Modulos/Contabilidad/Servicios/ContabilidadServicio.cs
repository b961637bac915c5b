/*
 * The company's fiscal data and the accounting settings the compliance opinions keep. Written from
 * its caller (ExpedienteFiscalServicio): the issuer's RFC is read through ExpedienteFiscalDatos
 * (entity 0 = the issuer), settings are key/value rows of ECP_Configuracion as the program's
 * other settings are, values as parameters.
 */
using Dapper;
using Microsoft.Data.SqlClient;
using SynoBex.Modulos.Contabilidad.Datos;

namespace EnlaceComercialPro.Modulos.Contabilidad.Servicios;

public static class ContabilidadServicio
{
    public static Task<string?> ObtenerEmpresaFiscalAsync(string connectionString)
        => ExpedienteFiscalDatos.RfcEntidadAsync(connectionString, 0);

    public static async Task GuardarConfigContabAsync(string connectionString, string clave, string valor)
    {
        await using var con = new SqlConnection(connectionString);
        await con.ExecuteAsync(@"
            IF EXISTS (SELECT 1 FROM ECP_Configuracion WHERE Clave = @clave)
                UPDATE ECP_Configuracion SET Valor = @valor WHERE Clave = @clave
            ELSE
                INSERT INTO ECP_Configuracion (Clave, Valor) VALUES (@clave, @valor)",
            new { clave, valor });
    }

    public static async Task<Dictionary<string, string>> LeerConfigContabAsync(string connectionString, IEnumerable<string> claves)
    {
        await using var con = new SqlConnection(connectionString);
        var filas = await con.QueryAsync<(string Clave, string? Valor)>(
            "SELECT Clave, Valor FROM ECP_Configuracion WHERE Clave IN @claves", new { claves });
        var m = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        foreach (var f in filas) m[f.Clave] = f.Valor ?? "";
        return m;
    }
}
