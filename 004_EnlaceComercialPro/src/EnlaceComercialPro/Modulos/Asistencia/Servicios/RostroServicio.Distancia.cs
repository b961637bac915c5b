/*
 * The match score the face check compares with its threshold (default 40, "score < umbral" rejects),
 * written from its caller (RostroVerificacion): the features' cosine similarity on a 0-100 scale.
 */
namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

public sealed partial class RostroServicio
{
    public static double Distancia(float[] a, float[] b) => Similitud(a, b) * 100.0;
}
