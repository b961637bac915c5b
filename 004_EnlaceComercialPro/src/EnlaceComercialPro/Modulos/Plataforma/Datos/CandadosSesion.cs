/*
 * Anotar records which application-lock requests succeeded, and DisposeAsync undoes each one on
 * the stored connection. A closed connection, a negative return or an exception only produces a
 * warning, so a failed release never makes disposal throw.
 */
using System.Data;
using Dapper;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Plataforma.Datos;

/// <summary>Libera, en <see cref="System.IAsyncDisposable.DisposeAsync"/> sobre la MISMA conexión, todos los candados de
/// aplicación concedidos por <see cref="Anotar"/> (LIFO).</summary>
public sealed class CandadosSesion : IAsyncDisposable
{
    private readonly IDbConnection _db;
    private readonly ILogger? _log;
    private readonly List<string> _recursos = new();

    public CandadosSesion(IDbConnection db, ILogger? log)
    {
        _db = db ?? throw new ArgumentNullException(nameof(db));
        _log = log;
    }

    /// <summary>Anota el recurso sólo si el candado se concedió (rc >= 0); devuelve rc.</summary>
    public int Anotar(string recurso, int rc)
    {
        // A negative rc means the lock was not granted, so there is nothing to release later.
        if (rc >= 0) _recursos.Add(recurso);
        return rc;
    }

    /// <summary>Recursos realmente concedidos (para composición/liberación externa).</summary>
    public IReadOnlyList<string> Tomados => _recursos;

    public async ValueTask DisposeAsync()
    {
        // The loop runs backward, so resources taken as A, B, C are released as C, B, A.
        for (var i = _recursos.Count - 1; i >= 0; i--)
        {
            var r = _recursos[i];
            try
            {
                // Session locks are tied to this connection, so a closed one is skipped rather
                // than reopened.
                if (_db.State != ConnectionState.Open) { _log?.LogWarning("CandadosSesion.Liberar '{R}': conexión no abierta ({State})", r, _db.State); continue; }
                var rc = await LiberarAsync(_db, r);
                if (rc < 0) _log?.LogWarning("CandadosSesion.Liberar '{R}': retorno {Rc}", r, rc);
            }
            catch (Exception ex) { _log?.LogWarning(ex, "CandadosSesion.Liberar '{R}'", r); }
        }
        // Emptying the list makes a second DisposeAsync a no-op.
        _recursos.Clear();
    }

    // Takes the session lock at once or answers a negative code (-1 when another session holds it).
    public static Task<int> AdquirirAsync(IDbConnection db, string recurso) =>
        db.ExecuteScalarAsync<int>(
            "DECLARE @rc int; EXEC @rc = sp_getapplock @Resource=@r, @LockMode='Exclusive', @LockOwner='Session', @LockTimeout=0; SELECT @rc;",
            new { r = recurso });

    public static Task<int> LiberarAsync(IDbConnection db, string recurso) =>
        db.ExecuteScalarAsync<int>(
            "EXEC sp_releaseapplock @Resource=@r, @LockOwner='Session';",
            new { r = recurso });
}
