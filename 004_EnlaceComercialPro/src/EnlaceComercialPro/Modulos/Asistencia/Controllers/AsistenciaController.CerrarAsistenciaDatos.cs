/*
 * Members of the attendance controller that the CerrarAsistencia piece (closing a period and the Confi loaders) calls
 * and that stand in none of its parts, written from their callers. The closing batch is the
 * AsistenciaCierre row of the module's CierresDatos (overlap check, insert, period type); the lock is
 * the application lock of SynoBex DbSql, as the work-centre periods take it. The Confi readers take
 * the rows of one prefix and key them by the name after it (the callers look them up by the
 * CfgCierre/CfgManual property names). What a close writes into the files it hands to payroll is
 * not in the source: the payroll import reads fixed-width PD and DH files (ImportFitController), but
 * its DH line carries no incidence key, and which files a close splits its incidences into, and how
 * its own reader (AsistenciaController.Comun.cs) finds the concept in a PD line, do not match that layout.
 * GenerarArchivos is compile-only and answers no file.
 */
using System.Data;
using System.Globalization;
using Dapper;
using EnlaceComercialPro.Modulos.Asistencia.Datos;
using EnlaceComercialPro.Modulos.Plataforma.Datos;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController
{
    /// <summary>Historial de cierres de asistencia (tabla AsistenciaCierre).</summary>
    private static class HistorialService
    {
        /// <summary>La tabla guarda el tipo de periodo de nómina de cada cierre.</summary>
        public static Task<bool> HayLogAsync(IDbConnection db) => CierresDatos.TieneTipoPeriodoAsync(db);

        /// <summary>Un cierre vigente traslapa la semana que empieza en <paramref name="ini"/>.</summary>
        public static Task<bool> HayCierreQueTraslapaAsync(IDbConnection db, DateTime ini, int? centro,
            bool filtrarTipo, int? tipo, bool semanal, IDbTransaction? tx)
            => CierresDatos.YaCerradoAsync(db, ini, centro, filtrarTipo, tipo, semanal, tx);
    }

    /// <summary>Bloqueo de aplicación dentro de la transacción: un solo cierre de asistencia a la vez.</summary>
    private static async Task<bool> BloqueoAsync(IDbConnection db, IDbTransaction tx)
        => await SynoBex.Data.Sql.DbSql.BloqueoAplicacionAsync(db, tx, "AsistenciaCierre", TimeoutBloqueoMs) >= 0;

    private static Task<int> InsertarLoteAsync(IDbConnection db, IDbTransaction tx, DateTime ini, DateTime fin, int? centro,
        string? nominaDb, int? ejercicio, int? periodo, string dh, string? pd, string resumen, int empleados, string usuario)
        => CierresDatos.InsertarAsync(db, tx, ini, fin, centro, nominaDb!, ejercicio, periodo, dh, pd!, resumen, empleados, usuario);

    private static Task AsignarPeriodoLoteAsync(IDbConnection db, IDbTransaction tx, int id, int idTipo, string? tipo)
        => CierresDatos.PonerTipoPeriodoAsync(db, tx, id, idTipo, tipo!);

    /// <summary>
    /// Archivos del cierre para la nómina: el de incidencias (DH), el de percepciones/deducciones (PD)
    /// y cuántos hay. Lo que lleva cada uno no está en la fuente (compile-only: ningún archivo).
    /// </summary>
    private static (string Dh, string Pd, int Archivos) GenerarArchivos(Semana sem) => ("", "", 0);

    /// <summary>La tabla Confi (configuración de la empresa) existe.</summary>
    private static Task<bool> HayCfgCIAsync(IDbConnection db) => db.ExisteTablaAsync("Confi");

    /// <summary>Confi del cierre automático (prefijo c.i., sin el capturador manual).</summary>
    private static Task<Dictionary<string, string>> CargarConfiAsync(IDbConnection db)
        => DictAsync(db, "SELECT Nom, Clave1 FROM Confi WHERE Nom LIKE 'c.i.%' AND Nom NOT LIKE 'c.i.manual.%'");

    /// <summary>Filas Nom/Clave1 por el nombre tras el último punto (sin distinguir mayúsculas).</summary>
    private static async Task<Dictionary<string, string>> DictAsync(IDbConnection db, string sql)
    {
        var d = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        foreach (var (nom, valor) in await db.QueryAsync<(string Nom, string? Clave1)>(sql))
            if (!string.IsNullOrWhiteSpace(nom) && valor != null) d[nom[(nom.LastIndexOf('.') + 1)..].Trim()] = valor.Trim();
        return d;
    }

    /// <summary>Decimal de la configuración; 0 si falta o no es número.</summary>
    private static decimal CfgDec(string clave, ref Dictionary<string, string> c)
        => c.TryGetValue(clave, out var v) && decimal.TryParse(v, NumberStyles.Any, CultureInfo.InvariantCulture, out var x) ? x : 0m;

    /// <summary>Entero de la configuración; null si falta o no es número.</summary>
    private static int? CfgInt(string clave, ref Dictionary<string, string> c)
        => c.TryGetValue(clave, out var v) && int.TryParse(v, NumberStyles.Integer, CultureInfo.InvariantCulture, out var x) ? x : null;

    private static decimal Acotar(decimal v, decimal min, decimal max) => Math.Clamp(v, min, max);
}

internal static class ConfiValorExtensiones
{
    /// <summary>Interruptor guardado en Confi: 1/0, true/false, S/N, SI/NO; otro texto da <paramref name="otro"/>.</summary>
    public static bool ToDbBool(this string? v, bool otro) => (v ?? "").Trim().ToUpperInvariant() switch
    {
        "1" or "TRUE" or "S" or "SI" => true,
        "0" or "FALSE" or "N" or "NO" => false,
        _ => otro
    };
}
