/*
 * Plain data holders with no logic; a ForecastTotales owns a list of ForecastEtapaTotal rows.
 */
namespace EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;

public class ForecastTotales
{
    public int Abiertos { get; set; }
    public decimal MontoAbierto { get; set; }
    public decimal Ponderado { get; set; }
    /// <summary>
    /// Starts as an empty list, so it is not null unless reassigned.
    /// </summary>
    public List<ForecastEtapaTotal> PorEtapa { get; set; } = new();
}

public class ForecastEtapaTotal
{
    public string Etapa { get; set; } = "";
    /// <summary>
    /// Unlike Etapa, it has no initializer, so it stays null until assigned.
    /// </summary>
    public string Nombre { get; set; }
    public int Orden { get; set; }
    public int Cantidad { get; set; }
    public decimal Monto { get; set; }
    public int Probabilidad { get; set; }
    public decimal Ponderado { get; set; }
}
