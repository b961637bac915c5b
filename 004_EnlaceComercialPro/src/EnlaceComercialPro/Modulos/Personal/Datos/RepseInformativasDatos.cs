/*
 * Reads and writes the filings table with Dapper, over a connection that the caller opens and
 * owns. The other queries need the table to exist, so TablaAsync must run first. Its create script
 * does nothing if the table is already there, so it can run at every start. ListaAsync, AcuseAsync
 * and ConAcuseAsync read filings and their delivery guides. UltimaActualizacionAsync reads one
 * date from the PersonalRepse row with Id 1. ExisteAsync, InsertarAsync and ActualizarAsync take
 * an optional transaction, so a folio check and the insert or update that follows can share one
 * unit of work.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Personal.Datos;

/// <summary>
/// Acceso a dbo.PersonalRepseInformativas y a la columna
/// PersonalRepse.UltimaActualizacion.
/// </summary>
public static class RepseInformativasDatos
{
    /// <summary>
    /// The trailing SELECT 1 sits inside the BEGIN block, so the batch returns a row only when it
    /// creates the table. When the table already exists, the batch produces no result set at all.
    /// </summary>
    private const string SqlTabla = """
    IF NOT EXISTS (SELECT 1 FROM sys.tables WHERE name = 'PersonalRepseInformativas')
    BEGIN
        CREATE TABLE dbo.PersonalRepseInformativas (
            Id             INT            NOT NULL PRIMARY KEY IDENTITY(1,1),
            IcsoeId        BIGINT         NOT NULL,
            Tipo           NVARCHAR(20)   NOT NULL,
            RfcInspectorCs NVARCHAR(20)   NULL,
            NombreArchivo  NVARCHAR(120)  NOT NULL,
            RutaArchivo    NVARCHAR(400)  NOT NULL,
            FechaRecibido  DATETIME       NOT NULL CONSTRAINT DF_PRI_Recibido DEFAULT GETDATE(),
            Observaciones  NVARCHAR(500)  NULL,
            GuiaEnvio         NVARCHAR(MAX) NULL,
            CodigoSeguimiento NVARCHAR(MAX) NULL,
            ResumenExtraccion NVARCHAR(MAX) NULL,
            ExtraidoEn        DATETIME      NULL
        );
        CREATE INDEX IX_PRI_IcsoeId      ON dbo.PersonalRepseInformativas (IcsoeId);
        CREATE INDEX IX_PRI_FechaRecibido ON dbo.PersonalRepseInformativas (FechaRecibido);
        SELECT 1;
    END
    """;

    /// <summary>
    /// Crea dbo.PersonalRepseInformativas si no existe. Devuelve true si la
    /// creó en esta corrida.
    /// </summary>
    public static async Task<bool> TablaAsync(IDbConnection db)
    {
        // Reading as int? lets the empty result from an existing table come back as null instead
        // of failing the conversion.
        var creada = await db.ExecuteScalarAsync<int?>(SqlTabla);
        // A created table gives 1 and so true; an existing table gives null and so false.
        return creada == 1;
    }

    /// <summary>
    /// Returns every filing as dynamic rows, newest FechaRecibido first, with no filtering or
    /// paging; an empty table yields an empty sequence.
    /// </summary>
    public static Task<IEnumerable<dynamic>> ListaAsync(IDbConnection db) =>
        db.QueryAsync("""
            SELECT Id, IcsoeId, Tipo, RfcInspectorCs, NombreArchivo, RutaArchivo,
                   FechaRecibido, Observaciones
              FROM dbo.PersonalRepseInformativas
             ORDER BY FechaRecibido DESC
            """);

    /// <summary>
    /// La última fecha de actualización registrada en PersonalRepse, o null
    /// si no hay ninguna.
    /// </summary>
    public static Task<DateTime?> UltimaActualizacionAsync(IDbConnection db) =>
        db.ExecuteScalarAsync<DateTime?>("SELECT UltimaActualizacion FROM dbo.PersonalRepse WHERE Id = 1");

    /// <summary>Guía de entrega relacionada a una informativa
    /// (GuiaEnvio + CodigoSeguimiento), o valores vacíos si no tiene o la
    /// guía está incompleta.</summary>
    public static Task<(string Guia, string Codigo)> AcuseAsync(IDbConnection db, int id) =>
        db.QueryFirstOrDefaultAsync<(string Guia, string Codigo)>(
            "SELECT GuiaEnvio AS Guia, CodigoSeguimiento AS Codigo FROM dbo.PersonalRepseInformativas WHERE Id = @id AND GuiaEnvio <> '' AND CodigoSeguimiento <> ''",
            new { id });

    /// <summary>(Id, GuiaEnvio) de todas las informativas que sí tienen guía,
    /// para sincronizar su estado de entrega de una sola pasada.</summary>
    public static Task<IEnumerable<(long Id, string Guia)>> ConAcuseAsync(IDbConnection db) =>
        db.QueryAsync<(long Id, string Guia)>(
            "SELECT Id, GuiaEnvio AS Guia FROM dbo.PersonalRepseInformativas WHERE GuiaEnvio <> ''");

    /// <summary>
    /// true si ya existe una informativa para el folio dado (columna IcsoeId).
    /// </summary>
    public static async Task<bool> ExisteAsync(IDbConnection db, IDbTransaction? tx, long icsoeId) =>
        await db.ExecuteScalarAsync<int>(
            "SELECT COUNT(1) FROM dbo.PersonalRepseInformativas WHERE IcsoeId = @Id",
            new { Id = icsoeId }, tx) > 0;

    /// <summary>
    /// The object pi must expose IcsoeId, Tipo, RfcInspectorCs, NombreArchivo, RutaArchivo and
    /// Observaciones. The database fills Id from the identity and FechaRecibido from GETDATE(). The
    /// method returns the affected row count and does no duplicate check of its own.
    /// </summary>
    public static Task<int> InsertarAsync(IDbConnection db, IDbTransaction? tx, object pi) =>
        db.ExecuteAsync("""
            INSERT INTO dbo.PersonalRepseInformativas (IcsoeId, Tipo, RfcInspectorCs, NombreArchivo, RutaArchivo, Observaciones)
            VALUES (@IcsoeId, @Tipo, @RfcInspectorCs, @NombreArchivo, @RutaArchivo, @Observaciones)
            """, pi, tx);

    /// <summary>
    /// Guarda el resumen de extracción y su fecha en la informativa indicada.
    /// </summary>
    public static Task<int> ActualizarAsync(IDbConnection db, IDbTransaction? tx, object pi) =>
        db.ExecuteAsync("""
            UPDATE dbo.PersonalRepseInformativas
               SET ResumenExtraccion = @Resumen, ExtraidoEn = @Extraido
             WHERE Id = @Id
            """, pi, tx);
}
