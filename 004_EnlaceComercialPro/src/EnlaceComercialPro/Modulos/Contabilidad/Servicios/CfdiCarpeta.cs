namespace EnlaceComercialPro.Modulos.Contabilidad.Servicios;

/// <summary>
/// Datos de un .xml CFDI leídos sin pasar por el motor SAT: lo que
/// muestra la grilla de la pestaña Carpeta. La capa llamante la convierte en su registro.
/// </summary>
public sealed record CfdiCarpeta(
    string Uuid,
    string TipoComprobante,
    string RfcEmisor,
    string RfcReceptor,
    string RazonSocial,
    string FechaEmision,
    string FechaTimbrado,
    decimal Total,
    decimal SubTotal,
    decimal Descuento,
    string Version,
    string Serie,
    string Folio,
    string Moneda);
