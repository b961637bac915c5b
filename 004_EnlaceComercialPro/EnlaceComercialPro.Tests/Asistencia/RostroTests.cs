/*
 * Tests the face-recognition parts. RostroServicio's analysis and the hint derived from it,
 * RostroReglas' quality and movement checks, and RostroMotor's feature vectors, cosine similarity,
 * OpenCV sharpness and brightness and head turn are each covered. The first test adapts to whether
 * the model files are present, so it passes on machines without them.
 */
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using Microsoft.Extensions.Logging.Abstractions;
using OpenCvSharp;

namespace EnlaceComercialPro.Tests.Asistencia;

public class RostroTests
{
    [Fact]
    public async Task Sin_imagen_o_sin_modelos_el_analisis_lo_dice_y_la_pista_es_error()
    {
        // The service is disposable, hence using.
        using var servicio = new RostroServicio(NullLogger<RostroServicio>.Instance);

        // Ten zero bytes are not an image; the analysis carries this error, and PistaDe maps it to
        // ERROR.
        var vacia = await servicio.AnalizarAsync(new byte[10]);
        Assert.Equal("No se recibió una imagen válida", vacia.Error);
        Assert.Equal("ERROR", RostroServicio.PistaDe(vacia).Codigo);

        // The 2000-byte case is only checked when the models are absent.
        if (!RostroServicio.ModelosPresentes)
            Assert.Equal("Reconocimiento facial no disponible", (await servicio.AnalizarAsync(new byte[2000])).Error);
    }

    [Fact]
    public void Pista_sigue_el_orden_de_las_mediciones()
    {
        // Baseline values that give OK; each case below changes one or two fields.
        var bien = new RostroServicio.Analisis(1, null, null) { AnchoRel = 0.3, CentroX = 0.5, CentroY = 0.5, Brillo = 120 };
        Assert.Equal("OK", RostroServicio.PistaDe(bien).Codigo);
        Assert.Equal("SIN_ROSTRO", RostroServicio.PistaDe(bien with { Caras = 0 }).Codigo);
        // Width 0.1 and brightness 10 are both bad, and LEJOS wins, so distance is checked before
        // light.
        Assert.Equal("LEJOS", RostroServicio.PistaDe(bien with { AnchoRel = 0.1, Brillo = 10 }).Codigo);
        Assert.Equal("CENTRE", RostroServicio.PistaDe(bien with { CentroX = 0.7 }).Codigo);
        Assert.Equal("OSCURO", RostroServicio.PistaDe(bien with { Brillo = 40 }).Codigo);
        Assert.Equal("GIRO", RostroServicio.PistaDe(bien with { Giro = 0.5 }).Codigo);
    }

    [Fact]
    public void Rostro_girado_a_cualquier_lado_no_pasa_como_de_frente()
    {
        // A turn of -0.5 gets the same refusal as a positive one, so direction does not matter.
        Assert.Equal("No estás de frente. Mira recto a la cámara y no incline la cabeza.",
            RostroReglas.ErrorCalidad(null, 1, true, 200, -0.5, 100, 100, 0));
    }

    [Fact]
    public void Rasgos_se_comparan_por_coseno_y_viajan_como_bytes()
    {
        // Both vectors have length 1, so their cosine is the dot product, 0.8.
        float[] a = [1f, 0f, 0f], b = [0.8f, 0.6f, 0f];
        Assert.Equal(a, RostroMotor.DeBytes(RostroMotor.ABytes(a)));
        Assert.Equal(0.8, RostroMotor.Coseno(a, b), 5);
        Assert.True(RostroMotor.Coseno(a, b) >= RostroMotor.UmbralCoseno);
        // Orthogonal vectors give cosine 0, below the threshold.
        Assert.True(RostroMotor.Coseno(a, [0f, 1f, 0f]) < RostroMotor.UmbralCoseno);

        // 0.2806 is refused as not frontal; the call with 0.2804 and its other values returns
        // null, meaning no quality error.
        Assert.Equal("No estás de frente. Mira recto a la cámara y no incline la cabeza.",
            RostroReglas.ErrorCalidad(null, 1, true, 200, 0.2806, 100, 100, 0));
        Assert.Null(RostroReglas.ErrorCalidad(null, 2, true, 200, 0.2804, 100, 100, 0.4));
        // Reports a different person; the next call, with 0.9 as the first value and 0.3 as the
        // last, returns null.
        Assert.Equal("La segunda imagen no corresponde a la misma persona.", RostroReglas.ErrorMovimiento(0.2, 0.1, -0.2, 0.363, 0.2));
        Assert.Null(RostroReglas.ErrorMovimiento(0.9, 0.1, -0.2, 0.363, 0.3));
    }

    [Fact]
    public void Calidad_mide_nitidez_y_brillo_con_opencv_y_giro_sale_de_ojos_y_nariz()
    {
        // A uniform grey 112 × 112 image has no edges, so sharpness is 0 and brightness 128.
        using var liso = new Mat(112, 112, MatType.CV_8UC3, new Scalar(128, 128, 128));
        var (nitidez, brillo) = RostroMotor.Calidad(liso);
        Assert.Equal(0, nitidez, 6);
        Assert.Equal(128, brillo, 1);

        using var rayado = liso.Clone();
        // White vertical lines every 4 px add edges, which pushes sharpness above NitidezMin.
        for (int x = 0; x < 112; x += 4) Cv2.Line(rayado, new Point(x, 0), new Point(x, 111), Scalar.White);
        Assert.True(RostroMotor.Calidad(rayado).nitidez > RostroReglas.NitidezMin);

        // The eyes at x 40 and 80 have their midpoint at 60; the nose at 70 is 10 px off, and 0.25
        // equals that offset over the 40 px between the eyes.
        var cara = new RostroMotor.Cara(new Rect2f(0, 0, 100, 100), [new(40, 50), new(80, 50), new(70, 70)], 0.9f);
        Assert.Equal(0.25, RostroMotor.Giro(cara), 6);
    }
}
