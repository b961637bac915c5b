/*
 * Reads and writes of engine parameters for ConfiguracionBritevexServicio, written from its callers
 * over the tables the older ConfiguracionController uses (engModuleParameter, ECP_LogAuditoria).
 * Every method works on the caller's connection.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class RepositorioParametrosEng
{
    public static Task<ParametroEng?> ObtenerParametroAsync(SqlConnection db, long id) =>
        db.QueryFirstOrDefaultAsync<ParametroEng?>(
            "SELECT ParameterKey, Value, Hide FROM engModuleParameter WITH(NOLOCK) WHERE ModuleParameterID = @id", new { id });

    public static Task<int> ActualizarParametroAsync(SqlConnection db, long id, string valor, bool oculto) =>
        db.ExecuteAsync("UPDATE engModuleParameter SET Value = @valor, Hide = @oculto WHERE ModuleParameterID = @id",
            new { id, valor, oculto = oculto ? 1 : 0 });

    public static Task RegistrarAuditoriaAsync(SqlConnection db, string usuario, string accion, string detalle, string? ip = null) =>
        db.ExecuteAsync("INSERT INTO ECP_LogAuditoria (Fecha, Usuario, Accion, Detalle, IP) VALUES (GETDATE(), @usuario, @accion, @detalle, @ip)",
            new { usuario, accion, detalle, ip });
}
