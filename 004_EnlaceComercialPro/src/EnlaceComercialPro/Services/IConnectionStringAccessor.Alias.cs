/*
 * Default interface members make GetConexionZALSAZO and Current return GetConexionIBC's value.
 */
namespace EnlaceComercialPro.Services
{
    public partial interface IConnectionStringAccessor
    {
        string GetConexionZALSAZO() => GetConexionIBC();
        string Current => GetConexionIBC();
    }
}
