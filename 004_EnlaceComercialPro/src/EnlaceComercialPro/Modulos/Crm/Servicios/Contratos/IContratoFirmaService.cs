using EnlaceComercialPro.Modulos.Crm.Modelos;
using System.Collections.Generic;
using System.Threading.Tasks;
using EnlaceComercialPro.Modulos.Crm.Modelos;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Contratos;

/// <summary>Servicio de firma electrónica (e.firma/FIEL) de los contratos: firma cripto de
/// la representación impresa y verificación en vivo (SAT OCSP). Específico de Contratos
/// (vínculo contractual), excluido del alcance de Cotizaciones.</summary>
public interface IContratoFirmaService
{
    /// <summary>Firma el contrato: descifra la llave, valida el par cert↔llave, congela el
    /// documento (idempotente), firma y persiste. Todo o nada.</summary>
    /// <param name="parte">"cliente" o "empresa".</param>
    Task<FirmaResultado> FirmarAsync(int idContrato, string parte, byte[] cer, byte[] key, string password, string usuario);

    /// <summary>Firmas del contrato (trazabilidad: quién, cuándo y qué certificado/RFC).</summary>
    Task<IEnumerable<ContratoFirmaDto>> ListarFirmasAsync(int idContrato);

    /// <summary>Verifica criptográficamente y consulta el OCSP del SAT en vivo. Documento
    /// re-canonicalizado del congelado + hash del PDF guardado (detector de adulteración).</summary>
    Task<VerificacionResultado> VerificarAsync(int idFirma);

    /// <summary>¿El expediente ya tiene firmas? La edición se bloquea si sí (igual que con
    /// una cotización enviada), porque cambiarlo invalidaría las firmas ya hechas.</summary>
    Task<bool> TieneFirmasAsync(int idContrato);

    /// <summary>El contrato al que pertenece una firma (para el dueño); null si no existe.</summary>
    Task<int?> ContratoDeFirmaAsync(int idFirma);

    /// <summary>Documento congelado de una e.firma: bytes canónicos firmados EXACTOS
    /// del 1º firmado. 1º = puntero al congelado del contrato (mismos bytes, sin duplicar);
    /// 2º+ = compuesto canónico propio. Para exportar lo firmado con el 1º+2º en .xml. Null
    /// si el contrato no tiene aún congelado.</summary>
    Task<DocumentoCongelado?> ObtenerDocumentoCongeladoAsync(int idContrato);
}
