using System.Data;
using Dapper;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

/// <summary>
/// Verificación facial del checado en el quiosco. La foto viva se compara contra el
/// embedding guardado del trabajador. Con una segunda foto, el giro de cabeza entre
/// ambas sirve como prueba de vida. Si la verificación no aplica, si no hay embedding
/// o si ocurre una falla, <c>VerificarAsync</c> devuelve null y el checado sigue su
/// curso normal.
/// </summary>
public static class RostroVerificacion
{
    /// <summary>
    /// Veredicto de la verificación. <c>Resultado</c>: coincide/rechaza/sin_rostro/error.
    /// </summary>
    public sealed record Veredicto(string Resultado, decimal? Score, string? Motivo);

    /// <summary>Indica si la verificación facial aplica al expediente.</summary>
    public static async Task<bool> AplicaAsync(IDbConnection db, int expedienteId)
    {
        try
        {
            if (!Licencia.ModuloRostroActivo()) return false;
            var ok = await db.ExecuteScalarAsync<int?>("""
                select case when exists(select 1 from dbo.MantEquipoBiometrico where EquipoActivo=1)
                            or exists(select 1 from dbo.MantPuntoChecado    where PuntoActivo=1)
                            or exists(select 1 from dbo.MantEntidadBiometrico where EntidadActivo=1)
                       then 1 else 0 end;
                """);
            if (ok != 1) return false;
            var tipo = await ConfigSistema.ValorAsync(db, "BIO_ROSTRO_MODO");
            if (string.Equals(tipo, "off", StringComparison.Ordinal)) return false;
            return await db.ExecuteScalarAsync<int>("select count(*) from dbo.CatExpedienteSegundaBio where ExpedienteId=@expedienteId and Activo=1", new { expedienteId }) > 0;
        }
        catch { return false; }
    }

    public static Task GuardarAsync(IDbConnection db, long checadaId, string? resultado, decimal? score) =>
        Datos.ChecadasDatos.PonerRostroAsync(db, checadaId, resultado, score);

    /// <summary>Giro mínimo de cabeza entre las dos fotos, configurable y acotado.</summary>
    public static async Task<double> GiroMinAsync(IDbConnection db)
    {
        string? v = await ConfigSistema.ValorAsync(db, "BIO_UMBRAL_GIRO_MIN");
        return Math.Clamp(double.TryParse(v, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out double d) ? d : 20.0, 0.0, 90.0);
    }

    /// <summary>Decodifica una foto en data URL JPEG; null si no es válida.</summary>
    public static byte[]? Jpeg(string? dataUrl)
    {
        string s = dataUrl ?? "";
        int i = s.IndexOf(',');
        if (!s.StartsWith("data:image/jpeg", StringComparison.OrdinalIgnoreCase) || i <= 0) return null;
        try { var b = Convert.FromBase64String(s[(i + 1)..]); return b.Length is > 0 and < 2 * 1024 * 1024 && b[0] == 0xFF && b[1] == 0xD8 && b[2] == 0xFF ? b : null; } catch { return null; }
    }

    /// <summary>
    /// Devuelve el veredicto del quiosco (<c>Veredicto(Resultado, Score, Motivo)</c>):
    /// un no-op devuelve null y el checado procede normal.
    /// </summary>
    public static async Task<Veredicto?> VerificarAsync(IDbConnection db, RostroServicio? rostro, int expedienteId, byte[] foto, byte[]? foto2, ILogger? log)
    {
        try
        {
            if (rostro is null || !await AplicaAsync(db, expedienteId)) return null;
            byte[]? emb = await db.ExecuteScalarAsync<byte[]?>("select RostroEmbedding from dbo.MantExpediente where ExpedienteId=@expedienteId", new { expedienteId });
            if (emb is null) return null;
            float[] f = RostroServicio.DesdeBytes(emb);
            string thr = await ConfigSistema.ValorAsync(db, "BIO_UMBRAL_COINCIDENCIA") ?? "";
            double umbral = double.TryParse(thr, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out var v1) ? v1 : 40;
            double giroMin = await GiroMinAsync(db);
            var viva = await rostro.AnalizarAsync(foto);
            if (viva.Error is not null) return new Veredicto("error", null, null);
            if (viva.Rasgos is null) return new Veredicto("sin_rostro", null, "no se detectó rostro");
            decimal scoreVivo = Math.Round(Convert.ToDecimal(RostroServicio.Distancia(viva.Rasgos, f)), 3);
            if ((double)scoreVivo < umbral) return new Veredicto("rechaza", scoreVivo, $"score {scoreVivo:0.000} < umbral");
            if (foto2 is null) return new Veredicto("coincide", scoreVivo, "sin segunda foto");
            var frontal = await rostro.AnalizarAsync(foto2);
            bool matches = frontal.Rasgos is not null && RostroServicio.Distancia(frontal.Rasgos, f) >= umbral;
            bool turnoOk = viva.Giro.HasValue && frontal.Giro.HasValue && Math.Abs(viva.Giro.Value - frontal.Giro.Value) >= giroMin;
            if (!matches || !turnoOk) return new Veredicto("rechaza", scoreVivo, "prueba de vida no superada");
            return new Veredicto("coincide", scoreVivo, null);
        }
        catch (Exception ex) {
            if (log != null)
                log.LogWarning(ex, "Verificación de rostro falló para el expediente {ExpedienteId}", expedienteId);
            return null;
        }
    }
}
