/*
 * Static Dapper queries split across two connections: a central one for device rows and a
 * per-company one for clients, plazas, catalog, orders, history and notices. Nothing is held
 * between calls, so callers pass an open connection each time, plus a transaction for
 * InsertarPedidoAsync. For a repeated order submission, ReservarIdemAsync writes the key on the
 * device row before anything is created. ConfirmarIdemAsync then stores the new order id, or
 * LiberarIdemAsync clears the key. Both of these only touch the row while idem_pedido still equals
 * the key they are given.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Ventas.Modelos;

namespace EnlaceComercialPro.Modulos.Ventas.Datos;

/// <summary>
/// Consultas de negocio del Portal Vendedores.
///
/// BASE DE DATOS: las tablas de negocio (clpv, ptvd, arts, artsexis, ventas,
/// ptvd_clpv) viven en una base POR EMPRESA. La app elige empresa en el login
/// y estas consultas corren contra ESA base, no contra la central. Solo los
/// datos de usuarios y dispositivos (movil_*) viven en la base central.
/// </summary>
public static class MovilVendedorDatos
{
    /// <summary>
    /// Ventana de "dispositivo vivo" en minutos.
    /// </summary>
    private const int MinutosDispositivoVivo = 30;

    /// <summary>
    /// Resuelve el agente enlazado al usuario del dispositivo movil en la
    /// empresa indicada.
    /// </summary>
    public static Task<long?> AgenteAsync(IDbConnection central, int idUsuario, string empresa)
        => central.QueryFirstOrDefaultAsync<long?>(
            @"SELECT TOP 1 ui.intel
              FROM movil_dispositivos dsp
              JOIN usuarios_inteli ui
                ON ui.codigoenlace LIKE CONCAT('%-', dsp.codigoenlace)
              WHERE dsp.id_usuario = @id AND ui.empresa = @e",
            new { id = idUsuario, e = empresa });

    /// <summary>
    /// Reads idem_confirmada from the device row holding the key and returns it as a number.
    /// </summary>
    public static async Task<int?> IdemPedidoAsync(IDbConnection central, int dispositivoId, string clave)
    {
        // The untyped Dapper row is null when no device row has this id and this key.
        dynamic actual = await central.QueryFirstOrDefaultAsync(
            "SELECT idem_confirmada FROM movil_dispositivos WHERE id = @d AND idem_pedido = @c",
            new { d = dispositivoId, c = clave });

        // An unknown device id or key returns null rather than a number.
        if (actual == null)
        {
            return null;
        }

        // Convert.ToInt32 receives the column as object, and a NULL column converts to 0 rather
        // than null.
        return Convert.ToInt32((object)actual.idem_confirmada);
    }

    /// <summary>
    /// Reserva previa idempotente: la clave se guarda en cuanto llega, antes de
    /// crear nada, para que el reenvio del MISMO carrito la reconozca y no
    /// duplique el pedido.
    /// </summary>
    public static Task ReservarIdemAsync(IDbConnection central, int dispositivoId, string clave, string empresa)
        => central.ExecuteAsync(
            @"UPDATE movil_dispositivos
              SET idem_pedido = CASE
                      WHEN idem_pedido      IS NULL OR idem_pedido      = ''  THEN @c
                      WHEN idem_confirmada  IS NULL OR idem_confirmada  = ''
                           OR ('3'+LEFT(idem_confirmada, 11)) < @e
                           THEN @c
                      ELSE idem_pedido
                  END,
                  idem_confirmada = CASE
                      WHEN idem_pedido      IS NULL OR idem_pedido      = ''  THEN NULL
                      WHEN idem_confirmada  IS NULL OR idem_confirmada  = ''
                           OR ('3'+LEFT(idem_confirmada, 11)) < @e
                           THEN NULL
                      ELSE idem_confirmada
                  END
              WHERE id = @d",
            new { d = dispositivoId, c = clave, e = empresa });

    /// <summary>
    /// Confirma el pedido que tenia la clave reservada. Solo actualiza si la
    /// clave sigue siendo la de ESTE dispositivo.
    /// </summary>
    public static Task ConfirmarIdemAsync(
        IDbConnection central, int dispositivoId, string clave, int idPedido)
        => central.ExecuteAsync(
            @"UPDATE movil_dispositivos SET idem_confirmada = CAST(@p AS VARCHAR(12))
              WHERE id = @d AND idem_pedido = @c",
            new { p = idPedido, d = dispositivoId, c = clave });

    /// <summary>
    /// Libera una clave reservada del dispositivo.
    /// </summary>
    public static Task LiberarIdemAsync(IDbConnection central, int dispositivoId, string clave)
        => central.ExecuteAsync(
            "UPDATE movil_dispositivos SET idem_pedido = NULL, idem_confirmada = NULL WHERE id = @d AND idem_pedido = @c",
            new { d = dispositivoId, c = clave });

    /// <summary>
    /// Guarda el token de push del dispositivo, solo si es el dispositivo del
    /// usuario; no pisa el token de otro.
    /// </summary>
    public static Task PushTokenAsync(
        IDbConnection central, int dispositivoId, int idUsuario, string token)
        => central.ExecuteAsync(
            @"UPDATE movil_dispositivos SET push_token = @t
              WHERE id = @id AND id_usuario = @u",
            new { t = token, id = dispositivoId, u = idUsuario });

    /// <summary>
    /// Indica si UN cliente concreto es de la cartera del agente, sin listarla.
    /// </summary>
    public static async Task<bool> ClienteEnCarteraAsync(IDbConnection db, int clienteId, long? agente)
    {
        // Ids of zero or below answer false without querying.
        if (clienteId <= 0)
        {
            return false;
        }

        // A client counts in one of two cases: no ptvd_clpv row shares its clave, or a row links
        // that clave to this agent through donde. Both sides are compared under the same
        // case-insensitive collation, so "ab1" matches "AB1". With agente null, x.donde = NULL is
        // never true, so only clients with no assignment at all pass.
        int n = await db.ExecuteScalarAsync<int>(
            @"SELECT COUNT(*)
              FROM clpv c
              WHERE c.id = @id
                AND (NOT EXISTS (
                         SELECT 1 FROM ptvd_clpv x
                         WHERE x.clave COLLATE SQL_Latin1_General_CP1_CI_AS
                             = c.clave COLLATE SQL_Latin1_General_CP1_CI_AS)
                     OR EXISTS (
                         SELECT 1 FROM ptvd_clpv x
                         WHERE x.donde = @ag
                           AND x.clave COLLATE SQL_Latin1_General_CP1_CI_AS
                                 = c.clave COLLATE SQL_Latin1_General_CP1_CI_AS))",
            new { id = clienteId, ag = agente });

        // The client id is a single clpv row, so the count is 0 or 1 unless ids repeat.
        return n > 0;
    }

    /// <summary>
    /// Returns the client's columns by name, plus tipocontacto_csv and pedidoagente, or null when
    /// the id does not exist.
    /// </summary>
    public static async Task<System.Collections.Generic.IDictionary<string, object>?> ClienteAsync(IDbConnection db, int id)
    {
        // The LEFT JOINs keep the client even with no cflexb, ptvd_clpv or ptvd match; those extra
        // columns then come back NULL. Several matching join rows would repeat the client, and TOP
        // 1 with no ORDER BY keeps one of them, in no fixed order.
        object? fila = await db.QueryFirstOrDefaultAsync(
            @"SELECT TOP 1 c.*, cs.tipocontacto AS tipocontacto_csv, pv.pedido AS pedidoagente
              FROM clpv c
              LEFT JOIN cflexb cs ON cs.construccion COLLATE SQL_Latin1_General_CP1_CI_AS = c.fantasia COLLATE SQL_Latin1_General_CP1_CI_AS
              LEFT JOIN ptvd_clpv pr ON pr.clave COLLATE SQL_Latin1_General_CP1_CI_AS = c.clave COLLATE SQL_Latin1_General_CP1_CI_AS
              LEFT JOIN ptvd pv ON pv.numero = pr.donde
              WHERE c.id = @id",
            new { id });

        // Dapper's untyped rows implement IDictionary<string, object>, so a found row casts
        // directly and a missing one stays null.
        return fila as System.Collections.Generic.IDictionary<string, object>;
    }

    /// <summary>
    /// Plazas del cliente como etiquetas crudas de clpv.plazas, que se captura
    /// como texto libre.
    /// </summary>
    public static Task<System.Collections.Generic.IEnumerable<string>> PlantasAsync(
        IDbConnection db, int clienteId) =>
        db.QueryAsync<string>("SELECT plazas FROM clpv WHERE id = @id", new { id = clienteId });

    /// <summary>
    /// Plaza valida del cliente: una de las que tiene dadas de alta. clpv.plazas
    /// es texto libre y varias plazas van en una sola celda, asi que se parte
    /// por @.
    /// </summary>
    public static async Task<bool> PlantaDelClienteAsync(IDbConnection db, int clienteId, string planta)
    {
        // Splits the client's plazas cell on '@' and trims both each piece and the input before an
        // exact comparison. For example, plazas "Norte @ Sur" with planta "Sur " yields pieces
        // "Norte " and " Sur", and the trimmed "Sur" matches.
        int n = await db.ExecuteScalarAsync<int>(
            @"SELECT COUNT(*) FROM (SELECT plazas AS p FROM clpv WHERE id = @id) c
              CROSS APPLY STRING_SPLIT(c.p, '@')
              WHERE RTRIM(LTRIM(value)) = RTRIM(LTRIM(@p))",
            new { id = clienteId, p = planta });
        // Any matching piece makes the plaza valid; a duplicated plaza in the cell only raises the
        // count.
        return n > 0;
    }

    /// <summary>
    /// Catalogo paginado del agente para pedir, opcionalmente con existencias.
    /// </summary>
    public static Task<System.Collections.Generic.IEnumerable<object>> ProductosAsync(
        IDbConnection db, int clienteId, string? q, string? qLike, int pagina, bool conExistencia)
    {
        // The command text is joined from three fragments, and the middle one is added only when
        // conExistencia is true. The offset is (pagina - 1) times the page size from
        // nsh.dltr(365); page 3 skips two full pages, and page 1 starts at offset 0.
        return db.QueryAsync(
            nsj.dltz(12390) + (conExistencia ? nsj.dltz(12391) : "") + nsj.dltz(12392),
            new { cli = clienteId, q, ql = qLike, off = (pagina - 1) * (int)nsh.dltr(365), tam = (int)nsh.dltr(365) });
    }

    /// <summary>
    /// Verifica que un producto exista y sea vendible para pedido. Devuelve
    /// (umv1, umv2) o null si no lo es.
    /// </summary>
    public static async Task<(string Umv1, string Umv2)?> ProductoVendibleAsync(IDbConnection db, int productoId)
    {
        // The product check runs the command from nsj.dltz(12405) with the product id as @id.
        dynamic row = await db.QueryFirstOrDefaultAsync(
            nsj.dltz(12405),
            new { id = productoId }
        );

        // No row means the product is not found or not vendible, and the caller gets null.
        if (row == null)
        {
            // Null here is the signal that the product must not go into an order.
            return null;
        }

        // Both unit columns are cast to string; a NULL column becomes a null string inside the
        // tuple rather than failing.
        return ((string)row.umv1, (string)row.umv2);
    }

    /// <summary>
    /// Inserta un pedido nuevo dentro de la transaccion dada y devuelve su id.
    /// </summary>
    public static Task<int> InsertarPedidoAsync(
        IDbConnection db,
        IDbTransaction tx,
        int clienteId,
        string planta,
        string? notas,
        string detalleJson,
        string? usuario)
        => db.QuerySingleAsync<int>(
            nsj.dltz(12393),
            new { cli = clienteId, planta, notas, det = detalleJson, usr = usuario },
            tx
        );

    /// <summary>
    /// Registra en la bitacora el pedido creado desde el portal de vendedores.
    /// </summary>
    public static Task AuditarPedidoAsync(IDbConnection db, string usuario, string detalle, string ip)
        => db.ExecuteAsync(
            @"INSERT INTO clnpdk (fecha, hora, tipo, usuario, modulo, detalle, ip)
              VALUES (CAST(GETDATE() AS DATE),
                      RIGHT(CONVERT(VARCHAR(8), GETDATE(), 108), 5),
                      'PEDIDO VENDEDOR', @u, 'Vendedores', @d, @ip)",
            new
            {
                u = usuario,
                d = detalle,
                ip
            }
        );

    /// <summary>Pedidos del usuario, paginados.</summary>
    public static Task<IEnumerable<PedidoMovilFila>> MisPedidosAsync(
        IDbConnection db, string usuario, int pagina)
    {
        // Paging uses the same offset and size formula as ProductosAsync, filtered by the user
        // name in @u.
        return db.QueryAsync<PedidoMovilFila>(
            nsj.dltz(12395),
            new { u = usuario, off = (pagina - 1) * (int)nsh.dltr(365), tam = (int)nsh.dltr(365) });
    }

    /// <summary>
    /// Pedido concreto por id.
    /// </summary>
    public static Task<PedidoMovilFila?> PedidoAsync(
        IDbConnection db, int id) =>
        db.QueryFirstOrDefaultAsync<PedidoMovilFila>(
            nsj.dltz(12396),
            new { id });

    public static Task<IEnumerable<object>> HistorialAsync(IDbConnection db, int idPedido) =>
        db.QueryAsync(
            nsj.dltz(12397),
            new { id = idPedido });

    /// <summary>Hora del servidor SQL.</summary>
    public static Task<DateTime> AhoraAsync(IDbConnection db) =>
        db.ExecuteScalarAsync<DateTime>("SELECT GETDATE()");

    public static Task<IEnumerable<AvisoMovilFila>> AvisosAsync(
        IDbConnection db, string usuario, DateTime desde)
        => db.QueryAsync<AvisoMovilFila>(
            nsj.dltz(12399),
            new { u = usuario, d = desde }
        );
}
