using EnlaceComercialPro.Modulos.Crm.Modelos;
using System.Collections.Generic;
using System.Threading.Tasks;
using EnlaceComercialPro.Modulos.Crm.Modelos;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Contratos;

/// <summary>Genera el PDF del contrato. El HTML es la representación canónica firmada: se
/// congela y solo se GENERA una vez (en el congelado), nunca en cada render.</summary>
public interface IContratoPdfService
{
    /// <summary>HTML del documento EN VIVO (preview). Cuando ya está congelado devuelve el
    /// congelado + constancia de firmas. <paramref name="fechaEmision"/> fija la fecha del
    /// documento: el vigente la manda en ISO -05:00 y queda en el congelado, así
    /// re-canonicalizar el XML reproduce estos mismos bytes.</summary>
    Task<string> RenderHtmlAsync(int idContrato, bool interactivo = true, System.DateTime? fechaEmision = null);

    /// <summary>True si el servidor tiene Playwright listo para generar el PDF.</summary>
    bool PdfServidorDisponible { get; }

    /// <summary>Genera el PDF desde el HTML congelado. Null si no hay congelado o no hay
    /// Playwright (el congelado es la verdad; no se fabrica nada a medias).</summary>
    Task<byte[]?> TryGenerarPdfAsync(int idContrato);

    /// <summary>Inserta la constancia de firmas (se estampa al cerrar, NUNCA en el live).</summary>
    string AnexarConstancia(string htmlCongelado, IReadOnlyList<ContratoFirmaDto> firmas);
}
