/*
 * The live-guidance answer of the face registration by link, written from its caller
 * (AsistenciaRostroRegistroController.Guia): the capture hint of RostroServicio.PistaDe, made
 * stricter for a reference photo by the face width the registration asks for and by a blown-out
 * (saturated) face.
 */
namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

public static class RostroOpciones
{
    /// <summary>Brillo medio de la cara desde el cual se toma por saturada (quemada).</summary>
    public const double BrilloSaturado = 215;

    public static object FotoReferenciaCalidadConSaturacion(RostroServicio.Analisis a, double tamanoPx)
    {
        var pista = RostroServicio.PistaDe(a);
        if (pista.Codigo == "OK" && a.AnchoPx < tamanoPx)
            pista = new RostroServicio.Pista("LEJOS", "Muy lejos: acérquese a la cámara.");
        if (pista.Codigo == "OK" && a.Brillo >= BrilloSaturado)
            pista = new RostroServicio.Pista("SATURADO", "Hay demasiada luz sobre la cara: aléjese de la luz directa.");
        return new
        {
            ok = true,
            listo = pista.Codigo == "OK",
            codigo = pista.Codigo,
            mensaje = pista.Texto,
            anchoPx = Math.Round(a.AnchoPx),
            centroX = Math.Round(a.CentroX, 3),
            centroY = Math.Round(a.CentroY, 3)
        };
    }
}
