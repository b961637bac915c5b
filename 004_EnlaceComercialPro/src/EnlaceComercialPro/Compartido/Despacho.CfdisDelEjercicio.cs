/*
 * Pieces of Despacho written from their callers (ContabilidadReportesController.Polizas), found in no
 * Despacho file: the year's CFDI readers of AuditoriaContableDatos that the action names by position
 * (count of the universe, the capped list, the CFDIs carried to accounting, and the mark as
 * cancelled in the ADD database).
 */
internal static partial class Despacho
{
    internal static System.Threading.Tasks.Task<int> CfdisEjercicioTotalAsync(string cs, string addDb, string rfc, int anio, int selector)
        => EnlaceComercialPro.Modulos.Contabilidad.Datos.AuditoriaContableDatos.CfdisDelEjercicioTotalAsync(cs, addDb, rfc, anio);

    internal static System.Threading.Tasks.Task<System.Collections.Generic.List<object>> CfdisDelEjercicioAsync(string cs, string addDb, string rfc, int anio, int tope, int selector)
        => EnlaceComercialPro.Modulos.Contabilidad.Datos.AuditoriaContableDatos.CfdisDelEjercicioAsync(cs, addDb, rfc, anio, tope);

    internal static System.Threading.Tasks.Task<System.Collections.Generic.List<object>> CfdisContabilizadosAsync(string cs, string contabDb, string addDb, int anio, int selector)
        => EnlaceComercialPro.Modulos.Contabilidad.Datos.AuditoriaContableDatos.CfdisContabilizadosAsync(cs, contabDb, addDb, anio);

    internal static System.Threading.Tasks.Task<int> MarcarCanceladoEnAddAsync(string cs, string addDb, string uuid, int selector)
        => EnlaceComercialPro.Modulos.Contabilidad.Datos.AuditoriaContableDatos.MarcarCanceladoEnAddAsync(cs, addDb, uuid);
}
