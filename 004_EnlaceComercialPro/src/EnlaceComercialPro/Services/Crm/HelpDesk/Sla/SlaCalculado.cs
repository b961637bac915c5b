namespace EnlaceComercialPro.Services.Crm.HelpDesk.Sla;

/// <summary>
/// Resultado del cálculo de SLA. Tiempos en **minutos** (granular) +
/// rastro de qué regla disparó.
/// </summary>
/// <param name="MinutosRespuesta">Tiempo máximo (en minutos) entre creación del ticket y primera respuesta humana del agente.</param>
/// <param name="MinutosResolucion">Tiempo máximo (en minutos) entre creación del ticket y resolución completa.</param>
/// <param name="FuenteRegla">Procedencia del cálculo (ej. <c>"tier:Pro"</c>, <c>"tenant-override"</c>, <c>"global-default"</c>).</param>
public record SlaCalculado(int MinutosRespuesta, int MinutosResolucion, string FuenteRegla);
