namespace EnlaceComercialPro.Modulos.Inventarios.Modelos;

/// <summary>
/// Impuesto adicional. <c>Codigo</c> identifica el impuesto adicional;
/// <c>Fraccion</c> es la fracción aplicada.
/// </summary>
public sealed record ImpuestoAdicionalValor(string Codigo, decimal Fraccion);
