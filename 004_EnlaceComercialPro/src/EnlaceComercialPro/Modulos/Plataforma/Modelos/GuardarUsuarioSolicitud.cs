namespace EnlaceComercialPro.Modulos.Plataforma.Modelos;

/// <summary>
/// Payload para guardar un usuario: los campos del usuario + pass.
/// <c>IdUsuario</c> = 0 → alta; &gt; 0 → update.
/// </summary>
public sealed record GuardarUsuarioSolicitud(
    int IdUsuario,
    string Usuario,
    string Password,
    string NombreCompleto,
    string Rol,
    string Permisos,
    int? BusinessEntityId,
    string Telefono,
    string Email,
    string Sucursales,
    string EmpresaDefault,
    string EmpresasAutorizadas,
    string EmpresasNomina,
    string TableroInicio,
    string EmpresasContab);
