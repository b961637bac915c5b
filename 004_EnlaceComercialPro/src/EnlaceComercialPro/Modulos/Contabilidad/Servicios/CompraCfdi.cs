/*
 * Models for a purchase invoice: header fields and lines whose Base and TasaIva yield the computed
 * totals. RechazoCompraCfdi carries a status code, a message and an EsDescuadre flag that defaults
 * to false.
 */
namespace EnlaceComercialPro.Modulos.Contabilidad.Servicios;
public sealed record RechazoCompraCfdi(int Status, string Mensaje, bool EsDescuadre = false);
public sealed class LineaCompra
{
public string Clave = "";
public string Descripcion = "";
public decimal Cantidad;
public decimal Precio;
public decimal Base;
public decimal TasaIva;
}
public sealed record PartidaCfdiSat(string? ClaveProdServ, string? Descripcion, decimal? Cantidad, decimal? ValorUnitario, decimal? Importe, decimal? IVAPerc);
public sealed class CompraCfdi
{
public string RfcEmisor = "";
public string NombreEmisor = "";
public string Serie = "";
public string Folio = "";
public DateTime? Fecha;
public decimal Total;
public decimal SubTotal;
public decimal Descuento;
public bool TieneImpuestoNoSoportado;
public List<LineaCompra> Lineas = new List<LineaCompra>();
/// <summary>
/// Both totals are recomputed from Lineas on every read and nothing is cached, so changes to the
/// lines show up immediately.
/// </summary>
public decimal BaseTotal => Lineas.Sum((LineaCompra l) => l.Base);
/// <summary>
/// VAT is derived and adjusted for each line separately before the sum, so the total can differ
/// slightly from a calculation made once on BaseTotal.
/// </summary>
public decimal IvaTotal => Lineas.Sum((LineaCompra l) => Despacho.RedondearDecimal(Despacho.OperarDecimales(Despacho.OperarDecimales(l.Base, l.TasaIva, 0), new decimal((int)nsh.dltr(2949)), 3), 2, 0));
}
