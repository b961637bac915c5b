/*
 * The company database a Carta Porte action reads (CartaPorteController): its connection string
 * and where it came from, which the actions echo as Source, DatasourceName and DatabaseName.
 * Written from its callers.
 */
namespace EnlaceComercialPro.Services;

public sealed class ConexionEmpresaDb
{
    public string ConnectionString { get; init; } = "";
    public string Source { get; init; } = "";
    public string DatasourceName { get; init; } = "";
    public string DatabaseName { get; init; } = "";
}
