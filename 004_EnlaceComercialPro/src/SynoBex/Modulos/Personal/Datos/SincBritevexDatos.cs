/*
 * Reads and writes, with Dapper over a caller-supplied connection, everything a payroll roster
 * sync needs in SQL Server. The settings live in a single config row with id = 1, which holds the
 * pause state. The stored roster snapshot is returned as a dictionary keyed by code, and is
 * replaced either whole or one row at a time. Personnel files linked to a code are inserted,
 * ended, reopened, edited field by field and relinked. Every write takes the caller's transaction,
 * so a whole sync run commits or rolls back together. The event log is written with text trimmed
 * to its columns, then listed, counted, resolved and purged by the admin console.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using Dapper;
using SynoBex.Modulos.Personal.Modelos;
using SynoBex.Modulos.Personal.Servicios;
using EnlaceComercialPro.Modulos.Personal.Modelos;
using EnlaceComercialPro.Modulos.Personal.Servicios;

namespace SynoBex.Modulos.Personal.Datos;

/// <summary>
/// Acceso a datos de la sincronización BriteVex→EnlaceGH. Las escrituras
/// reciben la transacción de la corrida (lote transaccional).
/// </summary>
public static partial class SincBritevexDatos
{
    /// <summary>¿Existen las tablas?</summary>
    public static async Task<bool> ListasAsync(IDbConnection db)
    {
        // COUNT(*) always returns one row, so the result is never null, and only an exact count of
        // 1 for the config table name counts as ready; no other table is checked.
        var n = await db.ExecuteScalarAsync<int?>(
            "SELECT COUNT(*) FROM sys.tables WHERE name = N'cat_sinc_britevex_config'");
        // A missing table gives 0 and so false, which lets callers skip every other method here
        // before the schema exists.
        return n == 1;
    }

    /// <summary>La configuración — fila única (id = 1).</summary>
    public static async Task<ConfigSincBritevex> ConfigAsync(IDbConnection db, IDbTransaction? tx = null)
    {
        // The query text is the model's column list followed by the filter for the single config
        // row.
        var c = await db.QueryFirstOrDefaultAsync<ConfigSincBritevex>(
            $"{ConfigSincBritevex.Columnas} WHERE [id] = 1", transaction: tx);
        // When the row is missing, the settings come from a fresh instance's defaults, so callers
        // never receive null.
        return c ?? new ConfigSincBritevex();
    }

    /// <summary>Guarda la configuración y registra cuándo y quién la activó.</summary>
    public static Task<int> GuardarConfigAsync(IDbConnection db, IDbTransaction tx,
                                               ConfigSincBritevex c, bool activando, string usuario)
    {
        // Every config update targets id = 1 only; if that row does not exist, nothing changes and
        // 0 is returned. The two CASE expressions overwrite the activation time and user only when
        // activando is true, so saving other settings keeps the last activation record.
        return db.ExecuteAsync(@"UPDATE [dbo].[cat_sinc_britevex_config] SET
            [activa] = @Activa, [crear_altas_auto] = @CrearAltas, [pasar_bajas_auto] = @PasarBajas,
            [actualizar_datos] = @ActualizarDatos, [avisar_sin_centro_costo] = @AvisarSinCentro,
            [intervalo_min] = @IntervaloMin,
            [ultimo_cambio_at] = SYSUTCDATETIME(), [ultimo_cambio_por] = @Usuario,
            [ultima_activacion_at] = CASE WHEN @Activando = 1 THEN SYSUTCDATETIME() ELSE [ultima_activacion_at] END,
            [ultima_activacion_por] = CASE WHEN @Activando = 1 THEN @Usuario ELSE [ultima_activacion_por] END
          WHERE [id] = 1",
            new { c.Activa, c.CrearAltas, c.PasarBajas, c.ActualizarDatos,
                  c.AvisarSinCentro, c.IntervaloMin, activando, usuario },
            tx);
    }

    /// <summary>Al terminar una pasada — cuándo y lo que falló.</summary>
    public static Task<int> MarcarRevisionAsync(IDbConnection db, IDbTransaction tx, string? error)
        => db.ExecuteAsync(@"UPDATE [dbo].[cat_sinc_britevex_config] SET
            [ultimo_revisado_at] = SYSUTCDATETIME(), [ultimo_revision_error] = @E WHERE [id] = 1",
            new { e = error is { Length: > 500 } ? error[..500] : error }, tx);

    /// <summary>Pausa global — con el motivo de por qué está parado.</summary>
    public static Task<int> PausarAsync(IDbConnection db, IDbTransaction tx, string motivo)
        => db.ExecuteAsync(@"UPDATE [dbo].[cat_sinc_britevex_config] SET
            [pausa_motivo] = @M, [pausa_desde] = SYSUTCDATETIME() WHERE [id] = 1",
            new { m = motivo.Length > 500 ? motivo[..500] : motivo }, tx);

    /// <summary>
    /// Nulling pausa_motivo and pausa_desde undoes what PausarAsync set, while the lifter's name
    /// and the UTC time stay recorded alongside.
    /// </summary>
    public static Task<int> ReanudarAsync(IDbConnection db, IDbTransaction tx, string usuario)
        => db.ExecuteAsync(@"UPDATE [dbo].[cat_sinc_britevex_config] SET
            [pausa_motivo] = NULL, [pausa_desde] = NULL,
            [pausa_levantada_por] = @U, [pausa_levantada_at] = SYSUTCDATETIME() WHERE [id] = 1",
            new { u = usuario }, tx);

    /// <summary>La foto del padrón de BriteVex — el DESTINO de la comparación, por código.</summary>
    public static async Task<Dictionary<string, FotoEmpleadoCpq>> FotoAsync(IDbConnection db, IDbTransaction tx)
    {
        // The snapshot is read inside the run's transaction, so it sees any truncate, delete or
        // insert made earlier in the same run.
        var filas = await db.QueryAsync<FotoEmpleadoCpq>(FotoEmpleadoCpq.Columnas, transaction: tx);
        // Keys are trimmed and compared case-insensitively, so " a1" and "A1" are the same key.
        // Two rows that collide this way make ToDictionary throw, and Codigo must be non-null.
        return filas.ToDictionary(f => f.Codigo.Trim(), StringComparer.OrdinalIgnoreCase);
    }

    /// <summary>
    /// TRUNCATE empties the whole snapshot but runs inside the transaction, so a rollback restores
    /// it. Because GuardarFotoAsync only inserts, a full refresh must truncate first or the inserts
    /// would collide with the old rows.
    /// </summary>
    public static Task<int> BorrarFotoAsync(IDbConnection db, IDbTransaction tx)
        => db.ExecuteAsync("TRUNCATE TABLE [dbo].[cat_sinc_britevex_foto]", transaction: tx);

    /// <summary>Borra UNA fila de la foto — el código que BriteVex ya no trae.</summary>
    public static Task<int> BorrarFotoCodigoAsync(IDbConnection db, IDbTransaction tx, string codigo)
        => db.ExecuteAsync("DELETE FROM [dbo].[cat_sinc_britevex_foto] WHERE [codigo] = @codigo",
            new { codigo }, tx);

    /// <summary>Inserta (no actualiza) las filas de la foto.</summary>
    public static Task<int> GuardarFotoAsync(IDbConnection db, IDbTransaction tx,
                                             IEnumerable<FotoEmpleadoCpq> filas)
        => db.ExecuteAsync(FotoEmpleadoCpq.Insert, filas, tx);

    /// <summary>Los expedientes ligados a un código de BriteVex.</summary>
    public static Task<IEnumerable<ExpedienteSinc>> ExpedientesAsync(IDbConnection db, IDbTransaction? tx)
        => db.QueryAsync<ExpedienteSinc>(
            "SELECT [id], [cpq], [departamento], [baja_at]" +
            " FROM [dbo].[expediente_nomina] WHERE [cpq] IS NOT NULL", transaction: tx);

    /// <summary>Inserta un expediente y devuelve su id.</summary>
    public static Task<int> InsertarAsync(IDbConnection db, IDbTransaction? tx, object fila)
        => db.ExecuteScalarAsync<int>(@"INSERT INTO [dbo].[expediente_nomina]
            ([nombre_completo], [fecha_ingreso], [origen], [alta_status], [alta_at], [alta_por], [cpq], [cpq_link_at], [departamento]) VALUES
            (@NombreCompleto, @FechaIngreso, N'BriteVex', N'BORRADOR', @Fecha, @Usuario, @Cpq, @Fecha, @Depto);
            SELECT CAST(SCOPE_IDENTITY() AS int);", fila, tx);

    /// <summary>Baja — registra la fecha y el motivo BriteVex.</summary>
    public static Task<int> BajaAsync(IDbConnection db, IDbTransaction tx, int id, DateTime fecha, string usuario)
        => db.ExecuteAsync(@"UPDATE [dbo].[expediente_nomina] SET [baja_at] = @fecha, [baja_motivo] = N'BriteVex'
            WHERE [id] = @id", new { id, fecha, usuario }, tx);

    /// <summary>Reingreso — limpia la baja y vuelve a entrar.</summary>
    public static Task<int> ReactivarAsync(IDbConnection db, IDbTransaction tx, int id, DateTime? ingreso, string usuario)
        => db.ExecuteAsync(@"UPDATE [dbo].[expediente_nomina]
            SET [baja_at] = NULL, [baja_motivo] = NULL,
                [fecha_ingreso] = COALESCE(@ingreso, [fecha_ingreso])
            WHERE [id] = @id", new { id, ingreso, usuario }, tx);

    /// <summary>Un campo del padrón. El nombre se valida contra la lista blanca antes
    /// de armar el SQL.</summary>
    public static Task<int> ActualizarCampoAsync(IDbConnection db, IDbTransaction tx,
                                                 int id, string campo, object? valor, string usuario)
    {
        // The column name is checked against the keys of SincBritevexPlan.Campos before any SQL is
        // built. An unknown name throws ArgumentException and nothing is sent to the database.
        if (!SincBritevexPlan.Campos.ContainsKey(campo))
            throw new ArgumentException($"La sincronización no maneja el campo '{campo}'.");
        // Only the column name is interpolated, in brackets, after passing the check above; the
        // value and id go in as parameters.
        return db.ExecuteAsync($"UPDATE [dbo].[expediente_nomina] SET [{campo}] = @valor WHERE [id] = @id",
            new { id, valor, usuario }, tx);
    }

    /// <summary>Otro expediente aparte del dado con este CURP — solo para AVISAR.</summary>
    public static Task<int?> OtroConCurpAsync(IDbConnection db, IDbTransaction tx,
                                              string curp, int id)
        => db.ExecuteScalarAsync<int?>(
            "SELECT MIN([id]) FROM [dbo].[expediente_nomina] WHERE [curp] = @curp AND [id] <> @id",
            new { curp, id }, tx);

    /// <summary>
    /// Setting cpq to NULL takes the file out of ExpedientesAsync, which only returns rows with a
    /// non-null cpq.
    /// </summary>
    public static Task<int> DesligarCodigoAsync(IDbConnection db, IDbTransaction tx, int id, string usuario)
        => db.ExecuteAsync(@"UPDATE [dbo].[expediente_nomina]
            SET [cpq] = NULL, [cpq_link_at] = NULL WHERE [id] = @id", new { id, usuario }, tx);

    public static Task<int> CambiarCodigoAsync(IDbConnection db, IDbTransaction tx,
                                               int id, string codigo, string usuario)
        => db.ExecuteAsync(@"UPDATE [dbo].[expediente_nomina]
            SET [cpq] = @codigo, [cpq_link_at] = SYSUTCDATETIME() WHERE [id] = @id",
            new { id, codigo, usuario }, tx);

    /// <summary>EL CENTRO DE COMPAÑEROS para un departamento dado como texto:
    /// devuelve el id del departamento que gana la coincidencia, o 0 si no hay
    /// un ganador claro.</summary>
    public static async Task<int> CentroDeCompanerosAsync(
        IDbConnection db, IDbTransaction tx, string? departamento)
    {
        var matches = await db.QueryAsync<(int Id, int Activo)>(
            "SELECT [id], CAST([activo] AS int) FROM [dbo].[INJ_DEPARTAMENTOS] WHERE REPLACE(REPLACE(REPLACE(UPPER(TRIM([nombre])),'Á','A'),'É','E'),'Í','I')=REPLACE(REPLACE(REPLACE(UPPER(TRIM(@departamento)),'Á','A'),'É','E'),'Í','I')",
            new { departamento }, tx);
        // Sorting by Activo descending puts the candidate with the highest value first; the order
        // among equal values is not fixed.
        var ganador = matches
            .OrderByDescending(m => m.Activo)
            .ToList();
        // The total is taken across every matching department, including the leader.
        var activosTotal = ganador.Sum(g => g.Activo);
        // The leader wins only if its value is at least 2 and at least 80% of the total, checked
        // as Activo*10 >= total*8 to stay in integers. Example: values 9 and 1 give a total of 10,
        // 90 >= 80, so the leader wins. Values 5 and 3 give a total of 8, 50 < 64, so the result
        // is 0.
        var idGanador = ganador.Count > 0 && ganador[0].Activo >= 2
            && ganador[0].Activo * 10 >= activosTotal * 8 ? ganador[0].Id : 0;
        // With no matching department the list is empty and the result is 0, the same as a tie or
        // a weak leader.
        return idGanador;
    }

    /// <summary>UN evento de la bitácora. Los textos se RECORTAN a la columna — un
    /// problema de datos NO debe romper la escritura.</summary>
    public static Task<int> EventoAsync(IDbConnection db, IDbTransaction tx,
                                        string tipo, string? subtipo, string? codigo,
                                        int? expedienteId, string nombre, string detalle,
                                        string? antes = null, string? despues = null,
                                        string estado = "APLICADO", string? clave = null)
        => db.ExecuteAsync(@"INSERT INTO [dbo].[sinc_britevex_evento]
            ([tipo],[subtipo],[codigo],[expediente_id],[nombre],[detalle],[antes],[despues],[estado],[clave])
            VALUES (@tipo, @subtipo, @codigo, @expedienteId, @nombre, @detalle, @antes, @despues, @estado, @clave)",
            new { tipo, subtipo, codigo, expedienteId,
                  nombre = Recortar(nombre, 128), detalle = Recortar(detalle, 500),
                  antes = Recortar(antes, 300), despues = Recortar(despues, 300), estado,
                  clave = Recortar(clave, 40) }, tx);

    /// <summary>
    /// Null stays null and shorter text is returned unchanged. A 600-character detail becomes its
    /// first 500 characters. The limits passed in by EventoAsync and ResolverAsync are the column
    /// sizes.
    /// </summary>
    private static string? Recortar(string? s, int max)
        => s is null ? null : s.Length > max ? s[..max] : s;

    /// <summary>Un evento de la bitácora — lo que lee la consola.</summary>
    public sealed class EventoFila
    {
        /// <summary>
        /// Filled from SELECT * on the event table by EventosAsync, PendientesAsync and
        /// PendienteAsync.
        /// </summary>
        public int Id { get; set; }
        public DateTime Fecha { get; set; }
        public string Tipo { get; set; } = "";
        public string? Subtipo { get; set; }
        /// <summary>
        /// CodigosPendientesAsync reads this code uppercased and matches it case-insensitively.
        /// </summary>
        public string? Codigo { get; set; }
        /// <summary>
        /// Null when the event was logged without a personnel file, since EventoAsync takes it as
        /// int?.
        /// </summary>
        public int? ExpedienteId { get; set; }
        public string? Nombre { get; set; }
        public string? Detalle { get; set; }
        public string? Antes { get; set; }
        public string? Despues { get; set; }
        /// <summary>
        /// The values used in this code are APLICADO (the EventoAsync default), PENDIENTE (listed
        /// for the admin) and CERRADO (set by ResolverAsync).
        /// </summary>
        public string Estado { get; set; } = "";
        /// <summary>
        /// Trimmed to 40 characters on insert. Closed keys are compared ordinally, so case matters
        /// there, unlike codes.
        /// </summary>
        public string? Clave { get; set; }
        /// <summary>
        /// Written by ResolverAsync, trimmed to 500 characters.
        /// </summary>
        public string? Resolucion { get; set; }
        public string? UsuarioResolvio { get; set; }
        public DateTime? FechaResolvio { get; set; }
    }

    // Consola de la sincronización: lecturas sin transacción.

    /// <summary>Los códigos con eventos pendientes en la bitácora.</summary>
    public static async Task<HashSet<string>> CodigosPendientesAsync(IDbConnection db, IDbTransaction? tx)
        => (await db.QueryAsync<string>(
            "SELECT DISTINCT UPPER([codigo]) FROM [dbo].[sinc_britevex_evento] " +
            "WHERE [estado]='PENDIENTE' AND [codigo] IS NOT NULL AND [resuelto_por] IS NULL",
            transaction: tx)).ToHashSet(StringComparer.OrdinalIgnoreCase);

    /// <summary>Las CLAVES que un admin ya cerró.</summary>
    public static async Task<HashSet<string>> ClavesCerradasAsync(IDbConnection db, IDbTransaction? tx)
        => (await db.QueryAsync<string>(
            "SELECT DISTINCT [clave] FROM [dbo].[sinc_britevex_evento] " +
            "WHERE [estado]='CERRADO' AND [resuelto_por] IS NOT NULL AND [clave] IS NOT NULL",
            transaction: tx)).ToHashSet(StringComparer.Ordinal);

    /// <summary>La bitácora — los más recientes primero, hasta <paramref name="max"/>.</summary>
    public static Task<IEnumerable<EventoFila>> EventosAsync(IDbConnection db, int dias, int max)
        => db.QueryAsync<EventoFila>(
            "SELECT TOP (@max) * FROM [dbo].[sinc_britevex_evento] " +
            "WHERE [fecha] >= DATEADD(DAY, -@dias, SYSUTCDATETIME()) ORDER BY [fecha] DESC, [id] DESC",
            new { dias, max });

    /// <summary>Los eventos que piden resolución del admin.</summary>
    public static Task<IEnumerable<EventoFila>> PendientesAsync(IDbConnection db)
        => db.QueryAsync<EventoFila>(
            "SELECT * FROM [dbo].[sinc_britevex_evento] WHERE [estado]='PENDIENTE' " +
            "AND [tipo] IN ('CENTRO_COMPANEROS_SIN_MATCH','DEPTO_CPQ_SIN_MATCH','ALTA_SIN_CENTRO','SINCRO_INCONSISTENTE') " +
            "ORDER BY CASE [tipo] WHEN 'SINCRO_INCONSISTENTE' THEN 0 ELSE 1 END, [fecha] DESC, [id] DESC");

    /// <summary>
    /// Looks the event up by id alone, with no filter on estado or tipo. Returns null when no row
    /// has that id, and reads inside the caller's transaction so it can be followed by
    /// ResolverAsync in the same unit.
    /// </summary>
    public static Task<EventoFila?> PendienteAsync(IDbConnection db, IDbTransaction tx, int id)
        => db.QueryFirstOrDefaultAsync<EventoFila>(
            "SELECT * FROM [dbo].[sinc_britevex_evento] WHERE [id] = @id", new { id }, tx);

    /// <summary>Cierra un pendiente con la resolución del admin.</summary>
    public static Task<int> ResolverAsync(IDbConnection db, IDbTransaction tx,
                                          int id, string resolucion, string usuario)
        => db.ExecuteAsync(@"UPDATE [dbo].[sinc_britevex_evento]
            SET [estado] = 'CERRADO', [resolucion] = @r,
                [resuelto_por] = @usuario, [fecha_resolvio] = SYSUTCDATETIME()
            WHERE [id] = @id",
            new { id, r = Recortar(resolucion, 500), usuario }, tx);

    /// <summary>Conteo por TIPO en una ventana de días — para la franja de arriba.</summary>
    public static Task<IEnumerable<(string Tipo, int Cantidad)>> ConteoAsync(IDbConnection db, int dias)
        => db.QueryAsync<(string Tipo, int Cantidad)>(
            "SELECT [tipo], COUNT(*) FROM [dbo].[sinc_britevex_evento] " +
            "WHERE [fecha] >= DATEADD(DAY, -@dias, SYSUTCDATETIME()) GROUP BY [tipo]", new { dias });

    /// <summary>Purga los eventos más viejos que la retención, salvo los que se
    /// retienen siempre.</summary>
    public static Task<int> PurgarAsync(IDbConnection db, IDbTransaction tx)
        => db.ExecuteAsync(
            "DELETE FROM [dbo].[sinc_britevex_evento] WHERE [retener_siempre] = 0 " +
            "AND [fecha] < DATEADD(DAY, -90, SYSUTCDATETIME())",
            null, tx);
}
