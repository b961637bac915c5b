/*
 * Holds the database-free checks and formatting used around a bank statement upload. The size and
 * extension are screened first, then the file's first four bytes. Rows are then filtered and
 * trimmed to column widths before saving. The other helpers compute the period, opening balance,
 * totals and result messages, where duplicates are taken as rows read minus rows inserted.
 */
using System.Globalization;
using EnlaceComercialPro.Modulos.Finanzas.Modelos;

namespace EnlaceComercialPro.Modulos.Finanzas.Servicios;

/// <summary>
/// Reglas del estado de cuenta del banco. Estáticas y sin base de datos, para
/// poder probarlas: interpretan el archivo y las fechas antes de tocar SQL.
/// </summary>
public static class EstadoBancoReglas
{
    /// <summary>
    /// This is 10 × 1024 × 1024 = 10,485,760 bytes, and RevisarArchivo rejects only lengths
    /// strictly above it.
    /// </summary>
    public const long MaxBytes = 10 * 1024 * 1024;

    public const string MensajeNoEsXlsx = "El archivo no es un Excel (.xlsx) válido.";
    public const string MensajeSinMovimientos = "No se encontraron movimientos válidos en el archivo.";
    public const string MensajeError =
        "No se pudo procesar el archivo. Verifica que sea el layout del banco esperado (encabezados en la fila 9).";

    /// <summary>
    /// Si no se indica inicio, se toma desde el primer día del mes anterior; si no se
    /// indica fin, hasta hoy.
    /// </summary>
    public static (DateTime Inicio, DateTime FinExclusivo) Periodo(
        ref DateTime? fechaInicio, ref DateTime? fechaFin, DateTime ahora)
    {
        // Only a missing start is filled: with ahora on 15 March, AddMonths(-1) gives 15 February,
        // so the start becomes 1 February. Both ref arguments are written back to the caller.
        if (fechaInicio is null)
            fechaInicio = new DateTime(ahora.Date.AddMonths(-1).Year,
                ahora.Date.AddMonths(-1).Month, 1);
        fechaFin ??= ahora;

        // The end is the last second of the end day, so fin 20 May gives 20 May 23:59:59, while
        // the start is cut to midnight.
        return (fechaInicio.Value.Date, fechaFin.Value.Date.AddDays(1).AddSeconds(-1));
    }

    /// <summary>
    /// Saldo inicial: el escrito, si no es cero; si lo es, el saldo del primer movimiento
    /// cuyo concepto dice "saldo inicial".
    /// </summary>
    public static decimal SaldoInicial(decimal escrito, IEnumerable<EstadoCuentaFila> movimientos)
    {
        if (escrito != 0) return escrito;
        // ToUpper makes the match ignore case, and a null Concepto counts as empty. The first
        // matching row is taken even if its Saldo is null.
        var saldo = movimientos
            .FirstOrDefault(m => (m.Concepto ?? "").ToUpper().Contains("SALDO INICIAL"))?.Saldo;
        // With no matching row, or a match whose Saldo is null, the written value is returned,
        // which is zero here.
        return saldo ?? escrito;
    }

    public static decimal Cargos(IEnumerable<EstadoCuentaFila> filas)
        => filas.Sum(m => m.Cargos ?? 0m);

    public static decimal Abonos(IEnumerable<EstadoCuentaFila> filas)
        => filas.Sum(m => m.Abonos ?? 0m);

    /// <summary>NULL si el archivo puede seguir su camino.</summary>
    public static string? RevisarArchivo(string? nombre, long longitud)
    {
        // The checks run in this order, so an empty file is reported as empty even when its
        // extension is also wrong.
        if (longitud == 0) return "El archivo está vacío.";
        // The extension is lowercased, so .XLSX passes; a null name gives an empty extension and
        // fails.
        if (Path.GetExtension(nombre ?? "").ToLower() != ".xlsx")
            return MensajeNoEsXlsx;
        if (longitud > MaxBytes) return "El archivo es demasiado grande (máximo 10 MB).";
        return null;
    }

    /// <summary>
    /// Firma de un ZIP, que es como empieza un XLSX real. No alcanza con la extensión.
    /// </summary>
    public static bool EsXlsx(ReadOnlySpan<byte> firma)
        => firma.Length >= 4 && firma[0] == 0x50 && firma[1] == 0x4B &&
           firma[2] == 3 && firma[3] == 4;

    /// <summary>
    /// El fallo cuando alguna celda no tiene la forma que esperamos en <paramref name="columna"/>
    /// (p.ej. un Saldo en texto): se corta donde está —no se inventa 0— y se indica renglón, columna y valor.
    /// </summary>
    public static string MensajeValorInvalido(string columna, int renglon, object? valor)
    {
        // The value is rendered with the invariant culture and cut to 30 characters plus an
        // ellipsis, so a long cell cannot swamp the message.
        var v = Convert.ToString(valor, CultureInfo.InvariantCulture) ?? "";
        if (v.Length > 30) v = v[..30] + "…";
        return $"El archivo trae un valor no válido en fila {renglon}, columna {columna} (\"{v}\"). " +
               "No se importó nada: corrige el archivo y vuelve a subirlo.";
    }

    /// <summary>
    /// Se guarda una fila sólo si su fecha es posterior al 1 de enero de 2000: las filas
    /// sin fecha, como el saldo inicial, quedan fuera.
    /// </summary>
    public static List<EstadoCuentaFila> Validas(IEnumerable<EstadoCuentaFila> leidas)
        => leidas.Where(r => r.Fecha > new DateTime(2000, 1, 1)).ToList();

    /// <summary>
    /// Null becomes an empty string, so saved text fields are never null; longer strings keep only
    /// their first max characters.
    /// </summary>
    private static string Recortar(string? s, int max) => (s ?? "").Length <= max ? s ?? "" : s![..max];

    /// <summary>
    /// Null amounts are stored as 0, so a row with only Abonos saves Cargos as 0.
    /// </summary>
    public static MovimientoBancoNuevo ParaGuardar(EstadoCuentaFila r, string? usuario) => new()
    {
        Fecha = r.Fecha,
        Referencia = Recortar(r.Referencia, 100),
        RefExterna = Recortar(r.RefExterna, 100),
        ReferenciaLeyenda = Recortar(r.ReferenciaLeyenda, 200),
        RefNumerica = Recortar(r.RefNumerica, 100),
        Concepto = Recortar(r.Concepto, 200),
        Cargos = r.Cargos ?? 0,
        Abonos = r.Abonos ?? 0,
        Saldo = r.Saldo ?? 0,
        Ordenante = Recortar(r.Ordenante, 150),
        ClaveRastreo = Recortar(r.ClaveRastreo, 100),
        UsuarioCarga = Recortar(usuario, 100),
    };

    /// <summary>
    /// Duplicates are not counted directly: 120 read and 115 inserted reports 5 duplicates.
    /// </summary>
    public static string Detalle(string nombreArchivo, int leidos, int insertados)
        => $"Archivo: {Path.GetFileName(nombreArchivo)} | Leídos: {leidos} | Insertados: {insertados} | Duplicados: {leidos - insertados}";

    public static string MensajeExito(int leidos, int insertados)
    {
        var dup = leidos - insertados;
        // The omitted note appears only when read exceeds inserted.
        return $"✅ Se insertaron {insertados} movimientos correctamente." +
               (dup > 0 ? $" ({dup} omitidos por ya existir.)" : "");
    }
}
