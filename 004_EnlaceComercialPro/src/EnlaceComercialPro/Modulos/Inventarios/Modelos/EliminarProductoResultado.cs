/*
 * Result of a product deletion: flags for success and not-found, the product's code, key and name,
 * and detail fields (reason, reference count, pending delivery, examples, kits) that explain the
 * outcome.
 */
using System.Collections.Generic;

namespace EnlaceComercialPro.Modulos.Inventarios.Modelos;

public sealed class EliminarProductoResultado
{
    public long Id { get; set; }
    public bool   Ok            { get; set; }
    public bool   NoEncontrado  { get; set; }
    public string? Code         { get; set; }
    public string? ProductKey   { get; set; }
    public string? ProductName  { get; set; }

    public string? Motivo       { get; set; }
    public long RefCount        { get; set; }
    public double PendienteEntrega { get; set; }

    public object? Ejemplos     { get; set; }
    public List<object>? Kits   { get; set; }
}
