/*
 * Stand-in for the DataSet add-on of ExcelDataReader (ExcelDataReader.DataSet is not served; the
 * served ExcelDataReader reads the sheets). Written from its callers: EmisionImssParser, Intermediarios.
 */
namespace ExcelDataReader;

/// <summary>Cómo se arma el DataSet: la configuración de cada hoja.</summary>
public sealed class ExcelDataSetConfiguration
{
    public Func<IExcelDataReader, ExcelDataTableConfiguration>? ConfigureDataTable { get; set; }
}
