/*
 * Holds the data shapes that carry user administration data, with no behaviour of their own. The
 * positional records are immutable once built, while the classes have settable properties. In
 * those classes, non-nullable strings start as empty strings, so an unset value reads as empty
 * rather than null. The ids differ in type across shapes: int for users, long for clients and
 * branches, and string for companies.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Modelos;

/// <summary>
/// Respuesta del cambio de empresa: código de estado, cuerpo y JSON opcional.
/// </summary>
public sealed record RespuestaCambioEmpresa(
    int Estado,
    object? Cuerpo,
    string? Json = null);

/// <summary>Fila de la vista Usuarios (lista de cuentas).</summary>
public sealed class UsuarioFila
{
    public int IdUsuario { get; set; }
    public string Usuario { get; set; } = "";
    public string? NombreCompleto { get; set; }
    public string? Rol { get; set; }
    public bool Activo { get; set; }
    public DateTime FechaCreacion { get; set; }
    public string? Permisos { get; set; }
    public string? Telefono { get; set; }
    public string? Email { get; set; }
    public int? BusinessEntityID { get; set; }
    public string? EmpresaDefault { get; set; }
    public bool PermisosPersonalizados { get; set; }
    public string? TableroInicio { get; set; }
    /// <summary>
    /// Unlike Activo, this nullable flag has three states, so an unknown profile (null) is kept
    /// apart from an explicit false.
    /// </summary>
    public bool? PerfilEsInterno { get; set; }
    public bool TotpHabilitado { get; set; }
    public string? EmpresaNombre { get; set; }
    /// <summary>
    /// Defaults to "Interno", so a row whose source never sets Tipo counts as an internal account.
    /// </summary>
    public string Tipo { get; set; } = "Interno";
}

/// <summary>Datos previos del usuario a modificar (para el audit log).</summary>
public sealed class UsuarioObjetivo
{
    /// <summary>
    /// Both strings default to empty, so prior values written to the audit log are never null for
    /// username or role.
    /// </summary>
    public string Usuario { get; set; } = "";
    public string Rol { get; set; } = "";
    public bool Activo { get; set; }
    public bool Totp { get; set; }
}

/// <summary>Datos previos para registrar en audit log al crear o modificar un usuario.</summary>
public sealed class UsuarioPrevio
{
    public string Usuario { get; set; } = "";
    public string Rol { get; set; } = "";
    public string Permisos { get; set; } = "";
    public string EmpresaDefault { get; set; } = "";
    /// <summary>
    /// Empresas is the only nullable field in this shape, so a missing company list stays distinct
    /// from an empty one.
    /// </summary>
    public string? Empresas { get; set; }
}

/// <summary>Datos enviados al guardar (crear o editar) usuario interno (shape del form).</summary>
public sealed record UsuarioDatosGuardar(
    int IdUsuario,
    string? Usuario,
    string? NombreCompleto,
    string Rol,
    string? Permisos,
    int? BusinessEntityID,
    string? Telefono,
    string? Email,
    string? EmpresaDefault,
    bool PermisosPersonalizados);

/// <summary>Opción de cliente para el combo (BusinessEntityID + OfficialName).</summary>
public sealed class ClienteOpcion
{
    /// <summary>
    /// This id is a long, while UsuarioFila and UsuarioDatosGuardar hold BusinessEntityID as int?,
    /// so a value above int's range fits here but not there.
    /// </summary>
    public long BusinessEntityID { get; set; }
    public string? OfficialName { get; set; }
}

/// <summary>Opción de empresa para el combo (Id + Nombre).</summary>
public sealed class EmpresaOpcion
{
    public string Id { get; set; } = "";
    public string? Nombre { get; set; }
}

/// <summary>Sucursal de una empresa, para el combo de asignación de sucursales.</summary>
public sealed class SucursalOpcion
{
    public long Id { get; set; }
    public string? Nombre { get; set; }
}

/// <summary>Payload de asignación de una sucursal a un usuario.</summary>
public sealed class AsignacionSucursal
{
    public int IdUsuario { get; set; }
    /// <summary>
    /// A long, matching SucursalOpcion.Id.
    /// </summary>
    public long SucursalId { get; set; }
}

/// <summary>Payload de asignación de una empresa a un usuario.</summary>
public sealed class AsignacionEmpresa
{
    public int IdUsuario { get; set; }
    /// <summary>
    /// String id, matching EmpresaOpcion.Id, so a selected combo value can be assigned without
    /// conversion.
    /// </summary>
    public string EmpresaId { get; set; } = "";
}

/// <summary>Payload para fijar la base de datos de un usuario.</summary>
public sealed class AsignacionBase
{
    /// <summary>
    /// Both fields are nullable, so a payload can arrive without either one, and a consumer has to
    /// check for null before using them.
    /// </summary>
    public int? IdUsuario { get; set; }
    public string? Db { get; set; }
}

/// <summary>Entrada del catálogo de módulos disponibles para permisos personalizados.</summary>
public sealed class ModuloConfigFila
{
    public string Clave { get; set; } = "";
    public string Nombre { get; set; } = "";
}
