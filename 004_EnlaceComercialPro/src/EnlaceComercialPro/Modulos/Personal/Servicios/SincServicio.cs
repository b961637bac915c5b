/*
 * The cross-source reconciliation as SincroniaPersonalController calls it, written from that caller:
 * each member joins the code that does the step (SincroniaDatos for the tables, SynoBex's
 * SincroniaPersonal for the cross-check and the CONTALINK import).
 */
using System.Text.Json;
using EnlaceComercialPro.Modulos.Personal.Datos;
using Microsoft.Data.SqlClient;
using SynoBex.Modulos.Personal.Servicios;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

public static class SincServicio
{
    public static Task<bool> UsaTablasAsync(SqlConnection db) => SincroniaDatos.TablasAsync(db);

    public static Task<(List<SincFila> Filas, object Leyenda)> CruceAsync(SqlConnection db) => SincroniaPersonal.CalcularAsync(db);

    public static Task<(int Empleados, int Recibos, DateTime? UltimaNomina)> ImportarContalinkAsync(
        SqlConnection db, JsonElement raiz, string usuario, string origen)
        => SincroniaPersonal.ImportarContalinkAsync(db, raiz, usuario, origen);
}
