namespace EnlaceComercialPro.Modulos.Ventas.Modelos;

/// <summary>
/// Partida agrupada por producto: cantidad total, si es válida y su comentario.
/// </summary>
public sealed record PartidaAgrupada(int ProductoId, decimal Cantidad, bool Valida, string Comentario);
