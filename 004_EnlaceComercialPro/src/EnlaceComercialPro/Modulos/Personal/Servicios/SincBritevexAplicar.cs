/*
 * The payroll row as SincBritevexPlan compares it, written from its caller: the snapshot row of
 * ExpedienteDesdeBritevex.Foto with the state read as "Activo" or "Baja" (ExpedienteDesdeBritevex.ActivoCpq).
 */
using EnlaceComercialPro.Modulos.Personal.Modelos;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

public static class SincBritevexAplicar
{
    public static FotoEmpleadoCpq Normalizar(EmpleadoNominaCpq e)
    {
        var f = ExpedienteDesdeBritevex.Foto(e);
        f.Estado = ExpedienteDesdeBritevex.ActivoCpq(e.Estado) ? "Activo" : "Baja";
        return f;
    }
}
