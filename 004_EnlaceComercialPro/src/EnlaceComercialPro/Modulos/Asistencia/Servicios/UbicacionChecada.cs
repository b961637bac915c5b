/*
 * Decides whether a check-in is accepted, rejected or flagged for review from the phone's
 * position, reported accuracy and the employee's work sites, without touching storage or the
 * request. Evaluar resolves the effective rule, keeps the sites in force on the given day and
 * measures the distance to each one that has coordinates, picking the site the position falls
 * inside. Decidir then turns that Resultado into a Decision for the caller. The two are meant to
 * be called in that order, sharing only the records declared at the end.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

/// <summary>
/// Geocerca de checada del colaborador: evaluación pura, sin EF ni HttpContext, para que sea determinista y se pruebe sin BD.
/// </summary>
public static partial class UbicacionChecada
{
    /// <summary>
    /// Per-employee validation codes; Normalizar and Texto map any unknown value to Empresa.
    /// </summary>
    public const string Empresa = "EMPRESA", NoValidar = "NO_VALIDAR", Bloquear = "BLOQUEAR";
    /// <summary>
    /// Site kinds; the principal site is preferred whenever several candidates compete.
    /// </summary>
    public const string TipoPrincipal = "PRINCIPAL", TipoCentro = "CENTRO", TipoLugar = "LUGAR";

    /// <summary>Deja un código exacto; lo que no sea reconocido va a `EMPRESA`.</summary>
    public static string Normalizar(string v)
        => (v ?? "").Trim().ToUpperInvariant() switch
        {
            NoValidar => NoValidar,
            Bloquear => Bloquear,
            _ => Empresa
        };

    /// <summary>Texto a mostrar para el código de validación.</summary>
    public static string Texto(string v)
        => Normalizar(v) switch
        {
            NoValidar => "Sin validación de ubicación",
            Bloquear => "Bloquear fuera del área",
            _ => "Según la regla de la empresa"
        };

    /// <summary>
    /// Traduce la orden del empleado a reglas: `NO_VALIDAR` omite la validación, `BLOQUEAR` exige GPS y bloquea, y lo demás sigue la regla de la empresa.
    /// </summary>
    public static Efectiva Regla(string? validacion, ReglasEmpresa emp) => (validacion ?? "").Trim().ToUpperInvariant() switch
    {
        NoValidar => new(false, false, true, NoValidar),
        Bloquear => new(true, true, false, Bloquear),
        _ => new(emp.GpsObligatorio, emp.Bloquear, false, Empresa)
    };

    /// <summary>
    /// `false` cuando la terminal no consiguió una posición válida: sin coordenadas, fuera de rango o en (0, 0).
    /// </summary>
    public static bool GpsValido(double? lat, double? lng)
        => lat.HasValue && lat.Value >= -90 && lat.Value <= 90 && lng.HasValue && lng.Value >= -180 && lng.Value <= 180
            && !(lat.Value == 0 && lng.Value == 0);

    /// <summary>
    /// Evaluar rounds this result up and compares it with radii in meters.
    /// </summary>
    public static double Metros(double lat1, double lng1, double lat2, double lng2)
        => AsistenciaTexto.Metros(lat1, lng1, lat2, lng2);

    /// <summary>
    /// Decide contra los sitios activos del colaborador, descartando los que no están vigentes en `dia`; `validacion` indica qué regla aplica.
    /// </summary>
    public static Resultado Evaluar(double? lat, double? lng, double? precision,
        IEnumerable<Sitio> sitios, DateTime dia, ReglasEmpresa emp, string? validacion)
    {
        // Resolved before any early return so that every Resultado carries the rule Decidir needs,
        // including SinValidar.
        var regla = Regla(validacion, emp);
        bool hayGps = GpsValido(lat, lng);

        // Accuracy is kept only when it lies between 0 and 100000, rounded up (12.3 becomes 13);
        // otherwise it is null and adds no tolerance.
        int? prec = precision is > 0 and < 100000 ? (int)Math.Ceiling(precision.Value) : null;
        // A null list counts as empty; Desde and Hasta are compared by date only, both ends
        // inclusive.
        var activos = (sitios ?? Enumerable.Empty<Sitio>()).Where(s => s.VigenteEn(dia)).ToList();
        var conCoord = activos.Where(s => s.ConUbicacion).ToList();
        // Name of one active site without coordinates, the principal first; Decidir uses it to
        // soften an out-of-area result into a review.
        var sinCoord = activos.Where(s => !s.ConUbicacion)
            .OrderBy(s => s.Tipo == TipoPrincipal ? 0 : 1).Select(s => s.Nombre).FirstOrDefault();
        bool comparable = conCoord.Count > 0;

        // With no usable GPS or no site to compare, there is no site, distance or Fuera, so
        // Decidir decides from HayGps and ConUbicacion alone.
        if (!hayGps || !comparable)
            return new Resultado(hayGps, comparable, null, null, null, prec, emp.RadioDefault, false, false, regla);

        var evalua = conCoord.Select(s =>
        {
            // A site radius below 1 or missing falls back to the company default.
            int radio = s.RadioM is { } r && r >= 1 ? r : emp.RadioDefault;
            int dist = (int)Math.Ceiling(Metros(lat!.Value, lng!.Value, s.Lat!.Value, s.Lng!.Value));
            // Tolerance is the reported accuracy capped at PrecisionMax, or uncapped for
            // SinPrecision sites. Example: radius 100, accuracy 80, PrecisionMax 50 gives
            // tolerance 50, so 150 m still counts as inside.
            int tol = Math.Min(prec ?? 0, s.SinPrecision ? int.MaxValue / 4 : emp.PrecisionMax);
            return (s, radio, dist, dentro: dist <= radio + tol);
        }).ToList();

        // Entre todas las geocercas donde cae la checada, gana la principal: si el trabajador está físicamente en ella, la sucursal ajena que le quede encima queda para quien realmente le corresponde. Sólo a igualdad de preferencia manda la más cercana.
        var dentro = evalua.Where(x => x.dentro)
            .OrderBy(x => x.s.Tipo == TipoPrincipal ? 0 : 1).ThenBy(x => x.dist).FirstOrDefault();
        // When no site matches, FirstOrDefault yields a default tuple whose site is null.
        if (dentro.s is not null)
        {
            // A null accuracy makes the comparison false, so it is never imprecise; SinPrecision
            // sites never flag it.
            bool impreciso = !dentro.s.SinPrecision && prec > emp.PrecisionMax;
            return new Resultado(true, true, dentro.s, dentro.s, dentro.dist, prec, dentro.radio, false, impreciso, regla);
        }

        // When outside every site, the principal site is reported even if another is closer; the
        // nearest is used only without a principal. evalua is never empty here because comparable
        // is true.
        var masCercano = evalua.FirstOrDefault(x => x.s.Tipo == TipoPrincipal);
        if (masCercano.s is null) masCercano = evalua.OrderBy(x => x.dist).First();
        return new Resultado(true, true, null, masCercano.s, masCercano.dist, prec, masCercano.radio, true, false, regla)
        { SinUbicacion = sinCoord };
    }

    /// <summary>Traduce el resultado a lo que el endpoint hace. `centroPrincipal` sirve de referencia cuando no hay un sitio con el cual comparar.</summary>
    public static Decision Decidir(Resultado r, string? centroPrincipal)
    {
        var regla = r.Regla;

        // `NO_VALIDAR` es terminante en todos los casos, incluido el de que el GPS no haya podido leerse en el navegador.
        if (regla.SinValidar)
            return new Decision(false, false, null, false, null);

        // Without a position, the check-in is rejected only when GPS is required, or when the rule
        // blocks and there are sites to compare; otherwise it is accepted for review.
        if (!r.HayGps)
        {
            if (regla.GpsObligatorio)
                return new Decision(true, true, "No se pudo obtener tu ubicación. Activa el GPS y vuelve a intentarlo.", false, null);
            if (regla.Bloquear && r.ConUbicacion)
                return new Decision(true, true, "No se pudo obtener tu ubicación. Activa el GPS para checar.", false, null);
            return new Decision(false, false, null, true, "sin_gps");
        }

        // No site with coordinates: accepted, flagged for review with the principal center's name.
        if (!r.ConUbicacion)
            return new Decision(false, false, null, true,
                $"Sin geocerca configurada ({centroPrincipal ?? "sin centro principal"})");

        // Outside the area: an active site without coordinates turns a possible rejection into a
        // review, because the employee may be there.
        if (r.Fuera)
        {
            string sitio = r.MasCercano?.Nombre ?? centroPrincipal ?? "el centro de trabajo";
            if (r.SinUbicacion is not null)
                return new Decision(false, false, null, true,
                    $"Fuera del área de validación ({r.Distancia} m de {sitio}; sin dirección confirmada en «{r.SinUbicacion}»)");
            if (regla.Bloquear)
                return new Decision(true, false, $"Estás a {r.Distancia} m de {sitio}; debes registrarte dentro de su área ({r.Radio} m).", false, null);
            return new Decision(false, false, null, true,
                $"Fuera del área de validación ({r.Distancia} m de {sitio}; zona {r.Radio} m)");
        }

        // Low accuracy inside the area is still accepted, only flagged for review.
        if (r.Impreciso)
            return new Decision(false, false, null, true, $"GPS impreciso (±{r.Precision} m)");

        return new Decision(false, false, null, false, null);
    }

    /// <summary>
    /// Desde and Hasta bound the dates on which the site counts; null means unbounded.
    /// </summary>
    public sealed record Sitio(string Tipo, int Id, string Nombre, double? Lat, double? Lng, int? RadioM,
        bool SinPrecision = false, DateTime? Desde = null, DateTime? Hasta = null)
    {
        /// <summary>
        /// Same validity test GpsValido applies to the phone's position.
        /// </summary>
        public bool ConUbicacion => Lat is >= -90 and <= 90 && Lng is >= -180 and <= 180 && !(Lat == 0 && Lng == 0);
        public bool VigenteEn(DateTime dia)
            => (Desde is null || Desde.Value.Date <= dia.Date) && (Hasta is null || Hasta.Value.Date >= dia.Date);
    }
    /// <summary>
    /// RadioDefault and PrecisionMax are in meters.
    /// </summary>
    public sealed record ReglasEmpresa(bool GpsObligatorio, bool Bloquear, int RadioDefault, int PrecisionMax);
    /// <summary>
    /// SinValidar is true only for NoValidar and makes Decidir accept without review.
    /// </summary>
    public sealed record Efectiva(bool GpsObligatorio, bool Bloquear, bool SinValidar, string Validacion);
    public sealed record Resultado(bool HayGps, bool ConUbicacion, Sitio? Dentro, Sitio? MasCercano,
        int? Distancia, int? Precision, int Radio, bool Fuera, bool Impreciso, Efectiva Regla)
    {
        /// <summary>
        /// Set only when the check-in falls outside every site.
        /// </summary>
        public string? SinUbicacion { get; init; }

        /// <summary>Sitio donde se registró la checada, o null si fue fuera de área.</summary>
        public string? ChecoEn => Dentro is null ? null
            : Dentro.Tipo == TipoPrincipal ? Dentro.Nombre
            : Dentro.Tipo == TipoCentro ? $"Sucursal {Dentro.Nombre}"
            : $"Lugar {Dentro.Nombre}";
    }

    /// <summary>
    /// Rechazar blocks the check-in, PedirGps asks for location, Mensaje is shown on rejection,
    /// Revision flags an accepted check-in with Motivo as its reason.
    /// </summary>
    public sealed record Decision(bool Rechazar, bool PedirGps, string? Mensaje, bool Revision, string? Motivo);
}
