/*
 * Plain property rows for a pay slip's company, period and days sections, plus an employee record
 * and per-payment earnings used for severance and profit sharing. None of them holds logic:
 * callers fill the rows and read them back.
 */
namespace EnlaceComercialPro.Modulos.Nomina.Modelos;

/// <summary>Fila de empresa del recibo.</summary>
public sealed class ReciboEmpresaFila
{
    public string RazonSocial { get; set; }
    public string NombreCorto { get; set; }
    public string Rfc { get; set; }
    public string Homoclave { get; set; }
    public string CodigoPostal { get; set; }
}

/// <summary>Fila del período del recibo.</summary>
public sealed class ReciboPeriodoFila
{
    public int Ejercicio { get; set; }
    public int Numero { get; set; }
    public int Tipo { get; set; }
    public string TipoNombre { get; set; }
    /// <summary>
    /// Period dates are kept as strings, so no date parsing or formatting happens in this row.
    /// </summary>
    public string Inicio { get; set; }
    public string Fin { get; set; }
    public string Pago { get; set; }
}

/// <summary>Días pagados/trabajados del recibo.</summary>
public sealed class ReciboDiasFila
{
    /// <summary>
    /// Both are nullable, so a slip without day counts stays null rather than reading as zero.
    /// </summary>
    public decimal? DiasPagados { get; set; }
    public decimal? DiasTrabajados { get; set; }
}

/// <summary>
/// Expediente del empleado para calcular su liquidación/finiquito (PTU y prima de antigüedad).
/// </summary>
public sealed class PrestacionExpedienteFila
{
    public int Id { get; set; }
    /// <summary>
    /// Name and status start as empty strings and are never null on a new row, while Curp, Nss and
    /// Puesto start null.
    /// </summary>
    public string NombreCompleto { get; set; } = "";
    public string Curp { get; set; }
    public string Nss { get; set; }
    public string Puesto { get; set; }
    public string Estatus { get; set; } = "";
    public DateTime? FechaIngreso { get; set; }
    /// <summary>
    /// Null while no termination date is set.
    /// </summary>
    public DateTime? FechaBaja { get; set; }
    public decimal? SalarioDiario { get; set; }
}

/// <summary>Percepción del trabajador en nómina para el PTU.</summary>
public sealed class PrestacionPercepcionFila
{
    /// <summary>
    /// Text fields start empty; Curp is the only field this row shares with the employee record
    /// row.
    /// </summary>
    public string Curp { get; set; } = "";
    public DateTime FechaPago { get; set; }
    public string TipoNomina { get; set; } = "";
    public string Tipo { get; set; } = "";
    public string Concepto { get; set; } = "";
    public decimal Importe { get; set; }
}
