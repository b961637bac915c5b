/*
 * Rows the counter-purchase routines read (ComprasReqDatos), with the members their callers use.
 */
namespace SynoBex.Modulos.Compras.Modelos;

/// <summary>
/// Property bags that Dapper fills by column name: a requisition line, the origin of a line, and a
/// document's source module.
/// </summary>
internal sealed class ReqLineaFila
{
    public int Linea { get; set; }
    public int Orden { get; set; }
    public string? Estado { get; set; }
    public long ArticuloId { get; set; }
    public string? CodigoAlterno { get; set; }
    public string? Nombre { get; set; }
    public string? Unidad { get; set; }
    public decimal Compras { get; set; }
    public string? Observaciones { get; set; }
    public string? Pedido { get; set; }
    public string? CveDoc { get; set; }
}

internal sealed class ReqOrigenFila
{
    /// <summary>
    /// This is the grouping key in ReqContabOrigenAsync. When several rows share a Linea, only the
    /// first row's Modulo and Doc are kept.
    /// </summary>
    public int Linea { get; set; }
    public string? Modulo { get; set; }
    public string? Doc { get; set; }
}

internal sealed class ModSrcFila
{
    public int ModuleID { get; set; }
    /// <summary>
    /// Source document id, held as long like docId.
    /// </summary>
    public long Src { get; set; }
}
