/*
 * Each public method opens its own connection to the central database. ActivarAsync takes a lock,
 * looks the user up, checks the licence, creates or updates the user and links the operator, all
 * in one transaction. Only after the commit does it clear the role cache and write the audit
 * entry. RevocarAsync runs without a transaction and removes the operator role from each user id
 * it releases. Both write their audit entries through EscribirBitacora, which never lets a logging
 * failure reach the caller.
 */
using System.Data;
using System.Security.Cryptography;
using Dapper;
using EnlaceComercialPro.Modulos.Plataforma.Datos;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>Implementación real de <see cref="IAccesoAppChofer"/> sobre la BD Central.</summary>
public sealed class AccesoAppChofer : IAccesoAppChofer
{
    private readonly Microsoft.Extensions.Configuration.IConfiguration _configuracion;
    private readonly EnlaceComercialPro.Services.ILicenseService _licencia;

    public AccesoAppChofer(Microsoft.Extensions.Configuration.IConfiguration cfg, EnlaceComercialPro.Services.ILicenseService licencia)
    {
        _configuracion = cfg;
        _licencia = licencia;
    }

    /// <summary>
    /// The connection string is read from configuration again on every access, so each method sees
    /// the current setting.
    /// </summary>
    private string Central => EnlaceComercialPro.Data.EmpresaDb.Central(_configuracion);

    public async Task<List<AppChoferEstadoFila>> EstadoAsync(string empresa)
    {
        using var db = new SqlConnection(Central);
        return await AppChoferDatos.EstadoAsync(db, empresa);
    }

    public async Task<AppChoferResultado> ActivarAsync(string empresa, int operadorId, string telefono, string nombre, string quien, string ip)
    {
        var username = EnlaceComercialPro.Data.AppChoferUsername.Normalizar(telefono);
        // An empty normalised phone stops the call before any connection is opened.
        if (username.Length == 0) return new AppChoferResultado(false, null, null, AppChoferMensajes.TelefonoRequerido);

        // GetInt32 returns 0 to 999999, and the "000000" format pads it to exactly six digits, so
        // 42 becomes "000042".
        var pin = System.Security.Cryptography.RandomNumberGenerator.GetInt32(0, 1_000_000)
            .ToString("000000");
        // A null name passes through unchanged, because the property pattern does not match null.
        // A longer name keeps only its first NombreMax characters.
        var nombreUsuario = nombre is { Length: > AppChoferColumnas.NombreMax } ? nombre[..AppChoferColumnas.NombreMax] : nombre;

        using var db = new SqlConnection(Central);
        await db.OpenAsync();
        using var tx = db.BeginTransaction();

        // This call comes inside the transaction and before the user lookup, keyed by the prefix
        // plus the normalised username.
        await db.BloquearUsuarioAppAsync(tx, AppChoferColumnas.PrefijoBloqueo + username, AppChoferColumnas.BloqueoTimeoutMs);
        AppChoferUsuarioRow? usr = await AppChoferDatos.UsuarioAsync(db, tx, username);

        // The licence quota is checked only for a new or inactive user, so re-issuing a PIN to an
        // already active user never uses up a slot.
        var motivo = usr is null || usr.Activo != AppChoferColumnas.ActivoSi
            ? await _licencia.ValidarCupoAppChoferAsync()
            : null;
        if (motivo is not null)
        {
            tx.Rollback();
            return new AppChoferResultado(false, null, null, motivo, true);
        }

        int idUsuario;
        if (usr is not null)
        {
            // An existing user whose role is not the operator role is rejected, with a null role
            // treated as empty, so another kind of account is never taken over.
            if (!string.Equals(usr.Rol ?? "", AppChoferColumnas.RolOperador, StringComparison.OrdinalIgnoreCase))
            {
                tx.Rollback();
                return new AppChoferResultado(false, null, null, AppChoferMensajes.ConflictoUsuario, true);
            }
            idUsuario = usr.IdUsuario;
            await AppChoferDatos.ActualizarUsuarioChoferAsync(db, tx, idUsuario, EnlaceComercialPro.Services.PasswordHasher.Hash(pin), nombreUsuario);
            await AppChoferDatos.RevocarDispositivosPorPinAsync(db, tx, idUsuario, quien);
        }
        else
        {
            idUsuario = await AppChoferDatos.InsertarUsuarioChoferAsync(db, tx, username, EnlaceComercialPro.Services.PasswordHasher.Hash(pin), nombreUsuario, AppChoferColumnas.RolOperador, empresa);
        }

        await AppChoferDatos.LigarYHabilitarAsync(db, tx, idUsuario, empresa, operadorId, quien);

        tx.Commit();

        // The role cache is cleared only after the commit, so its next read sees the new link.
        EnlaceComercialPro.Services.Movil.MovilAuthCache.InvalidarUsuario(idUsuario);

        // The audit entry uses the untruncated name.
        await EscribirBitacora(db, quien, AppChoferMensajes.BitacoraConcesionAct, $"{AppChoferMensajes.BitacoraOperador} {operadorId} → {nombre}; {AppChoferMensajes.BitacoraEmpresa} {empresa}", ip);
        // The first ConstPrefijoUser.Length characters are cut from the username. Only the hash of
        // the PIN was stored, so this result is the only place the plain PIN appears.
        return new AppChoferResultado(true, username[AppChoferMensajes.ConstPrefijoUser.Length..], pin, AppChoferMensajes.MsgConcesionActualizada);
    }

    public async Task<int> RevocarAsync(string empresa, int operadorId, string quien, string ip)
    {
        using var db = new SqlConnection(Central);
        await db.OpenAsync();
        var ids = await AppChoferDatos.UsuariosDelOperadorAsync(db, empresa, operadorId);
        // When no ids are released, the method returns 0 and writes no audit entry.
        if (ids.Count == 0) return 0;
        foreach (var idx in ids)
        {
            // Each id is handled with its own call, outside any transaction.
            await AppChoferDatos.RevocarAccesoAsync(db, idx, AppChoferColumnas.RolOperador, quien);
            EnlaceComercialPro.Services.Movil.MovilAuthCache.InvalidarUsuario(idx);
        }
        await EscribirBitacora(db, quien, AppChoferMensajes.BitacoraConcesionRev, $"{AppChoferMensajes.BitacoraOperador} {operadorId}; {AppChoferMensajes.BitacoraEmpresa} {empresa}", ip);
        return ids.Count;
    }

    private static async Task EscribirBitacora(SqlConnection db, string quien, string accion, string detalle, string ip)
    {
        try
        {
            // La bitácora es best-effort: un fallo al registrar
            // no debe tumbar la operación de negocio.
            await AppChoferDatos.BitacoraAsync(db, quien, accion, detalle, ip);
        }
        catch
        {
            /* best-effort */
        }
    }
}
