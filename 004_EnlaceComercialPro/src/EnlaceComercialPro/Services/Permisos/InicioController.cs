namespace EnlaceComercialPro.Services.Permisos;

/// <summary>Permisos (tipos de claim) de la app movil.</summary>
public static class InicioController
{
    public const string PermisoMovil = "movil";
    public const string PermisoMovilDirecto = "movil.directo";
}
