using EnlaceComercialPro.Modulos.Asistencia.Servicios;

namespace EnlaceComercialPro.Modulos.Asistencia.Modelos;

/// <summary>An employee's schedule for one date: the effective shift, its span and its lunch, in minutes from midnight.</summary>
public sealed class NomHora
{
    public AsistenciaCalculo.Turno TurnoSal { get; set; }
    public int TItemIni { get; set; }
    public int TItemFin { get; set; }
    public bool Labora { get; set; }
    public int TComidaIni { get; set; }
    public int TComidaFin { get; set; }
}
