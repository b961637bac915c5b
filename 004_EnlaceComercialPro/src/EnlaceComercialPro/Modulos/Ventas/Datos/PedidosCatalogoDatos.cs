/*
 * Read-only lookups for the order inbox: a customer's plants, the customer's name and the basic
 * customer list, each a single Dapper query with no transaction.
 */
using System.Data;
using System.Dynamic;
using Dapper;
using EnlaceComercialPro.Servicios;
using EnlaceComercialPro.Utilidades;

namespace EnlaceComercialPro.Modulos.Ventas.Datos;

/// <summary>
/// Catalogos que ve el vendedor y el cliente en la bandeja de pedidos: las plantas del
/// cliente, el nombre del cliente y la lista basica de clientes. Son lecturas puras.
/// </summary>
public static class PedidosCatalogoDatos
{
    public static Task<IEnumerable<dynamic>> PlantasDelClienteAsync(IDbConnection db, long cid)
        => db.QueryAsync(Sql.PedidosCatalogoPlantasCliente, new { cid });

    /// <summary>
    /// QueryFirstOrDefaultAsync gives null when no row matches clienteId. When there are several
    /// rows, only the first one is read.
    /// </summary>
    public static Task<string?> NombreClienteAsync(IDbConnection db, int clienteId)
        => db.QueryFirstOrDefaultAsync<string>(Sql.PedidosCatalogoNombreCliente,
            new { clienteId });

    /// <summary>Lista basica de clientes.</summary>
    public static Task<IEnumerable<dynamic>> ClientesListaBasicaAsync(IDbConnection db)
        => db.QueryAsync(Sql.PedidosCatalogoClientesLista);
}
