/*
 * Single accessor that hands back one connection string through GetConexionIBC.
 */
namespace EnlaceComercialPro.Services
{
    public interface IConnectionStringAccessor
    {
        string GetConexionIBC();
    }
}
