/*
 * Written from its callers (Personal's MovimientosImssController): keys of the IMSS module's storage.
 * The region segment of the DISPMAG storage setting and the sub-folder under it are not in the source:
 * compile-only, they answer "" (the setting is then read as DispmagStorage::<company>, the folder is
 * the root itself).
 */
namespace EnlaceComercialPro.Modulos.Administracion;

public static partial class ModuleKeys
{
    public const string RegionGcs = "";
    public const string RolesSubdir = "";
}
