/*
 * Runs Dapper queries over two tables: MovimientosImss holds individual worker movements, and
 * ArchivoImss holds the files generated from them. Movements are listed, checked for duplicates,
 * inserted, updated or returned to Pendiente. When a file is built, movements with no ArchivoId
 * are read on the caller's transaction, and RegistrarArchivoAsync then creates the file row and
 * stamps those movements, so both calls need the same transaction. File rows later carry sending
 * state, a batch number and an acknowledgement path. ConEstadoIdseAsync and ConAcuseAsync decide
 * which columns ArchivosAsync selects.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Personal.Datos
{
    public static partial class MovimientosImssDatos
    {
        /// <summary>
        /// Column list shared by every query that maps to the caller's T; Dapper matches these
        /// names to T's members.
        /// </summary>
        private const string Proyeccion = @"Id, TipoMovimiento, RegistroPatronal, Nss, ApellidoPaterno, ApellidoMaterno, Nombre, Curp, Sbc,
                           TipoTrabajador, TipoSalario, Jornada, FechaMovimiento, Umf, ClaveTrabajador, CausaBaja, Estatus";

        public static Task<IEnumerable<T>> ListaAsync<T>(IDbConnection db, string estatus) =>
            db.QueryAsync<T>(@"SELECT " + Proyeccion + @" FROM MovimientosImss
               WHERE (@e IN ('Todos','') OR Estatus = @e)
               ORDER BY FechaMovimiento DESC, Id DESC", new { e = estatus });

        /// <summary>
        /// Returns the Id of another movement that is not in Error and has the same NSS, type and
        /// movement date, or null if none exists. Pass the edited row's id so that it does not
        /// match itself; pass null for a new row.
        /// </summary>
        public static Task<int?> DuplicadoAsync(IDbConnection db, string nss, string tipo, DateTime fecha, int? id) =>
            db.ExecuteScalarAsync<int?>(@"SELECT TOP 1 Id FROM MovimientosImss WHERE Nss = @n AND Estatus <> 'Error'
               AND TipoMovimiento = @t AND FechaMovimiento = @f
               AND (@id IS NULL OR Id <> @id)", new { n = nss, t = tipo, f = fecha, id });

        /// <summary>
        /// p must expose every named parameter, including Id. Error is always reset to NULL and
        /// ArchivoId is left unchanged. The result is the affected row count, so 0 means the Id was
        /// not found.
        /// </summary>
        public static Task<int> ActualizarAsync(IDbConnection db, object p) =>
            db.ExecuteAsync(@"UPDATE MovimientosImss SET TipoMovimiento=@TipoMovimiento, RegistroPatronal=@RegistroPatronal,
               Nss=@Nss, ApellidoPaterno=@ApellidoPaterno, ApellidoMaterno=@ApellidoMaterno, Nombre=@Nombre, Curp=@Curp,
               Sbc=@Sbc, TipoTrabajador=@TipoTrabajador, TipoSalario=@TipoSalario, Jornada=@Jornada,
               FechaMovimiento=@FechaMovimiento, Umf=@Umf, ClaveTrabajador=@ClaveTrabajador, CausaBaja=@CausaBaja, Estatus=@Estatus, Error=NULL
               WHERE Id=@Id", p);

        /// <summary>
        /// The INSERT and the SCOPE_IDENTITY select run in one batch, so the returned value is the
        /// new row's Id. ArchivoId and Error are not set here.
        /// </summary>
        public static Task<int> InsertarAsync(IDbConnection db, object p) =>
            db.ExecuteScalarAsync<int>(@"INSERT INTO MovimientosImss (TipoMovimiento, RegistroPatronal, Nss, ApellidoPaterno, ApellidoMaterno,
               Nombre, Curp, Sbc, TipoTrabajador, TipoSalario, Jornada, FechaMovimiento, Umf, ClaveTrabajador, CausaBaja, Estatus)
               VALUES (@TipoMovimiento, @RegistroPatronal, @Nss, @ApellidoPaterno, @ApellidoMaterno, @Nombre, @Curp, @Sbc,
               @TipoTrabajador, @TipoSalario, @Jornada, @FechaMovimiento, @Umf, @ClaveTrabajador, @CausaBaja, @Estatus);
               SELECT CAST(SCOPE_IDENTITY() AS INT);", p);

        public static Task<int> EliminarAsync(IDbConnection db, int id) =>
            db.ExecuteAsync("DELETE FROM MovimientosImss WHERE Id = @id", new { id });

        /// <summary>
        /// ArchivoId is not cleared, so a movement already attached to a file is not picked up
        /// again by PendientesParaArchivoAsync.
        /// </summary>
        public static Task<int> RegresarAsync(IDbConnection db, int id) =>
            db.ExecuteAsync("UPDATE MovimientosImss SET Estatus = 'Pendiente', Error = NULL WHERE Id = @id", new { id });

        /// <summary>
        /// The flag only appends a fixed Estatus filter. Rows are ordered by calendar day, ignoring
        /// time of day, then by NSS.
        /// </summary>
        public static Task<IEnumerable<T>> ParaSuaAsync<T>(IDbConnection db, string registroPatronal, bool soloEnviadosIdse) =>
            db.QueryAsync<T>(@"SELECT " + Proyeccion + @" FROM MovimientosImss
               WHERE RegistroPatronal = @rp" + (soloEnviadosIdse ? " AND Estatus = 'Enviado'" : "") + @"
               ORDER BY CAST(FechaMovimiento AS DATE), Nss", new { rp = registroPatronal });

        /// <summary>Movimientos sin archivo generado aún. Desde la transacción donde el movimiento quedó guardado/validado.</summary>
        public static Task<IEnumerable<T>> PendientesParaArchivoAsync<T>(IDbConnection db, IDbTransaction tx, string tipo) =>
            db.QueryAsync<T>(@"SELECT " + Proyeccion + @" FROM MovimientosImss WHERE ArchivoId IS NULL AND TipoMovimiento = @t
               ORDER BY RegistroPatronal, CAST(FechaMovimiento AS DATE), Nss", new { t = tipo }, tx);

        /// <summary>
        /// For example, ids {4, 7, 9} give a file row with TotalMovimientos 3, and those three
        /// movements get its new Id as ArchivoId. Both statements run on tx.
        /// </summary>
        public static async Task<int> RegistrarArchivoAsync(IDbConnection db, IDbTransaction tx, string tipo, string registroPatronal,
            string nombre, string ruta, int[] ids, string usuario)
        {
            var archivoId = await db.ExecuteScalarAsync<int>(@"INSERT INTO ArchivoImss (Tipo, RegistroPatronal, Nombre, Ruta, TotalMovimientos, GeneradoPor)
                   VALUES (@t, @rp, @n, @r, @c, @u); SELECT CAST(SCOPE_IDENTITY() AS INT);",
                new { t = tipo, rp = registroPatronal, n = nombre, r = ruta, c = ids.Length, u = usuario }, tx);
            await db.ExecuteAsync("UPDATE MovimientosImss SET ArchivoId = @d WHERE Id IN @ids", new { d = archivoId, ids }, tx);
            return archivoId;
        }

        /// <summary>
        /// True as soon as any file row has Tipo 'IDSE'; ArchivosAsync uses this to decide whether
        /// to select the sending columns.
        /// </summary>
        public static async Task<bool> ConEstadoIdseAsync(IDbConnection db) =>
            (await db.ExecuteScalarAsync<int>("SELECT CASE WHEN EXISTS (SELECT 1 FROM ArchivoImss WHERE Tipo = 'IDSE') THEN 1 ELSE 0 END")) == 1;

        public static async Task<bool> ConAcuseAsync(IDbConnection db) =>
            (await db.ExecuteScalarAsync<int>("SELECT CASE WHEN EXISTS (SELECT 1 FROM ArchivoImss WHERE RutaAcuse IS NOT NULL) THEN 1 ELSE 0 END")) == 1;

        /// <summary>
        /// Without IDSE rows, the sending columns are left out entirely, so callers of these
        /// dynamic rows must handle their absence. TieneAcuse is computed from RutaAcuse only when
        /// both flags are true; otherwise it is a constant 0.
        /// </summary>
        public static Task<IEnumerable<dynamic>> ArchivosAsync(IDbConnection db, bool conIdse, bool conAcuse) =>
            db.QueryAsync<dynamic>(@"SELECT Id, Tipo, RegistroPatronal, Nombre, FechaGeneracion, TotalMovimientos, GeneradoPor"
               + (conIdse
                   ? ", LoteIdse, Enviado, FechaEnvio, FolioRecibo, PorRefinar"
                     + (conAcuse ? ", CAST(CASE WHEN RutaAcuse IS NULL THEN 0 ELSE 1 END AS BIT) AS TieneAcuse" : ", CAST(0 AS BIT) AS TieneAcuse")
                   : ", CAST(0 AS BIT) AS TieneAcuse")
               + " FROM ArchivoImss ORDER BY Id DESC");

        /// <summary>
        /// An unknown id yields the default tuple, with both values null.
        /// </summary>
        public static Task<(string Ruta, string Nombre)> ArchivoAsync(IDbConnection db, int id) =>
            db.QueryFirstOrDefaultAsync<(string, string)>("SELECT Ruta, Nombre FROM ArchivoImss WHERE Id = @id", new { id });

        public static Task<IEnumerable<dynamic>> MovimientosDeArchivoAsync(IDbConnection db, int id) =>
            db.QueryAsync<dynamic>(@"SELECT TipoMovimiento, Nss, ApellidoPaterno, ApellidoMaterno, Nombre, Sbc, FechaMovimiento,
                   CausaBaja, Estatus, Error FROM MovimientosImss WHERE ArchivoId = @id ORDER BY Id", new { id });

        public static Task<int> GuardarRutaAcuseAsync(IDbConnection db, int id, string ruta) =>
            db.ExecuteAsync("UPDATE ArchivoImss SET RutaAcuse = @r WHERE Id = @id", new { r = ruta, id });

        public static Task<string?> RutaAcuseAsync(IDbConnection db, int id) =>
            db.ExecuteScalarAsync<string>("SELECT RutaAcuse FROM ArchivoImss WHERE Id = @id", new { id });

        /// <summary>
        /// Null both when the file does not exist and when no batch has been assigned.
        /// </summary>
        public static Task<long?> LoteIdseAsync(IDbConnection db, int id) =>
            db.ExecuteScalarAsync<long?>("SELECT LoteIdse FROM ArchivoImss WHERE Id = @id", new { id });

        public static Task<(string Ruta, string Nombre, string RegistroPatronal, long? Lote)>
            ParaPresentarAsync(IDbConnection db, int id) =>
            db.QueryFirstOrDefaultAsync<(string, string, string, long?)>(
                "SELECT Ruta, Nombre, RegistroPatronal, LoteIdse FROM ArchivoImss WHERE Id = @id", new { id });

        /// <summary>
        /// Yields 1 only when PorRefinar is 1. Any other value, and a missing row, yields 0.
        /// </summary>
        public static Task<int> PorPresentarAsync(IDbConnection db, int id) =>
            db.ExecuteScalarAsync<int>("SELECT CASE WHEN PorRefinar = 1 THEN 1 ELSE 0 END FROM ArchivoImss WHERE Id = @id", new { id });

        /// <summary>
        /// Sets 'Enviando' whatever the current state is; a result of 0 means no row had that id.
        /// </summary>
        public static Task<int> TomarEnvioAsync(IDbConnection db, int id, string usuario) =>
            db.ExecuteAsync("UPDATE ArchivoImss SET Enviado = 'Enviando', EnviadoPor = @u WHERE Id = @id", new { id, u = usuario });

        /// <summary>
        /// FechaEnvio takes the server's UTC time, and a null lote overwrites any batch number
        /// stored earlier.
        /// </summary>
        public static Task<int> GuardarResultadoEnvioAsync(IDbConnection db, int id, string estado, long? lote, string respuesta) =>
            db.ExecuteAsync("UPDATE ArchivoImss SET Enviado = @e, LoteIdse = @l, RespuestaEnvio = @r, FechaEnvio = SYSUTCDATETIME() WHERE Id = @id",
                new { e = estado, l = lote, r = respuesta, id });

        public static Task<int> AsignarLoteAsync(IDbConnection db, int id, long lote) =>
            db.ExecuteAsync("UPDATE ArchivoImss SET LoteIdse = @l WHERE Id = @id", new { l = lote, id });

        public static Task<int> MarcarInciertoAsync(IDbConnection db, int id) =>
            db.ExecuteAsync("UPDATE ArchivoImss SET Enviado = 'Incierto' WHERE Id = @id", new { id });
    }
}
