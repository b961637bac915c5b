/*
 * Runs face-photo enrollment in two phases that share a request row and a photo folder under the
 * root. EnviarAsync checks that the feature is available and passes both photos to RecibirAsync.
 * RecibirAsync checks the front photo's quality and the head turn, then writes the front photo to
 * disk. It stores a change request holding the file path and a JSON summary of consent and
 * similarity. Later, AprobarAsync reads that path back, but only from inside the same folder. It
 * analyzes the photo again, demands the confirmation text when the summary flags the face as
 * different, claims the request, saves the face and marks the request approved, releasing it if
 * saving fails.
 */
using System.Globalization;
using System.Text.Json;
using System.Text.Json.Nodes;
using EnlaceComercialPro.Modulos.Personal.Modelos;
using EnlaceComercialPro.Modulos.Personal.Servicios;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

// Orquesta el alta del reconocimiento facial por enlace:
//   1) el empleado entra a un link y manda su foto de frente y su foto de giro (EnviarAsync /
//      RecibirAsync): se analizan, la de frente se guarda en disco y queda una solicitud de cambio;
//   2) RH aprueba (AprobarAsync): se vuelve a analizar la foto guardada y se registra el rostro.
// Nada se registra hasta que RH aprueba.
public static partial class RostroSolicitud
{
    /// <summary>Minutos que dura el enlace.</summary>
    public const int MinutosEnlace = 10;

    public const string AvisoPrivacidad =
        "Tu foto de frente es un dato biométrico (sensible). La empresa la usa solo para "
        + "comprobar que eres tú cuando registras tu asistencia. Recursos Humanos la revisa antes "
        + "de usarla, no se comparte con nadie más y puedes pedir a RH que la borre cuando quieras "
        + "(entonces tus checadas se revisarán sin reconocimiento facial).";

    /// <summary>
    /// AprobarAsync compares this after trimming and ignoring case, so " confirmo " is accepted.
    /// </summary>
    public const string ConfirmacionDistinta = "CONFIRMO";

    /// <summary>Carpeta (ruta completa) de las fotos de rostro propuestas.</summary>
    public static string Carpeta(string raiz) => Path.GetFullPath(Path.Combine(raiz, "Fotos", FotoFacial.Carpeta));

    /// <summary>Para la página del enlace: disponibilidad, si ya hay rostro registrado, si hay
    /// solicitud pendiente y el giro mínimo que se pide.</summary>
    public static async Task<(bool disponible, bool registrado, bool pendiente, double giroMinimo)> InfoEnlaceAsync(
        string conn, int expedienteId)
    {
        using var db = new SqlConnection(conn);
        await db.OpenAsync();
        Estado estado = await EstadoAsync(db, expedienteId);
        bool disponible = estado.Disponible;
        bool registrado = estado.Registrado;
        // Only "Pendiente" counts here; a "Fallida" state from EstadoAsync reports false.
        bool pendiente = estado.Solicitud == "Pendiente";
        // When the feature is unavailable the database is not queried and the service's default
        // minimum turn is reported.
        double giroMinimo = estado.Disponible
            ? await AsistenciaAdm.RostroGiroMinimoAsync(db)
            : RostroServicio.GiroMinimoPorDefecto;
        return (disponible, registrado, pendiente, giroMinimo);
    }

    /// <summary>Lo que manda el celular desde el enlace: recibe las fotos y, si se aceptan,
    /// cierra el enlace.</summary>
    public static async Task<(bool ok, string mensaje)> EnviarAsync(
        string conn, RostroServicio rostro, string raiz, int enlaceId, int expedienteId,
        byte[] fotoFrente, byte[] fotoGiro)
    {
        using var db = new SqlConnection(conn);
        await db.OpenAsync();
        // When the feature is unavailable nothing is analyzed and the link stays unused.
        if (!await DisponibleAsync(db))
            return (false, "El reconocimiento facial no está disponible en este momento.");
        (bool ok, string mensaje) resultado = await RecibirAsync(db, rostro, raiz, expedienteId,
            fotoFrente, fotoGiro, DateTime.Now, "enlace");
        // The link is closed only when the photos are accepted, so a rejected photo or an already
        // pending request leaves it open for another try. The consent time passed above is the
        // moment of sending.
        if (resultado.ok)
            await RostroEnlaces.MarcarUsadoAsync(db, enlaceId);
        return resultado;
    }

    /// <summary>Para la card del perfil: si hay solicitud pendiente, su estado y su fecha.</summary>
    public sealed record Estado(
        bool Disponible, bool Registrado, string? Solicitud, string? Nota, DateTime? Fecha);

    public static async Task<Estado> EstadoAsync(SqlConnection db, int expedienteId)
    {
        // When the feature is unavailable, every field is false or null, whatever is stored.
        if (!await DisponibleAsync(db))
            return new Estado(false, false, null, null, null);
        bool registrado = await RhRostroFotos.ExisteAsync(db, expedienteId) != null;
        SolicitudCambioFila? sol = await SolicitudesCambioService
            .UltimaRostroAsync(db, expedienteId);
        // Only the "Pendiente" and "Fallida" states are shown; any other state of the latest
        // request becomes null, so the card shows no request.
        string? estado = sol?.Estado is "Pendiente" or "Fallida" ? sol.Estado : null;
        // A non-null estado implies sol is not null. Nota is filled only for "Fallida", and Fecha
        // only when a state is shown.
        return new Estado(true, registrado, estado, estado == "Fallida" ? sol!.Nota : null,
            estado is null ? null : sol!.FechaAlta);
    }

    /// <summary>Recepcion del enlace: analiza las dos fotos, guarda la de frente en disco y
    /// crea la solicitud para que RH la revise.</summary>
    public static async Task<(bool ok, string mensaje)> RecibirAsync(
        SqlConnection db, RostroServicio rostro, string raiz, int expedienteId,
        byte[] fotoFrente, byte[] fotoGiro, DateTime consentimiento, string origen)
    {
        // The front photo is checked first; if it fails, the head-turn photo is never analyzed.
        RostroServicio.Analisis afrente = await rostro.AnalizarAsync(fotoFrente);
        string? falla = RostroServicio.FallaCalidad(afrente);
        if (falla is not null) return (false, falla.Replace(" al frente", " de frente"));

        RostroServicio.Analisis agiro = await rostro.AnalizarAsync(fotoGiro);
        // This same threshold is used for the head-turn check and for the comparison with the
        // registered face below.
        double umbral = RostroServicio.LeerUmbral(
            await ParametrosService.ObtenerAsync(db, "rhRostroUmbral"));
        falla = RostroServicio.FallaFaltaGiro(afrente, agiro, umbral,
            await AsistenciaAdm.RostroGiroMinimoAsync(db));
        if (falla is not null) return (false, falla);

        // Checked before writing, because it decides between replacement and first enrollment and
        // whether features are read back.
        bool haPrevia = await RhRostroFotos.ExisteAsync(db, expedienteId) != null;

        string carpeta = Carpeta(raiz);
        Directory.CreateDirectory(carpeta);
        // The GUID makes each file name unique, so repeated submissions for one employee never
        // overwrite each other.
        string rutaFoto = Path.Combine(carpeta,
            "rostro_" + expedienteId + "_" + Guid.NewGuid().ToString("N") + ".jpg");
        // The file is written before the request exists because the request stores its path; every
        // failure after this point deletes it.
        await File.WriteAllBytesAsync(rutaFoto, fotoFrente);
        try
        {
            // Front-to-turn similarity, kept only as information for HR in the JSON.
            double parecido = RostroServicio.Similitud(afrente.Rasgos, agiro.Rasgos);
            byte[]? previa = haPrevia ? await RhRostroFotos.RasgosAsync(db, expedienteId) : null;
            // Stays null when there is no earlier face or its stored features are empty.
            double? parecidoRef = previa is null || previa.Length <= 0
                ? null
                : RostroServicio.Similitud(afrente.Rasgos, RostroServicio.DecodificarRasgos(previa));
            // A lifted comparison: a null parecidoRef gives false, so a first photo is never
            // flagged. With umbral 0.6 and parecidoRef 0.45, distinta is true, "si" is stored, and
            // approval will require the confirmation text.
            bool distinta = parecidoRef < umbral;
            string comparacion = !parecidoRef.HasValue
                ? "Primera foto registrada."
                : distinta
                    ? "No se parece a la foto registrada."
                    : "Se parece a la foto registrada.";
            string texto = "Consentimiento aceptado el "
                + consentimiento.ToString("dd/MM/yyyy HH:mm", CultureInfo.InvariantCulture)
                + ". " + comparacion;
            // All values are strings. AprobarAsync reads back "distinta" and "consentimiento", the
            // latter in round-trip "o" format so that it parses with the invariant culture.
            string valor = JsonSerializer.Serialize(new
            {
                texto,
                consentimiento = consentimiento.ToString("o", CultureInfo.InvariantCulture),
                parecido = parecido.ToString("0.000", CultureInfo.InvariantCulture),
                parecidoRef = parecidoRef?.ToString("0.000", CultureInfo.InvariantCulture) ?? "",
                distinta = distinta ? "si" : "no",
            });
            int creada = await SolicitudesCambioService.NuevaRostroAsync(db, expedienteId, rutaFoto,
                haPrevia ? "Sustitución de foto" : "Alta de foto", valor, origen);
            // Zero means no request was created; the message reports an existing pending request,
            // and the orphan file is removed.
            if (creada == 0)
            {
                File.Delete(rutaFoto);
                return (false, "Ya hay una foto pendiente de revisión.");
            }
            return (true, "Foto recibida. Recursos Humanos la revisa y registra.");
        }
        catch
        {
            // Deleting is best effort; its own failure is swallowed so the original exception is
            // the one rethrown.
            try { File.Delete(rutaFoto); } catch {}
            throw;
        }
    }

    // --- Aprobar: volver a analizar la foto guardada y registrar el rostro ---------------------

    /// <summary>
    /// Aprueba la solicitud de rostro: vuelve a analizar la foto propuesta y la registra.
    /// <paramref name="confirmacion"/>: texto <see cref="ConfirmacionDistinta"/>, obligatorio
    /// cuando la foto nueva no se parece a la ya registrada. Si el registro falla, la solicitud
    /// se libera.
    /// </summary>
    public static async Task<SolicitudesCambioService.Resultado> AprobarAsync(
        string conn, RostroServicio rostro, string raiz, int expedienteId,
        int id, string usuario, string? confirmacion = null)
    {
        // Opens a connection owned by this call and disposed when it returns; the real work is in
        // the overload below.
        using var db = new SqlConnection(conn);
        await db.OpenAsync();
        return await AprobarAsync(db, rostro, raiz, expedienteId, id, usuario, confirmacion);
    }

    /// <inheritdoc cref="AprobarAsync(string, RostroServicio, string, int, int, string, string?)"/>
    public static async Task<SolicitudesCambioService.Resultado> AprobarAsync(
        SqlConnection db, RostroServicio rostro, string raiz, int expedienteId,
        int id, string usuario, string? confirmacion = null)
    {
        // Results carry HTTP-style codes: 422 when unavailable, 404 when missing or of another
        // type, 400 for a bad path, 409 for a failed check.
        if (!await DisponibleAsync(db))
            return new(422, "No está configurado el reconocimiento facial en este despliegue.");
        SolicitudCambioFila? sol = await SolicitudesCambioService.RostroPendienteAsync(db, expedienteId, id);
        if (sol is null)
            return new(404, "La solicitud ya ha sido procesada.");
        // The type is the request's own field; anything other than the face-photo field,
        // compared ignoring case, is rejected.
        string tipo = sol.Campo;
        if (!string.Equals(tipo, SolicitudCambioReglas.CapFotoRostro, StringComparison.OrdinalIgnoreCase))
            return new(404, "Esta solicitud es de otra cosa (no es de rostro).");

        // GetFullPath resolves ".." before the prefix test. The trailing separator stops a sibling
        // folder such as "Fotos\X2\a.jpg" from matching the folder "Fotos\X".
        string permitido = Carpeta(raiz) + Path.DirectorySeparatorChar;
        string fotoPath = string.IsNullOrEmpty(sol.ComprobanteRuta) ? ""
            : Path.GetFullPath(sol.ComprobanteRuta);
        if (fotoPath.Length == 0 || !fotoPath.StartsWith(permitido, StringComparison.OrdinalIgnoreCase)
            || !File.Exists(fotoPath))
            return new(400, "La foto propuesta no está donde debe (almacén de fotos de rostro).");
        byte[] fotoPropuesta = await File.ReadAllBytesAsync(fotoPath);

        // The registered features come from this fresh analysis, not from the submission; a photo
        // that now fails the quality check is refused with 409.
        RostroServicio.Analisis analisis = await rostro.AnalizarAsync(fotoPropuesta);
        string? nota = RostroServicio.FallaCalidad(analisis);
        if (nota is not null)
            return new(409, "La foto propuesta ya no pasa la revisión: " + nota + ". Pide una foto nueva.");

        Dictionary<string, string> valores = SolicitudesCambioService.Leer(sol.ValorNuevo);
        // The confirmation is demanded only when the key is "si"; a missing key is treated as not
        // different.
        if (valores.TryGetValue("distinta", out string? distinta) && distinta == "si")
        {
            if (!string.Equals((confirmacion ?? "").Trim(), ConfirmacionDistinta, StringComparison.OrdinalIgnoreCase))
                return new(409, "La foto nueva no se parece a la registrada. Para sustituirla escribe CONFIRMO.");
        }
        // Falls back to the request's creation date when the consent value is missing or does not
        // parse.
        DateTime consentimiento = valores.TryGetValue("consentimiento", out string? fecha)
            && DateTime.TryParse(fecha, CultureInfo.InvariantCulture, DateTimeStyles.None, out DateTime c)
            ? c : sol.FechaAlta;

        // Every check above leaves the request untouched. Claiming it here returns false when
        // another approver got there first, which gives the same 404 as a missing request.
        if (!await SolicitudesCambioService.ReclamarRostroAsync(db, sol, usuario))
            return new(404, "La solicitud ya ha sido procesada.");
        try
        {
            await RhRostroFotos.GuardarAsync(db, raiz, expedienteId, fotoPropuesta, false,
                analisis.Rasgos, "Solicitud " + id, consentimiento, usuario);
        }
        catch
        {
            // If saving the face fails, the request is released so it can be approved again, and
            // the exception is rethrown.
            await SolicitudesCambioService.ReabrirRostroAsync(db, sol);
            throw;
        }
        // The request is marked approved only after the face has been saved.
        return await SolicitudesCambioService.RostroAprobadaAsync(db, sol, usuario);
    }
}
