/*
 * Stand-in for the DataSet add-on of ExcelDataReader (ExcelDataReader.DataSet is not served): reads
 * every sheet through the served IExcelDataReader into one DataTable per sheet, columns by
 * position (Column0, Column1, ...), header rows kept as data. Written from its callers:
 * EmisionImssParser, Intermediarios.
 */
using System.Data;

namespace ExcelDataReader;

public static class ExcelDataReaderExtensions
{
    public static DataSet AsDataSet(this IExcelDataReader reader, ExcelDataSetConfiguration? configuration = null)
    {
        var ds = new DataSet();
        reader.Reset();
        do
        {
            var cfg = configuration?.ConfigureDataTable?.Invoke(reader);
            var t = new DataTable(reader.Name);
            while (reader.Read())
            {
                if (cfg?.FilterRow != null && !cfg.FilterRow(reader)) continue;
                while (t.Columns.Count < reader.FieldCount)
                    t.Columns.Add("Column" + t.Columns.Count, typeof(object));
                var valores = new object[t.Columns.Count];
                for (var i = 0; i < valores.Length; i++)
                    valores[i] = i < reader.FieldCount ? reader.GetValue(i) ?? DBNull.Value : DBNull.Value;
                t.Rows.Add(valores);
            }
            ds.Tables.Add(t);
        } while (reader.NextResult());
        return ds;
    }
}
