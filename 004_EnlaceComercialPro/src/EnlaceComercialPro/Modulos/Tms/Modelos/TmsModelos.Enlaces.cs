/*
 * Members of the TMS models that the service pieces read and that the model files lack, written
 * from their callers (TmsService and its pieces, TmsTarifaRuta's SQL in TmsService.Tarifas).
 */
namespace EnlaceComercialPro.Modulos.Tms.Modelos;

public sealed partial class TmsViaje
{
    /// <summary>Teléfono del operador del viaje (el del chofer).</summary>
    public string? TelefonoOperador { get => ChoferTelefono; set => ChoferTelefono = value; }

    /// <summary>Fecha para la que está programado el viaje.</summary>
    public DateTime? FechaProgramada => Fecha;

    /// <summary>Prefijo del candado con que se pega el cobro de la app del chofer.</summary>
    public const string ChoferAppGastoPrefijoTms = "TMS_COBRO_";

    /// <summary>Deja el estado en su forma de catálogo (si la tiene) y sin espacios sobrantes.</summary>
    public void Normalizar()
    {
        Estado = Servicios.TmsService.NormalizarEstado(Estado) ?? (Estado ?? "").Trim();
        Folio = Folio?.Trim();
    }
}

public sealed partial class TmsConfig
{
    public decimal SueldoBase { get; set; }
    public decimal CuotaSemanal { get; set; }
    public int DiasCicloNomina { get; set; }
    public decimal MantenimientoPorKm { get; set; }
    public DateTime? FechaInicioSemanaCuota { get; set; }
}

public sealed partial class TmsOperadorTel
{
    /// <summary>Últimos diez dígitos del teléfono.</summary>
    public string TelefonoNorm => Servicios.TmsService.UltimosDiezDigitos(Telefono ?? "");
}

public sealed partial class TmsTarifaRuta
{
    public decimal ProyCostoFijo { get; set; }
    public decimal ProyOperador { get; set; }
    public decimal ProyPeajes { get; set; }
    public decimal ProyCombustible { get; set; }
    public decimal ProyViaticos { get; set; }
    public decimal ProyOtros { get; set; }
    public decimal? TarifaExtra { get; set; }
    public string? BaseCalculo { get; set; }
    public string? Origen2026 { get; set; }
    public string? Observacion { get; set; }
}

public sealed partial class TmsTarifaMatch
{
    public int TarifaId { get; set; }
    public string? EstadoOrigen { get; set; }
    public string? EstadoDestino { get; set; }
    public decimal ProyCostoFijo { get; set; }
    public decimal ProyOperador { get; set; }
    public decimal ProyPeajes { get; set; }
    public decimal ProyCombustible { get; set; }
    public decimal ProyViaticos { get; set; }
    public decimal ProyOtros { get; set; }
    public decimal? Tarifa2026 { get; set; }
}

/// <summary>Emisor, timbrado y seguros de la configuración que guarda TmsService.ConfigGastos.</summary>
public sealed partial class TmsConfig
{
    public string? RfcEmisor { get; set; }
    public string? NombreEmisor { get; set; }
    public string? RegimenFiscal { get; set; }
    public string? LugarExpedicionCp { get; set; }
    public string? SwCodigoCuenta { get; set; }
    public string? SwUsuarioBase64 { get; set; }
    public string? SwClave { get; set; }
    public string? SwSello { get; set; }
    public string? ModoEmision { get; set; }
    public string? ModoPac { get; set; }
    public string? PermisoJuridicos { get; set; }
    public string? PermisoMateriales { get; set; }
    public string? PermisoPersonas { get; set; }
    public string? PermisoSct { get; set; }
    public string? AseguradoraJuridicos { get; set; }
    public string? PolizaJuridicos { get; set; }
    public string? AseguradoraMateriales { get; set; }
    public string? PolizaMateriales { get; set; }
    public string? AseguradoraPersonas { get; set; }
    public string? PolizaPersonas { get; set; }
    public string? AseguradoraSct { get; set; }
    public string? PolizaSct { get; set; }
}

/// <summary>Datos de la ruta del tarifario SCT que da de alta TmsService.ConfigGastos.</summary>
public sealed partial class TmsTarifaRuta
{
    public string? Vehiculo { get; set; }
    public string? TipoRemolque { get; set; }
    public decimal DistanciaKm { get; set; }
    public int SecFisico { get; set; }
}
