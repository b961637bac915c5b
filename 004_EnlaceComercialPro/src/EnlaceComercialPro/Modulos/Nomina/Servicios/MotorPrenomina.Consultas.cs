/*
 * The reads MotorPrenomina.CargarDatosFuenteAsync (MotorPrenomina.DatosFuente.cs) calls and no piece
 * defines, written from those calls: each runs one statement of ConsultaPrenomina on the payroll
 * company's connection, the period ones with the period's values as parameters.
 */
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Nomina.Servicios;

public sealed partial class MotorPrenomina
{
    private SqlConnection ConexionNomina() =>
        new(_tenant.ConnectionString);

    private async Task<IEnumerable<dynamic>> ConsultarAsync(string sql, object? parametros = null)
    {
        await using var cn = ConexionNomina();
        return (await cn.QueryAsync(sql, parametros)).ToList();
    }

    private Task<IEnumerable<dynamic>> ConsultarPeriodoAsync(int periodo, string sql) =>
        ConsultarAsync(sql, new { periodo });

    /// <summary>Aviso y folio de incapacidad por empleado en el periodo, hasta la fecha de corte.</summary>
    private Task<IEnumerable<dynamic>> ObtenerIncapacidadesAsync(int anio, int periodo, DateTime fechaInicio, DateTime fechaCorte) =>
        ConsultarAsync(ConsultaPrenomina.Incapacidades, new { anio, periodo, fechaInicio, fechaCorte });
}
