/*
 * Builds a company's support-driven health score and attention list, its live client value, and a
 * 360 view by mixing SQL queries run here with figures from the support service. It lists
 * companies with search and status filters and works out each company's sales territory in memory.
 * Territory lookup tries postal code first, then city, then state, and the first territory in
 * MaxID order that matches wins. It also saves companies and finds other live companies with the
 * same tax ID. A separate check blocks deletion while linked records exist, and deletion itself
 * runs in one transaction.
 */
using EnlaceComercialPro.Services.Crm;
using System.Data;
using System.Text;
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Modelos;
using EnlaceComercialPro.Modulos.Soporte.Servicios;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Empresas;

/// <summary>Ficha 360 y CRUD de empresas.</summary>
public class EmpresasRepository : IEmpresasRepository
{
    /// <summary>
    /// Source of connections: every public method that touches SQL opens its own connection and
    /// disposes it when the method ends.
    /// </summary>
    private readonly ICrmDbContext db;
    /// <summary>
    /// Support service that supplies tickets, licenses and policies; the cockpit, client value, 360
    /// view and delete check all read their support figures from it.
    /// </summary>
    private readonly ISoporteConsultasService soporte;

    public EmpresasRepository(ICrmDbContext db, ISoporteConsultasService soporte)
    { this.db = db; this.soporte = soporte; }

    /// <summary>Cockpit <b>en vivo</b> de una empresa: health score con sus factores y la lista de
    /// atencion (licencias y polizas por renovar, tickets urgentes y cotizaciones activas).
    /// Score 0 si la empresa no existe.</summary>
    public async Task<CockpitDto> CockpitDeAsync(int idEmpresa)
    {
        // When no active company has this id, the result is score 0, "En riesgo" and no factors or
        // alerts.
        using var c = db.OpenConnection();
        var dto = new CockpitDto();
        var empresa = await c.QueryFirstOrDefaultAsync<Empresa>(
            "SELECT BusinessEntityID, RFC FROM dbo.Empresas WHERE BusinessEntityID = @id AND Activo = 1", new { id = idEmpresa });
        if (empresa is null)
        {
            dto.Score = 0;
            dto.Nivel = "En riesgo";
            return dto;
        }

        // Parameters for the quote query; beOk lets the SQL test the company's BusinessEntityID
        // only when it has a value.
        var filtro = new
        {
            id = idEmpresa,
            beId = empresa.BusinessEntityID,
            rfc = empresa.RFC,
            beOk = empresa.BusinessEntityID.HasValue ? 1 : 0,
            rfcOk = string.IsNullOrWhiteSpace(empresa.RFC) ? 0 : 1
        };
        // Day counts in the alerts compare calendar dates only, since both sides drop their time
        // of day.
        var hoy = DateTime.Today;

        var r = await soporte.CockpitEmpresaAsync(idEmpresa);

        IEnumerable<CotizacionActiva> cotizaciones = Array.Empty<CotizacionActiva>();
        // The open-quote lookup runs only for positive ids. If it fails, the cockpit is still
        // built, just without quote alerts.
        if (idEmpresa > 0)
        {
            try
            {
                // TOP 1 with newest first means at most one quote alert: the latest active quote
                // that has no order yet.
                cotizaciones = await c.QueryAsync<CotizacionActiva>(@"
SELECT TOP 1 IdCotizacion, FolioWeb, FechaCreacion, VigenciaDias, IdPedidoGenerado
FROM dbo.CotizacionesPerseoCrm
WHERE Activa = 1 AND IdPedidoGenerado IS NULL
  AND (BusinessEntityID = @id OR (@beOk = 1 AND BusinessEntityID = @beId))
ORDER BY FechaCreacion DESC", filtro);
            }
            catch { }
        }

        // Each factor has a per-item weight and a cap. Eight open tickets give min(64, 30) = 30
        // points off, so further tickets add nothing.
        var penTickets = Math.Min(r.TicketsAbiertos * 8, 30);
        var penUrgentes = Math.Min(r.TicketsUrgentes * 6, 12);
        var penLicVencer = Math.Min(r.LicenciasPorVencer30 * 5, 20);
        var penPolVencer = Math.Min(r.PolizasPorVencer30 * 4, 12);
        var bonoLic = Math.Min(r.LicenciasActivas * 3, 15);
        var bonoPol = Math.Min(r.PolizasActivas * 3, 10);

        // The factor list shows raw points, so the points listed can add up to more than the
        // clamped score.
        dto.Factores.Add(new CockpitFactor { Etiqueta = "Base", Puntos = 100 });
        if (bonoLic > 0)
            dto.Factores.Add(new CockpitFactor { Etiqueta = "Licencias activas", Puntos = bonoLic, Detalle = $"{r.LicenciasActivas} activa(s)" });
        if (bonoPol > 0)
            dto.Factores.Add(new CockpitFactor { Etiqueta = "Polizas activas", Puntos = bonoPol, Detalle = $"{r.PolizasActivas} activa(s)" });
        if (penTickets > 0)
            dto.Factores.Add(new CockpitFactor { Etiqueta = "Tickets abiertos", Puntos = -penTickets, Detalle = $"{r.TicketsAbiertos} abierto(s)" });
        if (penUrgentes > 0)
            dto.Factores.Add(new CockpitFactor { Etiqueta = "Tickets urgentes", Puntos = -penUrgentes, Detalle = $"{r.TicketsUrgentes} urgente(s)" });
        if (penLicVencer > 0)
            dto.Factores.Add(new CockpitFactor { Etiqueta = "Licencias por vencer", Puntos = -penLicVencer, Detalle = $"{r.LicenciasPorVencer30} por vencer" });
        if (penPolVencer > 0)
            dto.Factores.Add(new CockpitFactor { Etiqueta = "Polizas por vencer", Puntos = -penPolVencer, Detalle = $"{r.PolizasPorVencer30} por vencer" });

        // Example: 2 open tickets (-16), 1 urgent (-6) and 1 active license (+3) give 100 + 3 - 16
        // - 6 = 81, which is "Bueno". With no penalties the clamp brings any bonus back to 100, so
        // bonuses only make up for penalties.
        var score = 100 + bonoLic + bonoPol - penTickets - penUrgentes - penLicVencer - penPolVencer;
        if (score < 0) score = 0; if (score > 100) score = 100;
        dto.Score = score;
        // Levels: 85 to 100 is "Excelente", 70 to 84 is "Bueno", and lower is "En riesgo".
        dto.Nivel = score >= 85 ? "Excelente" : score >= 70 ? "Bueno" : "En riesgo";

        foreach (var lic in r.LicenciasPorRenovar)
        {
            // A license with no expiry date counts as 999 days, which makes it "baja". One that
            // has already expired has negative days and is "alta".
            var dias = lic.FechaVencimiento.HasValue ? (lic.FechaVencimiento.Value.Date - hoy).Days : 999;
            var severidad = dias <= 15 ? "alta" : dias <= 30 ? "media" : "baja";
            // The price shown is the estimated renewal value, or the monthly cost if there is
            // none, or 0 if both are missing.
            var precio = lic.ValorRenovacionEstimado ?? lic.CostoMensual.GetValueOrDefault();
            dto.Atencion.Add(new CockpitAlerta
            {
                Severidad = severidad,
                Icono = "bi-key",
                Texto = $"Licencia {lic.Producto} vence el {lic.FechaVencimiento:dd/MM/yyyy} ({dias} dias)",
                Accion = "Renovar",
                IdLicencia = lic.IdLicencia,
                Producto = lic.Producto,
                Precio = precio,
            });
        }

        foreach (var pol in r.PolizasPorRenovar)
        {
            // Policies have only two severities: "alta" within 15 days, otherwise "media".
            var dias = pol.FechaVencimiento.HasValue ? (pol.FechaVencimiento.Value.Date - hoy).Days : 999;
            dto.Atencion.Add(new CockpitAlerta
            {
                Severidad = dias <= 15 ? "alta" : "media",
                Icono = "bi-shield-check",
                Texto = $"Poliza {pol.Nombre} vence el {pol.FechaVencimiento:dd/MM/yyyy} ({dias} dias)",
                Accion = "Ver poliza",
                Url = "/Soporte/Polizas",
            });
        }

        foreach (var t in r.TicketsUrgentesAbiertos)
        {
            // Here the days are counted backward from today to when the ticket was created, and
            // are 0 when the creation date is missing.
            var dias = t.FechaCreacion.HasValue ? (hoy - t.FechaCreacion.Value.Date).Days : 0;
            dto.Atencion.Add(new CockpitAlerta
            {
                Severidad = "alta",
                Icono = "bi-exclamation-triangle",
                Texto = $"Ticket #{t.IdTicket} ({t.Prioridad}): {t.Titulo} (abierto hace {dias} dias)",
                Accion = "Ver ticket",
                Url = $"/Soporte/Tickets/Detalle/{t.IdTicket}",
            });
        }

        foreach (var cot in cotizaciones)
        {
            // When the web folio is blank, the quote is labeled with "#" and its id, for example
            // "#1042".
            var folio = !string.IsNullOrWhiteSpace(cot.FolioWeb) ? cot.FolioWeb : "#" + cot.IdCotizacion.ToString();
            dto.Atencion.Add(new CockpitAlerta
            {
                Severidad = "media",
                Icono = "bi-file-earmark-text",
                Texto = string.Concat("Cotizacion ", folio, " activa sin pedido"),
                Accion = "Ver cotizacion",
                Url = $"/Crm/Cotizaciones/Detalle/{cot.IdCotizacion}",
            });
        }

        // OrderBy is stable, so within one severity the alerts keep the order they were added in:
        // licenses, policies, tickets, then quotes.
        dto.Atencion = dto.Atencion.OrderBy(a => OrdenSeveridad(a.Severidad)).ToList();
        return dto;
    }

    /// <summary>Valor del Cliente en vivo: cliente desde, licencias/polizas vigentes, MRR y
    /// valor de renovacion a 90 dias.</summary>
    public async Task<ValorClienteDto> ValorCrmDeAsync(int idEmpresa)
    {
        // Shape of the result: ClienteDesde comes from this database, and the counts and money
        // figures come from the support service.
        using var c = db.OpenConnection();
        var v = new ValorClienteDto();
        try
        {
            // MIN returns NULL when there are no active licenses with a start date, so
            // ClienteDesde stays null in that case as well as when the query fails.
            v.ClienteDesde = await c.ExecuteScalarAsync<DateTime?>(
                "SELECT MIN(CAST(FechaInicio AS date)) FROM dbo.Licencias " +
                "WHERE IdEmpresa = @id AND Activo = 1 AND FechaInicio IS NOT NULL", new { id = idEmpresa });
        }
        catch { /* sin fecha de licencia: 'Cliente desde' no aplica */ }

        var s = await soporte.ValorEmpresaAsync(idEmpresa);
        // MRR is the sum of license and policy monthly revenue. The 90-day renewal value adds the
        // two renewal totals in the same way.
        var m = s.MrrLicencias + s.MrrPolizas;
        var r = s.RenovacionLicencias90 + s.RenovacionPolizas90;
        v.LicenciasVigentes = s.LicenciasVigentes;
        v.PolizasVigentes = s.PolizasVigentes;
        v.Mrr = m;
        v.RenovacionValor90 = r;
        return v;
    }

    /// <summary>Normaliza un texto para comparar territorios: minusculas, sin acentos y con espacios recortados.</summary>
    private static string NormalizarParaTerritorio(string? s)
    {
        // Empty, null or whitespace input becomes "", and callers treat "" as "no value to match".
        if (string.IsNullOrWhiteSpace(s)) return "";
        // FormD splits accented letters into a base letter plus a combining mark. The loop below
        // drops those marks, so "  Querétaro " becomes "queretaro".
        var t = s.Trim().ToLowerInvariant().Normalize(NormalizationForm.FormD);
        var sb = new StringBuilder();
        foreach (var ch in t)
            if (System.Globalization.CharUnicodeInfo.GetUnicodeCategory(ch) != System.Globalization.UnicodeCategory.NonSpacingMark)
                sb.Append(ch);
        return sb.ToString();
    }

    /// <summary>Alguna entrada de la lista separada por comas coincide (normalizada) con el valor? Lista o valor vacios no coinciden.</summary>
    private static bool Contiene(string? csv, string? valorNorm)
    {
        if (string.IsNullOrWhiteSpace(csv) || string.IsNullOrEmpty(valorNorm)) return false;
        // Entries are normalized one by one. Empty entries become "", which never equals the
        // non-empty value, so stray commas are harmless.
        foreach (var p in csv.Split(',', StringSplitOptions.None))
            if (NormalizarParaTerritorio(p) == valorNorm) return true;
        return false;
    }

    /// <summary>La lista tiene el CP, sea dentro de un rango "desde-hasta" o como valor exacto?</summary>
    private static bool TieneCPEnRango(string? csv, string? cp)
    {
        if (string.IsNullOrWhiteSpace(csv) || string.IsNullOrWhiteSpace(cp)) return false;
        var cpTrim = cp.Trim();
        // A postal code that is not numeric leaves cpNum at 0, so only exact string matches are
        // possible for it.
        _ = int.TryParse(cpTrim, out var cpNum);
        foreach (var p in csv.Split(',', StringSplitOptions.None))
        {
            var tk = p.Trim();
            if (tk.Length == 0) continue;
            var dash = tk.IndexOf('-');
            // A token with a dash after its first character is read as an inclusive range when
            // cpNum is positive. "44100-44199" matches "44150" because 44100 <= 44150 <= 44199.
            // Any other token must equal the trimmed postal code exactly.
            if (dash > 0 && cpNum > 0)
            {
                if (int.TryParse(tk[..dash].Trim(), out var d) && int.TryParse(tk[(dash + 1)..].Trim(), out var h) && cpNum >= d && cpNum <= h)
                    return true;
            }
            else if (tk == cpTrim) return true;
        }
        return false;
    }

    /// <summary>Busca el territorio por CP, luego ciudad y luego estado. Regresa el territorio o null.</summary>
    private static Territorio? BuscarTerritorioPorLugar(IEnumerable<Territorio> territorios, string? estado, string? ciudad, string? cp)
    {
        // Makes the sequence a list once, because it may be walked up to three times.
        var lista = territorios as IList<Territorio> ?? new List<Territorio>(territorios);
        // Postal code comes first, so a company whose postal code falls in territory A and whose
        // city is listed in territory B gets A. Within each pass the first territory in list order
        // wins.
        foreach (var t in lista) if (TieneCPEnRango(t.CodigosPostales, cp)) return t;
        var ciudadNorm = NormalizarParaTerritorio(ciudad);
        if (ciudadNorm.Length > 0)
            foreach (var t in lista) if (Contiene(t.Ciudades, ciudadNorm)) return t;
        var estadoNorm = NormalizarParaTerritorio(estado);
        if (estadoNorm.Length > 0)
            foreach (var t in lista) if (Contiene(t.Estados, estadoNorm)) return t;
        return null;
    }

    /// <summary>Listado filtrado de empresas (busqueda, sector, estatus).</summary>
    public async Task<IEnumerable<Empresa>> ListarAsync(string? texto, string? sector, string? estatus, string? soloDe = null, string? empresaOrigen = null, string? territorio = null)
    {
        using var c = db.OpenConnection();

        // Compat: en bases heredadas Estatus guarda el ESTADO (CDMX, Jalisco) y el estatus real es
        // StatusEmpresa (Activo/Inactivo/...). Para filtrar por estatus se usa StatusEmpresa.
        bool compat = false;
        try
        {
            // The check is cached per database under this key. It is true only when the
            // StatusEmpresa column exists and some Estatus values hold status words. If it fails,
            // compat stays false and Estatus is used.
            compat = await CrmCache.GetOrAddMetadataAsync(c.Database, "empresas_compat_estatus",
                () => c.ExecuteScalarAsync<int>(@"SELECT CASE WHEN EXISTS (SELECT 1 FROM sys.columns WHERE object_id = OBJECT_ID('dbo.Empresas') AND name = 'StatusEmpresa') AND EXISTS (SELECT 1 FROM dbo.Empresas WHERE ISNULL(Estatus,'') IN ('Activo','Inactivo','Suspendido','Baja')) THEN 1 ELSE 0 END")) > 0;
        }
        catch { }
        var estCol = compat ? "UPPER(e.StatusEmpresa)" : "UPPER(e.Estatus)";
        // StatusEmpresa is added to the select list only when compat is true, since it is only
        // known to exist then.
        var estRef = compat ? ", e.StatusEmpresa" : "";
        // The filters sit inside the derived table x so the outer WHERE can use the computed alias
        // EstatusCanon, which is uppercased. The status filter compares it against @estatus as
        // passed in.
        var sql = $@"SELECT * FROM (
                   SELECT e.BusinessEntityID, e.NombreComercial, e.RFC, e.Sector, e.Telefono, e.Email,
                   e.Estatus, e.Estado, e.Ciudad, e.CodigoPostal, {estCol} AS EstatusCanon{estRef},
                   (SELECT COUNT(*) FROM dbo.Contratos k WHERE k.IdEmpresa=e.BusinessEntityID)    AS Contratos,
                   (SELECT COUNT(*) FROM dbo.Licencias l WHERE l.IdEmpresa=e.BusinessEntityID AND l.Activo=1) AS Licencias
                   FROM dbo.Empresas e WHERE e.Activo = 1
                     AND (@texto   IS NULL OR e.NombreComercial LIKE @likeTexto OR e.RFC LIKE @likeTexto OR e.Sector LIKE @likeTexto OR ISNULL(e.LugaresIgualesAEmpresa,'') LIKE @likeTexto)
                     AND (@sector  IS NULL OR e.Sector = @sector)
                     AND (@soloDe IS NULL OR (COALESCE(NULLIF(e.AsignadoA,''), e.Encargado) = @soloDe AND NULLIF(e.AsignadoA,'') IS NOT NULL))
                     AND (@empresaOrigen IS NULL OR e.OrigenEmpresa = @empresaOrigen)) x
                   WHERE (@estatus IS NULL OR x.EstatusCanon = @estatus)
                   ORDER BY x.NombreComercial";
        // Whitespace-only filters become null, which turns their SQL condition off. soloDe is
        // passed unchanged, and only companies with a non-empty AsignadoA equal to it pass.
        // likeTexto wraps the raw search text in % so it matches anywhere.
        var r = await c.QueryAsync<Empresa>(sql, new
        {
            texto = string.IsNullOrWhiteSpace(texto) ? null : texto,
            sector = string.IsNullOrWhiteSpace(sector) ? null : sector,
            estatus = string.IsNullOrWhiteSpace(estatus) ? null : estatus,
            likeTexto = "%" + texto + "%",
            soloDe,
            empresaOrigen = string.IsNullOrWhiteSpace(empresaOrigen) ? null : empresaOrigen
        });
        var lista = r.ToList();

        // Enriquecer cada empresa con su TERRITORIO automaticamente por CP, ciudad y estado.
        try
        {
            // Territory names and primary users come back trimmed and uppercased. The list fields
            // come back as "" instead of NULL. Ordering by MaxID decides which territory wins when
            // several match.
            var terrs = (await c.QueryAsync<Territorio>(@"SELECT UPPER(LTRIM(RTRIM(Nombre))) AS Nombre, ISNULL(Estados,'') AS Estados, ISNULL(Ciudades,'') AS Ciudades, ISNULL(CodigosPostales,'') AS CodigosPostales, UPPER(LTRIM(RTRIM(ISNULL(UsuarioPrimario,'')))) AS UsuarioPrimario FROM dbo.ComercialTerritorios WHERE Activo=1 ORDER BY MaxID")).ToList();

            // With no active territories, no company gets a territory here.
            if (terrs.Count > 0)
                foreach (var e in lista)
                    e.Territorio = BuscarTerritorioPorLugar(terrs, e.Estado, e.Ciudad, e.CodigoPostal)?.Nombre;
        }
        catch { /* tablas de territorios pueden no existir aun */ }

        // The territory filter runs in memory, case-insensitively, after matching, because
        // territories are not stored on the company row.
        if (!string.IsNullOrWhiteSpace(territorio))
            lista = lista.Where(x => string.Equals(x.Territorio, territorio, StringComparison.OrdinalIgnoreCase)).ToList();

        return lista;
    }

    /// <summary>
    /// Territorios de la seccion Territorios (dbo.ComercialTerritorios) para filtros de UI.
    /// No cambia la asignacion comercial: solo lee los catalogos ya existentes.
    /// </summary>
    public async Task<IEnumerable<object>> ListarTerritoriosAsync()
    {
        // Rows come back as dynamic objects with aliased column names. Any failure gives an empty
        // list instead of an exception.
        using var c = db.OpenConnection();
        try
        {
            return await c.QueryAsync<object>(@"
                SELECT
                    MaxID AS IdTerritorio,
                    Nombre AS Territorio,
                    Color,
                    Tooltip,
                    Estados,
                    Ciudades,
                    CodigosPostales,
                    UsuarioPrimario
                FROM dbo.ComercialTerritorios
                WHERE Activo = 1
                ORDER BY MaxID");
        }
        catch { return Array.Empty<object>(); }
    }

    /// <summary>true si la empresa esta en la cartera del usuario indicado.</summary>
    public async Task<bool> TieneAccesoAsync(int idEmpresa, string usuario)
    {
        using var c = db.OpenConnection();
        // The membership test is a SQL function in the VentasComercial database. Any result other
        // than exactly 1 means no access.
        var n = await c.ExecuteScalarAsync<int>(
            "SELECT VentasComercial.dbo.fn_EmpresaEnCarteraUsuario(@id, @u)",
            new { id = idEmpresa, u = usuario });
        return n == 1;
    }

    /// <summary>Obtiene una empresa por id.</summary>
    public async Task<Empresa?> GetAsync(int id)
    {
        using var c = db.OpenConnection();
        // This lookup has no Activo filter, so inactive companies are returned too. It gives null
        // when the id does not exist.
        return await c.QueryFirstOrDefaultAsync<Empresa>("SELECT * FROM dbo.Empresas WHERE BusinessEntityID=@id", new { id });
    }

    /// <summary>Vista 360: empresa + contactos + contratos + soporte activo.</summary>
    public async Task<EmpresaVista360> GetVista360Async(int idEmpresa)
    {
        using var c = db.OpenConnection();
        var vista = new EmpresaVista360();

        // Empresa may be null here. The contacts query still runs, and it puts the principal
        // contact first.
        vista.Empresa = await c.QueryFirstOrDefaultAsync<Empresa>("SELECT * FROM dbo.Empresas WHERE BusinessEntityID=@id", new { id = idEmpresa });
        vista.Contactos = new List<ContactoEmpresa>(await c.QueryAsync<ContactoEmpresa>("SELECT * FROM dbo.Contactos WHERE IdEmpresa=@id ORDER BY Principal DESC", new { id = idEmpresa }));

        // The support summary is fetched whether or not the company exists. Its ticket count is
        // only copied when the company is found.
        var soporteResumen = await soporte.ResumenEmpresaAsync(idEmpresa);
        vista.LicenciasActivas = soporteResumen.LicenciasVigentes;
        vista.PolizasActivas = soporteResumen.PolizasActivas;

        try
        {
            // If the contracts query fails, the 360 view shows an empty contract list instead of
            // failing.
            vista.Contratos = new List<Contrato>(await c.QueryAsync<Contrato>("SELECT BusinessEntityID, ProposalID, CodigoContrato, ECR, CodigoBP, NombreProducto, Vendedor, DictaminadoPor, FormaPago, Vigencia, Estatus, MontoMensual, Pais, UltimaActualizacion FROM dbo.Contratos WHERE IdEmpresa=@id", new { id = idEmpresa }));
        }
        catch
        {
            vista.Contratos = new List<Contrato>();
        }

        var empresa = vista.Empresa;
        if (empresa is not null)
        {
            // Counts active quotes in the Despachada or Redespachada states. Each quote adds
            // ValorPropuesta, or Total when that is null, and the sum is 0 when there are none.
            var conteoCotizacionesActivas = await c.QueryFirstOrDefaultAsync<(int Cantidad, decimal Valor)>(
                "SELECT COUNT(*) AS Cantidad, ISNULL(SUM(ISNULL(ValorPropuesta, Total)),0) AS Valor FROM dbo.CotizacionesPerseoCrm WHERE BusinessEntityID=@id AND Activa=1 AND Estatus IN('Despachada','Redespachada')",
                new { id = idEmpresa });

            vista.CotizacionesActivas = conteoCotizacionesActivas.Cantidad;
            vista.ValorCotizacionesActivas = conteoCotizacionesActivas.Valor;

            vista.TicketsAbiertos = soporteResumen.TicketsAbiertos;
        }

        try
        {
            var terrs = await c.QueryAsync<Territorio>("SELECT UPPER(LTRIM(RTRIM(Nombre))) AS Nombre, ISNULL(Estados,'') AS Estados, ISNULL(Ciudades,'') AS Ciudades, ISNULL(CodigosPostales,'') AS CodigosPostales, UPPER(LTRIM(RTRIM(ISNULL(UsuarioPrimario,'')))) AS UsuarioPrimario FROM dbo.ComercialTerritorios WHERE Activo=1 ORDER BY MaxID");
            // When the company is null, all three location values are null, so no territory
            // matches and both territory fields stay unset.
            var t = BuscarTerritorioPorLugar(terrs, empresa?.Estado, empresa?.Ciudad, empresa?.CodigoPostal);
            if (t is not null) { vista.Territorio = t.Nombre; vista.TerritorioDueno = t.UsuarioPrimario; }
        }
        catch { }

        // This score uses its own uncapped weights, not the cockpit's formula. 3 open tickets and
        // 2 licenses give 100 - 30 + 10 = 80.
        int score = 100 - vista.TicketsAbiertos * 10 + vista.LicenciasActivas * 5 + vista.PolizasActivas * 5;
        if (score < 0) score = 0;
        if (score > 100) score = 100;
        vista.HealthScore = score;

        return vista;
    }

    /// <summary>Licencias de Soporte vinculadas a la empresa, usando BusinessEntityID.</summary>
    public Task<IEnumerable<object>> LicenciasDeAsync(int idEmpresa)
        => soporte.LicenciasDeEmpresaAsync(idEmpresa);

    /// <summary>Cotizaciones CRM ligadas a la empresa, usando BusinessEntityID.</summary>
    public async Task<IEnumerable<object>> CotizacionesDeAsync(int idEmpresa)
    {
        using var c = db.OpenConnection();
        // Unlike the cockpit, this list includes inactive quotes and quotes that already have an
        // order, newest first.
        return await c.QueryAsync<object>(@"SELECT IdCotizacion, FolioWeb, FechaCreacion, VigenciaDias, IdPedidoGenerado FROM dbo.CotizacionesPerseoCrm WHERE BusinessEntityID = @id ORDER BY FechaCreacion DESC", new { id = idEmpresa });
    }

    /// <summary>Polizas de Soporte vinculadas a la empresa, usando BusinessEntityID.</summary>
    public Task<IEnumerable<object>> PolizasDeAsync(int idEmpresa)
        => soporte.PolizasDeEmpresaAsync(idEmpresa);

    /// <summary>Tickets de Soporte vinculados a la empresa, usando BusinessEntityID.</summary>
    public Task<IEnumerable<object>> TicketsDeAsync(int idEmpresa)
        => soporte.TicketsDeEmpresaAsync(idEmpresa);

    /// <summary>Crea o actualiza una empresa.</summary>
    public async Task<int> GuardarAsync(EmpresaReq req, string usuario)
    {
        using var c = db.OpenConnection();
        // A positive IdEmpresa updates that row and returns the same id, whether or not a row
        // matched. Dapper binds the request's properties by name.
        if (req.IdEmpresa is { } id && id > 0)
        {
            await c.ExecuteAsync(@"UPDATE dbo.Empresas SET NombreComercial=@NombreComercial, RazonSocial=@RazonSocial, RFC=@RFC, Telefono=@Telefono, Email=@Email,
                 SitioWeb=@SitioWeb, Direccion=@Direccion, Ciudad=@Ciudad, Estado=@Estado, CodigoPostal=@CodigoPostal, Sector=@Sector, Estatus=@Estatus,
                 AsignadoA=@AsignadoA, FechaModificacion=GETDATE() WHERE BusinessEntityID=@IdEmpresa",
                req);
            return id;
        }
        // OUTPUT inserted.BusinessEntityID returns the new identity in the same statement. The
        // calling user is stored in CreadoPor.
        return await c.ExecuteScalarAsync<int>(@"INSERT INTO dbo.Empresas(NombreComercial,RazonSocial,RFC,Telefono,Email,SitioWeb,Direccion,Ciudad,Estado,CodigoPostal,Sector,Estatus,AsignadoA,CreadoPor)
            OUTPUT inserted.BusinessEntityID VALUES(@NombreComercial,@RazonSocial,@RFC,@Telefono,@Email,@SitioWeb,@Direccion,@Ciudad,@Estado,@CodigoPostal,@Sector,@Estatus,@AsignadoA,@CreadoPor)",
            new { req.NombreComercial, req.RazonSocial, req.RFC, req.Telefono, req.Email, req.SitioWeb, req.Direccion, req.Ciudad, req.Estado, req.CodigoPostal, req.Sector, req.Estatus, req.AsignadoA, CreadoPor = usuario });
    }

    /// <summary>
    /// Busca si ya existe otra empresa viva con ese RFC (sin distinguir mayusculas), comparando
    /// contra el RFC vigente. Con <paramref name="idEmpresa"/> se excluye la empresa que se edita.
    /// <paramref name="soloDe"/> acota la busqueda con <c>fn_EmpresaBusquedaPermitida</c>;
    /// si es null la busqueda es global.
    /// </summary>
    public async Task<(int? IdEmpresa, bool EsEditor)> ConflictoRfcAsync(int? idEmpresa, string rfc, string? soloDe)
    {
        using var c = db.OpenConnection();
        // The outer derived table always yields exactly one row, so QueryFirstAsync does not throw
        // when nothing matches. The result is then (null, false). The stored tax ID used is
        // RFCVigente when it is non-empty, otherwise RFC, trimmed and uppercased to match the
        // normalized @rfc. Deleted companies are skipped, and so are merge states other than '' or
        // 'activa'.
        var r = await c.QueryFirstAsync<(int? Id, int Conflicto)>(@"
SELECT x.Id AS Item1, CASE WHEN x.Id IS NULL THEN 0 ELSE 1 END AS Item2
FROM (SELECT (
  SELECT TOP 1 BusinessEntityID FROM dbo.Empresas
  WHERE UsuarioEliminacion IS NULL
    AND ISNULL(EstadoMerge,'') IN ('','activa')
    AND UPPER(LTRIM(RTRIM(ISNULL(NULLIF(RFCVigente,''), RFC)))) = @rfc
    AND (@id IS NULL OR BusinessEntityID <> @id)
    AND (@soloDe IS NULL OR dbo.fn_EmpresaBusquedaPermitida(BusinessEntityID, @soloDe) = 1)
) AS Id) x;",
            new { id = idEmpresa, rfc = rfc.Trim().ToUpperInvariant(), soloDe });
        return (r.Id, r.Conflicto == 1);
    }

    /// <summary>
    /// Resuelve el <c>BusinessEntityID</c> de la empresa viva con ese RFC
    /// (comparado sin distinguir mayusculas contra el RFC vigente). Regresa
    /// <c>null</c> si no existe o si no se recibe RFC.
    /// </summary>
    public async Task<int?> BuscarIdPorRfcAsync(string rfc)
    {
        // A blank tax ID gives null without opening a connection.
        if (string.IsNullOrWhiteSpace(rfc)) return null;
        using var c = db.OpenConnection();
        // The filters are the same as in ConflictoRfcAsync, without the id exclusion or the
        // visibility limit.
        return await c.QueryFirstOrDefaultAsync<int?>(@"
SELECT TOP 1 BusinessEntityID FROM dbo.Empresas
WHERE UsuarioEliminacion IS NULL
  AND ISNULL(EstadoMerge,'') IN ('','activa')
  AND UPPER(LTRIM(RTRIM(ISNULL(NULLIF(RFCVigente,''), RFC)))) = @rfc;",
            new { rfc = rfc.Trim().ToUpperInvariant() });
    }

    /// <summary>
    /// Verifica si una empresa tiene contratos, licencias, polizas, cotizaciones o actividades asociadas. Devuelve un texto con los vinculos bloqueantes.
    /// </summary>
    public async Task<(bool OK, string? Detalle)> ValidarEliminarAsync(int id)
    {
        using var c = db.OpenConnection();
        EmpresaVinculos? vinc;
        try
        {
            // The support service's license and policy counts replace the ones from the SQL below,
            // so those two numbers come from Support.
            var (licencias, polizas) = await soporte.ConteoLicenciasPolizasDeEmpresaAsync(id);
            vinc = await c.QueryFirstOrDefaultAsync<EmpresaVinculos>(@"
                SELECT
                    (SELECT COUNT(*) FROM dbo.Contratos WHERE IdEmpresa = @id) AS Contratos,
                    (SELECT COUNT(*) FROM dbo.Licencias WHERE IdEmpresa = @id AND Activo=1) AS Licencias,
                    (SELECT COUNT(*) FROM dbo.PolizasSoporte WHERE IdEmpresa = @id) AS Polizas,
                    (SELECT COUNT(*) FROM dbo.CotizacionesPerseoCrm WHERE BusinessEntityID = @id) AS Cotizaciones,
                    (SELECT COUNT(*) FROM dbo.ActividadesComerciales WHERE IdEmpresa = @id) AS Actividades",
                new { id });
            if (vinc is not null)
            {
                vinc.Licencias = licencias;
                vinc.Polizas = polizas;
            }
        }
        catch
        {
            // Any failure, from Support or from SQL, blocks deletion, because the links cannot be
            // proven to be absent.
            return (false, "No se pudo verificar si la empresa tiene registros vinculados.");
        }
        if (vinc is null)
            return (false, "No se pudieron calcular los registros vinculados de la empresa.");

        var conteos = new List<string>();
        if (vinc.Contratos > 0) conteos.Add($"{vinc.Contratos} contrato(s)");
        if (vinc.Licencias > 0) conteos.Add($"{vinc.Licencias} licencia(s)");
        if (vinc.Polizas > 0) conteos.Add($"{vinc.Polizas} poliza(s)");
        if (vinc.Cotizaciones > 0) conteos.Add($"{vinc.Cotizaciones} cotizacion(es)");
        if (vinc.Actividades > 0) conteos.Add($"{vinc.Actividades} actividad(es)");

        // Deletion is allowed only when all five counts are zero. Otherwise the message lists each
        // non-zero count, for example "2 contrato(s), 1 cotizacion(es)".
        return conteos.Count == 0
            ? (true, null)
            : (false, $"No se puede eliminar porque tiene registros vinculados: {string.Join(", ", conteos)}. Para evitarlo no tiene eliminacion en cascada intencionalmente.");
    }

    /// <summary>Elimina una empresa y sus datos comerciales asociados (contratos, contactos, cotizaciones y actividades).</summary>
    public async Task EliminarAsync(int id)
    {
        using var c = db.OpenConnection();
        // This method runs no checks of its own; ValidarEliminarAsync is the separate guard. Every
        // delete joins this transaction, so the company and its child rows are removed together or
        // not at all.
        using var tx = c.BeginTransaction();
        try
        {
            await c.ExecuteAsync("DELETE FROM dbo.Contratos   WHERE IdEmpresa=@id", new { id }, tx);

            // Las licencias y polizas pertenecen a Soporte y no se tocan desde el flujo de Empresas.
            await c.ExecuteAsync("DELETE FROM dbo.Contactos   WHERE IdEmpresa=@id", new { id }, tx);
            await c.ExecuteAsync("DELETE FROM dbo.CotizacionesPerseoCrm  WHERE BusinessEntityID=@id", new { id }, tx);
            await c.ExecuteAsync("DELETE FROM dbo.ActividadesComerciales WHERE IdEmpresa=@id", new { id }, tx);
            // The company row is deleted last, after the rows that point to it.
            await c.ExecuteAsync("DELETE FROM dbo.Empresas    WHERE BusinessEntityID=@id", new { id }, tx);
            tx.Commit();
        }
        catch { tx.Rollback(); throw; }
    }

    /// <summary>Orden de severidad para la lista de atencion: alta, media y luego el resto.</summary>
    internal static int OrdenSeveridad(string? s)
    {
        // null and any other text, such as "baja", sort last.
        if (s == "alta") return 0;
        if (s == "media") return 1;
        return 2;
    }

    /// <summary>
    /// Row shape for the cockpit's open-quote query. A null IdPedidoGenerado means no order has
    /// been created from the quote.
    /// </summary>
    private sealed class CotizacionActiva
    {
        public int IdCotizacion { get; set; }
        public string? FolioWeb { get; set; }
        public DateTime? FechaCreacion { get; set; }
        public int? VigenciaDias { get; set; }
        public int? IdPedidoGenerado { get; set; }
    }

    /// <summary>
    /// Row shape for the territory queries. Estados, Ciudades and CodigosPostales are
    /// comma-separated lists read by Contiene and TieneCPEnRango.
    /// </summary>
    private sealed class Territorio
    {
        public string Nombre { get; set; } = "";
        public string? Estados { get; set; }
        public string? Ciudades { get; set; }
        public string? CodigosPostales { get; set; }
        public string UsuarioPrimario { get; set; } = "";
    }

    /// <summary>
    /// Counts of linked records for the delete check. Licencias and Polizas are overwritten with
    /// the support service's counts.
    /// </summary>
    private sealed class EmpresaVinculos
    {
        public int Contratos { get; set; }
        public int Licencias { get; set; }
        public int Polizas { get; set; }
        public int Cotizaciones { get; set; }
        public int Actividades { get; set; }
    }
}
