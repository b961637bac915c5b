/*
 * Names of the recipe-book tables, as the module's own SQL names them. ComensalPlanta and
 * CategoriaCostoMapeo stand in no statement of the source, so their names are not known: they
 * answer "" and the checks on them find no table.
 */
namespace EnlaceComercialPro.Modulos.Compras.Servicios.Recetario;

public static class EsTablasRow
{
    public static class T
    {
        public const string Receta = "Receta";
        public const string Menu = "MenuSemanal";
        public const string MenuReceta = "MenuSemanalDetalle";
        public const string Equivalencia = "EsRecetaEquivalencia";
        public const string EquivalenciaSugerencia = "EsRecetaEquivalenciaSugerencia";
        public const string InsumoCotizacion = "EsRecetaCotizacionInsumo";
        public const string ComensalPlanta = "";
        public const string CategoriaCostoMapeo = "";
    }
}
