/*
 * Reads payroll data from the company database by handing each query to NominaSql over a new
 * SqlConnection that is created per call and disposed when the call ends. Most methods pass the
 * results straight through. The pay slip method sorts the returned lines into earnings,
 * deductions, a net amount and other lines. The dashboard method reorders the periods before
 * building its summary. The only shared state is the injected context that supplies the connection
 * string.
 */
using Dapper;
using Microsoft.Data.SqlClient;
using EnlaceComercialPro.Modulos.Nomina.Modelos;
using EnlaceComercialPro.Modulos.Nomina.Datos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;

namespace EnlaceComercialPro.Modulos.Nomina.Servicios;

/// <summary>
/// Repositorio Nomina.
/// Las lecturas se hacen contra la base de empresa cuyo connection string resuelve
/// el contexto de Nomina; cada operacion abre su propia SqlConnection.
/// </summary>
public class NominaRepository
{
    /// <summary>Contexto de Nomina: resuelve el connection string de la BD de empresa.</summary>
    private readonly INominaCompanyContext _company;

    public NominaRepository(INominaCompanyContext company)
    {
        _company = company;
    }

    /// <summary>
    /// The connection string is read from the context on every call, so each operation uses
    /// whatever it currently resolves.
    /// </summary>
    private SqlConnection Conectar() => new(_company.ConnectionString);

    public async Task<IEnumerable<NominaEmpleado>> GetEmpleadosAsync(string? estado = null)
    {
        await using var cn = Conectar();
        return await NominaReciboDatos.EmpleadosAsync(cn, estado);
    }

    public async Task<NominaEmpleadoDetalle?> GetEmpleadoDetalleAsync(string codigo)
    {
        await using var cn = Conectar();
        return await NominaReciboDatos.EmpleadoDetalleAsync(cn, codigo);
    }

    public async Task<IEnumerable<NominaPeriodo>> GetPeriodosAsync()
    {
        await using var cn = Conectar();
        return await NominaReciboDatos.PeriodosAsync(cn);
    }

    /// <summary>Recibo de un empleado en un periodo: lineas agrupadas + nombre del empleado.</summary>
    public async Task<NominaRecibo?> GetReciboAsync(string codigo, int ejercicio, int numeroPeriodo, int idTipoPeriodo)
    {
        await using var cn = Conectar();
        // The lines are materialized once because they are counted, scanned by Any and then
        // iterated.
        var lineas = (await NominaReciboDatos.ReciboLineasAsync(cn, codigo, ejercicio, numeroPeriodo, idTipoPeriodo)).ToList();
        // An empty result means no slip exists for that employee and period, so the name lookup is
        // skipped.
        if (lineas.Count == 0) return null;

        var empleado = await NominaReciboDatos.NombreEmpleadoAsync(cn, codigo);
        // If the name lookup returns null, the employee code is used as the display name.
        var recibo = new NominaRecibo { Codigo = codigo, Empleado = empleado ?? codigo, Ejercicio = ejercicio, Periodo = numeroPeriodo };
        // True when any D line numbered 1354 or 1350 has a positive amount; this decides which
        // pair of numbers EsDeduccionOperativa treats as operative.
        var hasD49 = lineas.Any(l => l.Tipo.Trim().Equals("D", StringComparison.OrdinalIgnoreCase) && (l.Numero == 1354 || l.Numero == 1350) && l.Importe > 0);
        // The tests run in order. P lines go to Percepciones, non-operative D lines go to
        // Deducciones, and an S line numbered 0 sets NetoN0, with a later one overwriting an
        // earlier one. Everything else, including operative D lines, goes to Otros. For example,
        // with hasD49 true, D 1354 lands in Deducciones and D 1346 in Otros.
        foreach (var l in lineas)
        {
            var tipo = l.Tipo.Trim();
            if (tipo.Equals("P", StringComparison.OrdinalIgnoreCase)) recibo.Percepciones.Add(l);
            else if (tipo.Equals("D", StringComparison.OrdinalIgnoreCase) && !EsDeduccionOperativa(l.Numero, hasD49)) recibo.Deducciones.Add(l);
            else if (tipo.Equals("S", StringComparison.OrdinalIgnoreCase) && l.Numero == 0) recibo.NetoN0 = l.Importe;
            else recibo.Otros.Add(l);
        }
        return recibo;
    }

    // Conceptos de deduccion considerados operativos; una parte depende de si hay deduccion activa (hasD49).
    private static bool EsDeduccionOperativa(int num, bool hasD49) =>
        num == 5 || num == 6 || num == 28 ||
        num == 1344 || num == 4710 || num == 1348 || num == 5405 ||
        num == 5687 || num == 5678 || num == 5718 || num == 5719 ||
        (hasD49 ? num == 1346 || num == 1292 : num == 1354 || num == 1350);

    // Timbrado: candado de sesión, historial y recibos (CfdiTimbradoDatos / NominaConsultaDatos).
    public static Task<int> AdquirirCandadoAsync(SqlConnection cn, string recurso) => CfdiTimbradoDatos.TomarCandadoSesionAsync(cn, recurso);

    public static Task<int> LiberarCandadoAsync(SqlConnection cn, string recurso) => CfdiTimbradoDatos.LiberarCandadoSesionAsync(cn, recurso);

    public static Task<int> ExisteTimbradoAsync(SqlConnection cn, int idPeriodo, int idEmpleado) => CfdiTimbradoDatos.TimbradosDelEmpleadoAsync(cn, idPeriodo, idEmpleado);

    public static async Task<int> RecibosDelPeriodoAsync(SqlConnection cn, int idPeriodo) => (await NominaConsultaDatos.RecibosPeriodoAsync(cn, idPeriodo)).Count();

    /// <summary>Registra el recibo timbrado (per, emp, uuid, fecha, usr) en el historial Nomina.CfdiTimbrado.</summary>
    public static Task<int> RegistrarReciboTimbradoAsync(SqlConnection cn, dynamic r)
    {
        var fecha = DateTime.TryParse((string?)r.fecha, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, out DateTime f) ? f : DateTime.Now;
        return CfdiTimbradoDatos.RegistrarAsync(cn, new
        {
            IdCierre = (int?)null, IdPeriodo = (int)r.per, IdEmpleado = (int)r.emp, TipoRecibo = "Nomina",
            Estado = "Timbrado", Motivo = (string?)null, Modalidad = (string?)null, UUID = (string)r.uuid,
            FechaTimbrado = fecha, Anio = fecha.Year, EstadoCancelacion = (string?)null, MensajeCancelacion = (string?)null,
            IdCanceladoPorUUID = (string?)null, FechaProximaConsulta = (DateTime?)null, Reintentos = 0,
            ComplIedBorrador = (string?)null, ComplIedGuardadoParcial = (string?)null, Intento = 1,
            NumeroCfdi = (string?)null, Certificado = (string?)null, Usuario = (string?)r.usr
        });
    }

    /// <summary>Agregado operativo del dashboard Nomina.</summary>
    public Task<NominaDashboard> GetDashboardAsync() => GetDashboardAsync(_company.ConnectionString);

    public async Task<NominaDashboard> GetDashboardAsync(string connectionString)
    {
        await using var cn = new SqlConnection(connectionString);
        var (kpis, deptos, periodos, proximo) = await NominaReciboDatos.TableroAsync(cn);
        periodos.Reverse(); // de mas antiguo a mas reciente para los graficos
        // UltimoCalculado takes the last element after the reversal, which is the first one the
        // query returned, or the default when there are no periods.
        return new NominaDashboard { Kpis = kpis, PorDepartamento = deptos, Periodos = periodos, ProximoPeriodo = proximo, UltimoCalculado = periodos.LastOrDefault() };
    }
}
