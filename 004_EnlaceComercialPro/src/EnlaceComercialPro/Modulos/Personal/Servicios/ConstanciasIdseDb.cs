/*
 * The IDSE batch tray (written from ValidadorSuaController, ExpedientesMovimientosImssController and
 * IdseTareas): the downloaded batches with their receipt PDF and CSV zip, and their movements. The
 * statements are in the compile-only IdseSql; the captured constancias are Alta_Constancia_Encabezado,
 * the table MovimientosImssService reads.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Personal.Datos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

public static class ConstanciasIdseDb
{
    public static Task<IEnumerable<dynamic>> ListarLotesAsync(SqlConnection db) => db.QueryAsync(IdseSql.LotesListar);

    public static Task<IEnumerable<MovimientoConstancia>> MovimientosAsync(SqlConnection db) =>
        db.QueryAsync<MovimientoConstancia>(IdseSql.LoteMovimientos);

    public static Task<(string? RutaPdf, string? RutaZip, long Lote, string? Registro)> ObtenerArchivosAsync(SqlConnection db, int id) =>
        db.QueryFirstOrDefaultAsync<(string? RutaPdf, string? RutaZip, long Lote, string? Registro)>(IdseSql.LoteArchivos, new { id });

    public static Task<int> GuardarLoteAsync(SqlConnection db, LoteIdseResultado l, string? rutaPdf, string? rutaZip, string usuario) =>
        db.ExecuteScalarAsync<int>(IdseSql.LoteGuardar, new
        {
            l.Lote, l.RegistroPatronal, l.TipoLote, l.FechaTransaccion,
            RutaPdf = rutaPdf, RutaZip = rutaZip, Usuario = usuario
        });

    public static Task<int> GuardarMovimientoAsync(SqlConnection db, int loteId, MovimientoConstancia m) =>
        db.ExecuteAsync(IdseSql.LoteMovimientoGuardar, new
        {
            LoteId = loteId, m.Lote, m.Folio, m.Recepcion, m.Tipo, m.Nss, m.Nombre, m.Fecha, m.Salario, m.Umf,
            m.TipoSalario, m.TipoTrabajador, m.CausaBaja, m.Rechazado, m.ErrorImss, m.DatoImss
        });
}
