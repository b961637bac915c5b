using Dapper;
using System.Data;

namespace EnlaceComercialPro.Modulos.Plataforma.Datos;

/// <summary>
/// Candados transaccionales. sp_getapplock devuelve >=0 al obtenerlo y &lt;0 en
/// timeout/deadlock. Quien llama decide si envolver el flujo en try/catch.
/// </summary>
public static class CandadosDatos
{
    /// <summary>Toma un candado transaccional (sp_getapplock) ligado a la transacción.
    /// Devuelve >=0 al obtenerlo; &lt;0 en timeout/deadlock. Se libera solo al
    /// confirmar/abortar la transacción.</summary>
    public static Task<int> TomarAsync(IDbConnection db, IDbTransaction? tx, string recurso, int esperaMs = 15000)
        => db.ExecuteScalarAsync<int>(@"DECLARE @res int;
            EXEC @res = sp_getapplock @Resource=@r, @LockMode='Exclusive', @LockOwner='Transaction', @LockTimeout=@espera;
            SELECT @res;", new { r = recurso, espera = esperaMs }, tx);
}
