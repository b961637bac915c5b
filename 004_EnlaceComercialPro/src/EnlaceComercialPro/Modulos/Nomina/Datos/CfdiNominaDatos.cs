/*
 * Reads what a payroll CFDI needs from one database connection: the issuer, the receiver, the paid
 * period, the employer registration, concept movements and overtime. Each method is a single
 * independent query with no shared state, so the caller picks the order and combines the rows.
 * Single-row reads return null when nothing matches.
 */
using Dapper;
using System.Data;

namespace EnlaceComercialPro.Modulos.Nomina.Datos;

/// <summary>
/// Lectura de los datos Aspel para timbrar y cancelar un CFDI de nómina:
/// el empleado y su expediente, el periodo que se timbra, el patrón y los
/// renglones de movimientos.
/// </summary>
public static class CfdiNominaDatos
{
    /// <summary>El emisor: la empresa (glbEmpresas).</summary>
    public static Task<Modelos.CfdiEmisorFila?> EmisorAsync(IDbConnection cn)
        => cn.QueryFirstOrDefaultAsync<Modelos.CfdiEmisorFila>(
            "SELECT TOP 1 RFC, RazonSocial " +
            "FROM dbo.glbEmpresas ORDER BY Empresa");

    /// <summary>
    /// RTRIM strips trailing padding from the fiscal fields; the customer is found by its Codigo.
    /// </summary>
    public static Task<Modelos.CfdiReceptorFila?> ReceptorAsync(IDbConnection cn, string codigo)
        => cn.QueryFirstOrDefaultAsync<Modelos.CfdiReceptorFila>(
            "SELECT RTRIM(RFC) AS Rfc, RTRIM(NombreFiscal) AS Nombre, " +
            "       RTRIM(CodigoPostal) AS CodigoPostal " +
            "FROM dbo.arcClientes WHERE Codigo=@cod",
            new { cod = codigo });

    /// <summary>
    /// The employee's history row and the period catalog are matched on exercise, period number and
    /// period type together, and TOP 1 keeps one row if several match.
    /// </summary>
    public static Task<Modelos.CfdiPeriodoFila?> PeriodoAsync(
        IDbConnection cn, int idEmpleado, int ejercicio, int numeroPeriodo, int idTipoPeriodo)
        => cn.QueryFirstOrDefaultAsync<Modelos.CfdiPeriodoFila>(
            "SELECT TOP 1 p.FechaPago, p.FechaInicial, p.FechaFinal, p.IdPeriodo " +
            "FROM dbo.nom10005 h " +
            "INNER JOIN dbo.ctlPeriodos p " +
            " ON p.Ejercicio=h.Ejercicio AND p.NumPeriodo=h.NumPeriodo AND p.IdTipoPeriodo=h.IdTipoPeriodo " +
            "WHERE h.IdEmpleado=@emp AND h.Ejercicio=@ej " +
            "  AND h.NumPeriodo=@np AND h.IdTipoPeriodo=@tp",
            new { emp = idEmpleado, ej = ejercicio, np = numeroPeriodo, tp = idTipoPeriodo });

    public static Task<Modelos.CfdiPatronalFila?> PatronalAsync(
        IDbConnection cn, int idRegistroPatronal)
        => cn.QueryFirstOrDefaultAsync<Modelos.CfdiPatronalFila>(
            "SELECT RTRIM(RegistroPatronal) AS RegistroPatronal " +
            "FROM dbo.track10019 WHERE IdRegistroPatronal=@id",
            new { id = idRegistroPatronal });

    /// <summary>
    /// Only rows with the given Afectado value and a non-zero Importe are returned. Because of the
    /// LEFT JOIN and ISNULL, ClaveSat comes back as an empty string when the concept has no catalog
    /// entry, and Importe is cast to two decimals.
    /// </summary>
    public static Task<IEnumerable<Modelos.CfdiMovimientoFila>> MovimientosAsync(
        IDbConnection cn, int idEmpleado, int idPeriodo, int afectado)
        => cn.QueryAsync<Modelos.CfdiMovimientoFila>(
            "SELECT c.IdTipoIncidencia AS TipoConcepto, RTRIM(ISNULL(cc.ClaveSAT,'')) AS ClaveSat, " +
            "       c.IdConcepto, CAST(m.Importe AS decimal(10,2)) AS Importe, " +
            "       m.NumIncidencias " +
            "FROM dbo.nom10002 m " +
            "INNER JOIN dbo.nom10001 c ON c.IdConceptoControl = m.IdConceptoControl " +
            "LEFT JOIN dbo.ctlConceptos cc ON cc.IdConcepto = c.IdConcepto " +
            "WHERE m.IdEmpleado = @emp AND m.IdPeriodo = @per " +
            "  AND m.Afectado = @afect AND m.Importe <> 0",
            new { emp = idEmpleado, per = idPeriodo, afect = afectado });

    /// <summary>
    /// The inner join drops overtime rows that have no matching period concept, and ordering by
    /// IdHoraExtra gives the same row order on every read.
    /// </summary>
    public static Task<IEnumerable<Modelos.CfdiHoraExtraFila>> HorasExtraAsync(
        IDbConnection cn, int idEmpleado, int idPeriodo)
        => cn.QueryAsync<Modelos.CfdiHoraExtraFila>(
            "SELECT ccp.ClaveSAT AS Tipo, h.Horas, CAST(h.Importe AS decimal(8,2)) AS Importe " +
            "FROM dbo.nom10013 h " +
            "INNER JOIN dbo.ctlConceptosPeriodos ccp ON ccp.RenglonId = h.RenglonConcepto " +
            "WHERE h.IdEmpleado = @emp AND h.IdPeriodo = @per " +
            "ORDER BY h.IdHoraExtra",
            new { emp = idEmpleado, per = idPeriodo });
}
