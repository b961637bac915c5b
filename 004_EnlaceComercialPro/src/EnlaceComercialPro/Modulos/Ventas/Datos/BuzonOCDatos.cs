/*
 * Thin async wrappers, each running one SQL text from SqlEBO through Dapper on a connection the
 * caller supplies. They cover intake, duplicate checks, search, detail reads, rejection, client
 * linking and removal of inbox entries. None of them opens, closes or commits anything: the caller
 * owns the connection and any transaction, and a method that takes a transaction passes it through
 * so its command joins it. Single-value and single-row reads return null or the default tuple when
 * nothing matches, which serves as the not-found signal.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Ventas.Modelos;

namespace EnlaceComercialPro.Modulos.Ventas.Datos;

public static class BuzonOCDatos
{
    private const string FiltroBusqueda =
        "WHERE (@estado IS NULL OR e.Estado = @estado)\n                  AND (@desde IS NULL OR e.CreadoEn >= @desde)\n                  AND (@hasta IS NULL OR e.CreadoEn < @hasta)\n                  AND (@texto = '' OR e.NumeroOC LIKE @like OR e.Requisicion LIKE @like OR e.NombreCliente LIKE @like OR e.RfcCliente LIKE @like)";

    /// <summary>
    /// The transaction is optional here; a missing match yields null, because Dapper turns an empty
    /// scalar into default(int?).
    /// </summary>
    public static Task<int?> EntradaPorHashAsync(IDbConnection c, string hash, IDbTransaction? tx = null) =>
        c.ExecuteScalarAsync<int?>(SqlEBO.EntradaPorHash, new { hash }, tx);

    /// <summary>
    /// Runs the same SqlEBO.Candado text as CandadoFacturaTxAsync, but the transaction may be null
    /// here; a null scalar result comes back as 0.
    /// </summary>
    public static Task<int> CandadoSubidaAsync(IDbConnection c, IDbTransaction? tx, string res) =>
        c.ExecuteScalarAsync<int>(SqlEBO.Candado, new { res }, tx);

    public static Task<string?> RfcPropioAsync(IDbConnection c, IDbTransaction? tx) =>
        c.ExecuteScalarAsync<string?>(SqlEBO.RfcPropio, null, tx);

    public static Task<int?> ClientePorRfcAsync(IDbConnection c, IDbTransaction? tx, string rfcCliente) =>
        c.ExecuteScalarAsync<int?>(SqlEBO.ClientePorRfc, new { rfc = rfcCliente }, tx);

    public static Task<int?> DuplicadoAsync(IDbConnection c, IDbTransaction? tx, string rfcCliente, string numeroOC) =>
        c.ExecuteScalarAsync<int?>(SqlEBO.Duplicado, new { rfc = rfcCliente, oc = numeroOC }, tx);

    /// <summary>
    /// conCorreo chooses which variant of the insert text is built. p is bound as the whole
    /// parameter object, so its property names must match that text's placeholders. The int
    /// returned is the scalar the statement selects.
    /// </summary>
    public static Task<int> InsertarEntradaAsync(IDbConnection c, IDbTransaction? tx, bool conCorreo, BuzonEntradaNueva p) =>
        c.ExecuteScalarAsync<int>(SqlEBO.InsertarEntrada(conCorreo), p, tx);

    /// <summary>
    /// The anonymous object's property names are the parameter names the insert text expects, so
    /// renaming one breaks the binding; the returned int is the affected-row count from
    /// ExecuteAsync.
    /// </summary>
    public static Task<int> InsertarRenglonAsync(IDbConnection c, IDbTransaction? tx,
        int id, int linea, string? cod, string? descripcion, string moneda,
        decimal cantidad, decimal precioUnitario, decimal importe, bool cuadra) =>
        c.ExecuteAsync(SqlEBO.InsertarRenglon,
            new
            {
                id, Linea = linea, Cod = cod, Descripcion = descripcion, Moneda = moneda,
                Cantidad = cantidad, PrecioUnitario = precioUnitario, Importe = importe, Cuadra = cuadra
            }, tx);

    public static Task<IEnumerable<BuzonEntradaResumen>> ListarAsync(IDbConnection c, string? estado) =>
        c.QueryAsync<BuzonEntradaResumen>(SqlEBO.ListarEntradas, new { estado });

    /// <summary>
    /// Takes the same arguments as BuscarPaginaAsync, so the count and the page are filtered alike;
    /// the caller supplies both the raw text and a ready-made like pattern, since no wildcards are
    /// added here.
    /// </summary>
    public static Task<int> BuscarTotalAsync(IDbConnection c, string? estado, DateTime? desde, DateTime? hasta,
        string texto, string like, int offset, int limit) =>
        c.ExecuteScalarAsync<int>(SqlEBO.BuscarTotal,
            new { estado, desde, hasta, texto, like, offset, limit });

    public static Task<IEnumerable<BuzonEntradaResumen>> BuscarPaginaAsync(IDbConnection c, string? estado,
        DateTime? desde, DateTime? hasta, string texto, string like, int offset, int limit) =>
        c.QueryAsync<BuzonEntradaResumen>(SqlEBO.BuscarPagina,
            new { estado, desde, hasta, texto, like, offset, limit });

    public static Task<BuzonEntradaDetalle?> CabeceraAsync(IDbConnection c, int idEntrante) =>
        c.QueryFirstOrDefaultAsync<BuzonEntradaDetalle>(SqlEBO.Cabecera, new { id = idEntrante });

    public static Task<IEnumerable<BuzonLineaDetalle>> LineasAsync(IDbConnection c, int idEntrante) =>
        c.QueryAsync<BuzonLineaDetalle>(SqlEBO.Lineas, new { id = idEntrante });

    /// <summary>
    /// Dapper fills the tuple from the columns by position; with no row the default tuple comes
    /// back, so a missing entry reads as (false, null, null, null).
    /// </summary>
    public static Task<(bool Exists, string? Estado, string? Usuario, DateTime? Fecha)> CierreAsync(IDbConnection c, int idEntrante) =>
        c.QueryFirstOrDefaultAsync<(bool, string?, string?, DateTime?)>(SqlEBO.Cierre, new { id = idEntrante });

    public static Task<(byte[]? Data, string? FileName)> PdfAsync(IDbConnection c, int idEntrante) =>
        c.QueryFirstOrDefaultAsync<(byte[]?, string?)>(SqlEBO.Pdf, new { id = idEntrante });

    public static Task<int> RechazarAsync(IDbConnection c, int idEntrante, string motivo, string usuario) =>
        c.ExecuteAsync(SqlEBO.Rechazar, new { id = idEntrante, m = motivo, u = usuario });

    /// <summary>
    /// When no row matches, the default tuple is returned and every field, RfcEmisor included, is
    /// null.
    /// </summary>
    public static Task<(string RfcEmisor, string? RfcCliente, int? BeId, string? Estado)> EntradaParaVincularAsync(
        IDbConnection c, IDbTransaction tx, int idEntrante) =>
        c.QueryFirstOrDefaultAsync<(string, string?, int?, string?)>(SqlEBO.EntradaParaVincular, new { id = idEntrante }, tx);

    public static Task<int?> ClienteNoPropioPorRfcAsync(IDbConnection c, IDbTransaction tx, string rfc) =>
        c.ExecuteScalarAsync<int?>(SqlEBO.ClienteNoPropioPorRfc, new { rfc }, tx);

    public static Task<int> VincularClienteAsync(IDbConnection c, IDbTransaction tx,
        int? beid, string? obs, string usuario, int idEntrante) =>
        c.ExecuteAsync(SqlEBO.VincularCliente, new { beid, obs, u = usuario, id = idEntrante }, tx);

    public static Task<int> CandadoFacturaTxAsync(IDbConnection c, IDbTransaction tx, string res) =>
        c.ExecuteScalarAsync<int>(SqlEBO.Candado, new { res }, tx);

    /// <summary>
    /// Returns a dynamic row whose members are whatever columns the SQL text selects, or null when
    /// no entry has that id.
    /// </summary>
    public static Task<dynamic?> EntradaParaEliminarAsync(IDbConnection c, IDbTransaction tx, int idEntrante) =>
        c.QueryFirstOrDefaultAsync(SqlEBO.EntradaParaEliminar, new { id = idEntrante }, tx);

    /// <summary>
    /// This deletion and the next two require the caller's transaction, so their effects commit or
    /// roll back with the rest of that unit of work.
    /// </summary>
    public static Task<int> LimpiarDuplicadosAsync(IDbConnection c, IDbTransaction tx, int idEntrante) =>
        c.ExecuteAsync(SqlEBO.LimpiarDuplicados, new { id = idEntrante }, tx);

    public static Task<int> BorrarBitacoraAsync(IDbConnection c, IDbTransaction tx, int idEntrante) =>
        c.ExecuteAsync(SqlEBO.BorrarBitacora, new { id = idEntrante }, tx);

    public static Task<int> BorrarEntradaAsync(IDbConnection c, IDbTransaction tx, int idEntrante) =>
        c.ExecuteAsync(SqlEBO.BorrarEntrada, new { id = idEntrante }, tx);

    /// <summary>
    /// Takes no transaction, so this audit write is not tied to the commit or rollback of the
    /// deletion steps.
    /// </summary>
    public static Task<int> AuditoriaEliminarAsync(IDbConnection c, string usuario, string detalle) =>
        c.ExecuteAsync(SqlEBO.AuditoriaEliminar, new { u = usuario, d = detalle });
}
