/*
 * The data steps of the movement capture (MovimientosImssController.Guardar.cs), written from that caller
 * and joined to what the module already has: the duplicate check, insert and update of
 * MovimientosImssDatos (the capture's date goes in as FechaMovimiento and a saved or edited movement
 * is 'Pendiente'; that table has no columns for the notes, RFC, postal code, occupation or guía, so
 * those are not kept), the movements of the sent constancias (MovimientosImssService), the
 * five-business-day deadline (DispmagFormato.VencePlazo), the module's audit (Bitacora) and the acuse
 * path of a file row.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Personal.Datos;
using EnlaceComercialPro.Modulos.Personal.Servicios;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Personal.Controllers;

public partial class MovimientosImssController
{
    private static class SubirDispmag
    {
        public static Task<int?> BuscarMovimientoDuplicadoAsync(SqlConnection db, string nss, string tipo, DateTime fecha, int? id) =>
            MovimientosImssDatos.DuplicadoAsync(db, nss, tipo, fecha, id);
    }

    private static Task<List<MovimientoConstancia>> listarMovsImssAsync(SqlConnection db) =>
        MovimientosImssService.MovimientosDeConstanciasAsync(db);

    private static DateTime Ymd(DateTime fecha) => DispmagFormato.VencePlazo(fecha);

    private static Task<int> GuardarMovAsync(SqlConnection db, object p) => MovimientosImssDatos.ActualizarAsync(db, Fila(p));

    private static Task<int> AlMovAsync(SqlConnection db, object p) => MovimientosImssDatos.InsertarAsync(db, Fila(p));

    private static DynamicParameters Fila(object p)
    {
        var fila = new DynamicParameters(p);
        fila.Add("FechaMovimiento", p.GetType().GetProperty("Fecha")?.GetValue(p));
        fila.Add("Estatus", "Pendiente");
        return fila;
    }

    private static Task LogAccionAsync(SqlConnection db, string usuario, string accion, string detalle, string? ip) =>
        Bitacora.RegistrarAsync(db, usuario, accion, detalle, ip, null);

    private static Task ActDispmag(SqlConnection db, int dispmagId, string ruta) =>
        MovimientosImssDatos.GuardarRutaAcuseAsync(db, dispmagId, ruta);
}
