/*
 * Reads and writes document print templates in the master database, scoped to the company given by
 * the company context. Each method opens and disposes its own connection. Reads return rows that
 * are either shared (no owning company) or owned by the current company. Writes that touch several
 * rows run in one transaction and clear the default flag for the document type before setting it
 * on one row. Editing a shared template, or making it the default, inserts a copy owned by the
 * company and works on that copy instead.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Plataforma.Datos;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;
using EnlaceComercialPro.Services;
using System.Data;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public class PlantillaDocService : IPlantillaDocService
{
    /// <summary>
    /// Connection factory for the master database; every method opens a fresh connection and
    /// disposes it at the end of the call.
    /// </summary>
    private readonly IConexionMaestra _db;
    private readonly ICompanyContext _company;

    public PlantillaDocService(IConexionMaestra db, ICompanyContext company)
    {
        _db = db;
        _company = company;
    }

    private const string _cols = "IdPlantilla, TipoDocumento, EmpresaOrigen, Nombre, Modo, ConfigJSON, HtmlScriban, EsPredeterminada, Activa, CreadoPor, FechaCreacion, ActualizadoPor, FechaActualizacion";

    /// <summary>
    /// Returns the active default template for the type among shared rows and the current company's
    /// rows, or null when none exists. When both a shared and a company row qualify, the company
    /// row is preferred.
    /// </summary>
    public async Task<DocPlantilla?> ResolverPredeterminadaAsync(string tipoDocumento)
    {
        using IDbConnection cn = _db.AbrirMaestra();
        string? empresa = _company.EmpresaActual;
        var plantilla = await cn.QueryFirstOrDefaultAsync<DocPlantilla>("""
            SELECT IdPlantilla, TipoDocumento, EmpresaOrigen, Nombre, Modo, ConfigJSON, HtmlScriban, EsPredeterminada, Activa, CreadoPor, FechaCreacion, ActualizadoPor, FechaActualizacion
            FROM Doc_Plantilla
            WHERE TipoDocumento = @tipo AND Activa = 1 AND EsPredeterminada = 1 AND (EmpresaOrigen IS NULL OR EmpresaOrigen = @emp)
            ORDER BY CASE WHEN EmpresaOrigen IS NULL THEN 1 ELSE 0 END
            """, new { tipo = tipoDocumento, emp = empresa });
        return plantilla;
    }

    /// <summary>
    /// Lists the active templates for the type that the company can see, newest first. Rows
    /// deactivated by EliminarAsync are left out.
    /// </summary>
    public async Task<IEnumerable<DocPlantilla>> ListarAsync(string tipoDocumento)
    {
        using IDbConnection cn = _db.AbrirMaestra();
        string? empresa = _company.EmpresaActual;
        return await cn.QueryAsync<DocPlantilla>("""
            SELECT IdPlantilla, TipoDocumento, EmpresaOrigen, Nombre, Modo, ConfigJSON, HtmlScriban, EsPredeterminada, Activa, CreadoPor, FechaCreacion, ActualizadoPor, FechaActualizacion
            FROM Doc_Plantilla
            WHERE TipoDocumento = @tipo AND (EmpresaOrigen IS NULL OR EmpresaOrigen = @emp) AND Activa = 1
            ORDER BY FechaCreacion DESC;
            """, new { tipo = tipoDocumento, emp = empresa });
    }

    /// <summary>
    /// Fetches by id with no company filter in SQL, then checks ownership in memory.
    /// </summary>
    public async Task<DocPlantilla?> GetAsync(int id)
    {
        using IDbConnection cn = _db.AbrirMaestra();
        var plantilla = await cn.QueryFirstOrDefaultAsync<DocPlantilla>("""
            SELECT IdPlantilla, TipoDocumento, EmpresaOrigen, Nombre, Modo, ConfigJSON, HtmlScriban, EsPredeterminada, Activa, CreadoPor, FechaCreacion, ActualizadoPor, FechaActualizacion
            FROM Doc_Plantilla WHERE IdPlantilla = @id;
            """, new { id });
        if (plantilla is null) return null;
        string? empresa = _company.EmpresaActual;
        // A company-owned row is returned only when it matches the current company, ignoring case;
        // shared rows always pass. With no current company, Equals(null) is false, so only shared
        // rows come back.
        if (plantilla.EmpresaOrigen is not null && !plantilla.EmpresaOrigen.Equals(empresa, StringComparison.OrdinalIgnoreCase))
            return null;
        return plantilla;
    }

    /// <summary>
    /// Inserts or updates a template and returns the id of the row actually written. For an edited
    /// shared template that is the new company copy, not req.IdPlantilla.
    /// </summary>
    public async Task<int> GuardarAsync(DocPlantillaReq req, string? usuario)
    {
        using IDbConnection cn = _db.AbrirMaestra();
        // BeginTransaction needs an open connection, so the connection is opened here unless it is
        // already open.
        if (cn.State != ConnectionState.Open) cn.Open();
        using IDbTransaction tx = cn.BeginTransaction();
        try
        {
            string? empresa = _company.EmpresaActual;
            string? tipoDocumento;
            int id;

            // ✅ SEGURIDAD: IDOR Protection
            if (req.IdPlantilla is > 0 and var pid)
            {
                var existing = await cn.QueryFirstOrDefaultAsync<DocPlantilla>(
                    "SELECT IdPlantilla, TipoDocumento, EmpresaOrigen, Nombre, Modo, ConfigJSON, HtmlScriban, EsPredeterminada, Activa, CreadoPor, FechaCreacion, ActualizadoPor, FechaActualizacion FROM Doc_Plantilla WHERE IdPlantilla = @id;",
                    new { id = pid }, tx);

                bool isGlobal = existing is not null && existing.EmpresaOrigen is null;
                // An unknown id and another company's template raise the same
                // KeyNotFoundException, so callers cannot tell the two cases apart.
                if (existing is null || (!isGlobal && !existing.EmpresaOrigen.Equals(empresa, StringComparison.OrdinalIgnoreCase)))
                    throw new KeyNotFoundException("Acceso denegado a la plantilla.");

                // On edits the document type always comes from the stored row; req.TipoDocumento
                // is ignored.
                tipoDocumento = existing.TipoDocumento;
                // A null HtmlScriban in the request keeps the stored HTML.
                var htmlScriban = req.HtmlScriban ?? existing.HtmlScriban;
                // Example: if the stored mode is PasoALadoAuto and the request sends no HTML,
                // PasoALadoAuto is kept whatever req.Modo says. If HTML is sent, or the stored
                // mode differs, req.Modo is used.
                var modo = req.HtmlScriban is null && existing.Modo.Equals("PasoALadoAuto", StringComparison.OrdinalIgnoreCase)
                    ? existing.Modo
                    : req.Modo;

                // Clears the flag on the company's own rows of this type (the shared rows when
                // there is no company) before the write sets it, so only the saved row is left as
                // that company's default.
                if (req.EsPredeterminada)
                    await cn.ExecuteAsync("""
                    UPDATE Doc_Plantilla SET EsPredeterminada = 0
                    WHERE TipoDocumento = @tipo AND (EmpresaOrigen = @emp OR (@emp IS NULL AND EmpresaOrigen IS NULL));
                    """, new { tipo = tipoDocumento, emp = empresa }, tx);

                // Si es global (Plantilla Maestra), al editar forzamos a que se guarde como una Copia para esta empresa
                if (isGlobal && empresa is not null)
                {
                    // SCOPE_IDENTITY yields the new identity, which Dapper converts to int. The
                    // shared master row itself is never modified on this path.
                    id = await cn.ExecuteScalarAsync<int>("""
                    INSERT INTO Doc_Plantilla (TipoDocumento, EmpresaOrigen, Nombre, Modo, ConfigJSON, HtmlScriban, EsPredeterminada, Activa, CreadoPor, FechaCreacion)
                    VALUES (@tipo, @emp, @Nombre, @modo, @ConfigJSON, @html, @EsPredeterminada, @Activa, @usuario, GETUTCDATE());
                    SELECT SCOPE_IDENTITY();
                    """, new { tipo = tipoDocumento, emp = empresa, req.Nombre, modo, req.ConfigJSON, html = htmlScriban, req.EsPredeterminada, req.Activa, usuario }, tx);
                }
                else
                {
                    // A shared template is updated in place when there is no current company. The
                    // company's own rows are always updated in place.
                    id = pid;
                    await cn.ExecuteAsync("""
                    UPDATE Doc_Plantilla
                    SET Nombre = @Nombre, Modo = @modo, ConfigJSON = @ConfigJSON, HtmlScriban = @html,
                        EsPredeterminada = @EsPredeterminada, Activa = @Activa, ActualizadoPor = @usuario, FechaActualizacion = GETUTCDATE()
                    WHERE IdPlantilla = @id;
                    """, new { req.Nombre, modo, req.ConfigJSON, html = htmlScriban, req.EsPredeterminada, req.Activa, usuario, id }, tx);
                }
            }
            else
            {
                // New templates take their type from the request and are owned by the current
                // company, or are shared when that company is null.
                tipoDocumento = req.TipoDocumento;
                if (req.EsPredeterminada)
                    await cn.ExecuteAsync("""
                    UPDATE Doc_Plantilla SET EsPredeterminada = 0
                    WHERE TipoDocumento = @tipo AND (EmpresaOrigen = @emp OR (@emp IS NULL AND EmpresaOrigen IS NULL));
                    """, new { tipo = tipoDocumento, emp = empresa }, tx);

                id = await cn.ExecuteScalarAsync<int>("""
                INSERT INTO Doc_Plantilla (TipoDocumento, EmpresaOrigen, Nombre, Modo, ConfigJSON, HtmlScriban, EsPredeterminada, Activa, CreadoPor, FechaCreacion)
                VALUES (@TipoDocumento, @emp, @Nombre, @Modo, @ConfigJSON, @HtmlScriban, @EsPredeterminada, @Activa, @usuario, GETUTCDATE());
                SELECT SCOPE_IDENTITY();
                """, new { TipoDocumento = tipoDocumento, emp = empresa, req.Nombre, req.Modo, req.ConfigJSON, req.HtmlScriban, req.EsPredeterminada, req.Activa, usuario }, tx);
            }

            tx.Commit();
            return id;
        }
        catch { tx.Rollback(); throw; }
    }

    /// <summary>
    /// Deactivates the row by setting Activa to 0, and only for rows owned by the current company.
    /// Shared rows and other companies' rows stay as they are, and nothing signals when no row
    /// matched.
    /// </summary>
    public async Task EliminarAsync(int id)
    {
        using IDbConnection cn = _db.AbrirMaestra();
        string? empresa = _company.EmpresaActual;

        await cn.ExecuteAsync("""
        UPDATE Doc_Plantilla SET Activa = 0, FechaActualizacion = GETUTCDATE()
        WHERE IdPlantilla = @id AND EmpresaOrigen = @emp;
        """, new { id, emp = empresa });
    }

    /// <summary>
    /// Makes the template the default for its type. An unknown id or another company's template
    /// rolls back and returns silently.
    /// </summary>
    public async Task SetPredeterminadaAsync(int id, string? usuario)
    {
        using IDbConnection cn = _db.AbrirMaestra();
        if (cn.State != ConnectionState.Open) cn.Open();
        using IDbTransaction tx = cn.BeginTransaction();
        try
        {
            string? empresa = _company.EmpresaActual;

            // ✅ SEGURIDAD: IDOR Protection para Plantillas
            var existing = await cn.QueryFirstOrDefaultAsync<DocPlantilla>("SELECT TipoDocumento, EmpresaOrigen FROM Doc_Plantilla WHERE IdPlantilla = @id",
                new { id }, tx);

            if (existing is null) { tx.Rollback(); return; }
            if (existing.EmpresaOrigen is not null && !existing.EmpresaOrigen.Equals(empresa, StringComparison.OrdinalIgnoreCase))
            {
                tx.Rollback();
                return;
            }

            // id is replaced by the copy's id, so the final update flags the copy; the shared
            // row's flag is left as it is.
            if (existing.EmpresaOrigen is null && empresa is not null)
            {
                // Si es maestra, se crea una copia para esta empresa y esa copia pasa a ser la predeterminada
                id = await cn.ExecuteScalarAsync<int>("""
                INSERT INTO Doc_Plantilla (TipoDocumento, EmpresaOrigen, Nombre, Modo, ConfigJSON, HtmlScriban, EsPredeterminada, Activa, CreadoPor, FechaCreacion)
                SELECT TipoDocumento, @emp, Nombre, Modo, ConfigJSON, HtmlScriban, EsPredeterminada, Activa, @usuario, GETUTCDATE()
                FROM Doc_Plantilla WHERE IdPlantilla = @id;
                SELECT SCOPE_IDENTITY();
                """, new { id, emp = empresa, usuario }, tx);
            }

            // Only TipoDocumento and EmpresaOrigen were selected above, which is all this step and
            // the ownership check need.
            await cn.ExecuteAsync("""
            UPDATE Doc_Plantilla SET EsPredeterminada = 0
            WHERE TipoDocumento = @tipo AND (EmpresaOrigen = @emp OR (@emp IS NULL AND EmpresaOrigen IS NULL));
            """, new { tipo = existing.TipoDocumento, emp = empresa }, tx);

            // This must run after the clear; in the reverse order the clear would also reset the
            // chosen row.
            await cn.ExecuteAsync("""
            UPDATE Doc_Plantilla SET EsPredeterminada = 1, ActualizadoPor = @usuario, FechaActualizacion = GETUTCDATE()
            WHERE IdPlantilla = @id;
            """, new { id, usuario }, tx);

            tx.Commit();
        }
        catch { tx.Rollback(); throw; }
    }
}
