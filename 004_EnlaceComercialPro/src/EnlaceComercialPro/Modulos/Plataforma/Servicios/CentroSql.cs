/*
 * What the company centre (CentroEmpresasServicio) asks of "CentroSql", joined to where each piece
 * stands in the module under another name: the reads of Datos/CentroEmpresasDatos, the rules of
 * ReglasCentroEmpresas, the payroll-portal schema of PersonalSchema, the master base's name and the
 * identifier check of the bridge pool.
 */
using EnlaceComercialPro.Modulos.Plataforma.Datos;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class CentroSql
{
    public static Task<string> EdicionAsync(SqlConnection c) => CentroEmpresasDatos.EdicionAsync(c);
    public static Task<Dictionary<string, decimal>> TamanosAsync(SqlConnection c) => CentroEmpresasDatos.TamanosAsync(c);
    public static Task<HashSet<string>> ScriptsAplicadosAsync(SqlConnection c, string db, string tabla) => CentroEmpresasDatos.JournalAsync(c, db, tabla);
    public static Task<int?> EmpleadosAsync(SqlConnection c, string db) => CentroEmpresasDatos.EmpleadosActivosAsync(c, db);
    public static Task<bool> TieneTablasPortalAsync(SqlConnection c, string db) => CentroEmpresasDatos.TieneExpedientesAsync(c, db);
    public static Task<int> ExpedientesAsync(SqlConnection c, string db) => CentroEmpresasDatos.ExpedientesActivosAsync(c, db);
    public static Task<int> TablasViejasAsync(SqlConnection c, string db, string basePortal) => CentroEmpresasDatos.TablasViejasAsync(c, db, basePortal);

    /// <summary>Accounting companies as (name, alias): the alias is the base the other reads take.</summary>
    public static async Task<List<(string Nombre, string Db)>?> ContabilidadesAsync(SqlConnection c)
        => (await CentroEmpresasDatos.EmpresasContabilidadAsync(c))?.Select(x => (x.Razon, x.Alias)).ToList();

    public static Task<string?> RfcAsync(SqlConnection c, string db) => CentroEmpresasDatos.RfcContabilidadAsync(c, db);
    public static Task<(string Razon, string Rfc)> ContabilidadAsync(SqlConnection c, string db) => CentroEmpresasDatos.EmpresaContabilidadAsync(c, db);
    public static Task<int?> UsuariosAsync(SqlConnection c) => CentroEmpresasDatos.UsuariosActivosAsync(c);
    public static Task<int?> ProspectosAsync(SqlConnection c) => CentroEmpresasDatos.ProspectosAsync(c);
    public static Task<bool> PuedeVerSesionesAsync(SqlConnection c) => CentroEmpresasDatos.PuedeVerSesionesAsync(c);
    public static Task<List<SesionSql>> SesionesAsync(SqlConnection c, string db) => CentroEmpresasDatos.SesionesAsync(c, db);
    public static Task CerrarSesionAsync(SqlConnection c, int sessionId) => CentroEmpresasDatos.CerrarSesionAsync(c, sessionId);

    public static int? LimiteMb(string edicion) => ReglasCentroEmpresas.LimiteMb(edicion);
    public static string EstadoNomina(string? registrado, bool hayRegistro, int scriptsAplicados) => ReglasCentroEmpresas.EstadoNomina(registrado, hayRegistro, scriptsAplicados);
    public static int Pendientes(IEnumerable<string> scripts, ICollection<string> aplicados) => ReglasCentroEmpresas.Pendientes(scripts, aplicados);
    public static object Vista(SesionSql s, string appName) => ReglasCentroEmpresas.SesionVista(s, appName);
    public static bool EsCerrable(SesionSql s, string appName) => ReglasCentroEmpresas.CerrableAlLiberar(s, appName);

    public static List<string> RecursosNomina() => PersonalSchema.ScriptsEmbebidos();
    public static void AsegurarBase(string db, string cs, ILogger? log) => PersonalSchema.Asegurar(db, cs, log);
    public static string BaseMaestra(IConfiguration cfg) => EnlaceComercialPro.Services.Maestra.BaseMaestra.Nombre(cfg);
    public static bool NombreValido(string db) => ReglasBridgePoolAdmin.EsIdentValido(db);
}
