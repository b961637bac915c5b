/*
 * Contract for a SQL Server repository. Schema creation and data import each take an
 * MsAccessRepository, and every operation returns false together with an out message when it
 * fails.
 */
namespace WELROFEN.XEngineNETWrapper
{
    public interface IMsSqlRepository
    {
        string ConnectionString { get; set; }
        string DatabaseName { get; set; }
        string ApplicationPath { get; set; }
        bool TestConnection(out string messageError);
        bool CreateSqlSchema(MsAccessRepository msAccess, out string messageError);
        bool ImportInformation(MsAccessRepository msAccess, out string messageError);
        bool UpdateChartsAndExportToExcelInformation(out string messageError);
    }
}
