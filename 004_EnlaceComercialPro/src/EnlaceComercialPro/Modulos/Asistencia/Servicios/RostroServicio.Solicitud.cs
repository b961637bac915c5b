/*
 * Members of RostroServicio that RostroSolicitud calls, joined to the module's face rules
 * (RostroRegistro, RostroReglas, RostroMotor).
 */
using System.Globalization;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

public sealed partial class RostroServicio
{
    /// <summary>Giro mínimo entre la toma de frente y la de giro cuando la empresa no fija otro: salir
    /// de la banda que todavía cuenta como de frente (RostroReglas.GiroMaxFrente).</summary>
    public const double GiroMinimoPorDefecto = RostroReglas.GiroMaxFrente;

    public static string? FallaCalidad(Analisis a) => RostroRegistro.ErrorCalidad(a);

    public static string? FallaFaltaGiro(Analisis frente, Analisis giro, double umbral, double giroMinimo) =>
        RostroRegistro.ErrorMovimiento(frente, giro, umbral, giroMinimo);

    /// <summary>Umbral de parecido guardado como texto; el de RostroMotor si falta o no es un número en (0,1).</summary>
    public static double LeerUmbral(string? valor) =>
        double.TryParse(valor, NumberStyles.Float, CultureInfo.InvariantCulture, out var u) && u > 0 && u < 1 ? u : RostroMotor.UmbralCoseno;

    public static float[] DecodificarRasgos(byte[] b) => DesdeBytes(b);
}
