/*
 * The reads and rules the HR dashboard (ExpedientesTableroService) calls under these names, written
 * from that caller: each joins the data class or rule that already does the step
 * (ExpedientesTableroDatos, DocumentosDatos, ExpedienteReglas, AppEmpleadoDatos). ConfiguradoAsync
 * checks for the Expedientes table that the dashboard rows are read from.
 */
using System.Data;
using EnlaceComercialPro.Modulos.Personal.Datos;
using EnlaceComercialPro.Modulos.Personal.Modelos;
using EnlaceComercialPro.Modulos.Plataforma.Datos;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

public static class ExpedientesConsultas
{
    public static Task<bool> ConfiguradoAsync(IDbConnection db) => LoginCommands.TablaExisteAsync(db, "dbo.Expedientes");

    public static Task<List<ExpedienteFila>> TableroEmpleadosAsync(IDbConnection db, EsquemaExpedientes s) => ExpedientesTableroDatos.FilasAsync(db, s);

    public static Task<ExpedienteFila?> FichaEmpleadoAsync(IDbConnection db, EsquemaExpedientes s, int id) => ExpedientesTableroDatos.FilaAsync(db, s, id);

    public static Task<IEnumerable<object>> DocumentosEmpleadoAsync(IDbConnection db, int id) => DocumentosDatos.DeExpedienteAsync(db, id);

    public static Task<List<DocumentoHistoria>> HistoriaEmpleadoAsync(IDbConnection db, int id) => ExpedientesTableroDatos.DocumentosAsync(db, id);

    public static Task<List<PeriodoCentroExp>> PeriodosCentroEmpleadoAsync(IDbConnection db, int id) => ExpedientesTableroDatos.PeriodosAsync(db, id);

    public static Task<List<EventoSincExpediente>> SincEventosEmpleadoAsync(IDbConnection db, int id) => ExpedientesTableroDatos.EventosSincAsync(db, id);

    public static List<PendienteExpediente> Pendientes(ExpedienteFila f, EsquemaExpedientes s) => ExpedienteReglas.PorAtender(f, s);

    public static List<string> Resumen(ExpedienteFila f, EsquemaExpedientes s, bool? conApp, DateTime hoy) => ExpedienteReglas.Indicadores(f, s, conApp, hoy);

    public static List<HechoHistoria> Historia(ExpedienteFila f, IEnumerable<PeriodoCentroExp> centros,
        IEnumerable<EventoSincExpediente> sinc, IEnumerable<DocumentoHistoria> docs) => ExpedienteReglas.Historia(f, centros, sinc, docs);

    public static Task<HashSet<int>> IdsConAccesoMapeadoAsync(IDbConnection central, string empresa) => AppEmpleadoDatos.ExpedientesConAppAsync(central, empresa);

    /// <summary>
    /// The employee's companion-app account: user id (0 without one), active and enabled flags, how
    /// many phones are registered and when the newest was registered.
    /// </summary>
    public static async Task<(int usuario, bool activo, bool permitido, int dispositivos, DateTime? ultimoUso)> EstadoAplicativoAsync(
        IDbConnection central, string empresa, int id)
    {
        var cuenta = await AppEmpleadoDatos.CuentaAsync(central, empresa, id);
        if (cuenta is null) return (0, false, false, 0, null);
        var celulares = await AppEmpleadoDatos.CelularesAsync(central, cuenta.IdUsuario);
        return (cuenta.IdUsuario, cuenta.Activo, cuenta.Habilitado, celulares.Count,
            celulares.Count == 0 ? null : celulares.Max(c => c.CreadoEn));
    }
}

/// <summary>The dashboard's schema probe (which optional columns the Expedientes table has).</summary>
public static class ExpedientesEsquemaExport
{
    public static Task<EsquemaExpedientes> CargarAsync(IDbConnection db) => ExpedientesTableroDatos.EsquemaAsync(db);
}

/// <summary>
/// Table checks of the dashboard. The name of the central table that maps app users to employee
/// files is not in the source (compile-only ""), so the app columns read as unknown.
/// </summary>
public static class LoginCommands
{
    public static string NombreTablaMapeo => "";

    public static async Task<bool> TablaExisteAsync(IDbConnection db, string tabla)
        => !string.IsNullOrWhiteSpace(tabla)
           && await Dapper.SqlMapper.ExecuteScalarAsync<int>(db, "SELECT CASE WHEN OBJECT_ID(@t, 'U') IS NULL THEN 0 ELSE 1 END", new { t = tabla }) == 1;
}

/// <summary>The roster-sync settings table that SincBritevexDatos reads.</summary>
public static class ConfigCommands
{
    public const string NombreTabla = "dbo.cat_sinc_britevex_config";
}

public static class ExpedientesSincBritevexConfig
{
    public static Task<ConfigSincBritevex> ObtenerAsync(IDbConnection db) => SynoBex.Modulos.Personal.Datos.SincBritevexDatos.ConfigAsync(db);
}
