/*
 * What SuaLector reads from the SUA database of one employer registration (employer, insured
 * workers, movements, UMA, risk premium, INPC), and the result of crossing its movements with the
 * IDSE receipts (SuaCruce). Written from their callers; the period, day and salary questions are
 * answered by SuaVsEmision.
 */
namespace EnlaceComercialPro.Modulos.Personal.Servicios;

public sealed class SuaDatos
{
    public string RegistroPatronal { get; set; } = "";
    public string NombrePatron { get; set; } = "";
    public DateTime ArchivoModificado { get; set; }
    public List<SuaAsegurado> Asegurados { get; set; } = new();
    public List<SuaMovimiento> Movimientos { get; set; } = new();
    public decimal Uma { get; set; }
    public DateTime? UmaDesde { get; set; }
    public string PrimaRt { get; set; } = "";
    public string InpcUltimo { get; set; } = "";

    public List<SuaVsEmision.Vigencia> Vigencias(string nss) => SuaVsEmision.Vigencias(this, nss);

    public decimal SdiVigente(string nss, DateTime corte) => SuaVsEmision.SalarioVigente(this, nss, corte);

    public decimal SdiEficazDiario(string nss, DateTime dia) => SuaVsEmision.SalarioVigente(this, nss, dia);

    public (int, int, int, int) DiasConTipoEnRango(string nss, DateTime ini, DateTime fin, bool esEma) =>
        SuaVsEmision.Dias(this, nss, ini, fin, esEma);
}

public sealed class SuaAsegurado
{
    public string Nss { get; set; } = "";
    public string ApellidoPaterno { get; set; } = "";
    public string ApellidoMaterno { get; set; } = "";
    public string Nombre { get; set; } = "";
    public string Curp { get; set; } = "";
    public decimal Sbc { get; set; }
    public DateTime? FechaAlta { get; set; }
    public DateTime? FechaBaja { get; set; }
    public int TipoTrabajador { get; set; } = 1;
    public int Jornada { get; set; }
    public string Umf { get; set; } = "";
    public int TipoSalario { get; set; }
    public string ClaveTrabajador { get; set; } = "";
    public string CreditoInfonavit { get; set; } = "";
    public string TipoDescuento { get; set; } = "";
    public decimal ValorDescuento { get; set; }
    public DateTime? FechaDescuento { get; set; }
    public string Pension { get; set; } = "";

    /// <summary>Sin fecha de baja, o con una baja anterior a su última alta.</summary>
    public bool Activo => FechaBaja is null || (FechaAlta is { } a && a > FechaBaja);
}

public sealed class SuaMovimiento
{
    public string Nss { get; set; } = "";
    /// <summary>TIP_MOVS del SUA.</summary>
    public string TipoSua { get; set; } = "";
    public DateTime Fecha { get; set; }
    public decimal Salario { get; set; }
    public int Dias { get; set; }

    /// <summary>El tipo de aviso IDSE que corresponde (8 alta/reingreso, 7 modificación, 2 baja).</summary>
    public string TipoIdse => TipoSua.Trim() switch
    {
        "21" or "24" or "08" or "8" => "8",
        "22" or "02" or "2" => "2",
        "23" or "07" or "7" => "7",
        var t => t,
    };
}

/// <summary>Movimiento ya transmitido a IDSE (Personal_Movimientos_Registros).</summary>
public sealed class MovimientoEnviado
{
    public string Nss { get; set; } = "";
    public string Tipo { get; set; } = "";
    public DateTime Fecha { get; set; }
    public long? Lote { get; set; }
    public string? Nombre { get; set; }
    public DateTime? Enviado { get; set; }
}

public sealed class CruceSuaResultado
{
    public int ActivosSua { get; set; }
    public DateTime? Desde { get; set; }
    public int Comparados { get; set; }
    public int Coinciden { get; set; }
    public List<CruceSuaFila> SinPresentar { get; } = new();
    public List<CruceSuaFila> AutomaticasSalarioMinimo { get; } = new();
    public List<CruceSuaFila> PendientesConfirmar { get; } = new();
    public List<CruceSuaFila> EnviadosFaltaSua { get; } = new();
    public List<CruceSuaFila> SoloImss { get; } = new();
    public List<CruceSuaFila> Rechazados { get; } = new();
    public List<string> Avisos { get; } = new();

    /// <summary>Nada sin presentar, nada solo en el IMSS o sin SUA, y todo rechazo resuelto.</summary>
    public bool Limpio => SinPresentar.Count == 0 && SoloImss.Count == 0 && EnviadosFaltaSua.Count == 0
                          && Rechazados.All(r => r.Resuelto);
}

public sealed class CruceSuaFila
{
    public string Nss { get; set; } = "";
    public string Nombre { get; set; } = "";
    public string Tipo { get; set; } = "";
    public DateTime? Fecha { get; set; }
    public long? Lote { get; set; }
    public string? Detalle { get; set; }
    public bool Resuelto { get; set; }
    public DateTime? VencePlazo { get; set; }
}

/// <summary>Separador de renglones de los archivos de importación del SUA.</summary>
public static class Siger6Detalle
{
    public const string CrLf = "\r\n";
}
