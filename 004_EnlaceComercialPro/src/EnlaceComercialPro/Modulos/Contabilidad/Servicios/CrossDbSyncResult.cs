/*
 * Carries the outcome of syncing a CFDI into accounting across databases, with factory methods
 * that fix an HTTP status hint for callers.
 */
namespace EnlaceComercialPro.Modulos.Contabilidad.Servicios;

/// <summary>Resultado de sincronizar un CFDI a la contabilidad entre bases de datos.</summary>
public sealed class CrossDbSyncResult
{
    public bool Ok { get; init; }
    public bool YaSincronizada { get; init; }
    public int? ContabPolizaId { get; init; }
    public int Folio { get; init; }
    public int Movimientos { get; init; }
    public string? Guid { get; init; }
    public string? Error { get; init; }
    public int HttpStatusHint { get; init; }

    public static CrossDbSyncResult Success(int contabId, int folio, int movs, string guid) =>
        new CrossDbSyncResult { Ok = true, ContabPolizaId = contabId, Folio = folio, Movimientos = movs, Guid = guid, HttpStatusHint = 200 };

    /// <summary>
    /// Already leaves Ok false and reuses Error for the message, with hint 409.
    /// </summary>
    public static CrossDbSyncResult Already(string msg) =>
        new CrossDbSyncResult { YaSincronizada = true, Error = msg, HttpStatusHint = 409 };

    /// <summary>
    /// Failures default to 400 unless another status is given.
    /// </summary>
    public static CrossDbSyncResult Fail(string error, int status = 400) =>
        new CrossDbSyncResult { Error = error, HttpStatusHint = status };
}
