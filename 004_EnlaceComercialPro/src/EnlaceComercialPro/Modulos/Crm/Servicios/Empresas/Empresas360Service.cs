/*
 * Backs the CRM account views with Dapper queries over connections opened from the injected CRM
 * context, one connection per call. Parent/sub-account links are read as flat rows and assembled
 * into an in-memory tree, and the same descendant query both filters parent candidates and guards
 * parent changes against loops. Team members and a single lead member are maintained inside a
 * transaction. The timeline merges CRM rows with events from the support service.
 */
using EnlaceComercialPro.Services.Crm;
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Modelos;
using EnlaceComercialPro.Modulos.Soporte.Servicios;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Empresas;

public class Empresas360Service : IEmpresas360Service
{
    private readonly ICrmDbContext _db;
    private readonly ISoporteConsultasService _soporte;

    public Empresas360Service(ICrmDbContext db, ISoporteConsultasService soporte)
    { _db = db; _soporte = soporte; }

    /// <summary>
    /// Only the rows returned for this root are linked; ToDictionary throws if two rows share an
    /// IdEmpresa.
    /// </summary>
    public async Task<List<EmpresaJerarquiaNodo>> GetJerarquiaCompletaAsync(int idEmpresaRaiz)
    {
        using var cn = _db.OpenConnection();
        var filas = (await cn.QueryAsync<EmpresaJerarquiaNodo>(SqlCrm.EmpresasJerarquia_Todas, new { id = idEmpresaRaiz })).ToList();
        var porId = filas.ToDictionary(e => e.IdEmpresa);
        var raices = new List<EmpresaJerarquiaNodo>();
        foreach (var e in filas)
        {
            // A row becomes a root when it has no parent, its parent is not among the returned
            // rows, or it names itself as parent. For example, rows 5 (parent 2), 7 (parent 5) and
            // 9 (parent 5), with 2 not returned, give one root 5 with children 7 and 9.
            if (e.IdEmpresaPadre is int pid && porId.TryGetValue(pid, out var padreNodo) && padreNodo.IdEmpresa != e.IdEmpresa)
                padreNodo.Hijos.Add(e);
            else
                raices.Add(e);
        }
        return raices;
    }

    public async Task<List<Empresa>> GetEmpresasDisponiblesParaPadreAsync(int idEmpresa, string? soloDe = null)
    {
        using var cn = _db.OpenConnection();
        // Excluye a sus descendientes (un ciclo rompería el árbol).
        var descendientes = (await cn.QueryAsync<int>(SqlCrm.EmpresasJerarquia_Descendientes, new { id = idEmpresa }))
                            .ToHashSet();
        var todas = await cn.QueryAsync<Empresa>(SqlCrm.Empresas_DisponiblesParaPadre, new { soloDe });
        // Descendants are removed after loading, so choosing any remaining company as parent
        // cannot close a loop. Only descendants are removed here; CambiarPadreAsync also refuses
        // the company itself.
        return todas.Where(e => !descendientes.Contains(e.IdEmpresa)).ToList();
    }

    public async Task CambiarPadreAsync(int idEmpresa, int? idEmpresaPadre)
    {
        // Self-parenting is rejected before any database work; a null parent is allowed and makes
        // the company a root.
        if (idEmpresaPadre.HasValue && idEmpresaPadre.Value == idEmpresa)
            throw new ArgumentException("Una empresa no puede ser su propia matriz");

        using var cn = _db.OpenConnection();
        using var tx = cn.BeginTransaction();
        var existe = await cn.ExecuteScalarAsync<int>(SqlCrm.Empresa_ExistsById, new { id = idEmpresa }, tx);
        if (existe <= 0) throw new InvalidOperationException("Centro de cuenta no existe");
        if (idEmpresaPadre.HasValue)
        {
            // The descendant check runs in the same transaction as the update. If 3 is a
            // descendant of 10, setting 3 as parent of 10 is refused.
            var descendientes = (await cn.QueryAsync<int>(SqlCrm.EmpresasJerarquia_Descendientes, new { id = idEmpresa }, tx)).ToHashSet();
            if (descendientes.Contains(idEmpresaPadre.Value))
                throw new ArgumentException("La matriz elegida es una subcuenta de este centro (crearía un ciclo)");
        }
        await cn.ExecuteAsync(SqlCrm.Empresa_CambiarPadre, new { id = idEmpresa, padre = idEmpresaPadre }, tx);
        tx.Commit();
    }

    public async Task<IEnumerable<MiembroTeamDto>> ListarTeamAsync(int idEmpresa)
    {
        using var cn = _db.OpenConnection();
        return await cn.QueryAsync<MiembroTeamDto>(SqlCrm.Empresa_Team, new { id = idEmpresa });
    }

    public async Task<int> AgregarMiembroAsync(int idEmpresa, AgregarMiembroTeamReq req)
    {
        using var cn = _db.OpenConnection();
        using var tx = cn.BeginTransaction();
        // A non-null scalar means this user is already on this company's team.
        var dup = await cn.ExecuteScalarAsync<int?>(SqlCrm.EmpresaMiembro_ExistePorUsuario, new { id = idEmpresa, u = req.Usuario }, tx);
        if (dup.HasValue)
            throw new ArgumentException("Ese usuario ya es miembro de este centro");
        // Clearing the current lead before inserting a new lead leaves at most one lead, and the
        // clear is undone with the insert if the transaction is not committed.
        if (req.EsPrincipal)
            await cn.ExecuteAsync(SqlCrm.EmpresaMiembro_LimpiarPrincipal, new { id = idEmpresa }, tx);

        // The scalar result of the insert is returned to the caller as the new member's id.
        var id = await cn.ExecuteScalarAsync<int>(SqlCrm.EmpresaMiembro_Insert,
            new { IdEmpresa = idEmpresa, req.Usuario, req.RolEnEquipo, req.EsPrincipal, req.Notas }, tx);
        tx.Commit();
        return id;
    }

    public async Task QuitarMiembroAsync(int idMiembro)
    {
        using var cn = _db.OpenConnection();
        await cn.ExecuteAsync(SqlCrm.EmpresaMiembro_Delete, new { id = idMiembro });
    }

    public async Task<int> EmpresaDeMiembroAsync(int idMiembro)
    {
        using var cn = _db.OpenConnection();
        return await cn.ExecuteScalarAsync<int>(SqlCrm.EmpresaMiembro_EmpresaDe, new { id = idMiembro });
    }

    public async Task<IEnumerable<EventoTimeline>> GetTimelineAsync(int idEmpresa, int limite = 100)
    {
        using var cn = _db.OpenConnection();
        var e = await cn.QueryFirstOrDefaultAsync<Empresa>(SqlCrm.Empresa_Get, new { id = idEmpresa });
        // An unknown company yields an empty timeline rather than an error.
        if (e == null) return Array.Empty<EventoTimeline>();

        bool esExcluido = string.Equals(e.RFC, EnlaceComercialPro.Modulos.Soporte.Servicios.SoporteAgrupacionOptions.IdExcluidosEmpresa, StringComparison.Ordinal);

        var crm = await cn.QueryAsync<EventoTimeline>(SqlCrm.Timeline_Unificado, new { idEmpresa, rfc = e.RFC, rfcOk = esExcluido ? 1 : 0, limite });
        // Each source is capped at limite on its own, so the merge keeps the newest events
        // overall. With limite 100, up to 200 events are sorted by date and the first 100 kept.
        var spt = await _soporte.TimelineEmpresaAsync(idEmpresa, limite);
        return crm.Concat(spt).OrderByDescending(e => e.Fecha).Take(limite).ToList();
    }

    public async Task<EmpresaExtras> GetExtrasAsync(int idEmpresa)
    {
        using var cn = _db.OpenConnection();
        var e = await cn.QueryFirstOrDefaultAsync<EmpresaExtras>(SqlCrm.Empresa_Extras_Get, new { id = idEmpresa });
        // When no row is found, an empty EmpresaExtras is returned instead of null.
        return e ?? new EmpresaExtras();
    }

    public async Task ActualizarExtrasAsync(int idEmpresa, ActualizarExtrasEmpresaReq req)
    {
        using var cn = _db.OpenConnection();
        // Only these three fields are sent for update.
        await cn.ExecuteAsync(SqlCrm.Empresa_Extras_Update, new
        {
            IdEmpresa = idEmpresa,
            req.HealthScore,
            req.AccountPlan,
            req.IndustriaSegmento
        });
    }
}
