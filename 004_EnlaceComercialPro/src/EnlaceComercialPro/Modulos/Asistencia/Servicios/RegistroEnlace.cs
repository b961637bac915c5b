/*
 * The punch steps of the registration by link (AsistenciaRegistroController), written from its calls
 * and joined to the module's own code: the link (AsistenciaEnlace, EnlacesDatos), the server clock
 * and shift (RelojAsistencia, TurnosDatos, AsistenciaDescanso), the next event (TipoAutomatico), the
 * punch row (ChecadasDatos, dbo.MaestroAsistenciaChecadas), its photo and face result, and the
 * phone mask. New SQL is parameterised over the tables the module's own SQL already uses.
 */
using System.Data;
using System.Security.Cryptography;
using System.Text;
using Dapper;
using EnlaceComercialPro.Modulos.Asistencia.Datos;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;
using SynoBex.Modulos.Asistencia.Datos;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

public static class EnlaceChecadaServicio
{
    public static Task<(string, string, EnlaceChecada)?> ValidarAsync(IServiceProvider sp, string? token) =>
        AsistenciaEnlace.ValidarAsync(sp, token ?? "");

    /// <summary>Cierra el enlace y lo liga al registro que produjo.</summary>
    public static async Task MarcarUsadoAsync(IDbConnection db, int enlaceId, long checadaId)
    {
        await EnlacesDatos.MarcarUsadoAsync(db, enlaceId);
        await EnlacesDatos.LigarChecadaAsync(db, enlaceId, checadaId);
    }
}

/// <summary>Reclamo atómico del enlace: solo una petición lo toma.</summary>
public static class ToqueDia
{
    public static Task<int> TocarAsync(IDbConnection db, int enlaceId) =>
        db.ExecuteAsync("UPDATE dbo.EnlacePresupuestado SET Estado = 'USADO' WHERE Id = @id AND Estado NOT IN ('USADO', 'CANCELADO');",
            new { id = enlaceId });
}

public static class Beneficios
{
    public static class Datos
    {
        /// <summary>Hora del servidor en la zona del centro de trabajo.</summary>
        public static Task<DateTime> AhoraServidorAsync(IDbConnection db, int? centroId) => RelojAsistencia.AhoraAsync(db, centroId);

        /// <summary>Turno del trabajador (el suyo o el primero de su centro) con su rol de descanso del día.</summary>
        public static async Task<AsistenciaCalculo.Turno?> CalendarioTurnoAsync(IDbConnection db, int? turnoId, int? centroId,
            DateTime ahora, int expedienteId)
        {
            var t = turnoId is int id ? await TurnosDatos.ActivoPorIdAsync(db, id) : null;
            t ??= await TurnosDatos.PrimeroDelCentroOSinCentroAsync(db, centroId);
            return t is null ? null : await AsistenciaDescanso.AplicarAsync(db, t, expedienteId, ahora.Date, ahora.Date);
        }
    }
}

public static class Cajeros
{
    static readonly string[] Entradas = { "primera_caja", "entrada", "E" };

    /// <summary>Si el trabajador ya tiene algún registro hoy.</summary>
    public static async Task<bool> MovimientoHoyAsync(IDbConnection db, int expedienteId)
    {
        var hoy = (await RelojAsistencia.AhoraAsync(db)).Date;
        return (await ChecadasDatos.UltimasAsync(db, expedienteId, hoy, hoy)).Count > 0;
    }

    public static async Task<AsistenciaCalculo.Turno?> JornadaConCalendarioAsync(IDbConnection db, AsistenciaCalculo.Turno? turno,
        int expedienteId, DateTime desde, DateTime hasta) =>
        turno is null ? null : await AsistenciaDescanso.AplicarAsync(db, turno, expedienteId, desde, hasta);

    public static string SiguienteAutomatico(string? ultimo, DateTime? ultimaHora, DateTime ahora, AsistenciaCalculo.Turno? turno) =>
        TipoAutomatico.Siguiente(ultimo, ultimaHora, ahora, turno);

    public static Task<long> InsertarAsync(IDbConnection db, int expedienteId, DateTime ahora, string tipo, string origen,
        int? centroId, string estatus, string? motivo, string fuente, decimal? lat, decimal? lng, int? precision, int? distancia) =>
        ChecadasDatos.InsertarCelularAsync(db, expedienteId, ahora, tipo, origen, centroId, estatus, motivo, fuente, lat, lng, precision, distancia);

    /// <summary>Primera entrada del trabajador en el día de <paramref name="ahora"/>, antes de esa hora.</summary>
    public static Task<DateTime?> EntradaDelDiaAsync(IDbConnection db, int expedienteId, DateTime ahora) =>
        db.ExecuteScalarAsync<DateTime?>(
            "SELECT MIN(Checada) FROM dbo.MaestroAsistenciaChecadas WHERE ExpedienteId = @exp AND Checada >= @dia AND Checada < @ahora AND Estado IN @entradas",
            new { exp = expedienteId, dia = ahora.Date, ahora, entradas = Entradas });

    /// <summary>Texto del registro: retardo contra la entrada del turno, o la jornada trabajada en una salida.</summary>
    public static string DetalleTexto(string tipo, DateTime ahora, AsistenciaCalculo.Turno? turno, DateTime? entrada)
    {
        if (tipo == "salida" && entrada is DateTime e && ahora > e)
        {
            var j = ahora - e;
            return $"Jornada de {(int)j.TotalHours} h {j.Minutes:00} min.";
        }
        if (tipo == "primera_caja" && turno is not null)
        {
            var tarde = (int)(ahora.TimeOfDay - turno.HoraEntrada).TotalMinutes;
            return tarde > 0
                ? $"Turno {turno.Nombre}: entrada {turno.HoraEntrada:hh\\:mm}, {tarde} min tarde."
                : $"Turno {turno.Nombre}: entrada {turno.HoraEntrada:hh\\:mm}, a tiempo.";
        }
        return "";
    }
}

public static class Fotos
{
    /// <summary>Bytes de una foto en base64 o data URL de hasta 1 MB; null si no sirve.</summary>
    public static byte[]? Decodificar(string? foto) => AsistenciaSeguridad.LeerBase64(foto, 1);

    public static Task GuardarRutaAsync(IDbConnection db, long checadaId, string rel) => ChecadasDatos.PonerFotoAsync(db, checadaId, rel);
}

public static class RostroConfig
{
    /// <summary>Huella (SHA-256 hex) del token: la caché no guarda el token.</summary>
    public static string Huella(string token) => Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(token ?? "")));

    public static bool Activo => RostroServicio.Configurado;

    /// <summary>
    /// Guía de captura: en la guía en vivo el cuarto valor del análisis es la confianza del
    /// detector; bajo <paramref name="confianza"/> la cara no se distingue.
    /// </summary>
    public static object Aplicar(RostroServicio.Analisis a, double confianza)
    {
        var p = a.Caras > 0 && a.Giro is double s && s < confianza
            ? new RostroServicio.Pista("SIN_ROSTRO", "No se distingue bien el rostro: busque más luz de frente.")
            : RostroServicio.PistaDe(a with { Giro = null });
        return new { ok = true, listo = p.Codigo == "OK", codigo = p.Codigo, mensaje = p.Texto };
    }
}
