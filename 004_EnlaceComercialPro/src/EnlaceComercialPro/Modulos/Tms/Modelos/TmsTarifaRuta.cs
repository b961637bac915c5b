/*
 * Describes route rates: TmsTarifaRuta is one stored rate row between an origin and a destination,
 * with two rate columns, an increase percentage, a review flag and a note. TmsTarifaMatch is the
 * result of a lookup, reporting whether a rate was found, whether it matched exactly and how many
 * variants exist.
 */
namespace EnlaceComercialPro.Modulos.Tms.Modelos;

public sealed partial class TmsTarifaRuta
{
    public int Id { get; set; }
    public string? Canal { get; set; }
    public string? Origen { get; set; }
    public string? Destino { get; set; }
    public string? Unidad { get; set; }
    public decimal? Tarifa2025 { get; set; }
    public decimal? Tarifa2026 { get; set; }
    public decimal? PctIncremento { get; set; }
    public bool Revisar { get; set; }
    public string? Nota { get; set; }
    public string? EstadoOrigen { get; set; }
    public string? EstadoDestino { get; set; }
}

public sealed partial class TmsTarifaMatch
{
    public bool Encontrada { get; set; }
    public string? Origen { get; set; }
    public string? Destino { get; set; }
    public decimal? Tarifa { get; set; }
    public decimal? TarifaAnterior { get; set; }
    public decimal? PctIncremento { get; set; }
    public string? Canal { get; set; }
    public string? Unidad { get; set; }
    public bool Revisar { get; set; }
    public string? Nota { get; set; }
    public string? RutaTarifa { get; set; }
    public int Variantes { get; set; }
    public bool Exacta { get; set; }
}
