/*
 * What ActualizadorEmpresasService asks of the schema installer (built from EcpSchemaInstaller.Instalar.cs):
 * the CentroEmpresas system names it records each database's result under, and the install of one
 * database. Written from the caller. The build embeds no seed scripts, so the seed flag selects
 * nothing yet.
 */
namespace EnlaceComercialPro.Services;

public static partial class EcpSchemaInstaller
{
    public const string ProductoEnlaceAdmonPrimero = EnlaceComercialPro.Services.Maestra.CentroEmpresas.Comercial;
    public const string ProductoPersonal = EnlaceComercialPro.Services.Maestra.CentroEmpresas.Nomina;

    public static InstallResult EnsureInstalled(string connString, bool incluirSeedPlataforma = true) => TryInstall(connString);
}
