/*
 * Checks one encoded webcam snapshot and returns a record of face measurements, plus face features
 * when the full analysis is asked for. AnalizarAsync decodes the image, detects faces and measures
 * size, centring and brightness on the first detected face, then, unless only detection was asked
 * for, crops it the same way registration does to get features and sharpness. One lazily loaded
 * RostroMotor is shared by all callers and guarded by a one-slot semaphore. PistaDe later turns
 * the measurements into a single hint code and message, checking the conditions in a fixed order.
 */
using Microsoft.Extensions.Logging;
using OpenCvSharp;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

/// <summary>
/// Aro-guía de CAPTURA del rostro: alinea al employee analizando TODA la imagen (consistente con el registro).
/// Frame "cerca/lejos" con margen hasta el borde en horizontal y vertical (ojos altos), dimensiones en px/% y guía actual.
/// </summary>
public sealed partial class RostroServicio : IDisposable
{
    private readonly ILogger<RostroServicio> _log;
    private RostroMotor? _motor;
    /// <summary>
    /// Once set, engine loading is never retried, so every later call returns the "not available"
    /// message without touching the model files.
    /// </summary>
    private bool _motorFallo;
    /// <summary>Serializa el uso del motor único: las peticiones simultáneas no ejecutan la inferencia a la vez.</summary>
    private readonly SemaphoreSlim _gate = new(1, 1);

    /// <summary>Área mínima relativa de laguía: más allá de esto el frame NO crece más (el rostro "se va").</summary>
    public const double GuiaCerca = 0.30;
    /// <summary>Área máxima: por debajo de esto el frame no se achica más (se está muy lejos).</summary>
    public const double GuiaLejos = 0.72;

    public RostroServicio(ILogger<RostroServicio> log) => _log = log;

    /// <summary>
    /// Carpeta donde se guardan los modelos descargados. Vive FUERA de la carpeta de la app (y del source):
    /// así no queda dentro de ruta_software (lo excluye el actualizador al reemplazar archivos) y no hace falta
    /// descargarlos de nuevo al instalar una actualización.
    /// </summary>
    public static string CarpetaModelos =>
        Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "NomIASuite", "modelos");

    /// <summary>
    /// True only when both the detector and the recogniser files exist in CarpetaModelos; the
    /// engine is never built otherwise.
    /// </summary>
    public static bool ModelosPresentes => File.Exists(Path.Combine(CarpetaModelos, RostroMotor.ModeloDeteccion))
        && File.Exists(Path.Combine(CarpetaModelos, RostroMotor.ModeloRasgos));

    public static bool Configurado => ModelosPresentes;

    /// <summary>Analiza solo la detección del rostro (guía en vivo).</summary>
    public Task<Analisis> GuiaAsync(byte[] imagen, CancellationToken ct = default)
        => AnalizarAsync(imagen, ct, soloDeteccion: true);

    /// <summary>
    /// Byte arrays shorter than 1200 bytes are rejected before any locking. Live guidance takes the
    /// gate only if it is free right now and otherwise answers "busy", while the full analysis
    /// waits its turn.
    /// </summary>
    public async Task<Analisis> AnalizarAsync(byte[] imagen, CancellationToken ct = default, bool soloDeteccion = false)
    {
        if (imagen == null || imagen.Length < 1200) return new Analisis(0, null, "No se recibió una imagen válida");

        if (soloDeteccion) { if (!await _gate.WaitAsync(0, ct)) return new Analisis(0, null, "El servidor está ocupado analizando otra imagen"); }
        else await _gate.WaitAsync(ct);
        try
        {
            // The engine is created on the first call that gets the gate, so loading happens
            // inside the lock and only once.
            if (_motor == null)
            {
                if (_motorFallo || !ModelosPresentes) return new Analisis(0, null, "Reconocimiento facial no disponible");
                try { _motor = new RostroMotor(CarpetaModelos); }
                catch (Exception ex) { _motorFallo = true; _log.LogError(ex, "RostroServicio: no se pudo cargar el motor (modelos o librerías nativas)."); return new Analisis(0, null, "El reconocimiento facial no está disponible en ESTE equipo. Reinstalen la última versión de NomI(A) Suite (Descargar Suite) en él."); }
            }
            using var mat = Cv2.ImDecode(imagen, ImreadModes.Color);
            // Both sides must be at least 160 px, or the image counts as invalid.
            if (mat.Empty() || mat.Width < 160 || mat.Height < 160) return new Analisis(0, null, "Imagen inválida o demasiado pequeña");
            var caras = _motor.Detectar(mat, 0.8f);
            // No face gives Caras = 0 with no error, which PistaDe reports as SIN_ROSTRO rather
            // than ERROR.
            if (caras.Count == 0) return new Analisis(0, null, null);

            // Brillo sobre el área de la cara.
            var r = caras[0].Caja;
            double brillo = 0;
            try
            {
                // Clamps the box to the image: a negative origin becomes 0 and the size is cut at
                // the right and bottom edges, e.g. X = 600 and width 100 on a 640 px image gives
                // width 40.
                var iso = new OpenCvSharp.Rect((int)Math.Max(0, r.X), (int)Math.Max(0, r.Y),
                    (int)Math.Min(mat.Width - Math.Max(0, r.X), r.Width), (int)Math.Min(mat.Height - Math.Max(0, r.Y), r.Height));
                if (iso.Width > 4 && iso.Height > 4)
                {
                    using var rostro = new Mat(mat, iso);
                    var mb = Cv2.Mean(rostro);
                    // Cv2.Mean returns the channels in BGR order, so these are the usual luma
                    // weights for blue, green and red, giving a 0–255 brightness. If this step
                    // fails, brightness stays 0 and PistaDe reports OSCURO.
                    brillo = 0.114 * mb.Val0 + 0.587 * mb.Val1 + 0.299 * mb.Val2;
                }
            }
            catch { }

            // AnchoRel divides by the longer image side, so a 160 px face on 640×480 gives 0.25.
            // SegundaRel is the second face's width over the first's, with a floor of 1 on the
            // divisor.
            var an = new Analisis(caras.Count, null, null, RostroMotor.Giro(caras[0]))
            {
                AnchoPx = r.Width,
                AnchoRel = r.Width / Math.Max(mat.Width, mat.Height),
                CentroX = (r.X + r.Width / 2.0) / mat.Width,
                CentroY = (r.Y + r.Height / 2.0) / mat.Height,
                Brillo = brillo,
                SegundaRel = caras.Count > 1 ? caras[1].Caja.Width / Math.Max(1.0, r.Width) : 0
            };
            // Live guidance returns only measurements; a full analysis of a face narrower than 48
            // px also returns without features, leaving Rasgos null.
            if (soloDeteccion || r.Width < 48) return soloDeteccion ? an : an with { Giro = null };
            // MISMO recorte que ve el motor al registrar/comparar (RostroMotor.Alinear): si difieren, la captura de la
            // guía genera embeddings distintos y la asistencia falla por "no se pudo analizar" aun con buena distancia.
            using var rostroMat = RostroMotor.Alinear(mat, caras[0]);
            // Nitidez keeps only the first value of the tuple from Calidad.
            return an with { Rasgos = _motor.Rasgos(rostroMat), Nitidez = RostroMotor.Calidad(rostroMat).Item1 };
        }
        catch (Exception ex) { _log.LogError(ex, "GuiaAsync"); return new Analisis(0, null, "Error al analizar la captura"); }
        finally { _gate.Release(); }
    }

    /// <summary>
    /// Diagnóstico de CALIDAD del análisis en vivo (antes del registro): convierte las mismas mediciones que muestra
    /// la guía en UNA pista de por qué probablemente fallará la asistencia. Solo informa; no bloquea.
    /// </summary>
    public static Pista PistaDe(Analisis a)
    {
        // The first matching check wins, so a face that is both far away and dark gets only LEJOS,
        // e.g. AnchoRel 0.10 with Brillo 40.
        if (a.Error != null) return new Pista("ERROR", "No se pudo analizar ahora: captura de nuevo.");
        if (a.Caras == 0) return new Pista("SIN_ROSTRO", "No se reconoce rostro: coloque su cara frente a la cámara.");
        if (a.SegundaRel >= 0.55) return new Pista("MULTIPLES", "Se ven varias caras: que solo aparezca su rostro.");
        if (a.AnchoRel < 0.12) return new Pista("LEJOS", "Muy lejos: acérquese a la cámara.");
        if (a.AnchoRel > 0.7) return new Pista("MUY_CERCA", "Demasiado cerca: aléjese un poco.");
        // The face centre may be off by up to 12% of the width and 14% of the height from the
        // image centre.
        if (Math.Abs(a.CentroX - 0.5) > 0.12 || Math.Abs(a.CentroY - 0.5) > 0.14) return new Pista("CENTRE", "Centre su rostro en el aro.");
        if (a.Brillo < 55) return new Pista("OSCURO", "Muy oscuro: busque más luz de frente.");
        // The tilt check runs only when Giro has a value.
        if (a.Giro is double gi && Math.Abs(gi) > 0.38) return new Pista("GIRO", "El rostro está ladeado: mire de frente a la cámara.");
        return new Pista("OK", "Rostro y distancia correctos.");
    }

    /// <summary>
    /// Disposes the engine, if it was ever loaded, and the semaphore.
    /// </summary>
    public void Dispose()
    {
        _motor?.Dispose();
        _gate.Dispose();
    }

    /// <summary>
    /// AnalizarAsync builds the later stages from this with `with` copies, so a result is never
    /// changed after it is returned.
    /// </summary>
    public sealed record Analisis(int Caras, float[]? Rasgos, string? Error, double? Giro = null)
    {
        public double AnchoPx { get; init; }
        public double AnchoRel { get; init; }
        public double CentroX { get; init; }
        public double CentroY { get; init; }
        public double Brillo { get; init; }
        public double Nitidez { get; init; }
        public double SegundaRel { get; init; }
    }

    /// <summary>Diagnóstico de calidad: código estable (SIN_ROSTRO, LEJOS, CENTRE, OSCURO…) + mensaje humano.</summary>
    public sealed record Pista(string Codigo, string Texto);
}
