/*
 * Pure checks that turn face-capture metrics into the first applicable user message, or null when
 * nothing fails. ErrorCalidad screens one frontal capture in a fixed order, and ErrorMovimiento
 * compares that capture with a second one. Neither method keeps state, so they can be called in
 * any order.
 */
namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

/// <summary>Reglas puras sobre las métricas del descriptor del rostro.</summary>
public static class RostroReglas
{
    /// <summary>Ancho mínimo del rostro, en píxeles.</summary>
    public const double AnchoMinPx = 110;
    /// <summary>Desvío máximo del giro horizontal desde el frente.</summary>
    public const double GiroMaxFrente = 0.28;
    public const double BrilloMin = 45;
    public const double NitidezMin = 60;
    /// <summary>
    /// Minimum size of the second face relative to the first at which several faces are rejected.
    /// </summary>
    public const double SegundaCaraMax = 0.5;

    /// <summary>Error de calidad de la captura de frente; <c>null</c> si pasa.</summary>
    public static string? ErrorCalidad(string? error, int caras, bool conRasgos,
        double anchoPx, double? giro, double brillo, double nitidez, double segundaRel)
    {
        // A caller-supplied error takes priority over every metric check.
        if (error != null) return error;
        if (caras == 0) return "No se detecta ningún rostro. Encuadra la cara en el óvalo.";
        // Extra faces are tolerated while segundaRel stays below 0.5, so 0.4 passes.
        if (caras > 1 && segundaRel >= SegundaCaraMax)
            return "Se detecta más de un rostro. Asegúrate de que solo te vea la cámara.";
        if (!conRasgos) return "La imagen es muy pequeña o estás lejos. Acerca el rostro a la cámara.";
        if (anchoPx < AnchoMinPx) return "La imagen es muy pequeña o estás lejos. Acerca el rostro a la cámara.";
        // A null giro skips this check, and rounding to three decimals lets 0.2804 pass while
        // 0.2806 fails.
        if (giro.HasValue && Math.Round(Math.Abs(giro.Value), 3) > GiroMaxFrente)
            return "No estás de frente. Mira recto a la cámara y no incline la cabeza.";
        if (brillo < BrilloMin) return "La imagen está muy oscura. Busca mejor iluminación.";
        if (nitidez < NitidezMin) return "La imagen está borrosa. Sostén el teléfono firme y enfoca el rostro.";
        return null;
    }

    /// <summary>Error de la prueba de movimiento entre las dos capturas; <c>null</c> si pasa.</summary>
    public static string? ErrorMovimiento(double? parecido, double? giroFrente, double? giroVuelta,
        double umbral, double giroMin)
    {
        if (giroFrente == null) return "Gira la cabeza hacia ambos lados.";
        if (parecido == null || giroVuelta == null) return "No fue posible comparar las imágenes.";
        if (parecido.Value < umbral) return "La segunda imagen no corresponde a la misma persona.";
        // Frontal yaw minus turned yaw must reach giroMin, so the sign matters: 0.1 - (-0.2) =
        // 0.3.
        if (Math.Round(giroFrente.Value - giroVuelta.Value, 3) < giroMin) return "No detectamos el cambio a los lados.";
        return null;
    }
}
