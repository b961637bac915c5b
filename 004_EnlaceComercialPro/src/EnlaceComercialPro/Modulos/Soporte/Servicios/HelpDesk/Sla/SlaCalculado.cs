namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Sla;

/// <summary>
/// Resultado del cálculo de SLA: minutos de respuesta y resolución, junto con la
/// regla de la que proceden.
/// </summary>
public record SlaCalculado(int MinutosRespuesta, int MinutosResolucion, string FuenteRegla);
