using System;

namespace EnlaceComercialPro.Modulos.Inventarios.Modelos;

/// <summary>
/// Fila que resume inventarios físicos realizados, agrupados por documento.
/// </summary>
public record HistorialInventarioRow(
    long Id,
    string? Folio,
    string? Titulo,
    DateTime Fecha,
    DateTime? CreadoEn,
    string? Estado,
    int TotalItems,
    double TotalUnidades,
    string? Comentario
);
