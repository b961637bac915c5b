/*
 * The scoring-rule catalogue (CatScoringLead, the table LeadScoringService reads its rules from) as
 * PipelineController's rule editor lists, inserts and updates it, and the lead origins already in use
 * (ProspectoCRM.CORIGENLEAD, the field the ORIGEN_LEAD rule compares). Written from its callers.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Modelos;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;

public static class ReglasScoringDatos
{
    public static async Task<List<ScoringReglaFila>> ListarReglasScoring(this IDbConnection cn)
        => (await cn.QueryAsync<ScoringReglaFila>(
            "SELECT IdRegla, Codigo, Nombre, Descripcion, Tipo, Parametro, Puntos, Activa, Orden FROM CatScoringLead ORDER BY Orden, IdRegla")).ToList();

    public static async Task<List<string>> ListarOrigenesUsadosLead(this IDbConnection cn)
        => (await cn.QueryAsync<string>(
            "SELECT DISTINCT LTRIM(RTRIM(CORIGENLEAD)) FROM ProspectoCRM WHERE LTRIM(RTRIM(ISNULL(CORIGENLEAD,''))) <> '' ORDER BY 1")).ToList();

    public static Task<int> ActualizarReglaScoring(this IDbConnection cn, IDbTransaction tx, ScoringReglaEdit r)
        => cn.ExecuteAsync(
            "UPDATE CatScoringLead SET Nombre = @Nombre, Tipo = @Tipo, Parametro = @Parametro, Puntos = @Puntos, Activa = @Activa, Orden = @Orden WHERE IdRegla = @IdRegla",
            new { r.Nombre, r.Tipo, r.Parametro, r.Puntos, r.Activa, r.Orden, r.IdRegla }, tx);

    public static Task<int> InsertarReglaScoring(this IDbConnection cn, IDbTransaction tx, string codigo, ScoringReglaEdit r)
        => cn.ExecuteAsync(
            "INSERT INTO CatScoringLead (Codigo, Nombre, Tipo, Parametro, Puntos, Activa, Orden) VALUES (@codigo, @Nombre, @Tipo, @Parametro, @Puntos, @Activa, @Orden)",
            new { codigo, r.Nombre, r.Tipo, r.Parametro, r.Puntos, r.Activa, r.Orden }, tx);
}
