/*
 * Reads a bank statement workbook into rows and turns cell-type failures into user messages. Leer
 * parses with the es-MX culture from header cell A9, stops after 50,000 rows and keeps only the
 * rows EstadoBancoReglas.Validas accepts.
 */
using System.Globalization;
using EnlaceComercialPro.Modulos.Finanzas.Modelos;
using MiniExcelLibs;
using MiniExcelLibs.Exceptions;
using MiniExcelLibs.OpenXml;

namespace EnlaceComercialPro.Modulos.Finanzas.Servicios;

public static class EstadoBancoExcel
{
    public static List<EstadoCuentaFila> Leer(Stream stream)
    {
        var config = new OpenXmlConfiguration { Culture = new CultureInfo("es-MX") };
        return EstadoBancoReglas.Validas(MiniExcel.Query<EstadoCuentaFila>(stream, null, ExcelType.UNKNOWN,
            "A9", config, true)
            .Take(50000).ToList());
    }

    /// <summary>
    /// Any other exception type yields null.
    /// </summary>
    public static string? MensajeDe(Exception ex)
        => ex is ExcelInvalidCastException ic
            ? EstadoBancoReglas.MensajeValorInvalido(ic.ColumnName, ic.Row, ic.Value)
            : null;
}
