/*
 * Reads employee records, a single employee's status and the staff key/value settings, and saves
 * one setting at a time. Each method runs one Dapper query on the connection it is given, and the
 * methods share no state. A missing status is reported as EN_ESPERA both in full records and in
 * the single-status read.
 */
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using Dapper;

namespace EnlaceComercialPro.Modulos.Personal.Datos;

public static partial class AppTrabajadorDatos
{
    /// <summary>
    /// Row shape for ExpedientesAsync; Dapper fills each property from the SQL column alias of the
    /// same name.
    /// </summary>
    public sealed class Exp
    {
        public int Id { get; set; }
        public string Nombre { get; set; }
        public string Estatus { get; set; }
        public string? Telefono { get; set; }
        public int? CentroTrabajoId { get; set; }
        public string? Centro { get; set; }
    }

    public static async Task<List<Exp>> ExpedientesAsync(IDbConnection db, IEnumerable<int> ids)
    {
        // Ids are deduplicated and sent as an array, so Dapper expands IN @ids into one parameter
        // per value; for example, [3,3,7] becomes two parameters. The missing maternal surname
        // becomes empty text before trimming, and the LEFT JOIN keeps employees without a centre,
        // with Centro null.
        var lista = await db.QueryAsync<Exp>(
            @"SELECT e.ExpedienteID AS Id, LTRIM(RTRIM(e.Nombre+' '+e.ApellidoPaterno+' '+ISNULL(e.ApellidoMaterno,''))) AS Nombre,
                     ISNULL(e.EstatusCuentaPersonal,'EN_ESPERA') AS Estatus, e.Telefono, e.CentroTrabajoId, c.CentroTrabajo AS Centro
              FROM Nom10001 e LEFT JOIN CatCentrosTrabajo c ON c.CentroTrabajoID=e.CentroTrabajoId
              WHERE e.ExpedienteID IN @ids;", new { ids = ids.Distinct().ToArray() });
        return lista.ToList();
    }

    /// <summary>
    /// Gives null when no row has this id, but EN_ESPERA when the row exists with a null status.
    /// </summary>
    public static Task<string> EstatusAsync(IDbConnection db, int expedienteId) =>
        db.ExecuteScalarAsync<string>("SELECT ISNULL(EstatusCuentaPersonal,'EN_ESPERA') FROM Nom10001 WHERE ExpedienteID=@expedienteId;", new { expedienteId });

    public static async Task<Dictionary<string,string>> ConfigAsync(IDbConnection db)
    {
        var r = await db.QueryAsync<(string Clave,string Valor)>("SELECT Clave, Valor FROM S_PersonalConfig;");
        // Keys ignore case, and null values become empty text; two keys differing only in case
        // make ToDictionary throw.
        return r.ToDictionary(x => x.Clave, x => x.Valor ?? "", System.StringComparer.OrdinalIgnoreCase);
    }

    /// <summary>
    /// Updates the value when the key exists, otherwise inserts a new row.
    /// </summary>
    public static Task GuardarConfigAsync(IDbConnection db, string clave, string valor) =>
        db.ExecuteAsync(
            @"IF EXISTS(SELECT 1 FROM S_PersonalConfig WHERE Clave=@clave) UPDATE S_PersonalConfig SET Valor=@valor WHERE Clave=@clave;
              ELSE INSERT INTO S_PersonalConfig(Clave,Valor) VALUES(@clave,@valor);", new { clave, valor });
}
