/*
 * An immutable positional record summarising one employee, with every value fixed at construction.
 */
namespace EnlaceComercialPro.Modulos.Nomina.Modelos;

public record NominaEmpleado(
    string Codigo, string Nombre, string Estado,
    string BaseCotizacion, string FechaAlta, decimal SueldoDiario,
    decimal SueldoIntegrado, string Departamento, string Puesto,
    string TipoPeriodo, string Lider);
