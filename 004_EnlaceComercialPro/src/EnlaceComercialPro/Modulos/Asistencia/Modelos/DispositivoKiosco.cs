/*
 * Kiosk device row with its name, optional site and clock-in mode. Nombre starts as an empty
 * string, and the class holds no token field.
 */
namespace EnlaceComercialPro.Modulos.Asistencia.Modelos;

/// <summary>Fila mínima de un dispositivo de la tabla Enlace_Dispositivos (el token es una llave, nunca se muestra).</summary>
public sealed class DispositivoKiosco
{
    public int Id { get; set; }
    public string Nombre { get; set; } = "";
    /// <summary>
    /// CentroTrabajoId and Centro are nullable, so a device may have no site assigned.
    /// </summary>
    public int? CentroTrabajoId { get; set; }
    public string? Centro { get; set; }
    /// <summary>false = el dispositivo checa por PIN; true = checa por rostro (la terminal lo lee del backend, no se configura en el apk).</summary>
    public bool ModoFacial { get; set; }
}
