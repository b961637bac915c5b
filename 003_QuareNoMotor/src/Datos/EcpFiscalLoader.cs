/*
 * Reads the income-tax table, the employment subsidy, its cap and dated parameters that apply at a
 * given date, opening a new SQL Server connection for each load. The table and subsidy loads first
 * find a validity row with BuscarVigencia and then read the detail tied to that id.
 * CrearIsrCalculator chains the tax-table, subsidy and cap loads. Parameters are looked up
 * directly by key, zone and date range. A missing tax table or parameter throws, a missing subsidy
 * gives zero and a missing cap gives null.
 */
using Microsoft.Data.SqlClient;
using QuareNo.Motor.Fiscal;

namespace QuareNo.Motor.Datos;

/// <summary>
/// Cargador de tablas fiscales vigentes desde EcpCatalogo. El motor calcula con lo que la
/// base de datos dice que rige a una fecha.
/// </summary>
public sealed class EcpFiscalLoader
{
    /// <summary>
    /// Used only to open a separate connection on every call, so nothing loaded is cached between
    /// calls.
    /// </summary>
    private readonly string _connectionString;

    public EcpFiscalLoader(string connectionString)
    {
        _connectionString = connectionString;
    }

    public TablaIsr CargarIsrMensual(DateTime fecha)
    {
        // Throws InvalidOperationException when no tax-table validity period covers the date.
        return new TablaIsr(LeerRenglones(Constantes.TIPO_TABLA_ISR_MENSUAL, fecha));
    }

    /// <summary>Carga el subsidio mensual al empleo vigente a una fecha.</summary>
    public decimal CargarSubsidioMensual(DateTime fecha)
    {
        using var cn = new SqlConnection(_connectionString);
        cn.Open();
        var id = BuscarVigencia(cn, Constantes.TIPO_SUBSIDIO_EMPLEO_MENSUAL, fecha);
        // When no subsidy period covers the date, the result is zero and no error is raised.
        if (id is null) return 0m;

        using var cmd = cn.CreateCommand();
        cmd.CommandText = "SELECT Cantidad FROM dbo.EcpVigenciaCreditoEmpleo WHERE IdEcpVigenciaTiempo = @id;";
        cmd.Parameters.AddWithValue("@id", id.Value);
        var v = cmd.ExecuteScalar();
        return v == null || v == DBNull.Value ? 0m : Convert.ToDecimal(v);
    }

    /// <summary>Carga el tope salarial vigente hasta el cual se paga el subsidio.</summary>
    public decimal? CargarTopeSubsidioMensual(DateTime fecha)
    {
        using var cn = new SqlConnection(_connectionString);
        cn.Open();
        var id = BuscarVigencia(cn, Constantes.TIPO_SUBSIDIO_EMPLEO_MENSUAL, fecha);
        // Null here makes CrearIsrCalculator use the constructor that takes no cap.
        if (id is null) return null;

        using var cmd = cn.CreateCommand();
        cmd.CommandText = "SELECT TopeVal FROM dbo.EcpVigenciaCreditoEmpleo WHERE IdEcpVigenciaTiempo = @id;";
        cmd.Parameters.AddWithValue("@id", id.Value);
        var v = cmd.ExecuteScalar();
        return v == null || v == DBNull.Value ? null : Convert.ToDecimal(v);
    }

    /// <summary>
    /// Crea un IsrCalculator con tabla + subsidio + tope del periodo.
    /// </summary>
    public IsrCalculator CrearIsrCalculator(DateTime fecha)
    {
        // The cap is loaded first only to choose the constructor. Building one calculator makes
        // three validity lookups, each on its own connection.
        var tope = CargarTopeSubsidioMensual(fecha);
        return tope.HasValue
            ? new IsrCalculator(CargarIsrMensual(fecha), CargarSubsidioMensual(fecha), tope.Value)
            : new IsrCalculator(CargarIsrMensual(fecha), CargarSubsidioMensual(fecha));
    }

    /// <summary>Carga un parámetro vigente (UMA, salario mínimo) por clave.</summary>
    public decimal CargarParametro(string clave, DateTime fecha, string zona = "GENERAL")
    {
        using var cn = new SqlConnection(_connectionString);
        cn.Open();
        using var cmd = cn.CreateCommand();
        // An open-ended row, with a null vigHasta, counts as current. If ranges overlap, the
        // latest start wins: open rows starting in January and April both cover May, and April's
        // value is returned.
        cmd.CommandText = """
            SELECT TOP 1 val FROM dbo.EcpParametros
            WHERE clave = @clave AND zona = @zona AND vigDesde <= @fecha
              AND (vigHasta IS NULL OR vigHasta >= @fecha)
            ORDER BY vigDesde DESC;
            """;
        cmd.Parameters.AddWithValue("@clave", clave);
        cmd.Parameters.AddWithValue("@zona", zona);
        cmd.Parameters.AddWithValue("@fecha", fecha);
        var v = cmd.ExecuteScalar();
        // A missing or null parameter is an error and no default is assumed.
        if (v == null || v == DBNull.Value)
            throw new InvalidOperationException(
                $"Parámetro {clave} ({zona}) no vigente al {fecha:yyyy-MM-dd}.");
        return Convert.ToDecimal(v);
    }

    private List<RenglonIsr> LeerRenglones(string tipo, DateTime fecha)
    {
        using var cn = new SqlConnection(_connectionString);
        cn.Open();
        var id = BuscarVigencia(cn, tipo, fecha);
        if (id is null)
            throw new InvalidOperationException($"No hay vigencia {tipo} al {fecha:yyyy-MM-dd}.");

        var rs = new List<RenglonIsr>();
        using var cmd = cn.CreateCommand();
        // Only active rows are read, and the list keeps the order of their row ids.
        cmd.CommandText = """
            SELECT LimInf, LimCuota, Tasa
            FROM dbo.EcpRenglonTablaISR
            WHERE IdEcpVigenciaTiempo = @id AND Activo = 1
            ORDER BY IdEcpRenglonTablaISR;
            """;
        cmd.Parameters.AddWithValue("@id", id.Value);
        // Columns are read by position, so the SELECT order must stay LimInf, LimCuota, Tasa.
        using var r = cmd.ExecuteReader();
        while (r.Read())
        {
            rs.Add(new RenglonIsr(
                Convert.ToDecimal(r.GetValue(0)),
                Convert.ToDecimal(r.GetValue(1)),
                Convert.ToDecimal(r.GetValue(2))));
        }
        return rs;
    }

    /// <summary>
    /// Búsqueda determinista: prefiere la fila donde Activo=1. Si hay varias vigentes,
    /// toma la de mayor IdEcpVigenciaTiempo (la más reciente insertada).
    /// </summary>
    private static int? BuscarVigencia(SqlConnection cn, string tipo, DateTime fecha)
    {
        using var cmd = cn.CreateCommand();
        // Inactive rows still qualify but rank after active ones. For example, if active id 7 and
        // inactive id 9 both cover the date, 7 is returned.
        cmd.CommandText = """
            SELECT TOP 1 v.IdEcpVigenciaTiempo
            FROM dbo.EcpVigenciaTiempo v
            WHERE v.VigenciaOficialModulo = @tipo
              AND v.VigenciaInicial <= @fecha
              AND (v.VigenciaFinal IS NULL OR v.VigenciaFinal >= @fecha)
            ORDER BY
                CASE WHEN v.Activo = 1 THEN 0
                     ELSE 1 END ASC,
                v.IdEcpVigenciaTiempo DESC;
            """;
        cmd.Parameters.AddWithValue("@tipo", tipo);
        cmd.Parameters.AddWithValue("@fecha", fecha);
        var v = cmd.ExecuteScalar();
        return v == null || v == DBNull.Value ? null : Convert.ToInt32(v);
    }
}
