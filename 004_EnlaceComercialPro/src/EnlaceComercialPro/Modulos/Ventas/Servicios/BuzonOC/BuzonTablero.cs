namespace EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC;

/// <summary>
/// Resumen del tablero operativo del buzón: contadores por estado, período y alertas
/// de salud.
/// </summary>
public class BuzonTablero
{
    /// <summary>Esperando revisión humana.</summary>
    public int PorRevisar { get; set; }

    /// <summary>Ya facturaron parte pero siguen pendientes.</summary>
    public int Parciales { get; set; }

    /// <summary>En el buzón hace N días o más.</summary>
    public int Estancadas { get; set; }

    /// <summary>Borradores aún sin timbrar.</summary>
    public int Borradores { get; set; }

    /// <summary>Monto de esos borradores.</summary>
    public decimal MontoBorradores { get; set; }

    /// <summary>Timbradas pero no enviadas al cliente por correo.</summary>
    public int SinEnviar { get; set; }

    /// <summary>Saldo pendiente de cobro.</summary>
    public decimal PorCobrar { get; set; }

    /// <summary>Cobrado del período seleccionado.</summary>
    public decimal CobradoPeriodo { get; set; }

    /// <summary>Correos recibidos en el período.</summary>
    public int RecibidasPeriodo { get; set; }

    /// <summary>Recibido → timbrado, sobre el período.</summary>
    public decimal? HorasPromedioTimbrado { get; set; }

    /// <summary>Cada cliente con su etapa en el ciclo.</summary>
    public List<BuzonTableroCliente> PorCliente { get; set; } = new();

    /// <summary>Alertas de salud, listas para el banner.</summary>
    public List<BuzonAlerta> Alertas { get; set; } = new();

    /// <summary>Umbral de días para marcar un correo como estancado.</summary>
    public int DiasEstancada { get; set; }

    /// <summary>Año del período de los KPIs.</summary>
    public int Anio { get; set; }

    /// <summary>Mes del período de los KPIs.</summary>
    public int Mes { get; set; }
}
