/*
 * Names and values of this generation's SQL holders (written from CentrosTrabajoController): the
 * work-centre table (the name the source's own SQL uses in CentrosDatos), the period status labels
 * (ACTIVO / BAJA, as the controller's comments give them) and the schema notice, whose text is not in
 * the source (compile-only "").
 */
namespace SynoBex.Data.Sql;

public static class Tablas
{
    public const string CentrosTrabajo = "per_cli_centro_trabajo";
}

public static class PeriodosSql
{
    public const string Activo = "ACTIVO";
    public const string Baja = "BAJA";
}

public static class SchemaSql
{
    public static string AvisoPersonal => "";
}
