namespace EnlaceSuite.Shared;

/// <summary>Permisos de Nómina de la claim <see cref="ClaimEnlaceComercial.PerfilNomina"/>: los
/// departamentos que abren las pestañas (/Nomina?departamento=...) y la clave del módulo de dispersión.</summary>
public static class PerfilesNomina
{
    public const string Nomina = "NOMINA";
    public const string Prenom = "PRENOMINA";
    public const string Dispersion = "DISPERSION_BANCARIA";
}
