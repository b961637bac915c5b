using EnlaceComercialPro.Modulos.Tms.Modelos;

namespace EnlaceComercialPro.Modulos.Tms.Servicios;

/// <summary>
/// Soporte de la app móvil del chofer (/ChoferMovil): viaje activo, estado, progreso,
/// rastreo GPS, gastos desde la app y carta porte PDF. Aplana las consultas del TMS por
/// el <see cref="TmsOperador"/> logueado.
/// </summary>
public interface ITmsChoferMovilService
{
    /// <summary>Viaje del operador por id, acotado a él (seguridad: un chofer no ve viajes ajenos).</summary>
    Task<MovilChViaje?> ViajeDelOperadorAsync(int operadorId, int viajeId);

    /// <summary>Datos de arranque de la app: chofer + viaje activo + contadores del operador.
    /// El viaje activo incluye TODOS sus tickets (<see cref="MovilChViaje.Tickets"/>).</summary>
    Task<TmsChoferInicio> InicioAsync(int operadorId);

    /// <summary>Registra un evento con ubicación GPS opcional (<paramref name="lat"/>/<paramref name="lng"/>,
    /// precisión en metros, fecha medida por el celular). Devuelve el id del evento.</summary>
    Task<int> RegistrarEventoAsync(MovilChViaje viaje, int operadorId, string tipo,
        decimal? lat, decimal? lng, decimal? precision, DateTime? fechaCelular);

    /// <summary>Gasto del operador capturado con la clave de idempotencia <paramref name="clave"/>.</summary>
    Task<int> GastoPorClaveAsync(int operadorId, string clave);

    /// <summary>¿La unidad existe y no se retiró?</summary>
    Task<bool> UnidadActivaAsync(int unidadId);

    /// <summary>Corrige los campos del chofer sobre un gasto que capturó la app.</summary>
    Task<decimal> AjustarGastoDeAppAsync(int gastoId, decimal? monto, string concepto,
        string descripcion, string clave);

    /// <summary>Historial reciente de gastos del operador de los últimos <paramref name="dias"/> días.</summary>
    Task<List<MovilChGasto>> GastosRecientesAsync(int operadorId, int dias);

    /// <summary>Genera el PDF de la carta porte de un documento. Devuelve el PDF en base64.</summary>
    Task<string> PdfCartaPorteAsync(long documentId);
}
