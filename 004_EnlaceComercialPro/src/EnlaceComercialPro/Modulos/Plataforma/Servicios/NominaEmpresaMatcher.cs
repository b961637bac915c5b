/*
 * Maps a bridge company to its payroll database in the catalogue: by RFC first, then by name.
 * Written from its caller, NominaCompanyContext.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class NominaEmpresaMatcher
{
    public static string? DbPara(IReadOnlyList<NominaEmpresa> catalogo, string? rfc, string? nombre)
    {
        if (catalogo == null || catalogo.Count == 0) return null;
        if (!string.IsNullOrWhiteSpace(rfc))
        {
            var porRfc = catalogo.FirstOrDefault(x => string.Equals(x.Rfc?.Trim(), rfc.Trim(), StringComparison.OrdinalIgnoreCase));
            if (porRfc != null) return porRfc.Db;
        }
        if (!string.IsNullOrWhiteSpace(nombre))
            return catalogo.FirstOrDefault(x => string.Equals(x.Nombre?.Trim(), nombre.Trim(), StringComparison.OrdinalIgnoreCase))?.Db;
        return null;
    }
}
