namespace EnlaceComercialPro.Models;

/// <summary>Línea de detalle de un documento de inventario.</summary>
public record DetalleDocumentoRow(long ItemId, string Codigo, string Nombre, double Cantidad, string? Comentario, DateTime? Fecha);

/// <summary>Línea del conteo activo: producto y cantidad total contada.</summary>
public record ConteoActivoRow(string Codigo, string Nombre, double Cantidad);

/// <summary>Resultado de aplicar el inventario físico.</summary>
public record ResultadoInventarioFisico(
    bool Success,
    int EntradaDocId,
    int SalidaDocId,
    int TotalEntradas,
    int TotalSalidas,
    int SinCambio);
