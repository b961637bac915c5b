/*
 * Plain settable shapes for a recipe and its ingredient lines; each IngRow holds its recipe's
 * RecetaID, a Linea number, and an InsumoID with a Cantidad in an optional Unidad.
 */
namespace EnlaceComercialPro.Modulos.Compras.Modelos
{
    // ---- RecetaRow ----

    public sealed class RecetaRow
    {
        public int RecetaID { get; set; }
        /// <summary>
        /// Defaults to an empty string, so it is never null on a new row.
        /// </summary>
        public string Nombre { get; set; } = "";
        public string? Categoria { get; set; }
        public string? Subcategoria { get; set; }
        public int Rendimiento { get; set; }
        public string? CodigoOrigen { get; set; }
        public string? Notas { get; set; }
        public bool Activo { get; set; }
    }

    // ---- IngRow ----

    public sealed class IngRow
    {
        public int RecetaIngredienteID { get; set; }
        public int RecetaID { get; set; }
        public int Linea { get; set; }
        public int InsumoID { get; set; }
        public decimal Cantidad { get; set; }
        public string? Unidad { get; set; }
    }
}
