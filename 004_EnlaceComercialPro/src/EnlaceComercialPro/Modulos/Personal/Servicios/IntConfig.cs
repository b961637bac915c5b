using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

/// <summary>The INT_CONFIG key/value table MovimientosImssService reads (written from its callers): saving a key.</summary>
public static class IntConfig
{
    public static Task GuardarAsync(SqlConnection db, string clave, string valor, System.Data.IDbTransaction? tx = null) =>
        db.ExecuteAsync(@"UPDATE dbo.INT_CONFIG SET cfg_value = @valor WHERE cfg_key = @clave;
            IF @@ROWCOUNT = 0 INSERT INTO dbo.INT_CONFIG (cfg_key, cfg_value) VALUES (@clave, @valor);", new { clave, valor }, tx);
}
