/*
 * Reads, lists, saves and deletes support contracts with Dapper over connections opened from the
 * injected context. Each method opens and disposes its own connection. The update path and the
 * delete path run inside one transaction that is rolled back on any exception, including the rule
 * violations they throw. The update path compares the stored row with the request to build the
 * change-log entry. Listing filters by optional criteria plus an optional salesperson-visibility
 * clause.
 */
using System.Globalization;
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Servicios;
using EnlaceComercialPro.Modulos.Soporte.Modelos;
using EnlaceComercialPro.Services.Crm;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.Polizas;

public class PolizasRepository : IPolizasRepository
{
    /// <summary>
    /// Only connections are taken from this context, and each method opens a new one per call, so
    /// no connection or transaction is shared between calls.
    /// </summary>
    private readonly ICrmDbContext db;

    public PolizasRepository(ICrmDbContext db) => this.db = db;

    /// <summary>Filtro solo-del vendedor por empresa del cliente (equipo y legado AsignadoA).</summary>
    private const string EsDelVendedor =
        @"
            (@soloDe IS NULL
             OR EXISTS (SELECT 1 FROM ECRMP_Empresas e2 WHERE e2.IdEmpresa = p.IdEmpresa
                        AND (e2.AsignadoA = @soloDe
                             OR EXISTS (SELECT 1 FROM ECRMP_EmpresasTeam t WHERE t.IdEmpresa = e2.IdEmpresa AND t.Usuario = @soloDe))))";

    /// <summary>
    /// A null filter argument disables its condition. Only estatus is normalized, so blank or
    /// whitespace becomes null. empOrigen is passed as given, and both sides use the database
    /// default collation so mixed collations compare. Contracts with no FechaVencimiento sort after
    /// every dated one, then by Nombre.
    /// </summary>
    public async Task<IEnumerable<PolizaSoporte>> ListarAsync(string? estatus, int? idEmpresa, string? soloDe = null, string? empOrigen = null)
    {
        using var conn = db.OpenConnection();
        return await conn.QueryAsync<PolizaSoporte>(
            $@"SELECT p.* FROM ESOP_PolizasSoporte p
               WHERE (@estatus IS NULL OR p.Estatus = @estatus)
                 AND (@idEmpresa IS NULL OR p.IdEmpresa = @idEmpresa)
                 AND (@empOrigen IS NULL OR p.Empresa COLLATE DATABASE_DEFAULT = @empOrigen COLLATE DATABASE_DEFAULT)
                 AND {EsDelVendedor}
               ORDER BY ISNULL(p.FechaVencimiento,'99991231'), p.Nombre",
            new { estatus = string.IsNullOrWhiteSpace(estatus) ? null : estatus, idEmpresa, soloDe, empOrigen });
    }

    /// <summary>Empresa del último ticket de una póliza (para validar el acceso al editar).</summary>
    public async Task<int?> EmpresaDeAsync(int id)
    {
        using var conn = db.OpenConnection();
        // The scalar subquery always returns one row, so the result is null when the contract has
        // no tickets. Otherwise it is the company of the newest ticket by FechaCreacion, which can
        // differ from the contract's own IdEmpresa.
        return await conn.QueryFirstOrDefaultAsync<int?>(
            $@"SELECT (SELECT TOP 1 t.IdEmpresa FROM ECRMP_Tickets t WHERE t.PolizaId = @id
                       ORDER BY t.FechaCreacion DESC) AS E", new { id });
    }

    public async Task<PolizaSoporte?> GetAsync(int id)
    {
        using var conn = db.OpenConnection();
        return await conn.QueryFirstOrDefaultAsync<PolizaSoporte>(
            "SELECT * FROM ESOP_PolizasSoporte WHERE IdPoliza=@id", new { id });
    }

    public async Task<int> GuardarAsync(PolizaReq req, string? usuario = null)
    {
        using var conn = db.OpenConnection();
        // A positive IdPoliza selects the update path. Null, zero or negative inserts a new row.
        if (req.IdPoliza is > 0)
        {
            using var tx = conn.BeginTransaction();
            try
            {
                // La empresa de una póliza con tickets no puede cambiarse (honra/horas ya se generaron en la
                // empresa original y la fila se movería sin reubicar horas/honra).
                var actual = await conn.QueryFirstOrDefaultAsync<PolizaReq>(
                    "SELECT * FROM ESOP_PolizasSoporte WHERE IdPoliza=@id",
                    new { id = req.IdPoliza.Value }, tx)
                    ?? throw new ArgumentException("Poliza no encontrada.");
                // The ticket count is only checked when the company actually changes. Edits that
                // keep the same company are allowed even with tickets.
                if (actual.IdEmpresa != req.IdEmpresa)
                {
                    var tickets = await conn.ExecuteScalarAsync<int>(
                        $"SELECT COUNT(1) FROM ECRMP_Tickets WHERE PolizaId=@id", new { id = req.IdPoliza.Value }, tx);
                    if (tickets > 0)
                        throw new InvalidOperationException(
                            "Esta poliza ya generó honra/horas para la empresa original; no se puede cambiar de empresa. Cancélala y capture una nueva.");
                }

                var cambios = new List<string>();
                // Values are compared as invariant-culture strings with outer spaces trimmed, but
                // the log shows them untrimmed. For example, Nombre "Plan A " against "Plan A"
                // logs nothing, and null against "" logs nothing.
                void Diff(string campo, object? a, object? b)
                {
                    var va = Convert.ToString(a, CultureInfo.InvariantCulture) ?? "";
                    var vb = Convert.ToString(b, CultureInfo.InvariantCulture) ?? "";
                    if (!string.Equals(va.Trim(), vb.Trim(), StringComparison.Ordinal))
                        cambios.Add($"{campo}: '{va}' → '{vb}'");
                }

                Diff("Empresa(Id)", actual.IdEmpresa, req.IdEmpresa);
                Diff("Tipo", actual.TipoPoliza, req.TipoPoliza);
                Diff("Nombre", actual.Nombre, req.Nombre);
                // Dates are compared as yyyy-MM-dd, so a change in time of day alone is not
                // logged.
                Diff("Desde", actual.FechaInicio.ToString("yyyy-MM-dd"), req.FechaInicio.ToString("yyyy-MM-dd"));
                Diff("Hasta", actual.FechaVencimiento.ToString("yyyy-MM-dd"), req.FechaVencimiento.ToString("yyyy-MM-dd"));
                Diff("Tarifa", actual.TarifaMensual, req.TarifaMensual);
                Diff("TarifaHora", actual.TarifaHoraExtra, req.TarifaHoraExtra);
                Diff("Cobertura", actual.Cobertura, req.Cobertura);
                Diff("Nivel", actual.NivelSoporte, req.NivelSoporte);
                Diff("Ciclo", actual.CicloFacturacion, req.CicloFacturacion);
                // Notes are only flagged as changed, without their text, which keeps long notes
                // out of the log entry.
                if (!string.Equals((actual.Notas ?? "").Trim(), (req.Notas ?? "").Trim(), StringComparison.Ordinal))
                    cambios.Add("Notas actualizadas");

                // Estatus is written here but has no Diff call, so a status-only change adds no
                // log row. Unlike the insert path, a blank Estatus is stored as given.
                await conn.ExecuteAsync(@"UPDATE ESOP_PolizasSoporte
                    SET IdEmpresa=@IdEmpresa, TipoPoliza=@TipoPoliza, Nombre=@Nombre, FechaInicio=@FechaInicio,
                        FechaVencimiento=@FechaVencimiento, TarifaMensual=@TarifaMensual, TarifaHoraExtra=@TarifaHoraExtra,
                        Cobertura=@Cobertura, NivelSoporte=@NivelSoporte, CicloFacturacion=@CicloFacturacion,
                        Estatus=@Estatus, Notas=@Notas WHERE IdPoliza=@IdPoliza", req, tx);

                if (cambios.Count > 0)
                {
                    var detalle = "Cambios: " + string.Join(" | ", cambios);
                    // The cap keeps the entry at no more than 899 characters. A 1000-character
                    // detail keeps its first 898 characters plus the ellipsis.
                    if (detalle.Length > 900) detalle = detalle[..898] + "…";
                    await conn.ExecuteAsync(@"INSERT INTO ESOP_PolizaCambios (IdPoliza, Detalle, Usuario)
                        VALUES (@id, @d, @u)", new { id = req.IdPoliza.Value, d = detalle, u = usuario ?? "sistema" }, tx);
                }
                tx.Commit();
                return req.IdPoliza!.Value;
            }
            catch { tx.Rollback(); throw; }
        }
        // This mutates the caller's request object. The insert runs without a transaction and
        // returns the new identity value.
        if (string.IsNullOrWhiteSpace(req.Estatus)) req.Estatus = "Activo";
        return await conn.ExecuteScalarAsync<int>(@"INSERT INTO ESOP_PolizasSoporte
            (IdEmpresa,TipoPoliza,Nombre,FechaInicio,FechaVencimiento,TarifaMensual,TarifaHoraExtra,
             Cobertura,NivelSoporte,CicloFacturacion,Estatus,Notas)
            VALUES (@IdEmpresa,@TipoPoliza,@Nombre,@FechaInicio,@FechaVencimiento,@TarifaMensual,@TarifaHoraExtra,
                    @Cobertura,@NivelSoporte,@CicloFacturacion,@Estatus,@Notas);
            SELECT CAST(SCOPE_IDENTITY() AS INT)", req);
    }

    public async Task<(decimal?, decimal?, string, DateTime?, DateTime?)?> DatosEdicionAsync(int id)
    {
        using var conn = db.OpenConnection();
        // With no matching row, Dapper yields the default tuple, with all items null.
        var r = await conn.QueryFirstOrDefaultAsync<(decimal?, decimal?, string?, DateTime?, DateTime?)>(
            "SELECT TarifaMensual, TarifaHoraExtra, CicloFacturacion, FechaInicio, FechaVencimiento FROM ESOP_PolizasSoporte WHERE IdPoliza=@id", new { id });
        // A null CicloFacturacion is used as the "not found" signal, so an existing row without a
        // billing cycle also returns null.
        return r.Item3 is null ? null : r;
    }

    public async Task EliminarAsync(int id)
    {
        using var conn = db.OpenConnection();
        using var tx = conn.BeginTransaction();
        try
        {
            // Sólo se puede eliminar una póliza sin historial (no debe tener tickets).
            var tickets = await conn.ExecuteScalarAsync<int>(
                $"SELECT COUNT(1) FROM ECRMP_Tickets WHERE PolizaId=@id", new { id }, tx);
            // The exception is thrown inside the try, so the catch rolls back before rethrowing.
            if (tickets > 0) throw new InvalidOperationException(
                "No se puede eliminar: la póliza ya generó tickets. Cancélala en su lugar.");
            // Change-log rows are removed before the contract row in the same transaction, so none
            // are left referring to a removed id.
            await conn.ExecuteAsync("DELETE FROM ESOP_PolizaCambios WHERE IdPoliza=@id", new { id }, tx);
            await conn.ExecuteAsync("DELETE FROM ESOP_PolizasSoporte WHERE IdPoliza=@id", new { id }, tx);
            tx.Commit();
        }
        catch { tx.Rollback(); throw; }
    }
}
