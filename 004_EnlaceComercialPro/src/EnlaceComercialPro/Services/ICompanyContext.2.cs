namespace EnlaceComercialPro.Services
{
    public interface ICompanyContext
    {
        /// <summary>
        /// Get-only, so consumers read the connection string and cannot replace it.
        /// </summary>
        string ConnectionString { get; }
    }
}
