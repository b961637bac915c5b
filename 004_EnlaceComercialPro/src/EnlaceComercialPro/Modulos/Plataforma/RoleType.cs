namespace EnlaceComercialPro.Modulos.Plataforma;

/// <summary>Roles del portal que nombran los endpoints de setup y sistema.</summary>
public enum RoleType
{
    Admin,
    Administrador,
    SuperAdmin
}
