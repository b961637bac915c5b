/*
 * Returns one connection string fixed at construction, so code that asks an
 * IConnectionStringAccessor for its connection uses a chosen database.
 */
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC;

/// <summary>
/// Accessor de connection string fija: devuelve siempre la cadena recibida
/// en el constructor.
/// </summary>
public sealed class ConexionFijaAccessor : IConnectionStringAccessor
{
    private readonly string _cs;
    public ConexionFijaAccessor(string cs) { _cs = cs; }
    public string GetConexionIBC() => _cs;
}
