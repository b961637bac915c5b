/*
 * Defines the data shapes passed between the login flow, engine parameter storage, document
 * templates and print sessions. Login works from a UsuarioLogin row and its BanderasLogin flags,
 * and ends in a ResultadoLogin whose Paso tells the controller what to do next. Fallo and
 * FalloConTiempo build results that carry only a step and a message. Template rows and their save
 * body use the same defaults for type, mode and active state. A print session is opened with
 * SessionReq, a machine joins it through ConectarReq, and FinalizarReq closes it by session id.
 */
using System;
using System.Collections.Generic;
using System.Security.Claims;

namespace EnlaceComercialPro.Modulos.Plataforma.Modelos;

/// <summary>
/// <b>1 - Parámetro que envía o recibe el motor.</b>
/// </summary>
public sealed class ParametroEng
{
    /// <summary>
    /// The null-forgiving initializer keeps the compiler quiet, but the key stays null until a
    /// caller or deserializer sets it.
    /// </summary>
    public string ParameterKey { get; set; } = null!;
    public string? Value { get; set; }
    public bool? Hide { get; set; }
}

/// <summary>
/// <b>1 - Resultado de guardar un parámetro del motor.</b>
/// </summary>
public sealed record ResultadoParametroEng(bool Ok, string? Error = null);

/// <summary>
/// <b>1 - Fila del login.</b>
/// </summary>
public sealed class UsuarioLogin
{
    public int IdUsuario { get; set; }
    public string Usuario { get; set; } = "";
    public string Password { get; set; } = null!;
    public string NombreCompleto { get; set; } = null!;
    public string Rol { get; set; } = null!;
    /// <summary>
    /// These three columns can be null, and code reading them has to treat null apart from false,
    /// zero or no lock time.
    /// </summary>
    public bool? Activo { get; set; }
    public int? IntentosFallidos { get; set; }
    public DateTime? BloqueadoHasta { get; set; }
    public string? Permisos { get; set; }
    public int? BusinessEntityID { get; set; }
    public string? EmpresaDefault { get; set; }
    public string? EmpresaNombre { get; set; }
}

/// <summary>
/// <b>1 - Banderas de la fila del login.</b>
/// </summary>
public sealed class BanderasLogin
{
    public bool MustChange { get; set; }
    public string? Stamp { get; set; }
    public bool Totp { get; set; }
}

/// <summary>
/// <b>1 - Destino de correo</b> de un usuario.
/// </summary>
public sealed class UsuarioCorreo
{
    public int IdUsuario { get; set; }
    public string Usuario { get; set; } = "";
    public string? NombreCompleto { get; set; }
}

/// <summary>
/// <b>1 - Ventana del token de setup</b>.
/// </summary>
public sealed class TokenReset
{
    public int IdUsuario { get; set; }
    /// <summary>
    /// The expiry can be null, so a check on the window has to handle a missing value as well as a
    /// past one.
    /// </summary>
    public DateTime? ResetTokenExpiry { get; set; }
}

/// <summary>
/// <b>2 - Resultado del flujo de login.</b>
/// </summary>
public sealed class ResultadoLogin
{
    /// <summary>Paso que debe correr el controlador tras devolver este resultado.</summary>
    public PasoLogin Paso { get; init; }

    public string Mensaje { get; init; } = "";

    public int IdUsuario { get; init; }
    public string Usuario { get; init; } = "";
    public string Nombre { get; init; } = "";
    public string Rol { get; init; } = "";
    public string SessionToken { get; init; } = "";

    /// <summary>
    /// Starts as an empty list, so failure results still have a non-null claims collection.
    /// </summary>
    public List<Claim> Claims { get; init; } = [];

    /// <summary>
    /// Results built by Fallo or FalloConTiempo leave this null despite the non-nullable type.
    /// </summary>
    public string EmpresaDestino { get; init; } = null!;

    public bool SinComercial { get; init; }

    public string Destino { get; init; } = "";

    /// <summary>
    /// Sets only Paso and Mensaje; IdUsuario stays 0, the other strings stay empty and Claims stays
    /// empty.
    /// </summary>
    public static ResultadoLogin Fallo(string mensaje) =>
        new() { Paso = PasoLogin.Error, Mensaje = mensaje };

    /// <summary>
    /// Matches Fallo except that the step is ErrorConTiempo.
    /// </summary>
    public static ResultadoLogin FalloConTiempo(string mensaje) =>
        new() { Paso = PasoLogin.ErrorConTiempo, Mensaje = mensaje };
}

/// <summary>
/// <b>2 - Plantilla de documento</b> en <c>dbo.DocPlantilla</c>.
/// </summary>
public class DocPlantilla
{
    public int IdPlantilla { get; set; }
    /// <summary>
    /// The type defaults to PLATILLO and the mode to ASISTIDO, the same defaults as
    /// DocPlantillaReq.
    /// </summary>
    public string TipoDocumento { get; set; } = "PLATILLO";
    public string? EmpresaOrigen { get; set; }
    public string Nombre { get; set; } = "";
    public string Modo { get; set; } = "ASISTIDO";
    /// <summary>
    /// Non-nullable here but nullable in DocPlantillaReq, so a saved body may carry no config that
    /// this row can hold.
    /// </summary>
    public string ConfigJSON { get; set; } = null!;
    public string? HtmlScriban { get; set; }
    public bool EsPredeterminada { get; set; }
    public bool Activa { get; set; } = true;
    public string? CreadoPor { get; set; }
    public DateTime FechaCreacion { get; set; }
    public string? ActualizadoPor { get; set; }
    public DateTime? FechaActualizacion { get; set; }
}

/// <summary>
/// <b>2 - Body para guardar una plantilla.</b>
/// </summary>
public class DocPlantillaReq
{
    /// <summary>
    /// Nullable, so the body can leave out the template id.
    /// </summary>
    public int? IdPlantilla { get; set; }
    public string TipoDocumento { get; set; } = "PLATILLO";
    public string Nombre { get; set; } = "";
    public string Modo { get; set; } = "ASISTIDO";
    public string? ConfigJSON { get; set; }
    public string? HtmlScriban { get; set; }
    public bool EsPredeterminada { get; set; }
    public bool Activa { get; set; } = true;
}

/// <summary>
/// <b>3 - Body de la sesión de impresión.</b>
/// </summary>
public sealed class SessionReq
{
    /// <summary>
    /// Defaults to false when the body leaves out consent.
    /// </summary>
    public bool Consentimiento { get; set; }

    public string? ConsentimientoNota { get; set; }

    /// <summary>Identificador de la máquina local.</summary>
    public string? Maquina { get; set; }
}

/// <summary>
/// <b>3 - Body para conectar una máquina a la sesión de impresión.</b>
/// </summary>
public sealed class ConectarReq
{
    /// <summary>Id estable de la máquina.</summary>
    public string? MachineId { get; set; }

    public bool Consentimiento { get; set; }

    public string? ConsentimientoNota { get; set; }
}

/// <summary>
/// <b>3 - Body para cerrar una sesión de impresión.</b>
/// </summary>
public sealed class FinalizarReq
{
    /// <summary>
    /// Stays null if the body has no SessionId, even though the type is non-nullable.
    /// </summary>
    public string SessionId { get; set; } = null!;
}
