/*
 * The first half of the movement capture form (MovimientosImssController.MovimientoDto), moved here
 * unchanged from MovimientosImssController.cs so that the capture (.4) and the mobile API can use it
 * while that file stays out; the other half stands in SynoBex's MovimientosImssController.cs.
 */
namespace EnlaceComercialPro.Modulos.Personal.Controllers;

public partial class MovimientosImssController
{
    /// <summary>DTO cerrado del formulario de captura de movimientos.</summary>
    public sealed partial class MovimientoDto
    {
        /// <summary>
        /// Every property is nullable so that a partially filled form still binds, and missing
        /// values are left for later code to reject or default.
        /// </summary>
        public int? Id { get; set; }
        public string? TipoMovimiento { get; set; }
        public string? Nss { get; set; }
        public string? ApellidoPaterno { get; set; }
        public string? ApellidoMaterno { get; set; }
        public string? Nombre { get; set; }
        public string? Curp { get; set; }
        public decimal? Sbc { get; set; }
        public int? TipoTrabajador { get; set; }
        public int? TipoSalario { get; set; }
        public int? Jornada { get; set; }
    }
}
