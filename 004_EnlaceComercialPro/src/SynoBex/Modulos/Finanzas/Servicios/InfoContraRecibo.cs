/*
 * Holds one counter-receipt's data; only Total is strongly typed, while the other fields are plain
 * objects.
 */
using System.Collections.Generic;

namespace SynoBex.Modulos.Finanzas.Servicios;

public sealed record InfoContraRecibo(
    object ClienteId,
    object NombreCliente,
    object FechaCR,
    decimal Total,
    IEnumerable<object> Facturas
);
