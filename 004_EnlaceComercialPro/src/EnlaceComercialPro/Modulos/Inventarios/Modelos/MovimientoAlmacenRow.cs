using System;

namespace EnlaceComercialPro.Modulos.Inventarios.Modelos;

/// <summary>
/// Representa un movimiento de inventario registrado en un almacén.
/// </summary>
public record MovimientoAlmacenRow(
    long Id,
    string? Folio,
    string? Titulo,
    string? Tipo,
    long TipoId,
    DateTime Fecha,
    DateTime? CreadoEn,
    string? Almacen,
    string? Estado,
    int TotalItems,
    double TotalUnidades
);
