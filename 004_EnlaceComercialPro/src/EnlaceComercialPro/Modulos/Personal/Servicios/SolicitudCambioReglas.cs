/*
 * Written from its callers (SolicitudesCambioService, the controllers of the self-service data
 * change): the field rules under the names and lowercase keys this generation uses. The rules
 * themselves are SynoBex SolicitudCambioReglas; this class only translates the field keys
 * (telefono, correo, direccion, cuenta, contacto, rostro) and the value keys to its keys.
 */
using EnlaceComercialPro.Modulos.Personal.Modelos;
using R = SynoBex.Modulos.Personal.Servicios.SolicitudCambioReglas;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

public static class SolicitudCambioReglas
{
    public const string CapTelefono = "telefono";
    public const string CapCorreo = "correo";
    public const string CapDireccion = "direccion";
    public const string CapCuenta = "cuenta";
    public const string CapContacto = "contacto";
    public const string CapFotoRostro = "rostro";

    // Clave de campo de esta generación → clave de las reglas.
    static readonly Dictionary<string, string> CamposR = new(StringComparer.OrdinalIgnoreCase)
    {
        [CapTelefono] = "TELEFONO", [CapCorreo] = "CORREO_ELECTRONICO", [CapDireccion] = "DIRECCION",
        [CapCuenta] = "DATOS_BANCARIOS", [CapContacto] = "CONTACTO_EMERGENCIA", [CapFotoRostro] = R.Rostro,
    };

    // Clave de valor de esta generación → clave de las reglas.
    static readonly Dictionary<string, string> ValoresR = new(StringComparer.OrdinalIgnoreCase)
    {
        ["telefono"] = "TELEFONO", ["correo"] = "CORREO", ["calle"] = "CALLE", ["colonia"] = "COLONIA",
        ["municipio"] = "MUNICIPIO", ["estado"] = "ESTADO", ["codigoPostal"] = "CODIGO_POSTAL", ["cuenta"] = "CLABE",
        ["cuenta4"] = "CLABE4", ["nombre"] = "CONTACTO_EMERGENCIA", ["parentesco"] = "CONTACTO_EMERGENCIA_RELACION",
        ["texto"] = "TEXTO",
    };

    // Lo que el formulario manda como "valor" o "clabe", según el campo.
    static readonly Dictionary<string, string> Principal = new(StringComparer.OrdinalIgnoreCase)
    {
        [CapTelefono] = "TELEFONO", [CapCorreo] = "CORREO", [CapCuenta] = "CLABE", [CapContacto] = "CONTACTO_EMERGENCIA",
    };

    static string ClaveR(string? campo) => CamposR.TryGetValue((campo ?? "").Trim(), out var r) ? r : campo ?? "";

    static string ClaveDe(string claveR) => CamposR.FirstOrDefault(x => x.Value == claveR).Key ?? claveR;

    static Dictionary<string, string> Reglas(IEnumerable<KeyValuePair<string, string>> v) =>
        v.GroupBy(x => ValoresR.TryGetValue(x.Key, out var r) ? r : x.Key).ToDictionary(g => g.Key, g => g.Last().Value);

    static Dictionary<string, string> DeReglas(IEnumerable<KeyValuePair<string, string>> v) =>
        v.ToDictionary(x => ValoresR.FirstOrDefault(y => y.Value == x.Key).Key ?? x.Key, x => x.Value);

    public static readonly IReadOnlyList<R.CampoSolicitud> Campos = R.Campos.Select(c => c with { Clave = ClaveDe(c.Clave) }).ToList();

    public static IReadOnlyList<string> Estados => R.Estados;

    public static R.CampoSolicitud? Campo(string? clave)
        => Campos.FirstOrDefault(c => c.Clave.Equals((clave ?? "").Trim(), StringComparison.OrdinalIgnoreCase));

    public static string NombreDe(string? clave) => Campo(clave)?.Nombre ?? R.Nombre(ClaveR(clave));

    /// <summary>Valores normalizados de lo capturado, o (null, motivo).</summary>
    public static (Dictionary<string, string>? nuevos, string? motivo) ValoresNuevos(string campo, IDictionary<string, string?> entrada)
    {
        var e = new Dictionary<string, string>();
        foreach (var (k, v) in entrada)
        {
            if (v == null) continue;
            var r = (k.Equals("valor", StringComparison.OrdinalIgnoreCase) || k.Equals("clabe", StringComparison.OrdinalIgnoreCase))
                    && Principal.TryGetValue(campo, out var p) ? p
                : ValoresR.TryGetValue(k, out var rv) ? rv : k;
            e[r] = v;
        }
        var (bueno, error) = R.Validar(ClaveR(campo), e);
        return bueno == null ? (null, error) : (DeReglas(bueno), null);
    }

    public static bool SinCambios(string campo, IReadOnlyDictionary<string, string> nuevos, IReadOnlyDictionary<string, string>? actual)
        => actual != null && R.Igual(ClaveR(campo), Reglas(nuevos), Reglas(actual));

    public static string ValorDeJson(string campo, IReadOnlyDictionary<string, string> v, bool completo)
        => R.Texto(ClaveR(campo), Reglas(v), completo);

    public static Dictionary<string, Dictionary<string, string>> ActualesNormalizados(string? telefono, string? correo, DatosCpq? cpq, ContactoEmergencia? emergencia)
        => R.Actuales(telefono, correo, cpq, emergencia).ToDictionary(x => ClaveDe(x.Key), x => DeReglas(x.Value));

    public static bool YaEnCpq(string campo, IReadOnlyDictionary<string, string> nuevo, DatosCpq? cpq)
        => R.YaEnBritevex(ClaveR(campo), Reglas(nuevo), cpq);

    /// <summary>Teléfono a 10 dígitos, o null.</summary>
    public static string? NormalizarTelefono(string? telefono) => R.Diez(telefono);
}
