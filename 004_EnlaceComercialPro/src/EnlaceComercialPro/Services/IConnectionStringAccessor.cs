/*
 * Single accessor that hands back one connection string through GetConexionIBC.
 */
namespace EnlaceComercialPro.Services
{
    public partial interface IConnectionStringAccessor
    {
        string GetConexionIBC();
    }
}
