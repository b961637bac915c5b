/*
 * Builds SQL expressions for an invoice's payable amount and balance around a caller-given alias.
 * Every public builder passes the alias through ComprobarAliasSql before using it, so an invalid
 * alias throws ArgumentException instead of producing SQL.
 */
using System.Text.RegularExpressions;

namespace EnlaceComercialPro.Modulos.Finanzas.Datos;

/// <summary>Fragmentos SQL_Server del módulo Finanzas que se arman a partir de un alias de tabla.</summary>
public static class FinanzasSql
{
    /// <summary>
    /// Accepts a letter or underscore followed by letters, digits or underscores: 'dv1' passes, while '12' or an empty string fails.
    /// </summary>
    private static readonly Regex AliasSqlValido = new Regex(@"^[A-Za-z_][A-Za-z0-9_]*$", RegexOptions.Compiled);

    // Valida el alias antes de insertarlo en el SQL; rechaza vacíos y entradas indebidas.
    private static string ComprobarAliasSql(string alias)
    {
        if (string.IsNullOrEmpty(alias) || !AliasSqlValido.IsMatch(alias))
            throw new ArgumentException("Alias SQL inválido.", nameof(alias));
        return alias;
    }

    public static string PagosVivosFactura(string alias) => $"{ComprobarAliasSql(alias)}.IdDocumentoDestino";

    /// <summary>
    /// The alias is checked once at the start, and the later {alias} reuses that checked string.
    /// Payment lines with no destination are subtracted, e.g. 1000 - 150 = 850.
    /// </summary>
    public static string TotalExigibleFactura(string alias) =>
        $"CONVERT(decimal(18,2),{ComprobarAliasSql(alias)}.TotalImporte) - COALESCE((SELECT SUM(PD2.ImportePago) FROM PagosDetalles PD2 WHERE PD2.IdDocumentoOrigen = {alias}.Id AND PD2.IdDocumentoDestino IS NULL), 0.00)";

    /// <summary>
    /// Validation happens inside TotalExigibleFactura; this adds a further subtraction of payments
    /// in states 1 or 3 whose type is not 4 or 7.
    /// </summary>
    public static string SaldoRealFactura(string alias) =>
        $@"({TotalExigibleFactura(alias)} - COALESCE((SELECT SUM(pd.ImportePago) 
              FROM [EnlaceComercialPro].[dbo].[PagosDetalles] pd 
              JOIN [EnlaceComercialPro].[dbo].[Pagos] p 
                ON pd.PagoId = p.Id 
             WHERE pd.IdDocumentoOrigen = {alias}.Id
               AND p.MovimientosEstadoId IN (1, 3) AND p.PagosDigitalTipoId NOT IN (4, 7)), 0.00))";

    public static string FacturaClienteViva(string alias) =>
        $"{ComprobarAliasSql(alias)}.IdDocumentoDestino = 1" +
        $" AND {alias}.ClienteId = @clienteId" +
        $" AND {alias}.DocumentosDigitalTipoId IN (1, 47, 49, 76)" +
        $" AND {alias}.MovimientosEstadoId IN (1, 3)";

    // Read by FinanzasController.Paquete (reception packages); their text is not in the source (see FinanzasControladoresSql).
    public static string GetPendientes => FinanzasControladoresSql.PendientesPaquetes;
    public static string GetPaqueteFiles => FinanzasControladoresSql.PaqueteFiles;
}
