/*
 * Contract for the admin receipt-template editor: it offers a default Scriban HTML template and
 * turns a caller's template text into preview HTML filled with sample data.
 */
using Scriban;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Renderiza una plantilla HTML Scriban con datos de ejemplo para la
/// vista previa del editor admin. Las variables que la plantilla puede
/// usar son todas planas o arrays planos (sin objetos anidados):
///
///   folio, fecha_emision, fecha_vencimiento
///   proveedor_nombre, proveedor_rfc, proveedor_dir
///   buyer_nombre, buyer_rfc, buyer_dir
///   subtotal, iva, total
///   bancos[] : Etiqueta, Valor, Suc, Concepto, Banxico, Concepto_Ref
///   items[]  : Cantidad, Concepto, Fecha, Precio, Importe
///   items_extra[] : {Grupo, Cantidad, Concepto, Precio, Importe,
///                    SumaGrupo, ObligatorioNomina}
///                   — receptos externos y costos a cargo del cliente
///                   ajenos al viaje. SumaGrupo y ObligatorioNomina se
///                   repiten en cada hijo para mantener la plantilla sin
///                   anidación.
/// </summary>
public interface IContraReciboTemplateService
{
    /// <summary>
    /// Exposed as a synchronous property, so the editor can read the default template without
    /// awaiting any data access.
    /// </summary>
    string PlantillaDefault { get; }
    /// <summary>
    /// String in, string out: the editor sends the template source itself, not a stored template
    /// Id, and gets rendered HTML back.
    /// </summary>
    Task<string> RenderPreviewHtmlAsync(string htmlScriban);
}
