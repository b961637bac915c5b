/*
 * The two members SincBritevexMotor calls for a new record: Nuevo gives the parameters of
 * SincBritevexDatos.InsertarAsync (the expediente_nomina row), FechaIngreso the current hire date.
 */
using EnlaceComercialPro.Modulos.Personal.Modelos;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

public static partial class ExpedienteDesdeBritevex
{
    public static DateTime? FechaIngreso(EmpleadoNominaCpq e) => Ingreso(e);

    /// <summary>Parámetros de la fila nueva (esa tabla no tiene columna para la empresa ni el origen).</summary>
    public static object Nuevo(EmpleadoNominaCpq e, string empresa, string usuario, string origen) => new
    {
        NombreCompleto = NombreCompleto(e),
        FechaIngreso = Ingreso(e),
        Fecha = DateTime.UtcNow,
        Usuario = usuario,
        Cpq = T(e.Codigo, 20),
        Depto = Depto(e.Departamento),
    };
}
