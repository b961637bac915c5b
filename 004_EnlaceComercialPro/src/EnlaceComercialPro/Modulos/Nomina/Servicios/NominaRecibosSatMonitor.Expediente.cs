/*
 * Written from its caller (ExpedientesRecibosSatController): one pending receipt of an employee, as
 * RecibosNominaDatos.PorVerificarAsync lists it.
 */
namespace EnlaceComercialPro.Modulos.Nomina.Servicios;

public sealed partial class NominaRecibosSatMonitor
{
    public sealed class GrupoEmp
    {
        public string UUID { get; set; } = "";
        public DateTime? FechaPago { get; set; }
        public string? Receptor { get; set; }
    }
}
