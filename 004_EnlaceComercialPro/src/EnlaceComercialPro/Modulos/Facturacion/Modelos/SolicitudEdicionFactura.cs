/*
 * Immutable record describing an edit to one draft invoice, identified by DocumentId, with header
 * fields, SAT tax codes and line items.
 */
#nullable enable
using System.Collections.Generic;  // IEnumerable<T>

namespace EnlaceComercialPro.Modulos.Facturacion.Modelos;

/// <summary>
/// DocumentId is the only non-nullable header value; Partidas is declared non-nullable too.
/// </summary>
public sealed record SolicitudEdicionFactura
(
    long DocumentId,
    System.DateTime? Fecha,        // soporta null
    string? Titulo,                // soporta null
    long? ClienteId,
    long? VendedorId,
    long? AlmacenId,
    long? CondicionPagoId,
    string? Moneda,
    decimal? TipoCambio,
    string? MetodoPago,
    string? FormaPago,
    string? UsoCfdi,
    string? RegimenReceptor,
    string? Exportacion,
    string? RegimenSat,
    IEnumerable<PartidaEdicion> Partidas
);
