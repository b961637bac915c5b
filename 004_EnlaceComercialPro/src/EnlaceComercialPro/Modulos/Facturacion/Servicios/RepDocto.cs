namespace EnlaceComercialPro.Modulos.Facturacion.Servicios;

/// <summary>
/// Documento relacionado de un pago (DoctoRelacionado), con los datos legibles del comprobante
/// importado, para reconstruir el XML.
/// </summary>
public sealed record RepDocto(string IdDocumento, string Serie, string Folio,
    string MonedaDR, decimal EquivalenciaDR, int NumParcialidad,
    decimal ImpSaldoAnt, decimal ImpPagado, decimal ImpSaldoInsoluto, string ObjetoImpDR);
