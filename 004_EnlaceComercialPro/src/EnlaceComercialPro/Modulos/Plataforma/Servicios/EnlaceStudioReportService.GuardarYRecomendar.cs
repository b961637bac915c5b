/*
 * Runs three catalog operations for a report studio: it asks an AI service for a short
 * recommendation for each pending data source and stores it, it saves a report header with its
 * parameters and columns in one SQL transaction, and it updates chosen state fields of one catalog
 * entry. Each operation opens its own SqlConnection from CadenaConexionEmpresa(). The recommendation and state
 * operations return early when CatalogoDisponible is false. SQL text comes from nsj.dltz calls, so the
 * statements are not visible here.
 */
using Microsoft.Data.SqlClient;
using Dapper;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public partial class EnlaceStudioReportService
{
    public async Task<(int evaluados, int enriquecidos, string? ultimoError)> EnriquecerRecomendacionesAsync(
        IAIService? ai, int max, int? userId)
    {
        if (!CatalogoDisponible) return (0, 0, nsj.dltz(16839));
        if (ai == null) return (0, 0, nsj.dltz(16840));
        using var cx = new SqlConnection(CadenaConexionEmpresa());
        // Loads at most max pending sources. An empty result returns (0, 0, null) before any AI
        // call and before the final marking step.
        var pendientes = (await cx.QueryAsync<CatalogoFuente>(
            nsj.dltz(16841),
            new { max })).ToList();
        if (pendientes.Count == 0) return (0, 0, null);
        int evaluados = 0, enriquecidos = 0;
        string? ultimoError = null;
        foreach (var p in pendientes)
        {
            try
            {
                var cols = await ColumnasDeFuenteAsync(p.Fuente);
                string columnas = cols == null ? "" : Despacho.UnirTextos(nsj.dltz(3701), cols.Take(nsh.dltr(1345)).Select(x => x.Nombre));
                string prompt = $"""
Fuente de datos del ERP Enlace ({p.Fuente}), categoría "{p.Categoria}".
Columnas: {columnas}

Redacta una recomendación operativa MUY breve (1-2 frases, máx 220 caracteres) en español, mexicano:
qué detecta esta pantalla y cómo la usaría un gerente para decidir. Sin tecnicismos ni SQL.
Devuelve SOLO el texto, sin comillas ni explicación.
""";
                string r = await ai.GetCompletionAsync(prompt, nsj.dltz(16845));

                // Si la IA está colgada (sin Foundry u Ollama) lo detectamos en la 1ª y abortamos.
                if (Despacho.ReglaTexto(r, 1) || r.StartsWith(nsj.dltz(5220), StringComparison.OrdinalIgnoreCase))
                {
                    Despacho.RegistrarLog(RegistroLog, nsj.dltz(16846), [p.Fuente, r]);
                    ultimoError = nsj.dltz(16847);
                    break;
                }
                // evaluados counts only calls that returned a usable reply. An empty or error reply
                // aborts the loop before this, and an exception from ColumnasDeFuenteAsync or from
                // the AI call leaves it unchanged while the loop moves on to the next source.
                evaluados++;

                string texto = r.Trim().Trim('"', '\'', '`');
                // Whitespace is trimmed first, then quote, apostrophe and backtick characters, and
                // the first nsh.dltr(5341) characters are kept. For example, a reply of "Hola" in
                // double quotes becomes Hola.
                if (texto.Length > nsh.dltr(5341)) texto = texto[..nsh.dltr(5341)];

                // Each update uses a fresh connection, and a null userId is sent as DBNull.Value.
                using var cx2 = new SqlConnection(CadenaConexionEmpresa());
                await Despacho.EjecutarSqlAsync(cx2,
                    nsj.dltz(16848),
                    new { d = texto, f = p.Fuente, uid = (object?)userId ?? DBNull.Value });
                enriquecidos++;
            }
            catch (Exception ex)
            {
                ultimoError = nsj.dltz(16849);
                Despacho.RegistrarLogExcepcion(RegistroLog, ex, nsj.dltz(16850), [p.Fuente]);
            }
        }

        // Marca de 'revisado' para TODOS, con o sin enriquecer.
        using (var cx3 = new SqlConnection(CadenaConexionEmpresa()))
            await Despacho.EjecutarSqlAsync(cx3, nsj.dltz(16851));

        // The error is reported only when nothing was evaluated. With three sources evaluated and
        // a fourth failing, the result is (3, enriched count, null).
        return (evaluados, enriquecidos, evaluados == 0 ? ultimoError : null);
    }

    public async Task<(bool ok, string msg, string appKey)> GuardarReporteAsync(GuardarReporteDto dto, int? userId)
    {
        if (Despacho.ReglaTexto(dto.AppKey, 1)) return (false, nsj.dltz(16852), "");
        if (Despacho.ReglaTexto(dto.Nombre, 1)) return (false, nsj.dltz(16853), "");
        var (esValido, errMsg) = Validar(dto.SourceText);
        if (!esValido) return (false, nsj.dltz(16854) + errMsg, "");

        // The SHA-256 of the UTF-8 source text is stored with the header on both insert and
        // update.
        byte[] hash;
        using (var sha = System.Security.Cryptography.SHA256.Create())
            hash = sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(dto.SourceText));

        int timeout = TimeoutAcotado(dto.TimeoutMs);
        int maxRows = FilasMaximas(dto.MaxRows);

        using var cx = new SqlConnection(CadenaConexionEmpresa());
        await cx.OpenAsync();
        // Every header, parameter and column write passes tx, so a failure at any step leaves no
        // partial report.
        using var tx = cx.BeginTransaction();

        try
        {
            // Upsert cabecera por AppKey único
            int? existingId = await cx.QueryFirstOrDefaultAsync<int?>(
                nsj.dltz(16855),
                new { k = dto.AppKey }, tx);

            int headerId;
            if (!existingId.HasValue)
                headerId = await cx.QuerySingleAsync<int>(
                    nsj.dltz(16856),
                    new { dto.AppKey, dto.Nombre, dto.Descripcion, dto.SourceText, timeout, maxRows, hash, userId }, tx);
            else
            {
                await cx.ExecuteAsync(
                    nsj.dltz(16857),
                    new { dto.Nombre, dto.Descripcion, dto.SourceText, timeout, maxRows, hash, rid = existingId }, tx);
                headerId = existingId.Value;
            }

            // Parámetros: borrado + reinserción
            await cx.ExecuteAsync(nsj.dltz(16858), new { rid = headerId }, tx);
            // order advances only for entries that are kept, so skipped names leave no gaps: names
            // [a, blank, b] get ord 0 and 1. A null list inserts nothing.
            int order = 0;
            foreach (var p in dto.Params ?? [])
            {
                if (Despacho.ReglaTexto(p.Nombre, 1)) continue;
                // A name that does not start with nsj.dltz(2779) is combined with it through
                // Despacho.ConcatenarTexto. A DataType of 0 is stored as 5.
                string pName = p.Nombre.StartsWith(nsj.dltz(2779)) ? p.Nombre : Despacho.ConcatenarTexto(nsj.dltz(2779), p.Nombre);
                await cx.ExecuteAsync(nsj.dltz(16859),
                    new { rid = headerId, nom = pName, dt = p.DataType == 0 ? (byte)5/*String*/ : p.DataType, def = p.DefaultValue, req = p.Requerido, ord = order++ }, tx);
            }

            // Columnas
            order = 0;
            foreach (var col in dto.Columns ?? [])
            {
                if (Despacho.ReglaTexto(col.FieldName, 1)) continue;
                // A caption for which Despacho.ReglaTexto is true falls back to the field name.
                await cx.ExecuteAsync(nsj.dltz(16860),
                    new { rid = headerId, fn = col.FieldName, cap = Despacho.ReglaTexto(col.Caption, 1) ? col.FieldName : col.Caption, ord = order++ }, tx);
            }

            tx.Commit();
            return (true, nsj.dltz(16861), dto.AppKey);
        }
        catch (Exception ex)
        {
            // Rollback errors are swallowed so that the original exception is still logged and the
            // failure tuple is returned.
            try { tx.Rollback(); } catch { }
            Despacho.RegistrarLogExcepcion(RegistroLog, ex, nsj.dltz(16862), [dto.AppKey]);
            return (false, nsj.dltz(16863), "");
        }
    }

    public async Task<bool> CambiarEstadoAsync(string fuente, string? descripcion,
        bool? habilitado, bool? destacado, int? userId)
    {
        if (!CatalogoDisponible || Despacho.ReglaTexto(fuente, 1)) return false;
        using var cx = new SqlConnection(CadenaConexionEmpresa());

        // These three clauses are always added, so sets is never empty, even when every optional
        // argument is null.
        var sets = new List<string>
        {
            nsj.dltz(16864),
            nsj.dltz(16865),
            nsj.dltz(16866)
        };
        // Descripcion es opcional: si null, NO se toca
        if (descripcion != null)
            sets.Add(nsj.dltz(16867));
        if (habilitado.HasValue)
            sets.Add(nsj.dltz(16868));
        if (destacado.HasValue)
            sets.Add(nsj.dltz(16869));

        // The clauses are joined with nsj.dltz(3701) and placed between two fixed fragments by
        // Despacho.TextoDeTresTextos.
        string joinedSets = Despacho.UnirTextos(nsj.dltz(3701), sets);
        string sql = Despacho.TextoDeTresTextos(nsj.dltz(16870), joinedSets, nsj.dltz(16871));
        // hab and dest take fallbacks (true and false), so the parameter object has the same shape
        // whatever clauses were added. desc becomes null when Despacho.ReglaTexto is true; otherwise it is
        // the trimmed text.
        int n = await Despacho.EjecutarSqlAsync(cx,
            sql,
            new { f = fuente, desc = Despacho.ReglaTexto(descripcion, 1) ? null : descripcion!.Trim(), hab = habilitado ?? true, dest = destacado ?? false, uid = (object?)userId ?? DBNull.Value });
        // Returns true only when Despacho.EjecutarSqlAsync reports a positive count.
        return n > 0;
    }
}
