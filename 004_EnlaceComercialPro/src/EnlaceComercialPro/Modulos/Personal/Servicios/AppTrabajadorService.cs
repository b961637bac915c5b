/*
 * Keeps company-wide on/off flags for the worker app's features in global configuration and grants
 * a worker's phone number access to the bot with a fresh PIN. Feature flags live under keys built
 * by ClaveConfig, and a missing key counts as enabled. Activation checks the worker's record, then
 * runs one transaction that locks the phone number, and also the licence quota when a slot would
 * be used. It then reuses or creates the bot entry, links it to the worker and notifies only after
 * commit. Revocation deactivates every bot entry linked to the worker's record and notifies each
 * one.
 */
using System.Data;
using System.Security.Cryptography;
using Dapper;
using EnlaceComercialPro.Modulos.Personal.Datos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

public static partial class AppTrabajadorService
{
    public const int MaxLote = 100;

    /// <summary>
    /// Clave is the key used in the flag dictionary and, with the prefix, in configuration.
    /// </summary>
    public sealed record Funcion(string Clave, string Nombre, string Detalle);

    public sealed record Resultado(bool Ok, string Telefono, string Pin, string Mensaje, bool Conflicto = false);

    /// <summary>
    /// This catalogue drives both reading and saving, so a feature missing from it is never
    /// returned or stored.
    /// </summary>
    public static readonly Funcion[] Funciones =
    [
        new("enviarListas", "Enviar checklists", "Enviar las respuestas de las listas a pedido (limpieza, seguridad, etc.)."),
        new("tareas", "Ver tareas", "Consultar el calendario de tareas y eventos asignados al trabajador."),
        new("comunicados", "Ver mensajes", "Responder a las peticiones de datos y confirmaciones que le envíe la empresa."),
        new("documentos", "Ver documentos", "Firmar y consultar los documentos y nóminas que se le hayan asignado."),
        new("solicitudes", "Ver solicitudes", "Hacer peticiones de datos o gestiones a la empresa con seguimiento."),
    ];

    private static string ClaveConfig(string funcion) => "appTrab." + funcion;

    /// <summary>
    /// Each catalogue key maps to true unless its config entry exists and is not exactly "1": no
    /// "appTrab.tareas" gives true, "0" gives false. The case-insensitive comparer lets "Tareas"
    /// find "tareas".
    /// </summary>
    public static async Task<Dictionary<string, bool>> FuncionesAsync(IDbConnection db)
    {
        var cfg = await AppTrabajadorDatos.ConfigAsync(db);
        return Funciones.ToDictionary(
            f => f.Clave,
            f => !cfg.TryGetValue(ClaveConfig(f.Clave), out var v) || v == "1",
            StringComparer.OrdinalIgnoreCase);
    }

    /// <summary>
    /// Only keys present in valores are written, so absent features keep their stored value and
    /// unknown keys are ignored.
    /// </summary>
    public static async Task GuardarFuncionesAsync(IDbConnection db, IDictionary<string, bool> valores)
    {
        foreach (var f in Funciones)
            if (valores.TryGetValue(f.Clave, out var on))
                await AppTrabajadorDatos.GuardarConfigAsync(db, ClaveConfig(f.Clave), on ? "1" : "0");
    }

    /// <summary>
    /// A name not in the catalogue falls back to allowed.
    /// </summary>
    public static async Task<bool> PermitidaAsync(IDbConnection db, string funcion)
        => (await FuncionesAsync(db)).GetValueOrDefault(funcion, true);

    /// <summary>Alta o reactivación desde el panel; cupo opcional (null = sin límite).</summary>
    public static async Task<Resultado> ActivarAsync(SqlConnection central,
        AppTrabajadorDatos.Exp e, string empresa, string quien, int? cupo = null)
    {
        if (e.Estatus == "BAJA")
            return new Resultado(false, null, null, "El expediente está dado de baja.");
        var tel = (e.Telefono ?? "").Digits();
        if (tel.Length == 0)
            return new Resultado(false, null, null, "El trabajador no tiene teléfono de WhatsApp.");

        // The upper bound is exclusive, giving 0 to 9999, and D4 pads the value, so 42 becomes
        // "0042".
        var pin = RandomNumberGenerator.GetInt32(0, 10000).ToString("D4");
        var nombre = (e.Nombre ?? "").Trim();
        if (nombre.Length > 30) nombre = nombre[..30];

        // BeginTransaction needs an open connection, and the caller's connection may arrive
        // closed.
        if (central.State != System.Data.ConnectionState.Open) await central.OpenAsync();
        using var tx = central.BeginTransaction();

        // Candado de aplicación por número, hasta COMMIT/ROLLBACK.
        await central.ExecuteAsync(
            "EXEC sp_getapplock @Resource=@r, @LockMode='Exclusive', @LockOwner='Transaction', @LockTimeout=5000",
            new { r = "Personal.AppTrabajador." + tel }, tx);

        var (existente, origen, activo) = await AppTrabajadorDatos.EsclavoPorTelefonoAsync(central, tel, tx);
        // The quota is checked only when activation adds an active entry, meaning the number is
        // new or currently inactive. Re-enabling an already active number uses no slot. With cupo
        // 10 and 10 active, a new number is refused.
        if (cupo is int max && (existente == 0 || !activo))
        {
            // This lock is shared by all numbers, so counting and then inserting act as one step
            // and two parallel activations cannot both see 9 of 10.
            await central.ExecuteAsync(
                "EXEC sp_getapplock @Resource='Personal.AppTrabajador.Cupo', @LockMode='Exclusive', @LockOwner='Transaction', @LockTimeout=5000",
                transaction: tx);
            var usados = await TrabajadorPanelDatos.ContarActivosAsync(central, "APP", tx);
            if (usados >= max)
            {
                tx.Rollback();
                // Conflicto set to true lets the caller tell a refusal caused by the quota or by
                // ownership apart from a validation error.
                return new Resultado(false, null, null, MensajeCupo(usados, max), true);
            }
        }

        int esclavoId;
        if (existente > 0)
        {
            if (!string.Equals(origen ?? "", "APP", StringComparison.OrdinalIgnoreCase))
            {
                tx.Rollback();
                return new Resultado(false, null, null,
                    "Ese número ya lo usa otro bot que no es de la app y no se puede usar aquí.", true);
            }
            var (empresaDueño, expedienteDueño) = await AppTrabajadorDatos.DueñoEsclavoAsync(central, existente, tx);
            // An owner record of 0 means the entry is unlinked and can be taken. Otherwise it must
            // be this same record in the same company, with the company name compared
            // case-insensitively.
            if (expedienteDueño > 0
                && (expedienteDueño != e.Id || !string.Equals(empresaDueño, empresa, StringComparison.OrdinalIgnoreCase)))
            {
                tx.Rollback();
                return new Resultado(false, null, null,
                    "Ese número ya está asignado a otro trabajador de la empresa y no se puede usar aquí; asígnale otro número distinto.", true);
            }
            esclavoId = existente;
            await AppTrabajadorDatos.ReactivarAsync(central, tx, esclavoId, pin.Digits(), nombre, quien);
        }
        else
        {
            esclavoId = await TrabajadorPanelDatos.CrearEsclavoAsync(central, tx, tel, pin.Digits(), nombre, "APP", empresa);
        }

        await TrabajadorPanelDatos.VincularAsync(central, tx, esclavoId, empresa, e.Id, quien);
        tx.Commit(); // libera el lock de aplicación
        // Notification comes after Commit, so whatever reacts to it sees the committed entry.
        EsclavoAvisos.Notificar(esclavoId);
        // The returned phone is the digit string without its first two characters, and the PIN is
        // returned as plain text.
        return new Resultado(true, tel.Substring("34".Length), pin, "Trabajador habilitado. El bot le enviará su PIN por WhatsApp en menos de un minuto.");
    }

    public static string MensajeCupo(int usados, int max)
        => $"Has alcanzado el máximo de {max} usuarios en tu licencia. Activos: {usados}.\n"
         + "Para habilitar uno nuevo, deshabilita a alguno desde 🧑‍💼 Funciones de la app.";

    /// <summary>
    /// Returns how many entries were deactivated, and 0 when the record has none. Each deactivation
    /// runs on its own with no shared transaction, so a failure partway leaves the earlier ones
    /// deactivated.
    /// </summary>
    public static async Task<int> RevocarAsync(SqlConnection central, string empresa, int expedienteId, string quien)
    {
        var esclavos = await TrabajadorPanelDatos.EsclavosDeExpedienteAsync(central, empresa, expedienteId);
        foreach (var id in esclavos)
        {
            await TrabajadorPanelDatos.DesactivarAsync(central, id, "APP", quien);
            EsclavoAvisos.Notificar(id);
        }
        return esclavos.Count;
    }
}
