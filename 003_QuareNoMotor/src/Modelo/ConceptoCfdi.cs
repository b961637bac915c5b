namespace QuareNo.Motor.Modelo;

/// <summary>
/// Número de línea del recibo; donde la etiqueta de <see cref="Conceptos"/> lleva número, es ese.
/// </summary>
public enum ConceptoCfdi
{
    ISR = 2,
    EnfMatObrero = 11,
    OtrasDeducciones = 21,
    CuotasIMSS = 52,
    InfonavitPct = 60,
    InfonavitCuotaFija = 61,
    InfonavitFactor = 62,
    ISNPatronal = 13,
    RetiroPatronal = 89,
    AportRiesgo = 93,
    Infonavit = 97,
    Guarderia = 98
}
