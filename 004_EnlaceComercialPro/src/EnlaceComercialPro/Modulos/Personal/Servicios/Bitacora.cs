using System.Data;
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

/// <summary>
/// The HR module's audit entries (written from its callers), in the Bitacora table the module's other
/// audit writes use (BritevexConfiguracionDatos.BitacoraConIpAsync), inside the caller's transaction when given.
/// </summary>
public static class Bitacora
{
    public static Task RegistrarAsync(SqlConnection db, string usuario, string accion, string detalle, string? ip, IDbTransaction? tx) =>
        db.ExecuteAsync(@"INSERT INTO Bitacora (tA_Usuario, tA_Accion, tA_Detalle, tDate, tIP)
              VALUES (@u, @a, @d, GETDATE(), @ip)", new { u = usuario, a = accion, d = detalle, ip }, tx);
}
