/*
 * Reads and writes contact rows through Dapper, each tied to a company (IdEmpresa) or, when that
 * is null, to a prospect (IdProspecto). Listing and single reads share FiltroPropiedad, which
 * keeps only contacts of companies the user is assigned to or shares through the team table, or of
 * prospects assigned to them. The two Puede methods answer the same access question for one
 * contact or one target before a change. GuardarAsync and MarcarPrincipalAsync finish inside their
 * transaction with SqlDesmarcarOtrosPrincipales, so once either commits, the saved contact is the
 * only principal of its target.
 */
using EnlaceComercialPro.Services.Crm;
using System.Collections.Generic;
using System.Threading.Tasks;
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Modelos;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Contactos;

public class ContactosService : IContactosService
{
    /// <summary>
    /// Every method opens and disposes its own connection from this context, so no connection or
    /// transaction is shared between calls.
    /// </summary>
    private readonly ICrmDbContext _db;

    public ContactosService(ICrmDbContext db) => _db = db;

    /// <summary>Si soloDe viene informado solo se devuelven los contactos de sus empresas o prospectos propios.</summary>
    private const string FiltroPropiedad = @"
            (@soloDe IS NULL
             OR EXISTS (SELECT 1 FROM ECRMP_Empresas e2 WHERE e2.IdEmpresa = c.IdEmpresa
                        AND (e2.AsignadoA = @soloDe
                             OR EXISTS (SELECT 1 FROM ECRMP_EmpresasTeam t WHERE t.IdEmpresa = e2.IdEmpresa AND t.Usuario = @soloDe)))
             OR EXISTS (SELECT 1 FROM ECRMP_Prospectos p2 WHERE p2.IdProspecto = c.IdProspecto AND p2.AsignadoA = @soloDe))";

    /// <summary>Solo puede haber un principal por destino.</summary>
    private const string SqlDesmarcarOtrosPrincipales = @"
            UPDATE ECRMP_Contactos SET EsPrincipal = 0
            WHERE IdContacto <> @ic AND EsPrincipal = 1
              AND ((@ie IS NOT NULL AND IdEmpresa = @ie) OR (@ie IS NULL AND @ip IS NOT NULL AND IdEmpresa IS NULL AND IdProspecto = @ip))";

    /// <summary>
    /// Each filter is skipped when its argument is null, so calling with all nulls returns every
    /// contact allowed by soloDe. Text matches Nombre, Email or Cargo as a substring.
    /// </summary>
    public async Task<IEnumerable<ContactoFull>> ListarAsync(string? texto, int? idEmpresa, int? idProspecto, string? soloDe = null)
    {
        using var cn = _db.OpenConnection();
        // FiltroPropiedad is pasted in and refers to the alias c, so the contacts table must keep
        // that alias. Principal contacts sort first, then by name. A contact with both ids set is
        // reported as EMP with the company name.
        const string sql = @"
            SELECT c.IdContacto, c.IdEmpresa, c.IdProspecto,
                   c.Nombre, c.Cargo, c.Email, c.TelefonoFijo, c.TelefonoMovil,
                   c.EnlaceKinetix, c.Notas, c.EsPrincipal, c.FechaCreacion, c.FechaModificacion,
                   CASE WHEN c.IdEmpresa IS NOT NULL THEN N'EMP' ELSE 'PRO' END AS OrigenTipo,
                   ISNULL(CASE WHEN c.IdEmpresa IS NOT NULL THEN em.Nombre ELSE pr.Nombre END, N'') AS OrigenNombre
            FROM ECRMP_Contactos c
            LEFT JOIN ECRMP_Empresas em ON em.IdEmpresa = c.IdEmpresa
            LEFT JOIN ECRMP_Prospectos pr ON pr.IdProspecto = c.IdProspecto
            WHERE (@idEmpresa IS NULL OR c.IdEmpresa = @idEmpresa)
              AND (@idProspecto IS NULL OR c.IdProspecto = @idProspecto)
              AND (@texto IS NULL OR c.Nombre LIKE @likeTexto OR c.Email LIKE @likeTexto OR c.Cargo LIKE @likeTexto)
              AND " + FiltroPropiedad + @"
            ORDER BY c.EsPrincipal DESC, c.Nombre";
        // Blank or whitespace text becomes null so the text filter passes every row. likeTexto is
        // still built, e.g. "ana" gives "%ana%", and null gives "%%", which has no effect because
        // the @texto IS NULL branch already passes.
        return await cn.QueryAsync<ContactoFull>(sql, new
        {
            texto = string.IsNullOrWhiteSpace(texto) ? null : texto,
            likeTexto = "%" + texto + "%",
            idEmpresa,
            idProspecto,
            soloDe
        });
    }

    /// <summary>
    /// Uses the same projection as ListarAsync. Returns null both when the id does not exist and
    /// when soloDe has no access, so callers cannot tell the two apart.
    /// </summary>
    public async Task<ContactoFull?> GetAsync(int idContacto, string? soloDe = null)
    {
        using var cn = _db.OpenConnection();
        const string sql = @"SELECT c.IdContacto, c.IdEmpresa, c.IdProspecto,
                   c.Nombre, c.Cargo, c.Email, c.TelefonoFijo, c.TelefonoMovil,
                   c.EnlaceKinetix, c.Notas, c.EsPrincipal, c.FechaCreacion, c.FechaModificacion,
                   CASE WHEN c.IdEmpresa IS NOT NULL THEN N'EMP' ELSE 'PRO' END AS OrigenTipo,
                   ISNULL(CASE WHEN c.IdEmpresa IS NOT NULL THEN em.Nombre ELSE pr.Nombre END, N'') AS OrigenNombre
            FROM ECRMP_Contactos c
            LEFT JOIN ECRMP_Empresas em ON em.IdEmpresa = c.IdEmpresa
            LEFT JOIN ECRMP_Prospectos pr ON pr.IdProspecto = c.IdProspecto
            WHERE c.IdContacto=@id AND " + FiltroPropiedad;
        return await cn.QueryFirstOrDefaultAsync<ContactoFull>(sql, new { id = idContacto, soloDe });
    }

    /// <summary>¿Este usuario puede actuar sobre el contacto? Admin (soloDe null) siempre sí.</summary>
    public async Task<bool> PuedeSobreContactoAsync(int idContacto, string soloDe)
    {
        // A null user means no restriction.
        if (soloDe == null) return true;
        using var cn = _db.OpenConnection();
        // The company is LEFT JOINed, so for a prospect-only contact the e2 columns are null and
        // only the prospect branch can match.
        const string sql = @"SELECT 1
            FROM ECRMP_Contactos c
            LEFT JOIN ECRMP_Empresas e2 ON e2.IdEmpresa = c.IdEmpresa
            WHERE c.IdContacto = @id AND (
                   e2.AsignadoA = @soloDe
                OR EXISTS (SELECT 1 FROM ECRMP_EmpresasTeam t WHERE t.IdEmpresa = e2.IdEmpresa AND t.Usuario = @soloDe)
                OR EXISTS (SELECT 1 FROM ECRMP_Prospectos p2 WHERE p2.IdProspecto = c.IdProspecto AND p2.AsignadoA = @soloDe))";
        // A missing contact or one without access returns no row, so the scalar is not 1 and the
        // result is false.
        return (await cn.ExecuteScalarAsync<int>(sql, new { id = idContacto, soloDe })) == 1;
    }

    /// <summary>¿Tengo acceso a la empresa o prospecto destino?</summary>
    public async Task<bool> PuedeSobreDestinoAsync(int? idEmpresa, int? idProspecto, string soloDe)
    {
        // A contact must point at a company or a prospect, so a target with neither is refused
        // without querying.
        if (idEmpresa == null && idProspecto == null)
            return false;
        using var cn = _db.OpenConnection();
        // When both ids are given only the company is checked, matching the precedence of
        // IdEmpresa elsewhere. A missing or foreign target leaves the subquery empty, so the
        // result is not 1.
        const string sql = @"SELECT CASE
                WHEN @idEmpresa IS NOT NULL THEN (SELECT 1 FROM ECRMP_Empresas em
                    WHERE em.IdEmpresa=@idEmpresa AND (em.AsignadoA=@soloDe OR EXISTS (SELECT 1 FROM ECRMP_EmpresasTeam t WHERE t.IdEmpresa=em.IdEmpresa AND t.Usuario=@soloDe)))
                ELSE (SELECT 1 FROM ECRMP_Prospectos pr WHERE pr.IdProspecto=@idProspecto AND pr.AsignadoA=@soloDe)
            END";
        return (await cn.ExecuteScalarAsync<int>(sql, new { idEmpresa, idProspecto, soloDe })) == 1;
    }

    /// <summary>Crea (IdContacto null) o edita un contacto.</summary>
    public async Task<int> GuardarAsync(ContactoReq req)
    {
        using var cn = _db.OpenConnection();
        // The write and the unmarking commit together. Disposing the transaction without reaching
        // Commit rolls both back.
        using var tx = cn.BeginTransaction();
        int id;
        // A null or non-positive IdContacto means insert; e.g. IdContacto 0 creates a new row.
        if (req.IdContacto is int idEditar && idEditar > 0)
        {
            // NULLIF stores empty optional fields as NULL, while Nombre and Cargo are written as
            // given. FechaModificacion is set by the server in UTC.
            await cn.ExecuteAsync(@"UPDATE ECRMP_Contactos SET IdEmpresa=@IdEmpresa, IdProspecto=@IdProspecto,
                    Nombre=@Nombre, Cargo=@Cargo, Email=NULLIF(@Email,N''), TelefonoFijo=NULLIF(@TelefonoFijo,N''),
                    TelefonoMovil=NULLIF(@TelefonoMovil,N''), EnlaceKinetix=NULLIF(@EnlaceKinetix,N''),
                    Notas=NULLIF(@Notas,N''), EsPrincipal=@EsPrincipal, FechaModificacion=SYSUTCDATETIME()
                WHERE IdContacto=@IdContacto", req, tx);
            id = idEditar;
        }
        else
        {
            // SCOPE_IDENTITY in the same batch returns the identity just inserted, which becomes
            // the returned id.
            id = await cn.ExecuteScalarAsync<int>(@"INSERT INTO ECRMP_Contactos (IdEmpresa, IdProspecto, Nombre, Cargo, Email, TelefonoFijo, TelefonoMovil, EnlaceKinetix, Notas, EsPrincipal)
                VALUES (@IdEmpresa, @IdProspecto, @Nombre, @Cargo, NULLIF(@Email,N''), NULLIF(@TelefonoFijo,N''), NULLIF(@TelefonoMovil,N''),
                        NULLIF(@EnlaceKinetix,N''), NULLIF(@Notas,N''), @EsPrincipal);
                SELECT CAST(SCOPE_IDENTITY() AS int);", req, tx);
        }
        // solo puede haber un principal por destino
        if (req.EsPrincipal)
            await cn.ExecuteAsync(SqlDesmarcarOtrosPrincipales,
                new { ic = id, ie = req.IdEmpresa, ip = req.IdProspecto }, tx);
        tx.Commit();
        return id;
    }

    /// <summary>
    /// Deletes by id with no user filter. An id that does not exist affects no rows and raises
    /// nothing.
    /// </summary>
    public async Task EliminarAsync(int idContacto)
    {
        using var cn = _db.OpenConnection();
        await cn.ExecuteAsync("DELETE FROM ECRMP_Contactos WHERE IdContacto=@id", new { id = idContacto });
    }

    /// <summary>Marca un contacto como principal y desmarca los demás de su mismo destino.</summary>
    public async Task MarcarPrincipalAsync(int idContacto)
    {
        using var cn = _db.OpenConnection();
        using var tx = cn.BeginTransaction();
        // The target is read inside the transaction before marking. If the id does not exist, the
        // tuple defaults to (null, null): the update touches no row and the unmark statement
        // matches nothing.
        var dest = await cn.QueryFirstOrDefaultAsync<(int? IdEmpresa, int? IdProspecto)>(
            "SELECT IdEmpresa, IdProspecto FROM ECRMP_Contactos WHERE IdContacto=@id", new { id = idContacto }, tx);
        await cn.ExecuteAsync("UPDATE ECRMP_Contactos SET EsPrincipal = 1 WHERE IdContacto=@id",
            new { id = idContacto }, tx);
        // Runs after setting the flag and excludes this contact through ic. E.g. company 2 has
        // contacts 4 and 7 with 4 as principal; marking 7 leaves 7 as its only principal.
        await cn.ExecuteAsync(SqlDesmarcarOtrosPrincipales,
            new { ic = idContacto, ie = dest.IdEmpresa, ip = dest.IdProspecto }, tx);
        tx.Commit();
    }
}
