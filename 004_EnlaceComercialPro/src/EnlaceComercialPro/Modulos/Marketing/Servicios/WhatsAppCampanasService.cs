/*
 * Segments customers with optional filters, stores WhatsApp campaign definitions and sends an
 * approved template to that segment in batches. The segment filter is saved as JSON with the
 * campaign and rebuilt as SQL at preview time and at batch time. EnviarAsync only marks a campaign
 * as running. Each ProcesarTandaAsync call then sends one batch, logging every outcome in
 * WA_MensajesEnviados. That log is what keeps later batches from selecting the same customer
 * again, and it is what the report counts.
 */
using System.Collections.Generic;
using System.Data;
using System.Text.Json;
using Dapper;
using EnlaceComercialPro.Modulos.Plataforma.Datos;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Marketing.Servicios;

/// <summary>Campañas de WhatsApp: segmento por filtros, envío por tandas con plantilla aprobada y reporte.</summary>
public class WhatsAppCampanasService : IWhatsAppCampanasService
{
    /// <summary>
    /// Upper bound on the customers selected per ProcesarTandaAsync call, passed to SELECT TOP; it
    /// also caps the number of template sends per batch.
    /// </summary>
    private const int MaxPorTanda = 300;
    private readonly IConexionMaestra _db;
    private readonly IWhatsAppService _wa;
    /// <summary>
    /// Optional; when it is absent, EnviarAsync stores a null company on the campaign.
    /// </summary>
    private readonly EnlaceComercialPro.Services.ICompanyContext? _company;
    /// <summary>
    /// Appended after a ConstruirFiltro clause to keep only customers whose phone is non-null and
    /// not blank after trimming.
    /// </summary>
    private const string FiltroConTelefono = " AND Telefono IS NOT NULL AND LTRIM(RTRIM(Telefono)) <> ''";

    public WhatsAppCampanasService(IConexionMaestra db, IWhatsAppService wa, EnlaceComercialPro.Services.ICompanyContext? company = null)
    { _db = db; _wa = wa; _company = company; }

    // ========== Segmento (filtros dinámicos) ==========
    // Construye el WHERE sobre alias c.
    private static string ConstruirFiltro(FiltroSegmento f, Dapper.DynamicParameters p)
    {
        var w = new List<string> { "1=1" };
        if (!string.IsNullOrWhiteSpace(f.Origen)) { w.Add("c.Origen = @fOrigen"); p.Add("@fOrigen", f.Origen.Trim()); }
        if (!string.IsNullOrWhiteSpace(f.Estatus)) { w.Add("c.Estatus = @fEstatus"); p.Add("@fEstatus", f.Estatus.Trim()); }
        // A customer with a null Score counts as 0, so ScoreMin 0 still includes them.
        if (f.ScoreMin is int sm) { w.Add("ISNULL(c.Score,0) >= @fScoreMin"); p.Add("@fScoreMin", sm); }
        if (!string.IsNullOrWhiteSpace(f.Campania)) { w.Add("EXISTS (SELECT 1 FROM dbo.MKT_CampañaContacto cc WHERE cc.IdCliente = c.IdCliente AND cc.IdCampa = @fCampI AND cc.Estatus = 'En campaña')"); p.Add("@fCampI", f.Campania.Trim()); }
        if (!string.IsNullOrWhiteSpace(f.Ciudad)) { w.Add("c.Ciudad = @fCiudad"); p.Add("@fCiudad", f.Ciudad.Trim()); }
        return " AND " + string.Join(" AND ", w);
    }

    public async Task<WaSegmentoPreview> PrevisualizarAsync(FiltroSegmento f)
    {
        var p = new Dapper.DynamicParameters();
        // A null filter is treated as empty, so the preview covers every customer.
        var where = ConstruirFiltro(f ?? new FiltroSegmento(), p);
        using var cn = _db.AbrirMaestra();
        int total = await cn.ExecuteScalarAsync<int>("SELECT COUNT(*) FROM dbo.CLI_Clientes c WHERE 1=1" + where, p);
        // Reuses the same parameters with the phone condition added, so ConTelefono is never
        // greater than Total.
        int conTel = await cn.ExecuteScalarAsync<int>("SELECT COUNT(*) FROM dbo.CLI_Clientes c WHERE 1=1" + where + FiltroConTelefono, p);
        // Sample of the 20 highest-scoring matches, with nulls replaced by empty strings or 0 for
        // display.
        var rows = await cn.QueryAsync("SELECT TOP 20 c.IdCliente AS Id, ISNULL(c.Nombre,'') AS Nombre, ISNULL(c.Telefono,'') AS Telefono, ISNULL(c.Origen,'') AS Origen, ISNULL(c.Estatus,'') AS Estatus, ISNULL(c.Score,0) AS Score FROM dbo.CLI_Clientes c WHERE 1=1" + where + " ORDER BY c.Score DESC", p);
        return new WaSegmentoPreview { Total = total, ConTelefono = conTel, Muestra = rows.Cast<object>().ToList() };
    }

    // ========== CRUD ==========
    public async Task<IReadOnlyList<WaCampanaListItem>> ListarAsync()
    {
        using var cn = _db.AbrirMaestra();
        // Pending and sent counts come from correlated subqueries per campaign, and the newest ids
        // are listed first.
        return (await cn.QueryAsync<WaCampanaListItem>(@"
            SELECT c.IdCampana, c.Nombre, c.Plantilla, c.Idioma, c.Estado, c.FechaCreacion,
                   (SELECT COUNT(1) FROM dbo.WA_CampanaPendiente p WHERE p.IdCampana = c.IdCampana) AS Pendientes,
                   (SELECT COUNT(1) FROM dbo.WA_MensajesEnviados m WHERE m.IdCampana = c.IdCampana) AS Enviados
            FROM dbo.WA_Campana c ORDER BY c.IdCampana DESC")).ToList();
    }

    public async Task<WaCampanaDto?> GetAsync(int id)
    {
        using var cn = _db.AbrirMaestra();
        // An untyped row is used so that null columns can be defaulted below instead of failing
        // the mapping.
        var r = await cn.QueryFirstOrDefaultAsync("SELECT IdCampana, Nombre, Plantilla, Idioma, ParamsJson, FiltroJson, Estado FROM dbo.WA_Campana WHERE IdCampana = @id", new { id });
        if (r is null) return null;
        // A blank Idioma becomes "es_MX". Missing or malformed params or filter JSON becomes an
        // empty list or an empty filter rather than an error.
        return new WaCampanaDto
        {
            IdCampana = (int)r.IdCampana, Nombre = (string)r.Nombre, Plantilla = r.Plantilla as string ?? "",
            Idioma = string.IsNullOrWhiteSpace(r.Idioma as string) ? "es_MX" : (string)r.Idioma, Params = LeerParams(r.ParamsJson as string), Estado = r.Estado as string,
            Filtro = LeerFiltro(r.FiltroJson as string),
        };
    }

    public async Task<int> CrearAsync(WaCampanaDto d, string usuario)
    {
        using var cn = _db.AbrirMaestra();
        // New campaigns start in Borrador. Asunto takes Plantilla, or Nombre when Plantilla is
        // blank. SCOPE_IDENTITY in the same batch returns the new IdCampana.
        return await cn.ExecuteScalarAsync<int>(@"
            INSERT INTO dbo.WA_Campana (Nombre, Asunto, Plantilla, Idioma, ParamsJson, FiltroJson, Estado, CreadoPor)
            VALUES (@Nombre, @Asunto, @Plantilla, @Idioma, @Params, @Filtro, N'Borrador', @usuario);
            SELECT CAST(SCOPE_IDENTITY() AS INT);", new { d.Nombre, Asunto = string.IsNullOrWhiteSpace(d.Plantilla) ? d.Nombre : d.Plantilla, d.Plantilla, Idioma = string.IsNullOrWhiteSpace(d.Idioma) ? "es_MX" : d.Idioma, Params = SerializarParams(d.Params), Filtro = SerializarFiltro(d.Filtro), usuario });
    }

    public async Task ActualizarAsync(WaCampanaDto d)
    {
        using var cn = _db.AbrirMaestra();
        // Only campaigns in Borrador or Listo are changed. The affected-row count is discarded, so
        // a call on a campaign in any other state completes without altering it.
        await cn.ExecuteAsync(@"
            UPDATE dbo.WA_Campana SET Nombre = @Nombre, Asunto = @Asunto, Plantilla = @Plantilla, Idioma = @Idioma, ParamsJson = @Params, FiltroJson = @Filtro
            WHERE IdCampana = @IdCampana AND Estado IN (N'Borrador', N'Listo')",
            new { d.Nombre, Asunto = string.IsNullOrWhiteSpace(d.Plantilla) ? d.Nombre : d.Plantilla, d.Plantilla, Idioma = string.IsNullOrWhiteSpace(d.Idioma) ? "es_MX" : d.Idioma, Params = SerializarParams(d.Params), Filtro = SerializarFiltro(d.Filtro), d.IdCampana });
    }

    // ========== Envío ==========
    public async Task<EnvioWaCampanaResult> EnviarAsync(int idCampana, string usuario)
    {
        // Checks that the campaign exists and has a template before changing its state, so a
        // campaign that cannot send is never marked En curso.
        var c = await GetAsync(idCampana);
        if (c is null) return new EnvioWaCampanaResult { Ok = false, Error = "Campaña no encontrada." };
        if (string.IsNullOrWhiteSpace(c.Plantilla)) return new EnvioWaCampanaResult { Ok = false, Error = "La campaña no tiene plantilla asignada." };

        // Marca la campaña En curso con la empresa actual; el procesador toma las tandas con el filtro vigente.
        using var cn = _db.AbrirMaestra();
        // SET LOCK_TIMEOUT 15000 limits how long this statement waits on row locks. Decision is
        // cleared and the current company is stored with the state.
        int n = await cn.ExecuteAsync("SET LOCK_TIMEOUT 15000; UPDATE dbo.WA_Campana SET Estado = N'En curso', Decision = NULL, Empresa = @emp WHERE IdCampana = @id",
            new { id = idCampana, emp = _company?.EmpresaActual });
        if (n == 0) return new EnvioWaCampanaResult { Ok = false, Error = "No se pudo iniciar la campaña." };
        // Nothing is sent here; Encolada tells the caller that batches are left to
        // ProcesarTandaAsync.
        return new EnvioWaCampanaResult { Ok = true, Encolada = true };
    }

    // Procesa una tanda de la campaña: toma los elegibles con el filtro vigente y envía la plantilla con las variables.
    public async Task<EnvioWaCampanaResult> ProcesarTandaAsync(int idCampana)
    {
        var c = await GetAsync(idCampana);
        if (c is null) return new EnvioWaCampanaResult { Ok = false, Error = "Campaña no encontrada." };
        if (string.IsNullOrWhiteSpace(c.Plantilla)) return new EnvioWaCampanaResult { Ok = false, Error = "La campaña no tiene plantilla asignada." };

        // Filtro siempre vigente: lo elegible se decide aquí, al enviar, ordenado por score.
        var p = new Dapper.DynamicParameters();
        // The stored filter is rebuilt on every batch, so customers who newly match it are picked
        // up by later batches.
        var where = ConstruirFiltro(c.Filtro, p);

        using var cn = _db.AbrirMaestra();
        // A non-blank EstadoCliente on the campaign adds a required customer Estatus on top of the
        // saved filter.
        var estado = await cn.ExecuteScalarAsync<string>("SELECT EstadoCliente FROM dbo.WA_Campana WHERE IdCampana = @id", new { id = idCampana });
        if (!string.IsNullOrWhiteSpace(estado)) { where += " AND c.Estatus = @ep"; p.Add("@ep", estado); }

        // Ya registrados en esta campaña (enviados o excluidos) y números en seguimiento activo.
        var yaEnCampana = (await cn.QueryAsync<string>("SELECT DISTINCT Telefono FROM dbo.WA_MensajesEnviados WHERE IdCampana=@id AND Estado IN ('enviado','excluido') AND Telefono IS NOT NULL", new { id = idCampana })).Select(t => LlaveTelefono(NormalizarTelefono(t))).ToHashSet(System.StringComparer.Ordinal);
        // Keys of phones with an assignment still active now. They are compared with the computed
        // key exactly as stored, using ordinal comparison.
        var bloqueados = (await cn.QueryAsync<string>("SELECT DISTINCT TelefonoLlaveLada FROM dbo.CRM_WA_ConversacionAsignacion WHERE ActivaHastaUtc > SYSUTCDATETIME() AND TelefonoLlaveLada IS NOT NULL")).ToHashSet(System.StringComparer.Ordinal);

        // A copy of p, so the @top and @idc additions do not leak into the shared filter
        // parameters.
        var pe = new Dapper.DynamicParameters(p);
        pe.Add("@top", MaxPorTanda);
        pe.Add("@idc", idCampana);
        // Any existing log row for the customer in this campaign, whatever its state, removes that
        // customer from selection. This is how repeated calls move through the segment 300 at a
        // time, highest score first.
        var elegibles = (await cn.QueryAsync("SELECT TOP (@top) c.IdCliente, c.Nombre, c.Telefono, c.Plantel, c.Ciudad FROM dbo.CLI_Clientes c WHERE 1=1" + where + FiltroConTelefono + " AND NOT EXISTS (SELECT 1 FROM dbo.WA_MensajesEnviados m WHERE m.IdCampana = @idc AND m.IdCliente = c.IdCliente) ORDER BY c.Score DESC", pe)).ToList();

        int enviados = 0, fallidos = 0, suprimidos = 0;
        foreach (var row in elegibles)
        {
            // The phone condition in the query guarantees a non-null Telefono here. A 10-digit
            // number gains the 52 prefix; other lengths are left as digits only.
            string tel = NormalizarTelefono((string)row.Telefono);
            int? cliente = (int?)row.IdCliente;
            // Fewer than 8 digits is logged as failed, so the customer is not selected again.
            if (tel.Length < 8)
            {
                await cn.ExecuteAsync("INSERT INTO dbo.WA_MensajesEnviados (IdCampana, IdCliente, Telefono, Estado, Detalle) VALUES (@ic,@ip,@tel,'fallido',N'Teléfono inválido.')",
                    new { ic = idCampana, ip = cliente, tel });
                fallidos++;
                continue;
            }
            var key = LlaveTelefono(tel);
            // Also catches two customers in the same batch sharing one phone, because successful
            // keys are added below.
            if (yaEnCampana.Contains(key))
            {
                await cn.ExecuteAsync("INSERT INTO dbo.WA_MensajesEnviados (IdCampana, IdCliente, Telefono, Estado, Detalle) VALUES (@ic,@ip,@tel,'excluido',N'Ya contactado en esta campaña.')",
                    new { ic = idCampana, ip = cliente, tel });
                suprimidos++;
                continue;
            }
            if (bloqueados.Contains(key))
            {
                await cn.ExecuteAsync("INSERT INTO dbo.WA_MensajesEnviados (IdCampana, IdCliente, Telefono, Estado, Detalle) VALUES (@ic,@ip,@tel,'excluido',N'En seguimiento activo.')",
                    new { ic = idCampana, ip = cliente, tel });
                suprimidos++;
                continue;
            }

            // Case-insensitive keys, so a parameter Valor of "alumno" resolves to the first name
            // taken from Nombre.
            var ctx = new Dictionary<string, string?>(System.StringComparer.OrdinalIgnoreCase)
            {
                { "Nombre", row.Nombre as string }, { "Alumno", PrimerNombre(row.Nombre as string) },
                { "Plantel", row.Plantel as string }, { "Ciudad", row.Ciudad as string },
            };
            // One value per configured parameter, in order. A missing or null context value
            // becomes "", so the count always matches c.Params.
            var vals = c.Params.Select(x => ResolverParametro(x, ctx)).ToArray(); // vacío -> sin parámetros
            // An exception from the send counts as a failure, so one bad number cannot abort the
            // rest of the batch. An empty value array is passed as null.
            bool ok = false; try { ok = await _wa.SendTemplateMessageAsync(tel, c.Plantilla!, c.Idioma, vals.Length > 0 ? vals : null); } catch { ok = false; }

            await cn.ExecuteAsync("INSERT INTO dbo.WA_MensajesEnviados (IdCampana, IdCliente, Telefono, Estado, Detalle) VALUES (@ic,@ip,@tel,@est, CASE WHEN @env = 1 THEN 'ok' ELSE N'Error de envío.' END)",
                new { ic = idCampana, ip = cliente, tel, env = ok, est = ok ? "enviado" : "fallido" });
            // Only successful keys are added, so a failed phone is still sent to if another
            // customer shares it later in this batch.
            if (ok) { enviados++; yaEnCampana.Add(key); }
            else fallidos++;
        }

        var pr = new Dapper.DynamicParameters(p);
        pr.Add("@idc", idCampana);
        // Same filter and log exclusion as the selection, without TOP; 0 means the segment is
        // exhausted.
        int restantes = await cn.ExecuteScalarAsync<int>("SELECT COUNT(1) FROM dbo.CLI_Clientes c WHERE 1=1" + where + FiltroConTelefono + " AND NOT EXISTS (SELECT 1 FROM dbo.WA_MensajesEnviados m WHERE m.IdCampana = @idc AND m.IdCliente = c.IdCliente)", pr);
        // The stored total is recounted from the log rather than incremented, so it stays
        // consistent however many batches have run.
        int totalEnviados = await cn.ExecuteScalarAsync<int>("SELECT COUNT(1) FROM dbo.WA_MensajesEnviados WHERE IdCampana=@id AND Estado='enviado'", new { id = idCampana });
        await cn.ExecuteAsync("SET LOCK_TIMEOUT 15000; UPDATE dbo.WA_Campana SET TotalEnviados = @te WHERE IdCampana = @id",
            new { te = totalEnviados, id = idCampana });
        return new EnvioWaCampanaResult { Ok = true, Enviados = enviados, Fallidos = fallidos, Suprimidos = suprimidos, Restantes = restantes };
    }

    public async Task<WaCampanaReporte> ReporteAsync(int idCampana)
    {
        using var cn = _db.AbrirMaestra();
        // Leidos counts sent rows that have LecturaTexto. Failed and excluded counts come from the
        // same log rows that batches write.
        var r = await cn.QueryFirstOrDefaultAsync<WaCampanaReporte>(@"
            SELECT (SELECT COUNT(1) FROM dbo.WA_MensajesEnviados WHERE IdCampana=@id AND Estado='enviado') AS Enviados,
                   (SELECT COUNT(1) FROM dbo.WA_MensajesEnviados WHERE IdCampana=@id AND Estado='enviado' AND LecturaTexto IS NOT NULL) AS Leidos,
                   (SELECT COUNT(1) FROM dbo.WA_MensajesEnviados WHERE IdCampana=@id AND Estado='fallido') AS Fallidos,
                   (SELECT COUNT(1) FROM dbo.WA_MensajesEnviados WHERE IdCampana=@id AND Estado='excluido') AS Suprimidos,
                   (SELECT COUNT(1) FROM dbo.WA_CampanaPendiente WHERE IdCampana=@id) AS Pendientes", new { id = idCampana });
        return r ?? new WaCampanaReporte();
    }

    /// <summary>
    /// Removes every non-digit first, so a null or empty input gives "".
    /// </summary>
    private static string NormalizarTelefono(string tel) { var d = System.Text.RegularExpressions.Regex.Replace(tel ?? "", @"\D", ""); if (d.Length == 10) d = "52" + d; return d; }
    /// <summary>
    /// Keeps only the last 10 digits, so numbers with or without the 52 prefix share a key.
    /// </summary>
    private static string LlaveTelefono(string tel) { var d = System.Text.RegularExpressions.Regex.Replace(tel ?? "", @"\D", ""); return d.Length > 10 ? d.Substring(d.Length - 10) : d; }
    /// <summary>
    /// Splits on a single space after trimming, so "  Ana  María " gives "Ana".
    /// </summary>
    private static string? PrimerNombre(string? n) => string.IsNullOrWhiteSpace(n) ? null : n!.Trim().Split(' ')[0];
    /// <summary>
    /// A Tipo of "texto" (any case) uses Valor literally. Any other Tipo uses Valor as a context
    /// key, and an unknown key yields "".
    /// </summary>
    private static string ResolverParametro(WaParam? x, Dictionary<string, string?> ctx) =>
        x is null ? "" : (string.Equals(x.Tipo, "texto", System.StringComparison.OrdinalIgnoreCase) ? x.Valor ?? "" : (ctx.TryGetValue(x.Valor ?? "", out var v) ? v : null) ?? "");

    // Serialización JSON
    private static string SerializarParams(List<WaParam>? l)
    {
        // A null list is stored as "[]", so LeerParams always reads back a list.
        try { return JsonSerializer.Serialize(l ?? new List<WaParam>()); }
        catch { return "[]"; }
    }
    private static List<WaParam> LeerParams(string? json)
    {
        if (string.IsNullOrWhiteSpace(json)) return new List<WaParam>();
        try { return JsonSerializer.Deserialize<List<WaParam>>(json!) ?? new List<WaParam>(); }
        catch { return new List<WaParam>(); }
    }

    // Serialización JSON del filtro
    private static string SerializarFiltro(FiltroSegmento? f)
    {
        // A null filter is stored as an empty object, so every field reads back unset.
        try { return JsonSerializer.Serialize(f ?? new FiltroSegmento()); }
        catch { return "{}"; }
    }
    private static FiltroSegmento LeerFiltro(string? json)
    {
        if (string.IsNullOrWhiteSpace(json)) return new FiltroSegmento();
        try { return JsonSerializer.Deserialize<FiltroSegmento>(json!) ?? new FiltroSegmento(); }
        catch { return new FiltroSegmento(); }
    }
}
