/*
 * Plain settable shapes for a menu and its dish lines; each DetRow holds its menu's MenuID and the
 * RecetaID of the recipe it serves.
 */
namespace EnlaceComercialPro.Modulos.Compras.Modelos
{
    // ---- MenuRow ----

    public sealed class MenuRow
    {
        public int MenuID { get; set; }
        /// <summary>
        /// Defaults to an empty string, so a new row never holds null here.
        /// </summary>
        public string Nombre { get; set; } = "";
        public int IdPlanta { get; set; }
        public string? Planta { get; set; }
        public DateTime FechaInicio { get; set; }
        public int Dias { get; set; }
        public int Comensales { get; set; }
        public decimal? PrecioVenta { get; set; }
        public string? Notas { get; set; }
        public bool Activo { get; set; }
    }

    // ---- DetRow ----

    public sealed class DetRow
    {
        public int MenuDetalleID { get; set; }
        public int MenuID { get; set; }
        public int Dia { get; set; }
        public string Tiempo { get; set; } = "";
        public int RecetaID { get; set; }
        public int Porciones { get; set; }
    }
}
