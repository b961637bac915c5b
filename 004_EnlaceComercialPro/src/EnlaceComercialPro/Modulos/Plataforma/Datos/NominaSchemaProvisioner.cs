/*
 * Installs the payroll schema and catalogs from two embedded SQL scripts, at most once per server
 * and database in this process. EnsureAsync splits the DDL script on lines holding only GO, runs
 * each remaining batch, then runs the catalog script whole. The key is recorded only after
 * everything succeeds. Leer finds each resource by name suffix.
 */
using System.Collections.Concurrent;
using System.Reflection;
using System.Text.RegularExpressions;
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Plataforma.Datos;

public sealed class NominaSchemaProvisioner
{
    /// <summary>Employee table of the installed payroll schema (beside dbo.NomRecibo, dbo.NomVacacion...).</summary>
    public const string Emp = "dbo.NomEmpleado";

    /// <summary>
    /// Static and case-insensitive, so all instances share it and "SRV|Db" matches "srv|db"; a
    /// failed run adds no entry, so the next call retries.
    /// </summary>
    private static readonly ConcurrentDictionary<string, bool> _hechas =
        new(StringComparer.OrdinalIgnoreCase);

    public async Task EnsureAsync(SqlConnection db)
    {
        string clave = db.DataSource + "|" + db.Database;
        if (_hechas.ContainsKey(clave)) return;
        if (await db.ExecuteScalarAsync<int?>("SELECT OBJECT_ID('CPQ.cpqEje_Datos')") == 1)
            throw new InvalidOperationException("SistemaCPQ ya instalado en este CPQ");

        string ddl = Leer("nomina.ddl.sql");
        string catalogos = Leer("nomina.catalogos.sql");

        /*Se omiten los lotes vacíos, los DROP TABLE y los CREATE SCHEMA.*/
        foreach (string lote in Regex.Split(ddl, @"(?m)^\s*GO\s*$", RegexOptions.IgnoreCase))
        {
            string t = lote.Trim();
            if (t.Length == 0 || Regex.IsMatch(t, @"DROP\s+TABLE", RegexOptions.IgnoreCase)
                              || Regex.IsMatch(t, @"^CREATE\s+SCHEMA", RegexOptions.IgnoreCase)) continue;
            await db.ExecuteAsync(t, commandTimeout: 60);
        }
        await db.ExecuteAsync(catalogos, commandTimeout: 60);
        _hechas[clave] = true;
    }

    private static string Leer(string name)
    {
        var a = Assembly.GetExecutingAssembly();
        var res = a.GetManifestResourceNames().FirstOrDefault(
            n => n.EndsWith(name, StringComparison.OrdinalIgnoreCase))
              ?? throw new InvalidOperationException($"Recurso DDL no embebido: {name}");
        using var s = a.GetManifestResourceStream(res)!;
        using var r = new StreamReader(s);
        return r.ReadToEnd();
    }
}
