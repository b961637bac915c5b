/*
 * One ingredient line of a recipe as read from the importer's Ingredientes sheet. A line without
 * Pasos takes its preparation time from the recipe (TiempoInf).
 */
namespace EnlaceComercialPro.Modulos.Compras.Servicios.Recetario;

public static class RecetasFlujoExcel
{
    public sealed class Editable
    {
        public int Consecutivo { get; set; }
        public string? CategoriaPlanta { get; set; }
        public string? Insumo { get; set; }
        public decimal? Cantidad { get; set; }
        public string? Medida { get; set; }
        public decimal? CostoUnidad { get; set; }
        public string? Comentarios { get; set; }
        public decimal? Stock { get; set; }
        public string? Pasos { get; set; }
        public bool TiempoInf => Pasos == null;
    }
}
