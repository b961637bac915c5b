/*
 * Two shapes for bulk-change batches: a run's outcome, with error text and expected versus current
 * counts, and a batch row with an optional undone time.
 */
using SynoBex.Modulos.Inventarios.Modelos;

namespace EnlaceComercialPro.Modulos.Inventarios.Modelos;

public sealed class MasivoEjecutado
{
    public ResultadoMasivo? Resultado { get; set; }
    public string?          Error     { get; set; }
    public int Afectados { get; set; }
    public int IdLote    { get; set; }
    public int Esperado  { get; set; }
    public int Ahora     { get; set; }
}

public sealed class MasivoCaractLoteRow
{
    public int IdLote { get; set; }
    public System.DateTime? DeshechoEn { get; set; }
}
