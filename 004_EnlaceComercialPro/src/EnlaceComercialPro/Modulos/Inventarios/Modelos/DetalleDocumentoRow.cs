using System;

namespace EnlaceComercialPro.Modulos.Inventarios.Modelos;

/// <summary>
/// Renglón de detalle asociado a un documento de inventario.
/// </summary>
public record DetalleDocumentoRow(
    long ItemId,
    string? Codigo,
    string? Nombre,
    double Cantidad,
    string? Comentario,
    DateTime? Fecha
);
