/*
 * Derives a policy's effective status from its stored status and expiry date, measured against a
 * given day. It then answers whether that status still allows support tickets, and which CSS class
 * and short label to show. Calcular returns the exact uppercase constants that DaServicio and
 * Etiqueta compare against with case-sensitive equality, so callers should pass its result rather
 * than raw stored text.
 */
namespace EnlaceComercialPro.Modulos.Soporte.Servicios.Polizas
{
    /// <summary>Cálculo puro del ESTATUS REAL de una póliza al día de hoy.
    ///
    /// Regla:
    ///   - Si el estatus guardado es CANCELADA / SUSPENDIDA / AGOTADA / VENCIDA, ese manda.
    ///   - Si no: se deriva de la fecha de vencimiento vs hoy:
    ///        · vence en el futuro (> 30 días) → ACTIVA
    ///        · vence en los próximos 30 días  → POR_VENCER
    ///        · ya venció                       → VENCIDA</summary>
    public static class PolizaEstadoReal
    {
        public const string Activa = "ACTIVA";
        public const string PorVencer = "POR_VENCER";
        public const string Vencida = "VENCIDA";
        public const string Agotada = "AGOTADA";
        public const string Suspendida = "SUSPENDIDA";
        public const string Cancelada = "CANCELADA";

        /// <summary>Días de anticipación para considerar una póliza por vencer.</summary>
        public const int DiasPorVencer = 30;

        /// <summary>Calcula el estatus real. <paramref name="estatusGuardado"/> es lo que está
        /// en la BD; <paramref name="fechaVencimiento"/> la fecha de vencimiento (puede ser MinValue).</summary>
        public static string Calcular(string? estatusGuardado, DateTime fechaVencimiento, DateTime hoy)
        {
            // Null becomes empty, and padding and case are ignored, so " cancelada " counts as
            // CANCELADA. Any other text, including ACTIVA or POR_VENCER, falls through to the date
            // rule.
            var g = (estatusGuardado ?? "").Trim().ToUpperInvariant();

            // 1) Estados que se imponen: manda el registro.
            if (g == Cancelada || g == Suspendida || g == Agotada || g == Vencida)
                return g;

            // 2) Si no, se deriva del vencimiento (ignorando si decía Activa/Por_vencer).
            var diasRestantes = (fechaVencimiento.Date - hoy.Date).Days;
            // Only calendar days count, because time of day is dropped. An expiry the day before
            // hoy gives -1 and VENCIDA, and the same day gives 0 and POR_VENCER. A MinValue expiry
            // always yields VENCIDA.
            if (diasRestantes < 0)            return Vencida;
            // The boundary is inclusive: 30 days left gives POR_VENCER, while 31 gives ACTIVA.
            if (diasRestantes <= DiasPorVencer) return PorVencer;
            return Activa;
        }

        /// <summary>True si la póliza debe seguir dando soporte (ticket permitido) según su
        /// estatus real. Solo ACTIVA y POR_VENCER dan soporte.</summary>
        public static bool DaServicio(string? estadoReal) =>
            estadoReal == Activa || estadoReal == PorVencer;

        /// <summary>Clase CSS y etiqueta corta según el estado real.
        /// Devuelve (claseCss, textoEstado). Para la vista del ticket / tarjetas.</summary>
        public static (string Css, string Texto) Etiqueta(string? estadoReal) => estadoReal switch
        {
            Vencida   => ("red", "Vencida"),
            PorVencer => ("orange", "Por vencer"),
            Agotada   => ("orange", "Agotada"),
            Cancelada => ("", "Cancelada"),
            Activa    => ("green", "Activa"),
            _         => ("", ""),
        };
    }
}
