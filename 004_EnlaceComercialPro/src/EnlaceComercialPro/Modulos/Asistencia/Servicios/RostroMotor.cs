/*
 * Loads the two ONNX networks once and keeps them until Dispose. The detector finds faces with
 * five landmarks, Alinear warps each face onto a fixed 112-pixel template, and the second network
 * turns that crop into a unit-length vector. Calidad and Giro score a crop or a detection without
 * running any network, and Coseno, ABytes and DeBytes compare vectors and move them to and from
 * storage. Detections are in the coordinates of the image given to Detectar, so that same Mat must
 * be passed to Alinear or Rasgos. Each call sets the input and then runs a shared Net, so
 * overlapping calls on one instance share that state.
 */
namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using OpenCvSharp;
using OpenCvSharp.Dnn;

/// <summary>Detección, alineación y firma métrica del rostro con los modelos YuNet y SFace de OpenCV,
/// ejecutados dentro del propio proceso vía <c>OpenCvSharp4</c>.</summary>
public sealed class RostroMotor : IDisposable
{
    /// <summary>
    /// Both networks are created in the constructor and released only in Dispose, and every
    /// Detectar and Rasgos call reuses them.
    /// </summary>
    private readonly Net detector, rasgos;
    public const double UmbralCoseno = 0.363;
    /// <summary>Versión de la forma de calcular las firmas.</summary>
    public const string VersionMotor = "2";

    // nombres de archivo de los modelos, dentro de la carpeta que recibe el constructor
    public const string ModeloDeteccion = "face_detection_yunet_2023mar.onnx";
    public const string ModeloRasgos = "face_recognition_sface_2021dec.onnx";

    public RostroMotor(string carpetaModelos)
    {
        // If either read returns null, construction fails with InvalidOperationException, so
        // Detectar and Rasgos never see a missing network.
        detector = Net.ReadNetFromONNX(Path.Combine(carpetaModelos, ModeloDeteccion)) ?? throw new InvalidOperationException("No carga el detector de rostro");
        rasgos = Net.ReadNetFromONNX(Path.Combine(carpetaModelos, ModeloRasgos)) ?? throw new InvalidOperationException("No carga el modelo de rasgos");
    }

    /// <summary>Un hallazgo del detector: caja, cinco puntos de referencia y confianza.</summary>
    public sealed record Cara(Rect2f Caja, Point2f[] Puntos, float Score);

    // YuNet necesita que cada lado sea múltiplo de 32, así que la imagen se rellena unos píxeles y las
    // coordenadas se devuelven a su medida al final.
    public List<Cara> Detectar(Mat imgOriginal, float umbral = 0.8f)
    {
        const int paso = 32;
        // The scale factor is never above 1: a 1920×1080 photo gets f = 640/1920 ≈ 0.333 and
        // becomes 640×360, while a 500×400 photo keeps f = 1 and is only copied.
        var f = Math.Min(1, 640d / Math.Max(imgOriginal.Width, imgOriginal.Height));
        using var esc = f < 1 ? imgOriginal.Resize(new Size(0, 0), f, f, InterpolationFlags.Area) : imgOriginal.Clone();
        // Each side is rounded up to a multiple of 32, so 640×360 becomes 640×384. Padding is
        // added only on the right and bottom, which keeps the top-left origin and all coordinates
        // unchanged.
        int W = (esc.Width + paso - 1) / paso * paso, H = (esc.Height + paso - 1) / paso * paso;
        using var lienzo = new Mat();
        Cv2.CopyMakeBorder(esc, lienzo, 0, H - esc.Height, 0, W - esc.Width, BorderTypes.Constant, new Scalar(0, 0, 0));
        // Scale 1 and zero mean keep the raw 0–255 pixel values, and swapRB false keeps the Mat's
        // BGR channel order.
        using var bl = CvDnn.BlobFromImage(lienzo, 1, new Size(W, H), new Scalar(0, 0, 0), false, false);
        detector.SetInput(bl, "");
        // Names are grouped by kind and then by stride, so indices s, 3+s, 6+s and 9+s pick the
        // class, objectness, box and landmark tensors of the same stride.
        var salidas = new[] { "cls_8", "cls_16", "cls_32", "obj_8", "obj_16", "obj_32", "bbox_8", "bbox_16", "bbox_32", "kps_8", "kps_16", "kps_32" };
        var mats = salidas.Select(_ => new Mat()).ToArray();
        detector.Forward(mats, salidas);
        var cajas = new List<Rect2d>(); var scores = new List<float>(); var kps = new List<Point2f[]>();
        int[] strides = { 8, 16, 32 };
        for (int s = 0; s < 3; s++)
        {
            // There is one prediction per grid cell: at 640×384, stride 8 gives 80×48 cells and
            // stride 32 gives 20×12.
            int st = strides[s], cols = W / st, fils = H / st;
            var cla = Valores(mats[s]); var obj = Valores(mats[3 + s]); var bw = Valores(mats[6 + s]); var kp = Valores(mats[9 + s]);
            for (int y = 0; y < fils; y++) for (int x = 0; x < cols; x++)
                {
                    // Cells beyond the tensor length are skipped instead of read past the array.
                    int idx = y * cols + x; if (idx >= cla.Length) continue;
                    // Confidence is the geometric mean of the class and objectness scores, each
                    // clamped to 0..1: 0.9 and 0.8 give √0.72 ≈ 0.85, which passes the default
                    // 0.8.
                    float sc = (float)Math.Sqrt(Math.Min(Math.Max(cla[idx], 0), 1) * Math.Min(Math.Max(obj[idx], 0), 1));
                    if (sc < umbral) continue;
                    // The centre is the cell position plus an offset in cell units, and width and
                    // height are exponentials of the predicted values. All four are multiplied by
                    // the stride to give pixels in the padded image.
                    float cx = (x + bw[idx * 4]) * st, cy = (y + bw[idx * 4 + 1]) * st, w = (float)Math.Exp(bw[idx * 4 + 2]) * st, h = (float)Math.Exp(bw[idx * 4 + 3]) * st;
                    cajas.Add(new Rect2d(cx - w / 2, cy - h / 2, w, h)); scores.Add(sc);
                    var pts = new Point2f[5];
                    // Each cell has ten values, an x and a y for each of five landmarks, decoded
                    // like the box centre.
                    for (int p = 0; p < 5; p++) pts[p] = new Point2f((kp[idx * 10 + 2 * p] + x) * st, (kp[idx * 10 + 2 * p + 1] + y) * st);
                    kps.Add(pts);
                }
        }
        // The tensors can be freed here because their values already sit in managed arrays.
        foreach (var m in mats) m.Dispose();
        // Non-maximum suppression with overlap 0.3 keeps the best-scoring box among overlapping
        // ones and applies the score threshold again.
        CvDnn.NMSBoxes(cajas, scores, umbral, 0.3f, out int[] dejados);
        // This undoes the resize: with f ≈ 0.333 the factor is 3, so a box 100 px wide becomes 300
        // px. Padding needs no correction because it lies beyond the far edges.
        float inv = (float)(1 / f);
        // The largest face comes first, and an empty list means nothing reached the threshold.
        return dejados.Select(i => new Cara(new Rect2f((float)cajas[i].X * inv, (float)cajas[i].Y * inv, (float)cajas[i].Width * inv, (float)cajas[i].Height * inv),
            kps[i].Select(p => new Point2f(p.X * inv, p.Y * inv)).ToArray(), scores[i])).OrderByDescending(x => x.Caja.Width * x.Caja.Height).ToList();
    }
    /// <summary>
    /// Copies the tensor into a flat float array in memory order. Clone first gives a continuous
    /// buffer for Marshal.Copy.
    /// </summary>
    private static float[] Valores(Mat m) { using var c = m.Clone(); float[] d = new float[c.Total()]; System.Runtime.InteropServices.Marshal.Copy(c.Data, d, 0, d.Length); return d; }

    // arcface_dst de InsightFace: dónde queda cada referencia en un rostro de 112 px centrado correctamente.
    private static readonly Point2f[] Plantilla = { new(38.2946f, 51.6963f), new(73.5318f, 51.5014f), new(56.0252f, 71.7366f), new(41.5493f, 92.3655f), new(70.7299f, 92.2041f) };

    /// <summary>Rostro recortado a 112×112 con los ojos paralelos y en su sitio: condición de la firma.</summary>
    public static Mat Alinear(Mat img, Cara cara)
    {
        // mínimos cuadrados de la similitud (rotación, escala y traslación): la cara llega torcida y girada
        var p = cara.Puntos; int n = p.Length;
        // n comes from the detection, which Detectar always gives as five points in the template's
        // order. The fit below works on points taken relative to these centroids.
        double mx = 0, my = 0, tx = 0, ty = 0;
        for (int i = 0; i < n; i++) { mx += p[i].X; my += p[i].Y; tx += Plantilla[i].X; ty += Plantilla[i].Y; }
        mx /= n; my /= n; tx /= n; ty /= n;
        double A = 0, B = 0, S = 0;
        for (int i = 0; i < n; i++)
        {
            double xa = p[i].X - mx, ya = p[i].Y - my, xb = Plantilla[i].X - tx, yb = Plantilla[i].Y - ty;
            // A and B sum the dot and cross products of matched points, and S sums the spread of
            // the detected points. A/S and B/S are therefore the scale times the cosine and the
            // scale times the sine of the best rotation.
            A += xa * xb + ya * yb; B += xa * yb - ya * xb; S += xa * xa + ya * ya;
        }
        // Landmarks that all fall on one spot leave S near zero, and then no rotation or scale can
        // be solved.
        if (S < 1e-6) throw new InvalidOperationException("Los puntos de referencia no dan una cara");
        double a = A / S, b = B / S;
        // esc is the scale that maps the face onto the template, and tx2, ty2 move the rotated and
        // scaled centroid onto the template centroid.
        double esc = Math.Sqrt(a * a + b * b), tx2 = tx - (a * mx - b * my), ty2 = ty - (b * mx + a * my);
        Mat? tmp = null; var trabajo = img; double fCala = 1;
        // un rostro mucho mayor que la plantilla se reduce antes de girarlo, para no perder detalle al submuestrear
        if (esc < .85) { fCala = Math.Max(esc * 2, .25); tmp = img.Resize(new Size(0, 0), fCala, fCala, InterpolationFlags.Area); trabajo = tmp; }
        using var M = new Mat(2, 3, MatType.CV_64FC1);
        // The linear part is divided by fCala because shrunk-image coordinates are fCala times the
        // originals. The translation stays as it is because it applies after scaling.
        M.Set(0, 0, a / fCala); M.Set(0, 1, -b / fCala); M.Set(0, 2, tx2);
        M.Set(1, 0, b / fCala); M.Set(1, 1, a / fCala); M.Set(1, 2, ty2);
        var salida = new Mat();
        Cv2.WarpAffine(trabajo, salida, M, new Size(112, 112), InterpolationFlags.Linear, BorderTypes.Constant, new Scalar(0, 0, 0));
        // The caller owns the returned Mat and must dispose it.
        tmp?.Dispose(); return salida;
    }

    /// <summary>Calidad en dos términos: nitidez (varianza de la Laplaciana) y brillo medio. Un rostro quemado,
    /// oscuro o movido no da una firma repetible.</summary>
    public static (double nitidez, double brillo) Calidad(Mat alineada)
    {
        // Expects a three-channel BGR crop, such as the output of Alinear.
        using var g = new Mat(); Cv2.CvtColor(alineada, g, ColorConversionCodes.BGR2GRAY);
        using var lap = new Mat(); Cv2.Laplacian(g, lap, MatType.CV_64F, 1, 1, 0, BorderTypes.Reflect101);
        Cv2.MeanStdDev(lap, out var m, out var sd);
        // Sharpness is the square of the Laplacian's standard deviation, and brightness is the
        // mean gray level on a 0–255 scale.
        return (sd.Val0 * sd.Val0, Cv2.Mean(g).Val0);
    }

    /// <summary>Firma métrica del rostro, normalizada a longitud unidad. Esta sobrecarga alinea antes la cara;
    /// la otra la recibe ya alineada.</summary>
    public float[] Rasgos(Mat img, Cara cara)
    {
        // The aligned crop is freed once the signature has been computed.
        using var al = Alinear(img, cara);
        return Rasgos(al);
    }
    public float[] Rasgos(Mat alineada)
    {
        // swapRB true passes the crop to the network in RGB order, and values stay in the 0–255
        // range.
        using var entrada = CvDnn.BlobFromImage(alineada, 1.0, new Size(112, 112), new Scalar(0, 0, 0), true, false);
        rasgos.SetInput(entrada, "");
        using var salida = rasgos.Forward();
        var v = Valores(salida);
        // Dividing by the L2 norm turns Coseno into a plain dot product, and an all-zero output is
        // returned unchanged rather than divided by zero.
        double n = Math.Sqrt(v.Sum(x => (double)x * x));
        return n > 0 ? v.Select(x => (float)(x / n)).ToArray() : v;
    }

    /// <summary>Giro lateral aproximado (0 = de frente, con signo según el lado), a partir de los puntos de
    /// referencia: 0 y 1 los ojos, 2 la punta de la nariz. Mide cuánto se aparta la nariz del punto medio de los
    /// ojos a lo largo de la línea que los une. Sirve para comprobar que la persona ha girado la cabeza entre
    /// dos tomas; no estima un ángulo en grados.</summary>
    public static double Giro(Cara c)
    {
        var p = c.Puntos;
        double cx = (p[0].X + p[1].X) / 2, cy = (p[0].Y + p[1].Y) / 2, dx = p[1].X - p[0].X, dy = p[1].Y - p[0].Y;
        double lon = Math.Sqrt(dx * dx + dy * dy);
        // Eyes at (40,50) and (80,50) with the nose at (70,70) give (10·40)/1600 = 0.25, measured
        // in eye-spacing units. Eyes less than one pixel apart return 0.
        return lon < 1 ? 0 : ((p[2].X - cx) * dx + (p[2].Y - cy) * dy) / (lon * lon);
    }

    /// <summary>Coseno entre dos firmas ya normalizadas (producto escalar).</summary>
    public static double Coseno(float[] a, float[] b)
    {
        double s = 0;
        // Vectors of different lengths are compared only over the shorter one, and the sum is kept
        // in double.
        for (int i = 0; i < Math.Min(a.Length, b.Length); i++) s += a[i] * b[i];
        return s;
    }

    /// <summary>Firmas a bytes y de vuelta, cuatro bytes por valor.</summary>
    public static byte[] ABytes(float[] v) { var b = new byte[v.Length * 4]; Buffer.BlockCopy(v, 0, b, 0, b.Length); return b; }
    /// <summary>
    /// Bytes beyond a multiple of four are dropped, and the byte order is the machine's own,
    /// matching ABytes.
    /// </summary>
    public static float[] DeBytes(byte[] b) { var v = new float[b.Length / 4]; Buffer.BlockCopy(b, 0, v, 0, v.Length * 4); return v; }

    public void Dispose() { detector.Dispose(); rasgos.Dispose(); }
}
