/*
 * Tracks the cancellation status of stamped receipts. One method probes for the EstadoCancelacion
 * column, one lists receipts that still have no EstCan value, and one writes both status columns
 * for a single receipt by ID.
 */
using System.Collections.Generic;
using System.Data;
using System.Threading.Tasks;
using Dapper;

namespace EnlaceComercialPro.Modulos.Nomina.Datos
{
    public static class RecibosSatDatos
    {
        /// <summary>Detecta la presencia de la columna EstadoCancelacion en iEmpleadosRecibosCFDI.</summary>
        public static Task<int?> ColumnasSatAsync(IDbConnection db) =>
            db.ExecuteScalarAsync<int?>(@"SELECT 1 FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME='iEmpleadosRecibosCFDI' AND COLUMN_NAME='EstadoCancelacion';");

        /// <summary>Persiste el estado del recibo en ambas columnas.</summary>
        public static Task<int> GuardarEstadoAsync(IDbConnection db, string estado, string estCan, int id) =>
            db.ExecuteAsync(@"UPDATE iEmpleadosRecibosCFDI SET EstadoCancelacion = @estado, EstCan = @estCan WHERE ID = @id;", new { estado, estCan, id });

        /// <summary>
        /// Vuelve a poner en cola (EstCan NULL) los recibos timbrados de los últimos <paramref name="dias"/>
        /// días que no están cancelados, para que el SAT se consulte de nuevo; sin base comercial del
        /// mismo RFC no marca nada.
        /// </summary>
        public static Task<int> MarcarPendientesAsync(IDbConnection db, string? comercialMismoRfc, int dias) =>
            string.IsNullOrEmpty(comercialMismoRfc)
                ? Task.FromResult(0)
                : db.ExecuteAsync(@"UPDATE iEmpleadosRecibosCFDI SET EstCan = NULL
                                    WHERE TimbradoCorrecto = 1 AND EstCan IS NOT NULL
                                      AND ISNULL(EstadoCancelacion,'') <> 'Cancelado'
                                      AND PagoDesde >= DATEADD(day, -@dias, CAST(GETDATE() AS date));", new { dias });

        /// <summary>
        /// Returns up to n stamped receipts whose EstCan is still null, newest PagoDesde first,
        /// with ID breaking ties. T needs ID and UUID properties for Dapper to fill. Once
        /// GuardarEstadoAsync stores a non-null estCan, that receipt stops appearing here.
        /// </summary>
        public static Task<IEnumerable<T>> PendientesAsync<T>(IDbConnection db, int n) =>
            db.QueryAsync<T>(@"SELECT TOP (@n) ID, UUID FROM iEmpleadosRecibosCFDI WHERE TimbradoCorrecto = 1 AND EstCan IS NULL ORDER BY PagoDesde DESC, ID DESC;", new { n });
    }
}
