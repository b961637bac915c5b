/*
 * Copies an existing order into a new pending one and records its creation in the order history.
 * The three calls share the caller's connection, and the id returned by InsertarReplicaAsync is
 * the one to pass to HistorialReplicaAsync.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Ventas.Datos
{
    /// <summary>Capa de datos del duplicado de pedidos.</summary>
    public static class PedidosReplicaDatos
    {
        /// <summary>
        /// Returns null when the source order does not exist.
        /// </summary>
        public static Task<dynamic?> PedidoOrigenAsync(IDbConnection db, int idPedido)
            => db.QueryFirstOrDefaultAsync<dynamic?>("SELECT top 1 [BusinessEntityID],[Planta],[NotasCliente],[DetalleJSON],[Total],[TipoEntrega] FROM NETSAT_PEDIDOS WHERE PedidoID = @ID", new { id = idPedido });

        /// <summary>
        /// The copy starts with Estatus 'Pendiente' and EstatusTExtra 'Enviado', stamps FechaPedido
        /// with server time and puts the same total in TotalOriginal and TotalFacturar;
        /// SCOPE_IDENTITY returns the new PedidoID.
        /// </summary>
        public static Task<int> InsertarReplicaAsync(IDbConnection db, int businessEntityID, string? planta, string? notasCliente, string detalleJSON, string usuario, decimal total)
            => db.ExecuteScalarAsync<int>("INSERT INTO NETSAT_PEDIDOS (BusinessEntityID,Planta, NotasCliente, DetalleJSON, Usuario_Registro,FechaPedido,Estatus, TotalOriginal, TotalFacturar,EstatusTExtra) VALUES (@BusinessEntityID, @Planta, @NotasCliente, @DetalleJSON, @Usuario, GETDATE(), 'Pendiente',@Total,@Total,'Enviado'); SELECT SCOPE_IDENTITY();",
                    new { BusinessEntityID = businessEntityID, Planta = planta, NotasCliente = notasCliente, DetalleJSON = detalleJSON, Usuario = usuario, Total = total });

        /// <summary>
        /// Adds one 'Creacion' event stamped with server time.
        /// </summary>
        public static Task<int> HistorialReplicaAsync(IDbConnection db, int id, string usr, string notas)
            => db.ExecuteAsync(@"INSERT INTO NETSAT_PedidosHistorial (PedidoID, [Usuario], [Fecha], [Evento], [Notas])
                VALUES (@ID,@Usr,GETDATE(),'Creacion', @Notas)", new { id, usr, notas });
    }
}
