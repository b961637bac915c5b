namespace SynoBex.Modulos.Finanzas.Servicios;

/// <summary>
/// Un renglón del Contra Recibo.
/// </summary>
/// <param name="Planta">Agrupador del formato.</param>
public sealed record RenglonContraRecibo(
    string Folio,
    string Fecha,
    decimal Subtotal,
    decimal Impuestos,
    decimal Total,
    string Titulo,
    string Planta);
