/*
 * Compile-only stand-in for the help-desk catalogues' table of object names and statements
 * (HelpDeskSql). Its contents are not in the source: every member answers "", so the catalogue
 * administration queries do not run here.
 */
namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk;

/// <summary>
/// Every member is a static get-only property with an expression body, so callers cannot assign it
/// and each read evaluates the body again; being internal, only code in this assembly can read
/// them.
/// </summary>
internal static class HelpDeskSql
{
    /// <summary>
    /// The members are sorted by name and fall into groups by prefix as they stand: Cat, CatEq,
    /// CatSk, CatTpl, Sp, Sql and Tbl. Keep that order when adding one so each group stays
    /// together.
    /// </summary>
    internal static string CatActivo => "";
    internal static string CatDescripcion => "";
    internal static string CatEqActivo => "";
    internal static string CatEqDescripcion => "";
    internal static string CatEqIdEquipo => "";
    internal static string CatEqNombre => "";
    internal static string CatIdCategoria => "";
    internal static string CatNombre => "";
    internal static string CatSkActivo => "";
    internal static string CatSkDescripcion => "";
    internal static string CatSkIdSkill => "";
    internal static string CatSkNombre => "";
    internal static string CatTplActivo => "";
    internal static string CatTplCodigo => "";
    internal static string CatTplNombre => "";
    internal static string SpDelCategoria => "";
    internal static string SpDelEquipo => "";
    internal static string SpDelEquipoMiembros => "";
    internal static string SpDelSkill => "";
    internal static string SpDelTipoAct => "";
    internal static string SpInsEquipoMiembros => "";
    internal static string SpInsTipoAct => "";
    internal static string SpUpdCategoria => "";
    internal static string SpUpdEquipo => "";
    internal static string SpUpdSkill => "";
    internal static string SpUpdTipoAct => "";
    internal static string SqlEquipoMiembros => "";
    internal static string TblCatCategoria => "";
    internal static string TblCatEquipo => "";
    internal static string TblCatSkill => "";
    internal static string TblCatTipoAct => "";
}
