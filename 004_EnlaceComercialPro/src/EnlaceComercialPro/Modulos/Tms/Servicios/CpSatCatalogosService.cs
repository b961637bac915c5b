/*
 * SAT postal-code table that fills the state, municipality and locality keys of the Carta Porte
 * addresses before saving or stamping (CartaPorteController.Generar). Written from its callers.
 * Where CargarTablaSatAsync loads the table from is not in the source: it loads no rows here, so
 * LlenarDomicilios leaves the addresses as the document gives them.
 */
using EnlaceComercialPro.Modulos.Tms.Modelos;

namespace EnlaceComercialPro.Modulos.Tms.Servicios;

public sealed class CpSatCatalogosService
{
    private readonly Dictionary<string, CpDomRow> _porCp = new(StringComparer.Ordinal);

    public Task CargarTablaSatAsync() => Task.CompletedTask;

    /// <summary>Completa las claves vacías de cada domicilio con las de su código postal.</summary>
    public void LlenarDomicilios(CpDatosCartaPorte datos)
    {
        foreach (var d in datos.Domicilios)
        {
            if (!_porCp.TryGetValue((d.Cp ?? "").Trim(), out var sat)) continue;
            if (string.IsNullOrWhiteSpace(d.EstadoCode)) d.EstadoCode = sat.EstadoCode;
            if (string.IsNullOrWhiteSpace(d.MunicipioCode)) d.MunicipioCode = sat.MunicipioCode;
            if (string.IsNullOrWhiteSpace(d.LocalidadCode)) d.LocalidadCode = sat.LocalidadCode;
        }
    }
}
