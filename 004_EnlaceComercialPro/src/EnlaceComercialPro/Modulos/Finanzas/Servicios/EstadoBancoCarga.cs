/*
 * The names FinanzasPageController calls for the bank-statement history and upload, joined to the
 * rules and reader that stand under other names (EstadoBancoReglas, EstadoBancoExcel). The two
 * database steps use the SQL of the older ECP_EstadosCuenta pages (Pages/Finanzas/ConsultarEstado,
 * SubirEstado) and the module's bitácora.
 */
using System.Security.Claims;
using Dapper;
using EnlaceComercialPro.Modulos.Finanzas.Datos;
using EnlaceComercialPro.Modulos.Finanzas.Modelos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Finanzas.Servicios;

public static class EstadoBancoCarga
{
    public const string UsuarioImportacion = "Sistema";
    /// <summary>
    /// Both are compile-time constants copied from EstadoBancoReglas, so the texts shown to users
    /// come from there.
    /// </summary>
    public const string MensajeXlsxEnmascarado = EstadoBancoReglas.MensajeNoEsXlsx;
    public const string MensajeExcepcionGenerica = EstadoBancoReglas.MensajeError;
    /// <summary>
    /// {Tipo} is a named placeholder. Nothing in this class fills it.
    /// </summary>
    public const string MensajeExcepcionControlada = "Estado de cuenta rechazado: {Tipo}";
    public const string MensajeExcepcionImportacion = "Error al importar el estado de cuenta";

    /// <summary>
    /// Extension on ClaimsPrincipal so callers can write user.EsInterno(). The decision is made by
    /// ReglasSeguridadPortal.EsInterno.
    /// </summary>
    public static bool EsInterno(this ClaimsPrincipal user) => ReglasSeguridadPortal.EsInterno(user);

    /// <summary>
    /// This member and those through PrepararLenasSiAplica pass their arguments unchanged to
    /// EstadoBancoReglas or EstadoBancoExcel and return the result. Any change in behavior belongs
    /// there.
    /// </summary>
    public static decimal ResolverSaldoInicial(decimal escrito, List<EstadoCuentaFila> movs) => EstadoBancoReglas.SaldoInicial(escrito, movs);
    public static decimal SumaCargos(List<EstadoCuentaFila> filas) => EstadoBancoReglas.Cargos(filas);
    public static decimal SumaAbonos(List<EstadoCuentaFila> filas) => EstadoBancoReglas.Abonos(filas);
    public static string? ValidarArchivo(string? nombre, long longitud) => EstadoBancoReglas.RevisarArchivo(nombre, longitud);
    /// <summary>
    /// An .xlsx file is a ZIP container, so its first bytes carry the ZIP signature that EsXlsx
    /// checks.
    /// </summary>
    public static bool EsZipSignature(byte[] firma) => EstadoBancoReglas.EsXlsx(firma);
    public static List<EstadoCuentaFila> LeerEstadoCuenta(Stream stream) => EstadoBancoExcel.Leer(stream);
    public static MovimientoBancoNuevo CrearMovimientoNuevo(EstadoCuentaFila fila, string usuario) => EstadoBancoReglas.ParaGuardar(fila, usuario);
    public static string TextoProgreso(string nombreArchivo, int leidos, int insertados) => EstadoBancoReglas.Detalle(nombreArchivo, leidos, insertados);
    public static string MensajeCargaOk(int leidos, int insertados) => EstadoBancoReglas.MensajeExito(leidos, insertados);
    public static string? PrepararLenasSiAplica(Exception ex) => EstadoBancoExcel.MensajeDe(ex);

    public static async Task<List<EstadoCuentaFila>> ObtenerHistorialMovimientosAsync(
        SqlConnection conn, DateTime inicio, DateTime fin, string? busqueda, string? tipoFiltro)
    {
        var sql = @"
                SELECT Id, Fecha, Referencia, RefExterna, ReferenciaLeyenda, RefNumerica, 
                       Concepto, Cargos, Abonos, Saldo, Ordenante, ClaveRastreo, FechaCarga, UsuarioCarga
                FROM ECP_EstadosCuenta
                WHERE Fecha >= @Inicio AND Fecha <= @Fin";
        // The search clause is added only for a non-empty busqueda. @Query is still sent as "%%"
        // and goes unused. Example: "SPEI" becomes "%SPEI%", which matches anywhere in any of the
        // four columns. A % or _ typed by the user acts as a LIKE wildcard.
        if (!string.IsNullOrEmpty(busqueda))
            sql += " AND (Referencia LIKE @Query OR Concepto LIKE @Query OR Ordenante LIKE @Query OR ClaveRastreo LIKE @Query)";
        // The match is exact and case-sensitive. Null or any other value adds no filter.
        if (tipoFiltro == "Cargos")
            sql += " AND (Cargos IS NOT NULL AND Cargos > 0)";
        else if (tipoFiltro == "Abonos")
            sql += " AND (Abonos IS NOT NULL AND Abonos > 0)";
        // Rows with the same Fecha are ordered by Id, so repeated calls list them in the same
        // order.
        sql += " ORDER BY Fecha ASC, Id ASC";

        // The values go in as parameters, so user text is never pasted into the SQL.
        var filas = await conn.QueryAsync<EstadoCuentaFila>(sql, new { Inicio = inicio, Fin = fin, Query = "%" + busqueda + "%" });
        return filas.ToList();
    }

    /// <summary>
    /// Inserts the movements that don't exist yet, in blocks of 500, and the bitácora entry, all in
    /// one transaction; returns how many were inserted (the rest were already stored).
    /// </summary>
    public static async Task<int> InsertarMovimientosEnBloquesAsync(SqlConnection conn,
        List<MovimientoBancoNuevo> movimientos, Func<int, string> detalle, string usuario, string ip)
    {
        // A row counts as already stored when Fecha, Referencia, Concepto, Cargos, Abonos and
        // Saldo all match. RefExterna, Ordenante and ClaveRastreo are not compared, so a skipped
        // row affects 0 rows.
        const string sql = @"
                        IF NOT EXISTS (SELECT 1 FROM ECP_EstadosCuenta 
                                       WHERE Fecha = @Fecha 
                                         AND Referencia = @Referencia 
                                         AND Concepto = @Concepto 
                                         AND Cargos = @Cargos 
                                         AND Abonos = @Abonos 
                                         AND Saldo = @Saldo)
                        BEGIN
                            INSERT INTO ECP_EstadosCuenta (
                                Fecha, Referencia, RefExterna, ReferenciaLeyenda, RefNumerica, 
                                Concepto, Cargos, Abonos, Saldo, Ordenante, ClaveRastreo, UsuarioCarga
                            )
                            VALUES (
                                @Fecha, @Referencia, @RefExterna, @ReferenciaLeyenda, @RefNumerica, 
                                @Concepto, @Cargos, @Abonos, @Saldo, @Ordenante, @ClaveRastreo, @UsuarioCarga
                            )
                        END";
        // Opens the connection only if the caller has not. The transaction cannot start on a
        // closed connection.
        if (conn.State != System.Data.ConnectionState.Open) await conn.OpenAsync();
        // If anything throws before CommitAsync, disposing the uncommitted transaction rolls back
        // every block and the bitácora entry.
        await using var tx = (SqlTransaction)await conn.BeginTransactionAsync();
        var insertados = 0;
        // Dapper runs the statement once for each element of a block and adds up the affected
        // rows. Example: 1200 movements make blocks of 500, 500 and 200; if 30 already exist,
        // insertados is 1170.
        foreach (var bloque in movimientos.Chunk(500))
            insertados += await conn.ExecuteAsync(sql, bloque, tx);
        // The bitácora entry is written inside the same transaction after the count is known. It
        // therefore commits or rolls back together with the rows it describes.
        await FinanzasBitacora.RegistrarAsync(conn, usuario, "SubirEstado", detalle(insertados), ip, tx);
        await tx.CommitAsync();
        return insertados;
    }
}
