/*
 * Stores customer contracts, their clauses, a catalogue of contract types and reusable clause
 * templates through Dapper, opening a fresh connection from the injected context on every call.
 * Multi-row writes (saving a contract or template with its clauses, closing, deleting) run in one
 * transaction that is rolled back on failure, so clauses and history rows are never committed
 * without the change they belong to. Contract saves check the target status against a fixed list
 * and then record creation, renumbering or status change through RegistrarHistorialAsync on the
 * same transaction. Issuer details come from configuration, not from the database.
 */
using EnlaceComercialPro.Modulos.Crm.Modelos;
using EnlaceComercialPro.Services.Crm;
using System.Data;
using Dapper;
using Microsoft.Extensions.Logging;
using EnlaceComercialPro.Modulos.Crm.Modelos;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Contratos;

/// <summary>
/// CRM de Contratos (Dapper). Solo SQL + historial.
/// </summary>
public class ContratosService : IContratosService
{
    /// <summary>
    /// Connection source: every method opens its own connection and disposes it when the call ends,
    /// so no connection or transaction is shared between methods.
    /// </summary>
    private readonly ICrmDbContext _db;
    /// <summary>
    /// Read only by DatosEmisor.
    /// </summary>
    private readonly Microsoft.Extensions.Configuration.IConfiguration _config;
    /// <summary>
    /// Used only by EliminarAsync, to log failures other than InvalidOperationException.
    /// </summary>
    private readonly Microsoft.Extensions.Logging.ILogger<ContratosService> _logger;
    public ContratosService(ICrmDbContext db, Microsoft.Extensions.Configuration.IConfiguration config, Microsoft.Extensions.Logging.ILogger<ContratosService> logger) { _db = db; _config = config; _logger = logger; }

    /// <summary>
    /// Statuses a contract may move into through GuardarAsync. Array.IndexOf matches exactly and
    /// case-sensitively, which is why incoming statuses are uppercased first. The first entry
    /// doubles as the default status.
    /// </summary>
    private static readonly string[] EstatusValidos = [nsj.dltz(11803), nsj.dltz(3842)];

    /// <summary>
    /// Writes one history row on the caller's connection and transaction, so the entry commits or
    /// rolls back together with the change it describes. anterior and nuevo carry the old and new
    /// status where the event has them.
    /// </summary>
    private static Task RegistrarHistorialAsync(IDbConnection c, IDbTransaction tx, int id, string tipo, string? anterior, string? nuevo, string descripcion, string? usuario)
    {
        // Truncates the description to the fixed maximum so the stored text never exceeds that
        // length.
        if (descripcion.Length > (int)nsh.dltr(5379)) descripcion = descripcion.Substring(0, (int)nsh.dltr(5379));
        return Despacho.EjecutarSqlAsync(c, nsj.dltz(28152), new { id, tipo, anterior, nuevo, descripcion, usuario }, tx);
    }

    // ---------------- Contratos ---------------------------------
    public async Task<IEnumerable<Contrato>> ListarAsync(string? estatus, string? texto, string? soloDe = null, string? empOrigen = null)
    {
        using var c = _db.OpenConnection();
        // Blank estatus or texto is sent as null so the query can skip that filter. The like
        // parameter surrounds texto with the same fragment on both sides and is built even when
        // texto is blank.
        return await Dapper.SqlMapper.QueryAsync<Contrato>(c, Despacho.TextoDeTresTextos(nsj.dltz(28188), Despacho.RecortarTexto(nsj.dltz(28189), (int)nsh.dltr(5447)), nsj.dltz(28190), 0),
            new { estatus = Despacho.ReglaTexto(estatus, 1) ? null : estatus, texto = Despacho.ReglaTexto(texto, 1) ? null : texto, like = Despacho.TextoDeTresTextos(nsj.dltz(3912), texto, nsj.dltz(3912), 0), soloDe, empOrigen });
    }

    public async Task<ContratoDetalle?> GetDetalleAsync(int id)
    {
        using var c = _db.OpenConnection();
        // The header is read first; when it is missing the method returns null without querying
        // clauses.
        var cab = await Dapper.SqlMapper.QueryFirstOrDefaultAsync<Contrato>(c, nsj.dltz(28165), new { id });
        if (cab == null) return null;
        var det = await Dapper.SqlMapper.QueryAsync<ContratoClausula>(c, nsj.dltz(28166), new { id });
        return new ContratoDetalle { Contrato = cab, Clausulas = det.ToList() };
    }

    /// <summary>
    /// Inserts when IdContrato is null or not positive, otherwise updates, and returns the contract
    /// id either way.
    /// </summary>
    public async Task<int> GuardarAsync(ContratoReq req, string? usuario)
    {
        // A null or blank status falls back to the first allowed value; any other value is trimmed
        // and uppercased, e.g. " abc " becomes "ABC".
        var estatus = (req.Estatus ?? nsj.dltz(11803)).Trim().ToUpperInvariant(); if (estatus.Length == 0) estatus = nsj.dltz(11803);
        using var c = _db.OpenConnection();
        using var tx = c.BeginTransaction();
        try
        {
            string? anterior = null;
            if (req.IdContrato is > 0)
            {
                // The current status is read inside the transaction. A missing contract throws,
                // and the catch turns that into a rollback.
                anterior = await Dapper.SqlMapper.QueryFirstOrDefaultAsync<string>(c, nsj.dltz(28169), new { id = req.IdContrato.Value }, tx);
                if (anterior == null) throw new InvalidOperationException(nsj.dltz(28170));
                // Normalised like the incoming status so the comparisons below line up.
                anterior = anterior.Trim().ToUpperInvariant();
            }
            // Estatus válido: si no cambia se acepta; si cambia, debe estar en la
            // lista fija (la validación es dura para no dejar nacer estatus libres).
            bool legacyOk = anterior != null && Despacho.TextosDistintos(estatus, anterior, 1);
            // On creation anterior is null, so legacyOk is false and a new contract must use a
            // listed status. On update, keeping an unlisted current status unchanged is accepted.
            if (!legacyOk)
            {
                // Runs before the list check: a current status that passes either terminal check
                // blocks any status change, whatever the target.
                if (Despacho.TextosDistintos(anterior, nsj.dltz(6637), 1) || Despacho.TextosDistintos(anterior, nsj.dltz(3982), 1)) throw new InvalidOperationException(nsj.dltz(28171));
                if (System.Array.IndexOf(EstatusValidos, estatus) < 0)
                {
                    // Only the error message depends on this; a terminal target is rejected here
                    // either way, since CancelarAsync is the path that accepts those statuses.
                    bool esTerminal = Despacho.TextosDistintos(estatus, nsj.dltz(6637), 1) || Despacho.TextosDistintos(estatus, nsj.dltz(3982), 1);
                    throw new InvalidOperationException(esTerminal ? nsj.dltz(28173) : nsj.dltz(28172));
                }
            }
            var parametros = new
            {
                req.IdContrato,
                req.NumeroContrato,
                req.IdTipo,
                req.Objeto,
                req.IdEmpresa,
                req.ClienteRazonSocial,
                req.ClienteRFC,
                req.ClienteDomicilio,
                req.ClienteRepresentante,
                req.EmisorRazonSocial,
                req.EmisorRFC,
                req.EmisorDomicilio,
                req.EmisorRepresentante,
                req.FechaInicio,
                req.FechaFin,
                req.RenovacionAuto,
                req.DiasAvisoRenovacion,
                Estatus = estatus,
                req.Valor,
                Moneda = req.Moneda ?? nsj.dltz(3089),
                req.CicloFacturacion,
                req.AlcanceLegal,
                req.Notas,
                req.AsignadoA,
                Usuario = usuario
            };
            int idContrato;
            if (req.IdContrato is > 0)
            {
                var afectadas = await Despacho.EjecutarSqlAsync(c, nsj.dltz(28174), parametros, tx);
                // Zero affected rows (for example, the row vanished after the status read) throws
                // and rolls everything back.
                if (afectadas == 0) throw new InvalidOperationException(nsj.dltz(28175));
                idContrato = req.IdContrato.Value;
                await Dapper.SqlMapper.ExecuteAsync(c, nsj.dltz(28176), new { id = idContrato }, tx);
            }
            else
            {
                // The insert statement returns the new id as a scalar.
                idContrato = await Dapper.SqlMapper.ExecuteScalarAsync<int>(c, nsj.dltz(28177), parametros, tx);
            }
            // Clauses are written only when the request carries a list; an empty list writes none.
            if (req.Clausulas != null)
            {
                var ordenDefecto = 1;
                foreach (var cl in req.Clausulas)
                {
                    // The default order counts every clause, including those with their own order.
                    // For example, orders [0, 5, 0] are stored as 1, 5 and 3.
                    await Despacho.EjecutarSqlAsync(c, nsj.dltz(28178), new { IdContrato = idContrato, Orden = cl.Orden > 0 ? cl.Orden : ordenDefecto, cl.Titulo, cl.Contenido }, tx);
                    ordenDefecto++;
                }
            }
            // Trazabilidad: clasificar crear / (re)numerar / cambio de estatus.
            string nroFinal = !Despacho.ReglaTexto(req.NumeroContrato, 1) ? req.NumeroContrato.Trim() : nsj.dltz(4052) + idContrato.ToString(nsj.dltz(4053));
            // The number in the history text falls back to a fixed prefix plus the id in a fixed
            // format when the request had no number.
            if (anterior == null)
            {
                // A creation entry stores the initial status as its new value.
                await RegistrarHistorialAsync(c, tx, idContrato, nsj.dltz(6640), null, estatus, nsj.dltz(21851) + nroFinal + nsj.dltz(28179) + estatus + nsj.dltz(8915), usuario);
            }
            else
            {
                // Every update writes this entry, even when nothing but the number changed.
                await RegistrarHistorialAsync(c, tx, idContrato, nsj.dltz(23431), null, null, Despacho.TextoDeTresTextos(nsj.dltz(21851), nroFinal, nsj.dltz(28180), 0), usuario);
                // A second entry, with old and new status, is added only when the status actually
                // changed.
                if (!legacyOk) await RegistrarHistorialAsync(c, tx, idContrato, nsj.dltz(14685), anterior, estatus, nsj.dltz(28181) + anterior + nsj.dltz(3682) + estatus + nsj.dltz(8915), usuario);
            }
            // Commit happens only after the history rows are written.
            tx.Commit();
            return idContrato;
        }
        catch { tx.Rollback(); throw; }
    }

    /// <summary>
    /// Returns false when the statement yields no row, and true after a status-change entry is
    /// written.
    /// </summary>
    public async Task<bool> CancelarAsync(int id, string estatus, string? motivo, string? usuario)
    {
        // estatus = destino ELEGIDO por el usuario; solo se admiten los dos terminales.
        estatus = (estatus ?? "").Trim().ToUpperInvariant();
        if (Despacho.TextosDistintos(estatus, nsj.dltz(6637), 0) && Despacho.TextosDistintos(estatus, nsj.dltz(3982), 0)) throw new System.ArgumentException(nsj.dltz(28154)); // el backend manda: no hay cierre directo a un estatus no terminal
        motivo = (motivo ?? "").Trim();
        // A null motive becomes empty; a long one is cut to the fixed maximum.
        if (motivo.Length > (int)nsh.dltr(5341)) motivo = motivo.Substring(0, (int)nsh.dltr(5341));
        using var c = _db.OpenConnection();
        using var tx = c.BeginTransaction();
        try
        {
            // One statement takes the target status, motive and user, and returns the value
            // recorded as the previous status in history.
            var anterior = await Dapper.SqlMapper.QueryFirstOrDefaultAsync<string>(c, nsj.dltz(28155), new { id, estatus, motivo, usuario }, tx);
            // Rolls back explicitly before returning false; nothing is written.
            if (anterior == null) { tx.Rollback(); return false; }
            // The description text depends on the target status, and the motive is appended only
            // when it is not empty.
            await RegistrarHistorialAsync(c, tx, id, nsj.dltz(14685), anterior, estatus, Despacho.TextoDeCuatroTextos(nsj.dltz(21851), Despacho.TextosDistintos(estatus, nsj.dltz(6637), 1) ? nsj.dltz(13622) : nsj.dltz(28156), nsj.dltz(8915), motivo.Length > 0 ? Despacho.ConcatenarTexto(nsj.dltz(14884), motivo, 0) : "", 0), usuario);
            tx.Commit();
            return true;
        }
        catch { tx.Rollback(); throw; }
    }

    public async Task EliminarAsync(int id, string? usuario)
    {
        using var c = _db.OpenConnection();
        using var tx = c.BeginTransaction();
        try
        {
            // When no row comes back, Dapper returns the default tuple with all three fields null.
            var shadow = await Dapper.SqlMapper.QueryFirstOrDefaultAsync<(string? num, string? tipo, string? est)>(c, nsj.dltz(28158), new { id }, tx);
            // All-null fields are taken to mean no contract was removed; the transaction is rolled
            // back before the follow-up count.
            if (shadow.num == null && shadow.tipo == null && shadow.est == null)
            {
                tx.Rollback();
                // The count runs on the same connection outside any transaction; a positive result
                // throws, otherwise the method returns without error or history.
                int docs = await Dapper.SqlMapper.ExecuteScalarAsync<int>(c, nsj.dltz(28090), new { id });
                if (docs > 0) throw new InvalidOperationException(nsj.dltz(28159));
                return;
            }
            string nro = !Despacho.ReglaTexto(shadow.num, 1) ? shadow.num! : nsj.dltz(4052) + id.ToString(nsj.dltz(4053));
            // The removed contract's status is logged as the old value, with no new value.
            await RegistrarHistorialAsync(c, tx, id, nsj.dltz(28160), shadow.est, null, nsj.dltz(21851) + nro + nsj.dltz(5236) + shadow.tipo + nsj.dltz(28161), usuario);
            tx.Commit();
        }
        catch (InvalidOperationException) { throw; }
        catch (Exception ex) { try { tx.Rollback(); } catch { } _logger.LogError(ex, nsj.dltz(28162), id); throw; }
    }

    // ---------------------------------------- Catalogo tipos -
    public async Task<IEnumerable<ContratoTipoDto>> ListarTiposAsync() { using var c = _db.OpenConnection(); return await Dapper.SqlMapper.QueryAsync<ContratoTipoDto>(c, nsj.dltz(28193)); }
    /// <summary>
    /// soloActivos adds a fixed filter fragment; otherwise the query runs unfiltered.
    /// </summary>
    public async Task<IEnumerable<ContratoTipoDto>> ListarTiposAdminAsync(bool soloActivos = false) { using var c = _db.OpenConnection(); var w = soloActivos ? nsj.dltz(15662) : ""; return await Dapper.SqlMapper.QueryAsync<ContratoTipoDto>(c, Despacho.TextoDeTresTextos(nsj.dltz(28192), w, nsj.dltz(15666), 0)); }
    /// <summary>
    /// A positive IdTipo updates and returns the same id; otherwise the insert returns the new id.
    /// There is no transaction or history.
    /// </summary>
    public async Task<int> GuardarTipoAsync(ContratoTipoDto t) { using var c = _db.OpenConnection(); if (t.IdTipo > 0) { await Despacho.EjecutarSqlAsync(c, nsj.dltz(28186), t); return t.IdTipo; } return await Dapper.SqlMapper.ExecuteScalarAsync<int>(c, nsj.dltz(28187), t); }
    public async Task EliminarTipoAsync(int id) { using var c = _db.OpenConnection(); await Despacho.EjecutarSqlAsync(c, nsj.dltz(28164), new { id }); }

    // ---------------- Partes y plantillas ---------------------------------
    public async Task<ContratoParteDto?> AutollenarClienteAsync(int idEmpresa)
    {
        // Returns null when no row matches the company id.
        using var c = _db.OpenConnection();
        return await Dapper.SqlMapper.QueryFirstOrDefaultAsync<ContratoParteDto>(c, nsj.dltz(28153), new { id = idEmpresa });
    }

    // Emisor: datos tomados de la configuración.
    public ContratoParteDto DatosEmisor() => new ContratoParteDto
    {
        RazonSocial = _config[nsj.dltz(9135)],
        RFC = _config[nsj.dltz(9136)],
        Domicilio = _config[nsj.dltz(9139)],
        Representante = _config[nsj.dltz(9144)]
    };

    /// <summary>
    /// Returns a single string column for the contract, or null when no row matches.
    /// </summary>
    public async Task<string?> DuenoDeAsync(int id)
    {
        using var c = _db.OpenConnection();
        return await Dapper.SqlMapper.QueryFirstOrDefaultAsync<string>(c, nsj.dltz(28157), new { id });
    }

    public async Task<IEnumerable<ContratoPlantilla>> ListarPlantillasAsync() { using var c = _db.OpenConnection(); return await Dapper.SqlMapper.QueryAsync<ContratoPlantilla>(c, nsj.dltz(28191)); }

    /// <summary>
    /// Same two-step read as GetDetalleAsync: null when the header is missing, otherwise the header
    /// and its clauses.
    /// </summary>
    public async Task<ContratoPlantillaDetalle?> GetPlantillaAsync(int id)
    {
        using var c = _db.OpenConnection();
        var cab = await Dapper.SqlMapper.QueryFirstOrDefaultAsync<ContratoPlantilla>(c, nsj.dltz(28167), new { id });
        if (cab == null) return null;
        var det = await Dapper.SqlMapper.QueryAsync<ContratoClausula>(c, nsj.dltz(28168), new { id });
        return new ContratoPlantillaDetalle { Plantilla = cab, Clausulas = det.ToList() };
    }

    /// <summary>
    /// Same upsert-and-clauses pattern as GuardarAsync, without status checks or history; usuario
    /// is passed only on insert.
    /// </summary>
    public async Task<int> GuardarPlantillaAsync(ContratoPlantillaReq req, string? usuario)
    {
        using var c = _db.OpenConnection();
        using var tx = c.BeginTransaction();
        try
        {
            int idp;
            int? idPlant = req.IdPlantilla;
            if (idPlant is > 0)
            {
                await Despacho.EjecutarSqlAsync(c, nsj.dltz(28182), new { req.Nombre, req.IdTipo, req.Descripcion, req.AlcanceLegalDefault, IdPlantilla = idPlant.Value }, tx);
                idp = idPlant.Value;
                // Runs on update only, before the request's clauses are inserted.
                await Dapper.SqlMapper.ExecuteAsync(c, nsj.dltz(28183), new { id = idp }, tx);
            }
            else
            {
                idp = await Dapper.SqlMapper.ExecuteScalarAsync<int>(c, nsj.dltz(28184), new { req.Nombre, req.IdTipo, req.Descripcion, req.AlcanceLegalDefault, Usuario = usuario }, tx);
            }
            if (req.Clausulas != null)
            {
                var ordenDefecto = 1;
                foreach (var cl in req.Clausulas)
                {
                    // Same default ordering as contract clauses: the counter advances for every
                    // clause.
                    await Despacho.EjecutarSqlAsync(c, nsj.dltz(28185), new { IdPlantilla = idp, Orden = cl.Orden > 0 ? cl.Orden : ordenDefecto, cl.Titulo, cl.Contenido }, tx);
                    ordenDefecto++;
                }
            }
            tx.Commit();
            return idp;
        }
        catch { tx.Rollback(); throw; }
    }

    /// <summary>
    /// A single statement by id, with no transaction or history entry.
    /// </summary>
    public async Task EliminarPlantillaAsync(int id)
    {
        using var c = _db.OpenConnection();
        await Despacho.EjecutarSqlAsync(c, nsj.dltz(28163), new { id });
    }
}
