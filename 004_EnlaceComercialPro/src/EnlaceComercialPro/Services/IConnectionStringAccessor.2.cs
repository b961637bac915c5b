namespace EnlaceComercialPro.Services
{
    public interface IConnectionStringAccessor
    {
        /// <summary>
        /// Supplies a connection string through a method call rather than a property like
        /// ICompanyContext.
        /// </summary>
        string GetConexionZALSAZO();
    }
}
