using Dapper;
using EnlaceComercialPro.Modulos.Crm.Servicios.Outbox;
using EnlaceComercialPro.Modulos.Plataforma.Datos;
using EnlaceComercialPro.Modulos.Soporte.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Services;
using System.Globalization;
using System.Text.Json;

namespace EnlaceComercialPro.Modulos.Marketing.Servicios;

/// <summary>Implementación de gestión de campañas y segmentación.</summary>
public class CampanasService : ICampanasService
{
    /// <summary>
    /// Checks sys.tables for the cache table, so a missing table yields "unavailable" instead of a
    /// SQL error when it is counted or filtered.
    /// </summary>
    private const string SqlExisteCacheFiscal =
        "SELECT CASE WHEN EXISTS (SELECT 1 FROM sys.tables WHERE name='fiscal_revelado_prospect') THEN 1 ELSE 0 END";
    /// <summary>
    /// Counts cached rows for one company; callers treat a count of zero the same as having no
    /// cache.
    /// </summary>
    private const string SqlTotalCacheFiscal =
        "SELECT COUNT(*) FROM fiscal_revelado_prospect WHERE IdEmpresa=@emp";

    /// <summary>
    /// Injected collaborators: _db hands out a new master connection per call, _csAccessor the
    /// company's IBC connection string, _company the active company code, _soporte the companies
    /// whose licence expires within a number of days.
    /// </summary>
    private readonly IConexionMaestra _db;
    private readonly IOutboxService _outbox;
    private readonly IConnectionStringAccessor _csAccessor;
    private readonly ICompanyContext _company;
    private readonly ISoporteConsultasService _soporte;

    public CampanasService(IConexionMaestra db, IOutboxService outbox,
        IConnectionStringAccessor csAccessor, ICompanyContext company, ISoporteConsultasService soporte)
    {
        _db = db; _outbox = outbox; _csAccessor = csAccessor; _company = company; _soporte = soporte;
    }

    /// <summary>WHERE + parámetros de un filtro de segmento sobre prospectos (lógica compartida Previsualizar/Enviar).</summary>
    private static string FiltroWhere(FiltroSegmento f, DynamicParameters p)
    {
        // The not-removed condition is always first, so the clause is never empty and callers can
        // append " AND ..." after it.
        var c = new List<string> { "c.DeBaja = 0" };
        // Each non-blank filter adds one equality condition and a trimmed parameter. Blank or
        // whitespace values add no restriction, and ScoreMin is inclusive.
        if (!string.IsNullOrWhiteSpace(f.Origen))       { c.Add("c.Origen = @fOrigen");       p.Add("fOrigen", f.Origen.Trim()); }
        if (!string.IsNullOrWhiteSpace(f.Estatus))      { c.Add("c.Estatus = @fEstatus");      p.Add("fEstatus", f.Estatus.Trim()); }
        if (f.ScoreMin.HasValue)                        { c.Add("c.Score >= @fScore");         p.Add("fScore", f.ScoreMin.Value); }
        if (!string.IsNullOrWhiteSpace(f.Campania))     { c.Add("c.Campania = @fCampania");    p.Add("fCampania", f.Campania.Trim()); }
        if (!string.IsNullOrWhiteSpace(f.Ciudad))       { c.Add("c.Ciudad = @fCiudad");        p.Add("fCiudad", f.Ciudad.Trim()); }
        // Example: Origen "web" and ScoreMin 50 give " WHERE c.DeBaja = 0 AND c.Origen = @fOrigen
        // AND c.Score >= @fScore".
        return " WHERE " + string.Join(" AND ", c);
    }

    private static bool TieneFiltroFiscal(FiltroSegmento? f) =>
        string.Equals(f?.Fuente, "todos", StringComparison.OrdinalIgnoreCase);

    /// <summary>Origen (FROM) del segmento de clientes según el nivel de contacto.</summary>
    private static string FromSegmento(bool nivelContacto) => nivelContacto
        ? "FROM dbo.cliente AS c INNER JOIN dbo.cliente_datos_adicionales AS a ON a.idEmpresa = c.idEmpresa AND a.idCliente = c.id LEFT JOIN dbo.cliente_contacto AS ct ON ct.idEmpresa = c.idEmpresa AND ct.idCliente = c.id"
        : "FROM dbo.cliente AS c LEFT JOIN dbo.cliente_datos_adicionales AS a ON a.idEmpresa = c.idEmpresa AND a.idCliente = c.id INNER JOIN dbo.cliente_contacto AS ct ON ct.idEmpresa = c.idEmpresa AND ct.idCliente = c.id";

    /// <summary>Cláusula WHERE y parámetros del segmento de clientes, incluidos los filtros sobre el cache fiscal por empresa.</summary>
    private static string TenantWhere(FiltroSegmento f, DynamicParameters p, bool exigirCorreo,
        IReadOnlyList<int>? empresasLicPorVencer, bool cacheFiscalDisponible, bool nivelContacto,
        string empresaActiva)
    {
        // A row is kept if either the additional-data record or the contact is not marked removed.
        // The join from FromSegmento decides which side may be null.
        var where = new List<string> { "(a.DeBaja = 0 OR ct.deBaja = 0)" };
        // At contact level the address comes from a.Email and must also appear among cliente
        // emails containing '@'. This applies even without exigirCorreo, so both preview counts
        // include it.
        if (nivelContacto)
            where.Add("(a.Email IS NOT NULL AND a.Email IN (SELECT Email FROM dbo.cliente WHERE Email LIKE '%@%'))");
        if (exigirCorreo)
        {
            // With exigirCorreo, contact level adds the same condition as above, and client level
            // requires a non-null, non-empty contact email.
            if (nivelContacto)
                where.Add("(a.Email IS NOT NULL AND a.Email IN (SELECT Email FROM dbo.cliente WHERE Email LIKE '%@%'))");
            else
                where.Add("(ct.email IS NOT NULL AND ct.email <> '')");
        }
        // Sector, state, health and city are compared for equality with the trimmed input against
        // the additional-data row.
        if (!string.IsNullOrWhiteSpace(f.Sector))    { where.Add("a.Sector = @fSector");    p.Add("fSector", f.Sector.Trim()); }
        if (!string.IsNullOrWhiteSpace(f.EstadoGeo)) { where.Add("a.Estado = @fEstadoGeo"); p.Add("fEstadoGeo", f.EstadoGeo.Trim()); }
        if (!string.IsNullOrWhiteSpace(f.Health))    { where.Add("a.Health = @fHealth");    p.Add("fHealth", f.Health.Trim()); }
        if (!string.IsNullOrWhiteSpace(f.Ciudad))    { where.Add("a.Ciudad = @fCiudad");     p.Add("fCiudad", f.Ciudad.Trim()); }
        // When a day count is set but no company matched, "1 = 0" empties the segment instead of
        // dropping the filter.
        if (f.LicenciaPorVencerDias is int)
        {
            if (empresasLicPorVencer == null || empresasLicPorVencer.Count == 0)
                where.Add("1 = 0");
            else
            {
                where.Add("CHARINDEX(',' + CAST(c.idEmpresa AS VARCHAR(20)) + ',', @LicEmpresas) > 0");
                // Ids go into one comma-delimited string matched with CHARINDEX, so the number of
                // ids never changes the parameter count. Example: ids 7 and 12 give ",7,,12,".
                // Company 7 matches through ",7,", while company 17 does not.
                string inList = string.Concat(empresasLicPorVencer.Select(i => "," + i.ToString(CultureInfo.InvariantCulture) + ","));
                p.Add("LicEmpresas", inList);
            }
        }
        // A billing filter without an available cache empties the segment with "1 = 0", so the
        // result is never silently widened.
        bool filtraFiscal = f.FacturacionMinima is decimal || f.InactivoDiasSinFacturar is int;
        if (filtraFiscal && !cacheFiscalDisponible)
            where.Add("1 = 0");
        else
        {
            // @Empresa is added only when one of the two subqueries below will reference it.
            if (filtraFiscal) p.Add("Empresa", empresaActiva);
            // Minimum billing compares the cached trailing 12-month total, inclusive, for this
            // client within the given company.
            if (f.FacturacionMinima is decimal fm) { where.Add("EXISTS (SELECT 1 FROM fiscal_revelado_prospect ff WHERE ff.IdEmpresa = @Empresa AND ff.idCliente = c.id AND ff.FacturacionUlt12m >= @FactMin)"); p.Add("FactMin", fm); }
            // Inactivity counts days from the cached last invoice to the server clock, inclusive.
            // Clients with no invoice never match. Example: last invoice 40 days ago with a
            // threshold of 30 matches.
            if (f.InactivoDiasSinFacturar is int inact) { where.Add("EXISTS (SELECT 1 FROM fiscal_revelado_prospect ff WHERE ff.IdEmpresa = @Empresa AND ff.idCliente = c.id AND ff.UltimaFactura IS NOT NULL AND DATEDIFF(day, ff.UltimaFactura, GETDATE()) >= @InactDias)"); p.Add("InactDias", inact); }
        }
        return " WHERE " + string.Join(" AND ", where);
    }

    /// <summary>¿Existe cache fiscal poblado para la empresa?</summary>
    private static async Task<bool> CacheFiscalDisponibleAsync(System.Data.IDbConnection c, string emp)
    {
        // A blank company short-circuits to false without touching the database.
        if (string.IsNullOrWhiteSpace(emp)) return false;
        // The table's existence is checked before counting because counting a missing table would
        // fail. An empty set for the company also counts as unavailable.
        int rev = await c.ExecuteScalarAsync<int>(SqlExisteCacheFiscal);
        if (rev == 0) return false;
        int total = await c.ExecuteScalarAsync<int>(SqlTotalCacheFiscal, new { emp });
        return total > 0;
    }

    /// <summary>Estado del cache fiscal por empresa (validación de disponibilidad previa).</summary>
    public async Task<CacheFiscalInfo> CacheFiscalInfoAsync()
    {
        // Runs the same two checks as CacheFiscalDisponibleAsync, but also reports the row count
        // and the latest refresh date.
        string emp = _company.EmpresaActual;
        using var c = _db.AbrirMaestra();
        bool sinCache = string.IsNullOrWhiteSpace(emp) || await c.ExecuteScalarAsync<int>(SqlExisteCacheFiscal) == 0;
        // A blank company or a missing table returns zero clients and no date.
        if (sinCache) return new CacheFiscalInfo { Disponible = false, TotalClientes = 0 };
        int total = await c.ExecuteScalarAsync<int>(SqlTotalCacheFiscal, new { emp });
        // MAX over the company's rows, null when it has none.
        DateTime? ult = await c.ExecuteScalarAsync<DateTime?>(
            "SELECT MAX(FechaActualizacion) FROM fiscal_revelado_prospect WHERE IdEmpresa=@emp", new { emp });
        // Disponible is true only when the company has at least one cached row.
        return new CacheFiscalInfo { Disponible = total > 0, TotalClientes = total, UltimaActualizacion = ult };
    }

    /// <summary>Descarga del IBC de la empresa la facturación agregada por cliente y la guarda en el cache fiscal
    /// de segmentación, reemplazando lo que la empresa tenía antes.</summary>
    public async Task<CacheFiscalInfo> ActualizarCacheFiscalAsync()
    {
        using var c = _db.AbrirMaestra();

        // The table must already exist; this method replaces rows but never creates the table.
        if (await c.ExecuteScalarAsync<int>(SqlExisteCacheFiscal) == 0)
            return new CacheFiscalInfo { Disponible = false, Error = "El cache fiscal se mantiene en /prospecto/fiscal; genere la consolidación fiscal primero." };

        string emp = _company.EmpresaActual;
        if (string.IsNullOrWhiteSpace(emp))
            return new CacheFiscalInfo { Disponible = false, Error = "No hay empresa activa; no se actualiza el cache fiscal." };

        string ibc;
        // Any failure reading the connection string becomes an error result rather than an
        // exception.
        try { ibc = _csAccessor.GetConexionIBC(); }
        catch (Exception) { return new CacheFiscalInfo { Disponible = false, Error = "No se pudo obtener la ConexionIBC de la empresa; no se actualiza el cache fiscal." }; }
        if (string.IsNullOrWhiteSpace(ibc))
            return new CacheFiscalInfo { Disponible = false, Error = "Empresa sin ConexionIBC configurada o con el mismo saldo MAIN; no se actualiza el cache fiscal." };
        // Forces a 30-second connect timeout. If the builder cannot parse the string, it is kept
        // unchanged and any problem surfaces at OpenAsync.
        try { ibc = new Microsoft.Data.SqlClient.SqlConnectionStringBuilder(ibc) { ConnectTimeout = 30 }.ConnectionString; } catch { }

        // Facturación por cliente: última factura, total de los últimos 12 meses y número de comprobantes vigentes.
        List<(int Issuer, DateTime? Fecha, decimal Total, int S)> comps = new();
        // All IBC reads sit inside this try, so a connection or query failure returns an error
        // before the cache is modified.
        try
        {
            using var ori = new Microsoft.Data.SqlClient.SqlConnection(ibc);
            await ori.OpenAsync();
            // Quick probe with an 8-second timeout for any row in facturacion.dbo.Comprobante.
            // When there are none, the method stops and the existing cache stays as it was.
            int cols = await ori.ExecuteScalarAsync<int>(
                @"SELECT CASE WHEN EXISTS(SELECT 1 FROM facturacion.dbo.Comprobante) THEN 1 ELSE 0 END", null, commandTimeout: 8);
            if (cols == 0)
                return new CacheFiscalInfo { Disponible = false, Error = "El IBC de la empresa es el espejo MAIN (no contiene facturacion.dbo.fiscal_revelado); no se actualiza el cache fiscal." };
            // Aggregates per Issuer from the JSON in Payload.Documents, keeping relation types 1
            // and 4 and dropping the listed cancelled statuses. Fecha is the latest voucher date.
            // Total sums only the last 12 months, with unparsable totals as 0. S counts every
            // voucher regardless of age. Dates that fail TRY_CAST are ignored by MAX and the
            // window.
            var rows = await ori.QueryAsync(
                @"SELECT bnf.Issuer AS Issuer,
                         MAX(TRY_CAST(c.Date AS DATETIME)) AS Fecha,
                         SUM(CASE WHEN TRY_CAST(c.Date AS DATETIME) >= DATEADD(month, -12, GETDATE())
                                  THEN ISNULL(TRY_CAST(c.Total AS DECIMAL(18,2)), 0) ELSE 0 END) AS Total,
                         COUNT(*) AS S
                  FROM facturacion.dbo.Payload   p
                  CROSS APPLY OPENJSON(p.Documents) WITH (Issuer INT '$.Issuer', IdRelType INT '$.IdRelType') bnf
                  JOIN facturacion.dbo.Comprobante c ON c.BucketName = p.BucketName
                  JOIN enlace.CfdiStatus            s ON s.Id = c.CfdiStatus
                  WHERE bnf.IdRelType IN (1,4)
                    AND s.Name NOT IN ('Cancelado','CanceladoSinAcuse','CanceladoConAcuse','CanceladoConAceptacion','CanceladoSinAceptacion')
                  GROUP BY bnf.Issuer", null, commandTimeout: 300);
            // Dynamic rows are cast into tuples, and a null Total becomes 0.
            comps = rows.Select(r => ((int)r.Issuer, (DateTime?)r.Fecha, (decimal)(r.Total ?? 0m), (int)r.S)).ToList();
        }
        catch (Exception) { return new CacheFiscalInfo { Disponible = false, Error = "Error consultando el IBC (CFDI) de la empresa." }; }

        // Only this company's rows are deleted; other companies' cache stays intact. Issuer is
        // stored as idCliente, which TenantWhere matches against c.id.
        await c.ExecuteAsync("DELETE FROM fiscal_revelado_prospect WHERE IdEmpresa=@emp", new { emp });
        // One INSERT per aggregated client; an empty result leaves the company with no cached
        // rows.
        foreach (var r in comps)
        {
            await c.ExecuteAsync(
                @"INSERT INTO fiscal_revelado_prospect (IdEmpresa, idCliente, UltimaFactura, FacturacionUlt12m, NumFacturas, FechaActualizacion)
                  VALUES (@emp, @beid, @ult, @total, @num, GETDATE())",
                new { beid = r.Issuer, emp, ult = r.Fecha, total = r.Total, num = r.S });
        }
        // Disponible is false when nothing was written. The returned timestamp is UTC, while
        // stored FechaActualizacion comes from the server's GETDATE.
        return new CacheFiscalInfo { Disponible = comps.Count > 0, TotalClientes = comps.Count, UltimaActualizacion = DateTime.UtcNow };
    }

    /// <summary>Validación de segmento: devuelve la cuenta total, la cuenta con correo válido
    /// y una muestra acotada (TOP 5).</summary>
    public async Task<SegmentoPreview> PrevisualizarAsync(FiltroSegmento f)
    {
        // A null filter becomes an empty one, which selects the clientes shape because Fuente is
        // null.
        f ??= new FiltroSegmento();
        var p = new DynamicParameters();
        using var c = _db.AbrirMaestra();
        if (TieneFiltroFiscal(f))
        {
            bool nivelContacto = f.NivelContacto;
            // The licence lookup runs only when a day count is set; otherwise null is passed and
            // the licence filter is left out.
            var empresas = f.LicenciaPorVencerDias is int dias
                ? await _soporte.EmpresasConLicenciaPorVencerAsync(dias)
                : null;
            string empresaActiva = _company.EmpresaActual;
            // The cache is queried only when a billing filter exists. Otherwise the false value is
            // ignored because TenantWhere's filtraFiscal is also false.
            bool cacheFiscalOk = (f.FacturacionMinima is decimal || f.InactivoDiasSinFacturar is int)
                && await CacheFiscalDisponibleAsync(c, empresaActiva);
            string from = FromSegmento(nivelContacto);
            string where = TenantWhere(f, p, false, empresas, cacheFiscalOk, nivelContacto, empresaActiva);
            // The total count does not require an email (exigirCorreo false).
            var t2 = await c.ExecuteScalarAsync<int>("SELECT COUNT(*) " + from + " " + where, p);
            // Rebuilds the clause with exigirCorreo. Adding the same names again to p replaces
            // them with identical values.
            string whereCorreo = TenantWhere(f, p, true, empresas, cacheFiscalOk, nivelContacto, empresaActiva);
            var v2 = await c.ExecuteScalarAsync<int>("SELECT COUNT(*) " + from + " " + whereCorreo, p);
            // The sample takes the address from additional data at contact level, or from the
            // contact row otherwise, trimmed and lowercased. ORDER BY c.id keeps the five rows
            // stable.
            string select = nivelContacto
                ? "SELECT TOP 5 c.id AS IdCliente, ISNULL(c.nombre,'') AS Nombre, LOWER(LTRIM(RTRIM(a.Email))) AS Email"
                : "SELECT TOP 5 c.id AS IdCliente, ISNULL(c.nombre,'') AS Nombre, LOWER(LTRIM(RTRIM(ct.email))) AS Email";
            var s2 = await c.QueryAsync($"{select} {from} {whereCorreo} ORDER BY c.id", p);
            return new SegmentoPreview { Total = t2, ConCorreo = v2, Muestra = s2.ToList() };
        }
        var where3 = FiltroWhere(f, p);
        var Total3 = await c.ExecuteScalarAsync<int>("SELECT COUNT(*) FROM clientes c" + where3, p);
        // The with-email count requires '@' and excludes any address listed in decartes_email or
        // supresion_email.
        var ConCorreo3 = await c.ExecuteScalarAsync<int>(
            "SELECT COUNT(*) FROM clientes c" + where3 +
            " AND c.Email IS NOT NULL AND c.Email LIKE '%@%' AND c.Email NOT IN (SELECT email FROM decartes_email UNION ALL SELECT email FROM supresion_email)", p);
        // The sample here holds only distinct lowercased addresses, without id or name, and has no
        // ORDER BY.
        var Muestra3 = await c.QueryAsync(
            "SELECT DISTINCT TOP 5 LOWER(c.Email) AS Email FROM clientes c" + where3 +
            " AND c.Email IS NOT NULL AND c.Email LIKE '%@%' AND c.Email NOT IN (SELECT email FROM decartes_email UNION ALL SELECT email FROM supresion_email)", p);
        return new SegmentoPreview { Total = Total3, ConCorreo = ConCorreo3, Muestra = Muestra3.ToList() };
    }

    /// <summary>
    /// Lists every campaign newest first, including its counter columns.
    /// </summary>
    public async Task<IReadOnlyList<CampanaListItem>> ListarAsync()
    {
        using var c = _db.AbrirMaestra();
        var rows = await c.QueryAsync<CampanaListItem>(
            @"SELECT id AS IdCampana, Nombre, Estado, Enviados, Abiertos, Clics, FechaCreacion, FechaEnvio
              FROM marketing_campanas ORDER BY FechaCreacion DESC");
        return rows.ToList();
    }

    public async Task<CampanaDto?> GetAsync(int id)
    {
        using var c = _db.AbrirMaestra();
        var row = await c.QueryFirstOrDefaultAsync(
            @"SELECT id AS IdCampana, Nombre, Asunto, CuerpoHtml, CuerpoTexto, FiltroSegmento, Estado, EmpresaOrigen
              FROM marketing_campanas WHERE id = @id", new { id });
        // Returns null when no campaign has this id.
        if (row is null) return null;
        // Text columns are read with "as string" so database nulls become null. DeserializarFiltro
        // never returns null, so Filtro is always set.
        return new CampanaDto
        {
            IdCampana     = row.IdCampana,
            Nombre        = row.Nombre,
            Asunto        = row.Asunto,
            CuerpoHtml    = row.CuerpoHtml as string,
            CuerpoTexto   = row.CuerpoTexto as string,
            Estado        = row.Estado as string,
            EmpresaOrigen = row.EmpresaOrigen as string,
            Filtro        = DeserializarFiltro(row.FiltroSegmento as string),
        };
    }

    public async Task<int> CrearAsync(CampanaDto d, string usuario)
    {
        using var c = _db.AbrirMaestra();
        // New campaigns start as 'Borrador'. SCOPE_IDENTITY in the same batch returns the new id,
        // and the filter is stored as JSON.
        return await c.ExecuteScalarAsync<int>(
            @"INSERT INTO marketing_campanas (Nombre, Asunto, CuerpoHtml, CuerpoTexto, FiltroSegmento, Estado, FechaCreacion, CreadoPor)
              VALUES (@Nombre, @Asunto, @CuerpoHtml, @CuerpoTexto, @Filtro, 'Borrador', GETDATE(), @usuario); SELECT SCOPE_IDENTITY();",
            new { d.Nombre, d.Asunto, d.CuerpoHtml, d.CuerpoTexto, Filtro = SerializarFiltro(d.Filtro), usuario });
    }

    public async Task ActualizarAsync(CampanaDto d)
    {
        using var c = _db.AbrirMaestra();
        // Updates content and filter only; state, counters and EmpresaOrigen stay as they are. An
        // unknown id updates nothing and raises no error.
        await c.ExecuteAsync(
            @"UPDATE marketing_campanas SET Nombre=@Nombre, Asunto=@Asunto, CuerpoHtml=@CuerpoHtml, CuerpoTexto=@CuerpoTexto, FiltroSegmento=@Filtro
              WHERE id=@IdCampana",
            new { d.Nombre, d.Asunto, d.CuerpoHtml, d.CuerpoTexto, Filtro = SerializarFiltro(d.Filtro), d.IdCampana });
    }

    /// <summary>Marca la campaña como 'Enviando' para que la procese el servicio en segundo plano.</summary>
    public async Task<EnvioCampanaResult> EnviarAsync(int idCampana, string usuario)
    {
        // Validates existence and subject before changing state, so an invalid campaign is never
        // queued.
        var camp = await GetAsync(idCampana);
        if (camp is null) return new EnvioCampanaResult { Ok = false, Error = "Campaña no encontrada." };
        if (string.IsNullOrWhiteSpace(camp.Asunto)) return new EnvioCampanaResult { Ok = false, Error = "La campaña debe tener asunto." };

        using (var c = _db.AbrirMaestra())
        {
            // Transición de estado con guarda en WHERE (evita envíos duplicados por doble clic o condición de carrera)
            var encolado = await c.ExecuteAsync(
                @"UPDATE marketing_campanas SET Estado = 'Enviando', EmpresaOrigen = @emp
                  WHERE id = @id AND Estado IN ('Borrador','Completada')",
                new { id = idCampana, emp = _company.EmpresaActual });
            // Zero rows also means the campaign exists but is in another state, such as already
            // 'Enviando'. EmpresaOrigen records the company active at this moment for later
            // processing.
            if (encolado == 0) return new EnvioCampanaResult { Ok = false, Error = "Campaña ya en envío" };
        }

        // Nothing is sent here; ProcesarEncoladaAsync resolves recipients and queues the emails.
        return new EnvioCampanaResult { Ok = true, Encolada = true };
    }

    public async Task<EnvioCampanaResult> ProcesarEncoladaAsync(int idCampana)
    {
        // The campaign is re-read and the subject rechecked, because content may have changed
        // since it was queued.
        var camp = await GetAsync(idCampana);
        if (camp is null) return new EnvioCampanaResult { Ok = false, Error = "Campaña no encontrada." };
        if (string.IsNullOrWhiteSpace(camp.Asunto)) return new EnvioCampanaResult { Ok = false, Error = "La campaña debe tener asunto." };
        // A stored filter is always non-null after GetAsync; the fallback covers the type's
        // nullability.
        FiltroSegmento f = camp.Filtro ?? new FiltroSegmento();
        var p = new DynamicParameters();
        bool filtroFiscal = TieneFiltroFiscal(f);
        List<dynamic> destinatarios;
        using (var cn = _db.AbrirMaestra())
        {
            if (filtroFiscal)
            {
                bool nivelContacto = f.NivelContacto;
                IReadOnlyList<int>? empresasxLic = f.LicenciaPorVencerDias is int dias ? await _soporte.EmpresasConLicenciaPorVencerAsync(dias) : null;
                // Uses the company recorded when queued, falling back to the currently active one.
                string emp = camp.EmpresaOrigen ?? _company.EmpresaActual;
                bool cacheFiscalOk = (f.FacturacionMinima is decimal || f.InactivoDiasSinFacturar is int)
                    && await CacheFiscalDisponibleAsync(cn, emp);
                string from = FromSegmento(nivelContacto);
                // Sending always requires an email, unlike the preview total.
                string filtroWhere = TenantWhere(f, p, true, empresasxLic, cacheFiscalOk, nivelContacto, emp);
                string cols = nivelContacto
                    ? "SELECT c.id AS IdCliente, LOWER(LTRIM(RTRIM(a.Email))) AS Email, ISNULL(c.nombre,'') AS Nombre, ISNULL(c.organizacion,'') AS Organizacion"
                    : "SELECT c.id AS IdCliente, LOWER(LTRIM(RTRIM(ct.email))) AS Email, ISNULL(c.nombre,'') AS Nombre, ISNULL(c.organizacion,'') AS Organizacion";
                // porEmpresa is appended after the WHERE and restricts recipients to the origin
                // company; a blank company adds no restriction.
                string porEmpresa = "";
                if (!string.IsNullOrWhiteSpace(emp))
                {
                    porEmpresa = " AND c.idEmpresa = @EmpresaOrigen";
                    p.Add("EmpresaOrigen", emp);
                }
                destinatarios = (await cn.QueryAsync($"{cols} {from} {filtroWhere}{porEmpresa}", p)).ToList();
            }
            else
            {
                string filtroWhere = FiltroWhere(f, p);
                // pp starts from p's parameters and adds EmpresaOrigen. The "IS NULL OR" condition
                // means a null origin reaches clients of every company.
                var pp = new DynamicParameters(p);
                pp.Add("EmpresaOrigen", camp.EmpresaOrigen);
                // This shape returns IdProspecto instead of IdCliente and an empty organisation,
                // which decides which id is stored per send.
                destinatarios = (await cn.QueryAsync(
                    "SELECT c.id AS IdProspecto, LOWER(LTRIM(RTRIM(c.Email))) AS Email, ISNULL(c.nombre,'') AS Nombre, '' AS Organizacion FROM clientes c" + filtroWhere +
                    " AND c.Email IS NOT NULL AND c.Email LIKE '%@%' AND c.Email NOT IN (SELECT email FROM decartes_email UNION ALL SELECT email FROM supresion_email)" +
                    " AND (@EmpresaOrigen IS NULL OR c.idEmpresa = @EmpresaOrigen)", pp)).ToList();
            }
        }

        // suprimidos counts only addresses rejected by the outbox suppression check; skipped
        // duplicates are not counted.
        int enviados = 0, suprimidos = 0;
        // Holds each address already processed. Add returns false on a case-insensitive repeat, so
        // each address gets at most one email.
        var suprimEmails = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        foreach (var d in destinatarios)
        {
            string mail = ((string)d.Email).Trim();
            if (!suprimEmails.Add(mail)) continue;
            // Suppressed addresses get no outbox entry and no pending-send row.
            if (await _outbox.EstaSuprimidoAsync(mail)) { suprimidos++; continue; }
            string? nombre = d.Nombre as string;
            // Placeholder values, keyed case-insensitively. primernombre is the first
            // space-separated word of the name.
            var ctx = new Dictionary<string, string?>(StringComparer.OrdinalIgnoreCase)
            {
                ["nombre"] = nombre,
                ["primernombre"] = PrimerNombre(nombre),
                ["organizacion"] = d.Organizacion as string,
                ["email"] = mail
            };
            int? idProspecto = filtroFiscal ? null : (int?)d.IdProspecto;
            int? idCliente = filtroFiscal ? (int?)d.IdCliente : null;
            // The subject has placeholders replaced, then CR/LF turned into spaces. The HTML body
            // receives HTML-encoded values so names cannot add markup, and the text body receives
            // raw values. The outbox origin is tagged "Campaña:{id}".
            long outboxId = await _outbox.EncolarEmailAsync(new EncolarEmailRequest
            {
                Destinatario = mail,
                Asunto = SanitizeSubject(SustituirVariables(camp.Asunto, ctx)),
                CuerpoHtml = SustituirVariables(camp.CuerpoHtml, ctx.ToDictionary(k => k.Key, k => (string?)System.Web.HttpUtility.HtmlEncode(k.Value ?? ""), StringComparer.OrdinalIgnoreCase)),
                CuerpoTexto = SustituirVariables(camp.CuerpoTexto, ctx),
                IdProspecto = idProspecto,
                PermiteBaja = true
            }, creadoPor: $"Campaña:{idCampana}");
            // The outbox id comes first so it can be stored. Each pending row is written on its
            // own new connection.
            using var ec = _db.AbrirMaestra();
            await ec.ExecuteAsync(
                @"INSERT INTO marketing_envios_pendientes (idCampana, idOutbox, idProspecto, idCliente, Estado, Intentos) VALUES (@ic, @im, @ip, @ie, 'Pendiente', 0)",
                new { ic = idCampana, im = outboxId, ip = idProspecto, ie = idCliente });
            // enviados counts queued emails, not delivered ones.
            enviados++;
        }
        using var cu = _db.AbrirMaestra();
        // Counters and 'Completada' are written only while the campaign is still 'Enviando'; if
        // the state changed meanwhile, the queued emails stay but the counters are not saved.
        await cu.ExecuteAsync(
            @"UPDATE marketing_campanas SET Enviados = @env, Suprimidos = @sup, FechaEnvio = GETDATE(), Estado = 'Completada' WHERE id = @id AND Estado = 'Enviando'",
            new { env = enviados, sup = suprimidos, id = idCampana });
        return new EnvioCampanaResult { Ok = true, Enviados = enviados, Suprimidos = suprimidos };
    }

    public async Task<CampanaReporte> ReporteAsync(int idCampana)
    {
        using var c = _db.AbrirMaestra();
        // The sent count comes from pending rows marked 'Enviado', not from the campaign's
        // Enviados column.
        var enviados = await c.ExecuteScalarAsync<int>(
            "SELECT COUNT(*) FROM marketing_envios_pendientes WHERE idCampana = @id AND Estado = 'Enviado'", new { id = idCampana });
        int aperturas = 0, clics = 0;
        try
        {
            // Every tracking event row is counted, so repeated opens or clicks by one recipient
            // each add one.
            aperturas = await c.ExecuteScalarAsync<int>(
                "SELECT COUNT(*) FROM marketing_tracking_eventos t INNER JOIN marketing_envios_pendientes ep ON ep.id = t.idEnvio WHERE ep.idCampana = @id AND t.Tipo = 'open'", new { id = idCampana });
            clics = await c.ExecuteScalarAsync<int>(
                "SELECT COUNT(*) FROM marketing_tracking_eventos t INNER JOIN marketing_envios_pendientes ep ON ep.id = t.idEnvio WHERE ep.idCampana = @id AND t.Tipo = 'click'", new { id = idCampana });
        }
        catch { /* tabla de tracking aún no provisionada */ }
        // If a tracking query fails, the counts stay at whatever was reached: both zero, or opens
        // only when the click query failed.
        return new CampanaReporte { Enviados = enviados, Aperturas = aperturas, Clics = clics };
    }

    /// <summary>Sanea el asunto reemplazando CR/LF por espacios.</summary>
    private static string? SanitizeSubject(string? s) =>
        s?.Replace("\r", " ").Replace("\n", " ");

    /// <summary>Primera palabra del nombre, o null si está vacío.</summary>
    private static string? PrimerNombre(string? n) =>
        string.IsNullOrWhiteSpace(n) ? null : n.Trim().Split(' ')[0];

    /// <summary>
    /// Replaces "&lt;&lt;&lt;key&gt;&gt;&gt;" and "&lt;&lt;&lt; key &gt;&gt;&gt;", with exactly one
    /// space each side. Matching in the template is case-sensitive and ordinal, and unknown
    /// placeholders remain. Example: "Hola &lt;&lt;&lt;primernombre&gt;&gt;&gt;" with nombre "Ana
    /// López" gives "Hola Ana". A blank template, or one without "&lt;&lt;&lt;", is returned
    /// unchanged.
    /// </summary>
    private static string? SustituirVariables(string? template, Dictionary<string, string?> ctx)
    {
        if (string.IsNullOrWhiteSpace(template) || template.IndexOf("<<<", StringComparison.Ordinal) < 0)
            return template;
        foreach (var kv in ctx)
        {
            var val = kv.Value ?? "";
            template = template
                .Replace($"<<<{kv.Key}>>>", val)
                .Replace($"<<< {kv.Key} >>>", val);
        }
        return template;
    }

    private static string SerializarFiltro(FiltroSegmento? f)
    {
        // A null filter is stored as an empty filter's JSON, and a serialization failure stores
        // "{}".
        try { return JsonSerializer.Serialize(f ?? new FiltroSegmento()); }
        catch { return "{}"; }
    }

    private static FiltroSegmento DeserializarFiltro(string? json)
    {
        // Blank text, JSON null or invalid JSON all give an empty filter, so a damaged column
        // never prevents loading a campaign.
        if (string.IsNullOrWhiteSpace(json)) return new FiltroSegmento();
        try { return JsonSerializer.Deserialize<FiltroSegmento>(json) ?? new FiltroSegmento(); }
        catch { return new FiltroSegmento(); }
    }
}
