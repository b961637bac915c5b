/*
 * Lists bank movements for a date range with optional text and type filters, and writes a batch of
 * new movements plus one audit entry in a single transaction.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Finanzas.Modelos;

namespace EnlaceComercialPro.Modulos.Finanzas.Datos;

/// <summary>Repositorio de datos del módulo de Estado de Cuenta Bancario. Encapsula las consultas de lectura y la escritura transaccional con Dapper. La conexión la entrega quien llama.</summary>
public static class EstadosBancoDatos
{
    public static async Task<List<EstadoCuentaFila>> MovimientosAsync(
        System.Data.IDbConnection db, DateTime inicio, DateTime finDelDia,
        string busqueda, string tipoFiltro)
    {
        // Armado dinámico (no por interpolación: el filtro viene del usuario).
        var sql = Sql.movimientos;
        // Empty busqueda adds no condition; otherwise 'abc' is bound as '%abc%' and matched
        // against bank name, amount or COMPROBANTE.
        if (!string.IsNullOrEmpty(busqueda))
            sql += " AND (b.bancoNombre LIKE @Query OR mnb.montoMovimiento LIKE @Query OR mnb.COMPROBANTE LIKE @Query) ";
        // Any other tipoFiltro value adds no type condition.
        if (tipoFiltro == "VivosYVolados")
            sql += " AND (cr.Vigente = 1 OR cr.CuentaBancariaId = 0) ";
        else if (tipoFiltro == "Volados")
            sql += " AND cr.CuentaBancariaId = 0 ";
        sql += " ORDER BY mnb.fechaOperacion DESC";
        var datos = await db.QueryAsync<EstadoCuentaFila>(sql, new
        {
            Inicio = inicio,
            Fin = finDelDia,
            Query = $"%{busqueda}%"
        });
        return datos.ToList();
    }

    // Guardado transaccional: inserción de los movimientos y bitácora, todo o nada.
    public static async Task<int> GuardarCargaAsync(
        System.Data.IDbConnection db,
        IReadOnlyCollection<MovimientoBancoNuevo> filas, Func<int, string> detalle,
        string usuario, string ip)
    {
        // BeginTransaction needs an open connection.
        if (db.State != System.Data.ConnectionState.Open) db.Open();
        using System.Data.IDbTransaction tx = db.BeginTransaction();
        // Dapper runs the insert once per element of filas and returns the summed count, which
        // detalle turns into the log text.
        int afectado = await db.ExecuteAsync(Sql.insertarMovto, filas, tx);
        await db.ExecuteAsync(Sql.bitacoraMovtoNuevo, new
        {
            u = usuario,
            d = detalle.Invoke(afectado),
            ip
        }, tx);
        // If either statement throws, Commit is skipped and disposing the transaction rolls both
        // back.
        tx.Commit();
        return afectado;
    }
}
