namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

/// <summary>
/// The feature helpers the callers of RostroServicio name (kiosk, face request, background judgement),
/// joined to the engine's own maths in RostroMotor.
/// </summary>
public sealed partial class RostroServicio
{
    public static double Similitud(float[] a, float[] b) => RostroMotor.Coseno(a, b);

    public static float[] DesdeBytes(byte[] b) => RostroMotor.DeBytes(b);

    public static byte[] Serializar(float[] rasgos) => RostroMotor.ABytes(rasgos);

    public static float[] Deserializar(byte[] b) => RostroMotor.DeBytes(b);
}
