/*
 * Row shape for a product considered for deletion, with its ID, key, name and optional deletion
 * time.
 */
using System;

namespace EnlaceComercialPro.Modulos.Inventarios.Modelos;

public sealed class ProductoEliminarRow
{
    public long     ProductID   { get; set; }
    public string?  ProductKey  { get; set; }
    public string?  ProductName { get; set; }
    public DateTime? DeletedOn  { get; set; }
}
