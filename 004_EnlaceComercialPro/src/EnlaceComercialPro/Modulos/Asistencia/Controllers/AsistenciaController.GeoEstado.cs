/*
 * Members of the attendance controller that its face-status and geolocation readers (the EstadoModulo piece,
 * GET geo) call and that stand in none of the parts, written from those callers: the settings read
 * from ECP_AsistConfig, the counts (face alerts and reminders of today, active employees without a
 * phone, centres without a location, active employees and registered faces), the relay's state and
 * the number parse of Intermediarios. EmpGuid is the code's hidden constant table (setting keys,
 * signs, defaults, texts): its contents are not in the source, so it only compiles, answering "" and 0.
 */
using System.Data;
using EnlaceComercialPro.Modulos.Asistencia.Datos;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using SynoBex.Modulos.Asistencia.Datos;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController
{
    private static class EmpGuid
    {
        public const string ParamRostroActivo = "", ParamRostroUmbral = "", SignoPositivo = "", SignoNegativo = "";
        public const string LogEstado = "", ErrNoInfo = "";
        public const string ParamGeoActivo = "", ParamGeoMinutos = "", ParamGeoRadio = "", ParamGeoPrecisionMax = "";
        public const string ParamGeoBloquear = "", ParamGpsObligatorio = "", ParamRecActivo = "", ParamRecMinutos = "";
        public const int GeoRadioDefecto = 0, GeoPrecisionMaxDefecto = 0, RecMinutosDefecto = 0;
    }

    private enum ConteoAsistencia { AlertasHoy, RecordatoriosHoy, SinTelefono, PlantasSinUbicacion }

    private static Task<int> ContarAsync(IDbConnection db, ConteoAsistencia conteo) => conteo switch
    {
        ConteoAsistencia.AlertasHoy => ChecadasDatos.AlertasRostroHoyAsync(db),
        ConteoAsistencia.RecordatoriosHoy => EnlacesDatos.RecordatoriosHoyAsync(db),
        ConteoAsistencia.SinTelefono => PersonalDatos.ActivosSinCelularAsync(db),
        _ => PersonalDatos.CentrosSinUbicacionAsync(db),
    };

    /// <summary>Empleados activos y rostros registrados (en el centro; 0 = todos).</summary>
    private static async Task<(int Activos, int Registrados)> ContarRostrosAsync(IDbConnection db, int centroId)
        => (await PersonalDatos.ActivosAsync(db), await RostrosDatos.RegistradosEnCentroAsync(db, centroId > 0 ? centroId : null));

    /// <summary>Valor guardado de la clave; "" si no hay.</summary>
    private static async Task<string> LeerParametroAsync(IDbConnection db, string clave)
        => await AsistConfigDatos.ValorAsync(db, clave) ?? "";

    /// <summary>Si el valor guardado es el signo o el número dados (sin valor: no).</summary>
    private static bool Esta(string? valor, string signo, int numero)
    {
        var v = (valor ?? "").Trim();
        return v.Length > 0 && (string.Equals(v, signo, StringComparison.OrdinalIgnoreCase) || v == numero.ToString());
    }

    private static double ADouble(object valor, int selector) => Intermediarios.ADouble(valor, selector);

    /// <summary>The only caller asks about the face module: installed when its models are present.</summary>
    private static bool ModuloInstalado(int modulo) => RostroServicio.ModelosPresentes;

    /// <summary>Estado del relay de WhatsApp; null si no hay relay registrado.</summary>
    private object? RelayInfo()
    {
        var relay = HttpContext.RequestServices.GetService<IWhatsAppRelay>();
        return relay == null ? null : new { enUso = relay.EnUso, numero = relay.Numero, estado = relay.Estado };
    }
}
