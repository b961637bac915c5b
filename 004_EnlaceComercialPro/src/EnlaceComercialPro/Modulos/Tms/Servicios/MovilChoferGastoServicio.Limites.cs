/*
 * Piece of MovilChoferGastoServicio with the static checks and limits MovilChoferController calls
 * on it, joined to where they already stand: ReglasMovilChofer and TmsService.Recortar.
 */
namespace EnlaceComercialPro.Modulos.Tms.Servicios;

public sealed partial class MovilChoferGastoServicio
{
    /// <summary>Largo máximo del concepto de un gasto.</summary>
    public const int MAX_CONCEPTO = 100;
    public const int MAX_DESCRIPCION = ReglasMovilChofer.MaxDescripcion;
    public const int DiasMax = ReglasMovilChofer.MaxDiasGastos;
    public const int MaxHistorial = ReglasMovilChofer.LiquidacionesEnHistorial;

    /// <summary>Por qué no se puede guardar el gasto (clave, importe, foto), o null.</summary>
    public static string? ClaveInvalida(string clave, decimal? monto, long? fotoBytes)
        => ReglasMovilChofer.ErrorGasto(ReglasMovilChofer.LimpiarClave(clave), monto, fotoBytes, TmsChoferGastoService.TOPE_GASTO_WHATSAPP);

    public static string Recortar(string s, int max) => TmsService.Recortar(s, max);
}

/// <summary>Claims del token de la app que lee MovilChoferController.</summary>
public static class TmsTokenClaims
{
    /// <summary>El operador del chofer, como lo emite MovilUsuarios.</summary>
    public const string OperadorId = "ChoferOperadorId";
    public const string Scheme = "Scheme";
}
