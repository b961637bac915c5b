/*
 * Stand-in for the DataSet add-on of ExcelDataReader (ExcelDataReader.DataSet is not served).
 * Written from its callers: EmisionImssParser.
 */
namespace ExcelDataReader;

/// <summary>Configuración de una hoja: qué renglones entran.</summary>
public sealed class ExcelDataTableConfiguration
{
    public Func<IExcelDataReader, bool>? FilterRow { get; set; }
}
