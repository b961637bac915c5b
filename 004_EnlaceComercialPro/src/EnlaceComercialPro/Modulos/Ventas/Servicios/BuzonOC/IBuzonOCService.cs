using EnlaceComercialPro.Modulos.Ventas.Modelos;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC
{
    /// <summary>
    /// Buzón de órdenes de compra por correo. La recepción (las dos usadas desde el endpoint
    /// y el demonio de correo) GUARDA el PDF en dbo.BuzonEntrante y lo deja
    /// PENDIENTE en el buzón.
    /// </summary>
    public partial interface IBuzonOCService
    {
        /// <summary>Filtros con username/email ya unidos en SQL (mismo patrón de CatalogosService).
        /// Los controles del toolbar, parámetros del querySearch.</summary>
        Task<BuzonBusquedaResultado> BuscarAsync(BuzonBusquedaFiltro f);

        /// <summary>Recibe un PDF subido por un usuario (endpoint /api/buzon/upload). Guarda el PDF en
        /// directo y deja la entrada PENDIENTE (el capturista la da de alta en Microsip después).</summary>
        Task<BuzonResultadoSubida> RecibirAsync(byte[] pdf, string nombreArchivo, string usuario);

        /// <summary>Recibe un adjunto del buzón de correo (demonio EnlaceSuite.MailNotifications),
        /// con remitente y asunto del correo. Mismo guardado, IA y Pendiente.</summary>
        Task<BuzonResultadoSubida> RecibirDeCorreoAsync(byte[] pdf, string nombreArchivo, string remitente, string asunto);

        /// <summary>Lista entradas del buzón, opcionalmente filtradas por estado.</summary>
        Task<IEnumerable<BuzonEntradaResumen>> ListarAsync(string? estado);

        /// <summary>Detalle de una entrada con sus líneas de la extracción IA (null si no existe).</summary>
        Task<BuzonEntradaDetalle?> DetalleAsync(int idEntrante);

        /// <summary>Devuelve el PDF guardado y su nombre (null si no existe la entrada).</summary>
        Task<(byte[]? Pdf, string? Nombre)> ObtenerPdfAsync(int idEntrante);

        /// <summary>Marca la entrada como Rechazada y guarda el motivo; false si no existe.</summary>
        Task<bool> RechazarAsync(int idEntrante, string motivo, string usuario);

        /// <summary>Enlaza la entrada con un cliente existente (CLIENTES por RFC). False si no existe la
        /// entrada o el cliente no está dado de alta en Microsip (el canal no da de alta).</summary>
        Task<(bool Ok, int? ClienteId, string? Mensaje)> VincularClienteAsync(int idEntrante, string usuario);

        /// <summary>Borra una entrada del buzón (PDF y líneas extraídas). Un usuario común solo puede
        /// borrar SUS borradores sin documento; el administrador (esAdmin) borra cualquier entrada,
        /// con documento incluido. False si no existe.</summary>
        Task<(bool Ok, string? Mensaje)> EliminarAsync(int idEntrante, string usuario, bool esAdmin);

        /// <summary>El PDF de la OC original con su factura vinculada anexada (bajada de la
        /// factura desde el buzón, "Orden de compra Factura"). Null si la entrada no es de la
        /// factura o no existe.</summary>
        Task<(byte[]? Pdf, string? Nombre)> OcLigadaAFacturaAsync(int idEntrante, long documentId);

        /// <summary>Datos del tercero que envía a buzones (correo = CLIENTES.NOMBRE2 = email del
        /// buzón): ficha COI y facturas que mandó, agrupadas por SKU de cliente (página Enviado).
        /// El filtro por SKU llega el valor elegido (bridge, si hay) o null.</summary>
        Task<EnviadoPorInfo?> EnviadoPorAsync(int beid, string? sku = null);

        /// <summary>Registra en el respaldo el envío de la factura por correo para que el
        /// seguimiento viaje con el CBR (los metadatos se copian de Microsip al importar).</summary>
        Task RegistrarEnvioFacturaAsync(int idEntrante, string folio, string destinatario, bool conOc, string usuario);

        /// <summary>Genera el documento en Microsip por la vía Gateway: toma la OC del log VIVO (Canal),
        /// resuelve el precio de cada producto, manda DesglosarImporte → EmitirYFacturarCFDi y regresa
        /// ÉXITO CON EL F### Y EL ID REALES. Las tres fases (descarga sin tx, factura sin tx, confirmación
        /// con BuzonDocumento en la BD y Aprobada con lo que sube este proceso) corren fuera de cualquier
        /// transacción, igual que el Go. El detalle de Microsip sale de la respuesta del SP. El PDF sigue
        /// siendo el de Microsip (BajarPDF) y no se duplica — no se consulta aquí.</summary>
        /// <param name="productoPorLinea">Mapeo número-de-línea-de-la-OC → PRODUCTO_ID de Microsip
        /// elegido en la pantalla. Si alguna línea no está, la factura NO se emite.</param>
        /// <param name="cantidadPorLinea">OPCIONAL (paridad con el Go): cantidad editada en pantalla por
        /// número de renglón de la OC, SOLO para que la réplica muestre el mismo total que la factura en
        /// los casos raros (un total del extractor inconsistente con subtotal+IVA). Import SIEMPRE del XML.
        /// Null (el default) conserva el comportamiento anterior.</param>
        Task<BuzonResultadoFactura> GenerarFacturaAsync(int idEntrante, IReadOnlyDictionary<int, int> productoPorLinea, IReadOnlyDictionary<int, string> descripcionPorLinea, string usuario, BuzonCfdi? cfdi = null,
            IReadOnlyDictionary<int, decimal>? cantidadPorLinea = null,
            int? taxTypeId = null, bool confirmarPrecios = false);

        /// <summary>Cierre manual del expediente: marca REVISADA SIN ANEXO con un
        /// CBR REV (el operador ya resolvió o decidió que no hay anexo) y registra PPC_REV +
        /// MOV_REV "Revisión manual". Solo operador: el endpoint exige OperadorIa. Null = expediente
        /// inexistente; Error si no está en un estado de cierre.</summary>
        Task<CerrarExpedienteResultado?> CerrarRevisadaAsync(int idEntrante, string? motivo, string usuario);

        /// <summary>Resíncroniza UN expediente (botón «Resíncronizar con NextIA» de Validar Pagina
        /// Doc): vigencia del Cliente + PMO + docto de cada CBR con su actividad, en una pasada,
        /// fuera de transacción (§8.13). Acotado al trabajo del watcher (sin CBR → null).</summary>
        Task<EnlaceComercialPro.Services.NextIA.ResultadoReconciliacion?> ReconciliarExpedienteAsync(
            int idEntrante, string usuario);
    }
}
