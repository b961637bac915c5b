/*
 * Holds one movement row of the IMSS reconciliation as plain settable fields. Text fields start
 * empty rather than null and TipoTrabajador starts at 1, so an unfilled row still has usable
 * defaults.
 */
namespace SynoBex.Modulos.Personal.Servicios;

/// <summary>Renglón de un movimiento de la conciliacion del IMSS.</summary>
public sealed class MovimientoImss
{
    public string RegistroPatronal { get; set; } = "";

    public string Nss { get; set; } = "";

    public string ApellidoPaterno { get; set; } = "";

    public string ApellidoMaterno { get; set; } = "";

    public string Nombre { get; set; } = "";

    /// <summary>Salario base de cotizacion del movimiento.</summary>
    public decimal Sbc { get; set; }

    public int TipoTrabajador { get; set; } = 1;

    public int TipoSalario { get; set; }

    public int Jornada { get; set; }

    public DateTime Fecha { get; set; }

    public string Umf { get; set; } = "";

    public string TipoMovimiento { get; set; } = "";

    public string Guia { get; set; } = "";

    public string ClaveTrabajador { get; set; } = "";

    /// <summary>
    /// Not checked on assignment; CurpReglas.Error applies the format and check-digit rules.
    /// </summary>
    public string Curp { get; set; } = "";

    public string CausaBaja { get; set; } = "";
}
