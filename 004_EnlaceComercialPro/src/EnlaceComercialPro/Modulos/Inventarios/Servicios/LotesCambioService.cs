/*
 * LotesCambioService, written from its caller (ProductosSDKController.MasivoCaractAplicar.cs): the run of a bulk
 * characteristic change under lock, with the preview token, recount, value check, update and batch
 * record in one transaction, joins ProductosMasivosDatos.EjecutarCaractAsync.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Inventarios.Datos;
using EnlaceComercialPro.Modulos.Inventarios.Modelos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Inventarios.Servicios;

public static class LotesCambioService
{
    public static Task<MasivoEjecutado> EjecutarConLockAsync(string cs, string setSql, DynamicParameters setParams,
        IReadOnlyList<string> camposTocados, string where, object whereArgs, string usuario, string cambiosJson, string? filtroJson,
        Func<int?> consumirToken, Func<SqlConnection, SqlTransaction?, Task<string?>> validar)
        => ProductosMasivosDatos.EjecutarCaractAsync(cs, setSql, setParams, camposTocados, where, whereArgs, usuario, cambiosJson, filtroJson,
            consumirToken, validar);
}
