namespace EnlaceComercialPro.Models;

/// <summary>Línea del conteo físico con código y cantidad.</summary>
public record ConteoItemDto(string Codigo, double Cantidad);
