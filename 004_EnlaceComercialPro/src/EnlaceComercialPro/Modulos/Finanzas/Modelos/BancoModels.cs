/*
 * Request bodies for two operations: correcting the amount and invoices of a recorded customer
 * payment, and reconciling a bank movement. Both are records with settable properties.
 */
using EnlaceComercialPro.Models;

namespace EnlaceComercialPro.Modulos.Finanzas.Modelos;

/// <summary>
/// Actualización de un pago ya registrado de un cliente (con correccion de sus facturas asociadas)
/// </summary>
/// <param name="FolioRecepcion">Identifica el pago que corresponde</param>
/// <param name="NuevoMonto">Monto de pago corregido</param>
/// <param name="NuevasFacturas">Facturas a las que aplica el pago corregido</param>

public record ActualizarPagoRequest
{
    /// <summary>
    /// Set to default!, so it holds null until it is assigned, while the compiler treats it as
    /// non-null.
    /// </summary>
    public string FolioRecepcion { get; set; } = default!;
    public decimal NuevoMonto { get; set; }
    /// <summary>
    /// Has no initializer, so it is null unless the request supplies the list.
    /// </summary>
    public List<FacturaMini> NuevasFacturas { get; set; }
    public string? FolioPago { get; set; }
    public int IdContraRecibo { get; set; }
}

/// <summary>
/// Solicitud de conciliacion de un movimiento bancario
/// </summary>
/// <param name="IdMovBanco">Identifica el movimiento bancario del que se habla</param>
/// <param name="IdPagoRecibido">Identifica al pago con el que esta relacionado</param>
/// <param name="FolioFinanciero">Si no llegase a existir un pago relacionado, este campo sirve para los contrarecibos por ejemplo</param>
/// <param name="Diferencia">Sobrantes, donativos o similares</param>
/// <param name="Notas">Motivos, anotaciones y similares en la conciliacion</param>
public record ConciliacionRequest
{
    public int IdMovBanco { get; set; }
    /// <summary>
    /// Nullable, so a movement can be reconciled with no received payment; in that case
    /// FolioFinanciero identifies what it matches.
    /// </summary>
    public int? IdPagoRecibido { get; set; }
    public string? FolioFinanciero { get; set; }
    /// <summary>
    /// A non-nullable decimal, so it is zero when the request omits it.
    /// </summary>
    public decimal Diferencia { get; set; }
    public string? Notas { get; set; }
}
