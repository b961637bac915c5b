/*
 * The part of BitacoraProductoCambio that turns a value into the text stored in the audit log
 * (invariant culture; null and DBNull stay null). Written from its caller, the constructor in
 * KardexReportesController.cs.
 */
using System.Globalization;

namespace EnlaceComercialPro.Modulos.Inventarios.Controllers;

public sealed partial class BitacoraProductoCambio
{
    private static string? Serializar(object? v) => v is null or DBNull ? null : Convert.ToString(v, CultureInfo.InvariantCulture);
}
