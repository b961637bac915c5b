namespace EnlaceSuite.Shared;

/// <summary>Perfiles generales que compara la vista de pestañas de Nómina.</summary>
public static class Perfiles
{
    public const string SuperAdmin = "SuperAdmin";
    public const string Admin = "Admin";
    public const string RHAdmin = "RHAdmin";
    public const string RHEmpleado = "RHEmpleado";
}
