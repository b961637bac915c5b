/*
 * What the ConfigRostroGeo piece (the camera, location and authorised-zone settings) calls and that stands in no
 * part, written from its calls. The settings go to the module's settings store (ECP_AsistConfig,
 * AsistConfigDatos): the face threshold under the key the kiosk reads ("Asistencia.RostroUmbral",
 * bounded by the kiosk's own clamp 0.3-0.95, flags "1"/"0" as the kiosk compares them). The other
 * key names are not in the source and are chosen; so are the GPS precision and reminder limits. The
 * radius limits are the location controller's (10-5000 m). The camera's usage permission token is
 * not in the source: it stays "" and so grants nothing (switching the camera off still works).
 */
using System.Data;
using System.Globalization;
using EnlaceComercialPro.Modulos.Asistencia.Datos;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController
{
    /// <summary>Ajustes clave/valor del módulo (ECP_AsistConfig).</summary>
    private static class Cfg
    {
        /// <summary>Valor guardado de la clave; null si no está. The store's reader runs with the connection's own timeout.</summary>
        public static Task<string?> Texto(IDbConnection db, string clave, int segundos) => AsistConfigDatos.ValorAsync(db, clave);
        public static Task GuardarAsync(IDbConnection db, IDictionary<string, string> valores) => AsistConfigDatos.GuardarAsync(db, valores);
        public static Task GuardarAsync(IDbConnection db, string clave, string valor) => AsistConfigDatos.GuardarAsync(db, clave, valor);
    }

    /// <summary>Sin la tabla de ajustes no se puede guardar la fecha.</summary>
    private static Task<bool> TablaContiendaAsync(IDbConnection db) => AsistConfigDatos.ExisteAsync(db);

    private const string Si = "1", No = "0";
    private const string Activo = "Asistencia.RostroActivo";
    private const string UmbralKey = "Asistencia.RostroUmbral";
    private const string ActSesonKey = "Asistencia.RostroActivoDesde";
    private const string Fmt = "0.00", FmtT = "yyyy-MM-dd HH:mm:ss";
    private static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
    /// <summary>El permiso de uso de la cámara: su token no está en la fuente.</summary>
    private const string PermUso = "";

    /// <summary>Parecido mínimo del rostro que acepta el kiosco.</summary>
    private static class Umbral
    {
        public const double Minimo = 0.3, Maximo = 0.95;
    }

    private static class Clock
    {
        public const int HoursInDay = 24;
    }

    /// <summary>Límites de la captura de localización.</summary>
    private static class Cl
    {
        public const int RadioMin = 10, RadioMax = 5000;
        public const int PrecisionMinMax = 10, PrecisionMaxMax = 500;
        public const int RecMesMax = 240;
    }

    private const string CfgRec = "Asistencia.Geo.";
    private const string Kact = "Activo", Kmin = "Minutos", Krad = "Radio", Kprec = "PrecisionMax", Kbloq = "Bloquear",
        Kobligatorio = "GpsObligatorio", Kr_act = "RecActivo", Kr_min = "RecMinutos";

    private const string Zona1 = "Asistencia.ZonaAutorizadaHasta";

    private static class Af
    {
        /// <summary>Vacío (sin fecha) o una fecha AAAA-MM-DD.</summary>
        public static bool ZonaOk(string z) =>
            z.Length == 0 || DateTime.TryParseExact(z, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, out _);
    }
}
