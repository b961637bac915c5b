/*
 * Holds a server-side trip projection as plain decimal figures: operator, per-diem, fixed and fuel
 * costs, days and total kilometres.
 */
namespace EnlaceComercialPro.Modulos.Tms.Servicios;

/// <summary>Resultado de la proyección económica de un viaje (cálculo en el servidor).</summary>
public sealed class ProyeccionViajeServidor
{
    public decimal Operador { get; set; }
    public decimal Viaticos { get; set; }
    public decimal CostoFijo { get; set; }
    public decimal Combustible { get; set; }
    public decimal Dias { get; set; }
    public decimal KmTotales { get; set; }
}
