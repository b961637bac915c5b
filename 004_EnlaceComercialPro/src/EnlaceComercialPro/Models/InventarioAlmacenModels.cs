namespace EnlaceComercialPro.Models;

/// <summary>
/// Una fila del INVENTARIO GLOBAL (existencia por producto sobre un almacén).
/// No confundir con MovimientoAlmacenRow (documentos del almacén).
/// </summary>
public record InventarioGlobalRow(
    string Codigo,
    string Nombre,
    long? DepotID,
    double Existencia,
    double Disponible,
    double PorEntregar,
    double PorRecibir,
    double EnTransito,
    double PrecioBase,
    int SalePriceTypeID,
    string? EscalasJson);

/// <summary>Representa un almacén disponible.</summary>
public record AlmacenInfo(long Id, string Nombre, long DepotID);

/// <summary>
/// Un movimiento de documento (entrada, salida, traspaso, etc.) en el almacén.
/// </summary>
public record MovimientoAlmacenRow(
    long Id,
    string Folio,
    string Titulo,
    string Tipo,
    long TipoId,
    DateTime Fecha,
    DateTime? CreadoEn,
    string Almacen,
    string Estado,
    int TotalItems,
    double TotalUnidades);

/// <summary>
/// One row of the inventory count history. It has the shape of MovimientoAlmacenRow without the
/// type and warehouse columns, plus an optional comment. CreadoEn and Comentario may be null.
/// </summary>
public record HistorialInventarioRow(
    long Id,
    string Folio,
    string Titulo,
    DateTime Fecha,
    DateTime? CreadoEn,
    string Estado,
    int TotalItems,
    double TotalUnidades,
    string? Comentario);
