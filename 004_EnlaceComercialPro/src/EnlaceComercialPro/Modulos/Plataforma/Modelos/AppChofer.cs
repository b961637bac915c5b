/*
 * Shapes for driver-app user rows and access status, plus a result carrying success, phone, PIN,
 * message and a conflict flag that defaults to false.
 */
using System;

namespace EnlaceComercialPro.Modulos.Plataforma.Modelos;

public sealed class AppChoferUsuarioRow
{
    public int IdUsuario { get; set; }
    public string? Rol { get; set; }
    public int Activo { get; set; }
}

public sealed class AppChoferEstadoFila
{
    public int OperadorId { get; set; }
    public int IdUsuario { get; set; }
    public bool Activo { get; set; }
    public bool Habilitado { get; set; }
    public int Dispositivos { get; set; }
    public DateTime? UltimoUso { get; set; }
}

public sealed record AppChoferResultado(bool Ok, string? Telefono, string? Pin, string? Mensaje, bool Conflicto = false);
