namespace EnlaceSuite.Shared;

/// <summary>Claims de perfil que leen las vistas de Nómina (written from _Pestanas: the current
/// login's claim names are in the hidden table, so these are chosen: the role claim that
/// RevalidacionSesion keeps current, and a semicolon-separated list of payroll profiles).</summary>
public static class ClaimEnlaceComercial
{
    public const string perfil = "rol";
    public const string PerfilNomina = "perfil_nomina";
}
