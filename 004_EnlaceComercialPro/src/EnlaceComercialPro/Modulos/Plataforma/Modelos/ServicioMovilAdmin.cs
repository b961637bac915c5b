/*
 * Carries the shapes that mobile-app administration code passes around: a generic status-plus-body
 * result, the caller's context, agents with client counts, an outcome record with fixed HTTP
 * codes, and mutable rows for app users and their devices.
 */
using Microsoft.AspNetCore.Http;

namespace EnlaceComercialPro.Modulos.Plataforma.Modelos;

public sealed record ResultadoEstudio(int Estado, object? Cuerpo);

public sealed record ContextoMovilAdmin(string Yo, string Ip, string Empresa);

public sealed record AgenteCartera(long Id, string Nombre, int Clientes);

public sealed record ResultadoMovilAdmin(
    int Estado, bool Ok, string Mensaje)
{
    public static ResultadoMovilAdmin Listo(string mensaje)
        => new(StatusCodes.Status200OK, true, mensaje);

    /// <summary>
    /// A refusal still reports 200 OK, so callers must read Ok rather than Estado to tell it from
    /// Listo; only NoExiste changes the status code.
    /// </summary>
    public static ResultadoMovilAdmin Rechazo(string mensaje)
        => new(StatusCodes.Status200OK, false, mensaje);

    public static ResultadoMovilAdmin NoExiste(string mensaje)
        => new(StatusCodes.Status404NotFound, false, mensaje);

    public static ResultadoMovilAdmin Exito(string mensaje) => Listo(mensaje);

    public static ResultadoMovilAdmin Falla(string mensaje, int estado = StatusCodes.Status200OK) => new(estado, false, mensaje);
}

/// <summary>
/// String fields default to empty so text never starts as null, while the agent fields stay
/// nullable.
/// </summary>
public sealed class UsuarioAppFila
{
    public int IdUsuario { get; set; }

    public string Usuario { get; set; } = "";

    public string Nombre { get; set; } = "";

    public string Rol { get; set; } = "";

    public bool Activo { get; set; }

    public bool Habilitado { get; set; }

    public bool? EsInterno { get; set; }

    public int Dispositivos { get; set; }

    public DateTime? UltimoUso { get; set; }

    public long? SalesRepContactID { get; set; }

    public string? AgenteNombre { get; set; }
}

public sealed class DispositivoAppFila
{
    public int Id { get; set; }

    public string Modelo { get; set; } = "";

    public string AppVersion { get; set; } = "";

    public DateTime CreadoEn { get; set; }

    public DateTime? UltimoUso { get; set; }

    public string UltimaIp { get; set; } = "";

    public DateTime? RevocadoEn { get; set; }

    public string RevocadoMotivo { get; set; } = "";

    public bool Push { get; set; }
}
