/*
 * Waybill deletion that CartaPorteController.ValidarEliminar calls, written from its caller; its SQL is not in
 * the source (CartaPorteSql answers ""), so deleting does not run here.
 */
using Dapper;
using System.Data;
using EnlaceComercialPro.Modulos.Tms.Servicios;

namespace EnlaceComercialPro.Modulos.Tms.Datos;

public static class CartaPorteRepositorio
{
    /// <summary>Borra la Carta Porte y devuelve las filas afectadas (0 si no existía).</summary>
    public static Task<int> EliminarAsync(IDbConnection db, long id) => db.ExecuteAsync(CartaPorteSql.Eliminar, new { id });
}
