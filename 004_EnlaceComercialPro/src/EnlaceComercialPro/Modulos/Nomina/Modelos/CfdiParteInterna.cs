/*
 * Holds the rows that an electronic payroll receipt is assembled from. Each class is only a bag of
 * settable properties with no logic, and other code fills and reads them. Reference properties set
 * to null! still hold null until something assigns them, so a missing value only shows up when it
 * is read.
 */
using System;

namespace EnlaceComercialPro.Modulos.Nomina.Modelos
{
    public sealed class CfdiEmisorFila
    {
        /// <summary>
        /// The null! start only silences the nullable warning, so a row built without setting these
        /// fields still carries null at runtime.
        /// </summary>
        public string Rfc { get; set; } = null!;
        public string Nombre { get; set; } = null!;
        public string RegimenFiscal { get; set; } = null!;
        public string CodigoPostal { get; set; } = null!;
        public string? Curp { get; set; }
    }

    public sealed class CfdiReceptorFila
    {
        public int IdEmpleado { get; set; }
        public string Codigo { get; set; } = null!;
        public string Nombre { get; set; } = null!;
        public string NombrePila { get; set; } = null!;
        public string ApellidoPaterno { get; set; } = null!;
        public string ApellidoMaterno { get; set; } = null!;
        public string Rfc { get; set; } = null!;
        public string Curp { get; set; } = null!;
        public string? Nss { get; set; }
        public string TipoContrato { get; set; } = null!;
        public string TipoRegimen { get; set; } = null!;
        public string ClaveEntFed { get; set; } = null!;

        public string CodigoPostal { get; set; } = null!;
        public string? Departamento { get; set; }    // ← nullable
        public string? Puesto { get; set; }          // ← nullable
        public string? Clabe { get; set; }           // ← nullable
        /// <summary>
        /// The employee dates are kept as strings, so their format is whatever the filling code
        /// supplied and nothing here parses or checks them.
        /// </summary>
        public string FechaAlta { get; set; } = null!;
        public string? FechaReingreso { get; set; }
        public decimal SueldoIntegrado { get; set; }
        public decimal SbcFicha { get; set; }
        /// <summary>
        /// This is a plain int, so an unset registration reads as 0 rather than null.
        /// </summary>
        public int IdRegistroPatronal { get; set; }
    }

    public sealed class CfdiPeriodoFila
    {
        public int IdPeriodo { get; set; }
        public string TipoNombre { get; set; } = null!;
        public string PeriodicidadPago { get; set; } = null!;
        public string Inicio { get; set; } = null!;
        public string Fin { get; set; } = null!;
        public string Pago { get; set; } = null!;
        /// <summary>
        /// The period-level values are nullable, so a period that lacks them holds null, which is
        /// kept apart from a real zero.
        /// </summary>
        public decimal? DiasPagados { get; set; }
        public decimal? SbcPeriodo { get; set; }
        public decimal? SdiPeriodo { get; set; }
        public int? IdRegistroPatronalPeriodo { get; set; }
        public int Afectado { get; set; }
    }

    public sealed class CfdiPatronalFila
    {
        public string RegistroImss { get; set; } = null!;
        public string ClaseRiesgo { get; set; } = null!;
        public string EntidadFederativa { get; set; } = null!;
    }

    public sealed class CfdiHoraExtraFila
    {
        public string Tipo { get; set; } = null!;
        /// <summary>
        /// Unlike the string dates in the other rows, this date is a DateTime.
        /// </summary>
        public DateTime Fecha { get; set; }
        public decimal Valor { get; set; }
    }

    public sealed class CfdiMovimientoFila
    {
        /// <summary>
        /// The empty-string default keeps this field from being null when it is never assigned,
        /// unlike the null! fields.
        /// </summary>
        public string TipoInterno { get; set; } = "";
        public int Numero { get; set; }
        public string Descripcion { get; set; } = null!;
        public decimal Importe { get; set; }
        public decimal Gravado { get; set; }
        public decimal Exento { get; set; }
        public string ClaveSat { get; set; } = null!;
        public string TipoClaveSat { get; set; } = null!;
    }
}
