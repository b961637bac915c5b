/*
 * Compile-only stand-in for the recipe-menu statements of RecetarioMenusDatos (RecetarioMenusSql). Its contents are not in the source: every member
 * answers "", so the statements built from it do not run here.
 */
namespace EnlaceComercialPro.Modulos.Compras;

/// <summary>
/// Holds only expression-bodied members and no fields, so nothing is cached or shared between
/// calls, and concurrent readers need no locking.
/// </summary>
internal static class RecetarioMenusSql
{
    /// <summary>
    /// Members are kept in ordinal alphabetical order by name, so a new statement goes in at its
    /// sorted place rather than next to related ones.
    /// </summary>
    internal static string ActualizarMenu => "";
    internal static string BorrarDetalleMenu => "";
    internal static string BorrarRequisicion => "";
    internal static string CambiarActivoMenu => "";
    internal static string CancelarRequisicionesBorrador => "";
    internal static string CandadoRequisicionMenu => "";
    /// <summary>
    /// The only member that is a method rather than a property, so each use must pass an int id;
    /// every other member is read without arguments.
    /// </summary>
    internal static string CandadoRequisicionMenuLinea(int id) => "";
    internal static string DetalleDeMenu => "";
    internal static string DetalleDeMenus => "";
    internal static string DuplicarMenuPlatillos => "";
    internal static string EstadoRequisicionFirme => "";
    internal static string IngredientesDeRecetas => "";
    internal static string InsertarLineasRequisicion => "";
    internal static string InsertarMenu => "";
    internal static string InsertarMenuCabecera => "";
    internal static string InsertarMenuPlatillos => "";
    internal static string InsertarRequisicion => "";
    internal static string MenuActivo => "";
    internal static string MenuConPlanta => "";
    internal static string MenuParaRequisicion => "";
    internal static string MenusActivos => "";
    internal static string PlatillosDeMenu => "";
    internal static string RendimientosRecetario => "";
    internal static string RequisicionesDeMenus => "";
    internal static string TieneRequisicionFirme => "";
    internal static string UltimaRequisicion => "";
    internal static string UltimaRequisicionBloqueada => "";
}
