/*
 * Holds one suggested group of possibly duplicate tickets from a single prospect within one year
 * and month, along with the score, level, day range, shared categories and common words used when
 * reviewing it.
 */
namespace EnlaceComercialPro.Modulos.Soporte.Modelos
{
    /// <summary>
    /// Grupo sugerido de tickets de un mismo prospecto en un mes que podrían
    /// ser duplicados, para revisar y fusionar o ignorar.
    /// </summary>
    public class MergeSugerenciaGrupo
    {
        public int IdProspecto { get; set; }
        public string ProspectoNombre { get; set; } = "";
        public string ProspectoEmpresa { get; set; } = "";
        public int Año { get; set; }
        public int Mes { get; set; }
        public string MesNombre { get; set; } = "";
        public int Score { get; set; }
        public string Nivel { get; set; } = "";
        public int DiasRango { get; set; }
        /// <summary>
        /// The three lists start empty, so a newly created group never has null collections.
        /// </summary>
        public List<MergeSugerenciaTicket> Tickets { get; set; } = new();
        public List<string> Categorias { get; set; } = new();
        public List<string> PalabrasComunes { get; set; } = new();
    }
}
