/*
 * The photo reader and the reference-face steps of the face registration by link
 * (AsistenciaRostroRegistroController), written from its calls and joined to the module's own code:
 * the file through Expedientes, the face record through RostrosDatos/Rostros and the link through
 * EnlacesDatos.
 */
using EnlaceComercialPro.Modulos.Asistencia.Datos;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

public static class AsistenciaSeguridad
{
    /// <summary>Bytes de una foto en base64 (con o sin prefijo data URL) de hasta <paramref name="maxMb"/> MB; null si no sirve.</summary>
    public static byte[]? LeerBase64(string? texto, int maxMb)
    {
        var s = (texto ?? "").Trim();
        var coma = s.IndexOf(',');
        if (s.StartsWith("data:", StringComparison.OrdinalIgnoreCase))
        {
            if (coma <= 0) return null;
            s = s[(coma + 1)..];
        }
        if (s.Length == 0 || s.Length > maxMb * 1024L * 1024L * 4 / 3 + 4) return null;
        try
        {
            var b = Convert.FromBase64String(s);
            return b.Length == 0 || b.Length > maxMb * 1024L * 1024L ? null : b;
        }
        catch (FormatException) { return null; }
    }

    /// <summary>
    /// Si el expediente existe, si ya tiene rostro registrado, si su foto de referencia espera
    /// análisis (foto guardada sin rasgos) y el ancho mínimo de la cara que pide el registro.
    /// </summary>
    public static async Task<(bool existe, bool registrado, bool pendiente, double tamanoPx)> EstadoRostroAsync(string conStr, int expedienteId)
    {
        using var db = new SqlConnection(conStr);
        await db.OpenAsync();
        if (!await Expedientes.ExisteAsync(db, expedienteId)) return (false, false, false, RostroReglas.AnchoMinPx);
        if (!await RostrosDatos.TablaAsync(db)) return (true, false, false, RostroReglas.AnchoMinPx);
        var rasgos = await RostrosDatos.RasgosAsync(db, expedienteId);
        var foto = rasgos is null ? await RostrosDatos.FotoRefAsync(db, expedienteId) : null;
        return (true, rasgos is not null, rasgos is null && !string.IsNullOrWhiteSpace(foto), RostroReglas.AnchoMinPx);
    }

    /// <summary>
    /// Verifica la cara (cámara delantera) contra la foto con la identificación (cámara trasera):
    /// la cara debe pasar la calidad del registro y parecerse a la de la identificación. Si pasa,
    /// la registra como rostro de referencia del expediente y cierra el enlace.
    /// </summary>
    public static async Task<(bool ok, string mensaje)> VerificarFotoReferenciaAsync(string conStr, RostroServicio rostro,
        string raiz, int enlaceId, int expedienteId, byte[] foto, byte[] fotoIdentificacion)
    {
        var cara = await rostro.AnalizarAsync(foto);
        var falla = RostroRegistro.ErrorCalidad(cara);
        if (falla is not null) return (false, falla);
        var ident = await rostro.AnalizarAsync(fotoIdentificacion);
        if (ident.Error is not null) return (false, ident.Error);
        if (ident.Rasgos is null) return (false, "No se ve tu cara en la foto con tu INE. Tómala otra vez con buena luz.");
        if (RostroMotor.Coseno(cara.Rasgos!, ident.Rasgos) < RostroMotor.UmbralCoseno)
            return (false, "Tu cara no coincide con la de tu INE. Tómalas otra vez.");

        using var db = new SqlConnection(conStr);
        await db.OpenAsync();
        bool png = foto.Length > 3 && foto[0] == 0x89 && foto[1] == 0x50 && foto[2] == 0x4E && foto[3] == 0x47;
        await Rostros.UpsertAsync(db, raiz, expedienteId, foto, png, cara.Rasgos, "Enlace " + enlaceId, DateTime.Now, "enlace");
        await EnlacesDatos.MarcarUsadoAsync(db, enlaceId);
        return (true, "Listo: tu foto quedó registrada.");
    }
}
