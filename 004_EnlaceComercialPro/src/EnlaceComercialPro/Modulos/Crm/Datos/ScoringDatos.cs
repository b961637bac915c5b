/*
 * Reads and writes scoring rules and lists active prospect origins. ActualizarAsync and
 * InsertarAsync run on the caller's transaction, so several rule edits can be saved or rolled back
 * together, and each returns the number of rows affected.
 */
using System.Collections.Generic;
using System.Data;
using System.Threading.Tasks;
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Modelos;

namespace EnlaceComercialPro.Modulos.Crm.Datos;

/// <summary>Config de scoring (crm_ScoringRegla).</summary>
public static class ScoringDatos
{
    /// <summary>
    /// IdRegla breaks ties between rules that share the same Orden.
    /// </summary>
    public static Task<IEnumerable<ScoringReglaFila>> ReglasAsync(IDbConnection db) =>
        db.QueryAsync<ScoringReglaFila>(@"
SELECT IdRegla, Codigo, Nombre, Tipo, Parametro, Puntos, Activa, Orden, FechaModifica
FROM dbo.crm_ScoringRegla ORDER BY Orden, IdRegla;");

    public static Task<IEnumerable<string>> OrigenesAsync(IDbConnection db) =>
        db.QueryAsync<string>("SELECT Nombre FROM dbo.crm_OrigenProspecto WHERE Activo=1 ORDER BY Orden;");

    /// <summary>
    /// Returns 0 when no rule has that IdRegla; the rule's Codigo is never changed here.
    /// </summary>
    public static Task<int> ActualizarAsync(IDbConnection db, IDbTransaction tx, ScoringReglaEdit r) =>
        db.ExecuteAsync(@"
UPDATE dbo.crm_ScoringRegla SET Nombre=@Nombre, Tipo=@Tipo, Parametro=@Parametro,
       Puntos=@Puntos, Activa=@Activa, Orden=@Orden, FechaModifica=GETDATE()
 WHERE IdRegla=@IdRegla;",
            new { r.IdRegla, r.Nombre, r.Tipo, r.Parametro, r.Puntos, r.Activa, r.Orden }, tx);

    /// <summary>
    /// Codigo is set only at insert time and is taken separately from the edited fields.
    /// </summary>
    public static Task<int> InsertarAsync(IDbConnection db, IDbTransaction tx, string codigo, ScoringReglaEdit r) =>
        db.ExecuteAsync(@"
INSERT INTO dbo.crm_ScoringRegla (Codigo, Nombre, Tipo, Parametro, Puntos, Activa, Orden)
VALUES (@codigo, @Nombre, @Tipo, @Parametro, @Puntos, @Activa, @Orden);",
            new { codigo, r.Nombre, r.Tipo, r.Parametro, r.Puntos, r.Activa, r.Orden }, tx);
}
