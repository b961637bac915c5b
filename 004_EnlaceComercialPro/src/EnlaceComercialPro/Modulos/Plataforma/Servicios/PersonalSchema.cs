/*
 * Brings a payroll company's database up to this layer's schema and remembers in memory which
 * databases were already handled. Asegurar checks the Revisadas gate and, under a lock, either
 * hands off to CrearBbdd or refuses a database the journal probe flags. It then calls Aplicar,
 * which runs DbUp over the resources chosen by ScriptsDeEstaCapa and journals each script so later
 * runs skip it. Olvidar and Forzar clear the gate, and Tiene only reads.
 */
using System.Collections.Concurrent;
using Dapper;
using DbUp;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Esquema de la BBDD PERSONAL — la empresa de nómina.
/// Los scripts van embebidos en el ensamblado; <see cref="ScriptsPersonal"/> enumera los que
/// instala esta capa y DbUp los journalea por nombre en <see cref="Journal"/>, de modo que
/// cada script se aplica una sola vez por BBDD.
/// </summary>
public static partial class PersonalSchema
{
    /// <summary>
    /// Resources are matched by a dot followed by one of these entries, ordinally and
    /// case-sensitively. A resource ending in ".01 Tablas.SQL" matches, while one ending in ".01
    /// Tablas.sql" does not. The leading dot keeps "01 Tablas.SQL" from matching inside "101
    /// Tablas.SQL". A new script needs both the embedded resource and an entry here.
    /// </summary>
    public static readonly string[] ScriptsPersonal = new[] {
        "01 Tablas.SQL",
        "02 Triggers.SQL",
        "03 SP modificacion de datos.SQL",
        "04 Funciones SP.SQL",
        "05 SP informacion.SQL",
        "06 Funciones.SQL",
        "07 Catálogos.SQL",
        "08 [echo] Validación.SQL",
        "09 Actualizaciones.sql",
        "10 [echo] Historial de actualizaciones.sql",
        "11 Borrar historial.SQL",
        "12 Numero de trabajador.SQL",
        "13 Borrar numeros de trabajador.SQL",
        "14 Existe año.SQL",
        "15 Clonar numero de trabajador.SQL",
        "16 Preparar correo.SQL",
        "17 Modificar ultima actualizacion.SQL",
        "18 Modificar periodo.SQL",
        "19 Modificar trigger validacion.SQL",
        "20 Dias no laborables.SQL",
        "23 Modificar dias no laborables.sql",
        "24 Añadir dia no laboral.sql",
        "25 Borrar dias no laborables.sql",
        "26 Validar numeros de trabajadores.SQL",
        "27 Modificar ultima relacion laboral.sql",
        "28 [echo] Numeros de trabajador duplicados.sql",
        "29 Trigger baja trabajador.sql",
        "30 Modificar NSS.SQL",
        "31 Mostrar periodo.SQL",
        "32 Obtener Trigger validacion.SQL",
        "33 Obtener IDTrabajador.SQL",
        "34 Validar periodo.sql",
        "35 Mostrar periodo laborado anterior.SQL",
        "36 Mostrar periodo anterior.SQL",
        "37 Mostrar periodo proximo.SQL",
        "38 Mostrar periodo completo.SQL",
        "39 Obtener numero de años.SQL",
        "40 [echo] Actualizar número de años.SQL",
        "41 Insertar trigger pendiente.sql",
        "42 [echo] Lista trabajadores pendientes.sql",
        "43 Lista trabajadores con triger pendiente.sql",
        "44 [echo] Validar trabajadores pendientes.sql",
        "45 Trigger pendiente.sql",
        "46 SP registro informacion.sql",
        "47 SP obtener informacion.sql",
        "48 SP Eliminar registro de informacion.sql",
        "49 SP Cargar informacion a la derecha.sql",
        "50 SP Corregir relacion laboral.sql",
        "51 SP Validar Cambio de periodo.sql",
        "52 Trigger de BBDD.SQL",
        "53 SP Obtener información de BBDD.sql",
        "54 SP Modificar información del BBDD.sql",
    };

    /// <summary>
    /// This name is also written out literally in the SQL of ContieneDatos and Tiene, so renaming
    /// it means changing those queries too.
    /// </summary>
    public const string Journal = "ECP_SchemaVersionsPersonal";

    /// <summary>
    /// Nombres de los recursos .sql embebidos que pertenecen a esta capa.
    /// </summary>
    public static List<string> ScriptsEmbebidos()
        => typeof(PersonalSchema).Assembly.GetManifestResourceNames()
            .Where(r => r.EndsWith(".sql", StringComparison.OrdinalIgnoreCase)
                        && ScriptsDeEstaCapa(r))
            .ToList();

    /// <summary>Recurso de NUESTRA capa (<c>EnlaceComercialPro.Schema.</c>) que el
    /// cliente INSTALA; los recursos del maestro quedan fuera.
    /// </summary>
    private static bool ScriptsDeEstaCapa(string recurso)
        => recurso.StartsWith("EnlaceComercialPro.Schema.", StringComparison.Ordinal)
           && !recurso.StartsWith("EnlaceComercialPro.Schema.Maestro.", StringComparison.Ordinal)
           && ScriptsPersonal.Any(p => recurso.Contains("." + p, StringComparison.Ordinal));

    // Gate en memoria por nombre de BBDD: una BBDD ya revisada no vuelve a consultarse.
    private static readonly ConcurrentDictionary<string, bool> Revisadas = new(StringComparer.OrdinalIgnoreCase);
    /// <summary>
    /// One lock is shared by every database, so installs for different companies run one at a time.
    /// </summary>
    private static readonly object CerrojoEsquema = new();

    /// <summary>Asegura que el esquema de la BBDD Personal está al día — idempotente.
    /// Si la cadena no apunta a esa BBDD, la crea; después aplica los scripts pendientes y
    /// recuerda la BBDD como revisada.
    /// </summary>
    public static void Asegurar(string db, string connString, Microsoft.Extensions.Logging.ILogger? log = null)
    {
        // Fast path, taken without the lock, for databases already handled in this process.
        if (Revisadas.ContainsKey(db)) return;
        lock (CerrojoEsquema)
        {
            // Checked again inside the lock because another thread may have finished the same
            // database while this one waited.
            if (Revisadas.ContainsKey(db)) return;
            // The Initial Catalog is compared with db ignoring case. When they differ, CrearBbdd
            // is called. When they match, the journal probe decides instead.
            if (!new SqlConnectionStringBuilder(connString).InitialCatalog
                    .Equals(db, StringComparison.OrdinalIgnoreCase))
            {
                CrearBbdd(connString, db, log);
            }
            else if (ContieneDatos(connString))
            {
                // Raised when ContieneDatos reports exactly one of its listed scripts as applied.
                // The gate stays unset, so every later call repeats the probe and throws again
                // until the journal changes.
                throw new InvalidOperationException(
                    $"La base «{db}» contiene la estructura pero no la tabla base «Trabajadores» — está vacía. " +
                    $"Blindaje de migraciones RRHH — la BBDD se CREA ante de NOMINA, no después. 21-may 2026.");
            }
            PersonalSchema.Aplicar(db, connString, log);   // lo ya journaleado se salta
            // Set only after Aplicar succeeded, so a failed install is retried on the next call.
            Revisadas[db] = true;
        }
    }

    /// <summary>Aplica los scripts pendientes de <see cref="ScriptsPersonal"/> en la BBDD destino,
    /// en orden y cada uno en su propia transacción, journaleados en <see cref="Journal"/>.</summary>
    /// <param name="db">Base tenant o compartida.</param>
    public static void Aplicar(string db, string connString, Microsoft.Extensions.Logging.ILogger? log = null)
    {
        // The filter is the same test ScriptsEmbebidos uses, so resources under the Maestro prefix
        // are excluded even when their names match an entry. With a transaction per script, a
        // failing script rolls back only its own changes, and earlier scripts stay applied and
        // journaled.
        var upgrader = DeployChanges.To
            .SqlDatabase(connString)
            .WithScriptsEmbeddedInAssembly(
                typeof(PersonalSchema).Assembly,
                r => ScriptsDeEstaCapa(r))
            .JournalToSqlTable("dbo", Journal)
            .WithTransactionPerScript()
            .LogToConsole()
            .LogScriptOutput()
            .Build();

        // PerformUpgrade reports failure in its result instead of throwing. The check below turns
        // that into an exception with DbUp's error as the inner exception.
        var result = upgrader.PerformUpgrade();
        if (!result.Successful)
        {
            log?.LogError(result.Error, "Instalación del contrato de «{Db}» fallida en «{Script}».", db, result.ErrorScript?.Name);
            throw new InvalidOperationException(
                $"No se pudo completar la instalación del contrato de {db}.", result.Error);
        }

        // Scripts holds only what ran this time, so a database already up to date logs nothing.
        if (result.Scripts.Any())
            log?.LogInformation("Contrato instalado: {N} scripts en «{Db}».", result.Scripts.Count(), db);
    }

    /// <summary>Sonda de la BBDD antes de instalar el contrato; cualquier error cuenta como no.</summary>
    static bool ContieneDatos(string conn)
    {
        try
        {
            using var c = new SqlConnection(conn);
            c.Open();
            // Counts successful journal rows whose ScriptName is one of the listed names, or gives
            // 0 when the journal table does not exist.
            var n = c.ExecuteScalar<int?>(
                "SELECT CASE WHEN OBJECT_ID(N'dbo.[ECP_SchemaVersionsPersonal]', N'U') IS NULL THEN 0 " +
                "ELSE (SELECT COUNT(*) FROM [dbo].[ECP_SchemaVersionsPersonal] WITH (NOLOCK) " +
                "      WHERE [Successful] = 1 AND [ScriptName] IN (N'01 Tablas.SQL',N'67 SP Crear los campos requeridos.sql',N'78 SP obtener conceptos especiales de la nomina.sql',N'89 SP Obtener retroactivo pagado.sql',N'100 Limpiar trigger.SQL',N'129 Excepcion IMSS.SQL',N'143 Orden conceptos.sql',N'153 SP Compus 6 y 7.SQL',N'155 Función Formatear CURP.sql',N'156 Función Formatear RFC.sql',N'158 Validar trabajador antes de heredar trabajador.sql',N'163 Actualizar Trigger de Finiquito.sql',N'164 Calcular año entre dos fechas.sql')) END");
            // True only for a count of exactly one. No matches, two or more, or a null scalar all
            // give false. A journal whose only successful listed row is "01 Tablas.SQL" returns
            // true.
            return n == 1;
        }
        catch
        {
            return false;
        }
    }

    /// <summary>Si <paramref name="db"/> ya está revisada (gate opcional del controlador).</summary>
    public static bool YaRevisada(string db) => Revisadas.ContainsKey(db);

    /// <summary>Olvida la revisión en memoria de una BBDD eliminada del tenant.</summary>
    public static void Olvidar(string db) => Revisadas.TryRemove(db, out _);

    /// <summary>Olvida la revisión en memoria de la BBDD y la vuelve a asegurar de inmediato.
    /// Solo se invoca a propósito (diagnóstico/arreglo), nunca en el arranque normal.</summary>
    public static void Forzar(string db, string connString, Microsoft.Extensions.Logging.ILogger? log = null)
    {
        // Clearing the gate first makes Asegurar skip its fast path and repeat the whole check,
        // including the probe and Aplicar.
        Revisadas.TryRemove(db, out _);
        Asegurar(db, connString, log);
    }

    /// <summary>Si la empresa YA tiene estructura del contrato: el journal tiene filas y existe
    /// el SP <c>RRHH_ValidarConcepto</c>. Cualquier error cuenta como no.</summary>
    public static bool Tiene(string connString)
    {
        try
        {
            using var c = new SqlConnection(connString);
            c.Open();
            // The table test runs first, so a database without the journal answers 0. A result of
            // 1 needs at least one journal row, whatever its outcome, plus the stored procedure.
            var n = c.ExecuteScalar<int?>(
                "IF OBJECT_ID(N'dbo.ECP_SchemaVersionsPersonal', N'U') IS NULL SELECT 0 " +
                "ELSE SELECT CASE WHEN EXISTS(SELECT 1 FROM [dbo].[ECP_SchemaVersionsPersonal]) " +
                "AND OBJECT_ID(N'dbo.[RRHH_ValidarConcepto]', N'P') IS NOT NULL THEN 1 ELSE 0 END");
            return n == 1;
        }
        catch { return false; }
    }
}
