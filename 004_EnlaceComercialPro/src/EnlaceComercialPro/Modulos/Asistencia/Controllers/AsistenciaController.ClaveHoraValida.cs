namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController
{
    /// <summary>Clave de horas de la nómina: una letra mayúscula, o vacía (sin clave).</summary>
    private static bool ClaveHoraValida(string? clave) => string.IsNullOrEmpty(clave) || clave is [>= 'A' and <= 'Z'];
}
