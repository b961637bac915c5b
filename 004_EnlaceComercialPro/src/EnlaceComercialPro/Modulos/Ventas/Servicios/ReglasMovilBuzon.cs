/*
 * Constants and deterministic clean-up for the seller's mobile order mailbox: the PDF size cap,
 * user-facing messages and the dashboard day window. It also normalises uploaded file names,
 * rejection reasons and the invoice result text. Each helper takes raw input and returns a bounded
 * value, with null input mapped to a default or to empty text.
 */
namespace EnlaceComercialPro.Modulos.Ventas.Servicios;

/// <summary>
/// Reglas puras del buzón/tablero móvil del vendedor: constantes y validación/normalización
/// determinista, sin acceso a BD/HTTP.
/// </summary>
public static class ReglasMovilBuzon
{
    /// <summary>
    /// This is 10 × 1024 × 1024 bytes, the limit that MsgMuyGrande reports as 10 MB.
    /// </summary>
    public const long   MaxBytes = 10_485_760;
    public const int    MaxMotivo = 500;
    public const int    MaxNombre = 200;
    public const int    DiasTableroDefault = 2;
    public const int    MaxDiasTablero = 60;
    public const string NombreDefault = "orden.pdf";

    public const string MsgSinArchivo     = "Selecciona un PDF.";
    public const string MsgMuyGrande      = "El PDF excede 10 MB.";
    public const string MsgNoEsPdf        = "El archivo no es un PDF válido.";
    public const string MsgSinMotivo      = "Indica el motivo del rechazo.";
    public const string MsgNoExiste       = "La orden ya no existe.";
    public const string MsgSinPdf         = "La orden no tiene PDF.";
    public const string MsgEliminada      = "Orden eliminada.";
    public const string MsgRechazada      = "Orden rechazada.";
    public const string MsgNoPendiente    = "La orden ya no está pendiente de revisión.";
    /// <summary>
    /// These generic error texts, one per mailbox operation, carry no detail of the underlying
    /// failure.
    /// </summary>
    public const string MsgErrorTablero   = "Ocurrió un error al calcular el tablero.";
    public const string MsgErrorListar    = "Ocurrió un error al consultar el buzón.";
    public const string MsgErrorDetalle   = "Ocurrió un error al consultar la orden.";
    public const string MsgErrorPdf       = "Ocurrió un error al obtener el PDF.";
    public const string MsgErrorProductos = "Ocurrió un error al buscar productos.";
    public const string MsgErrorSubir     = "No se pudo procesar el PDF.";
    public const string MsgErrorFactura   = "Ocurrió un error al generar la factura.";
    public const string MsgErrorEliminar  = "Ocurrió un error al eliminar la orden.";
    public const string MsgErrorRechazar  = "Ocurrió un error al rechazar la orden.";

    /// <summary>Días del tablero acotados a [1, 60].</summary>
    public static int DiasTablero(int dias)
        => Math.Min(Math.Max(dias, 1), MaxDiasTablero);

    /// <summary>Sólo el nombre del archivo, default "orden.pdf" si vacío, fuerza extensión .pdf al final
    /// (sin distinguir mayúsculas); si excede 200 chars, el default.</summary>
    public static string NombreArchivo(string? original)
    {
        // Strips any directory part, so "../x.pdf" yields "x.pdf"; a null input becomes the
        // default name.
        string nombre = Path.GetFileName(original ?? NombreDefault);
        // The result is empty when the input was empty or ended in a directory separator.
        if (nombre.Length == 0) nombre = NombreDefault;
        // The comparison ignores case, so "a.PDF" is kept while "factura" becomes "factura.pdf".
        if (!nombre.EndsWith(".pdf", StringComparison.OrdinalIgnoreCase)) nombre = nombre + ".pdf";
        // The length is checked after the extension is appended: a 197-character name gains
        // ".pdf", reaches 201 characters and is replaced by the default.
        if (nombre.Length > MaxNombre) nombre = NombreDefault;
        return nombre;
    }

    /// <summary>Trim y recorta a 500 chars.</summary>
    public static string Motivo(string? motivo)
    {
        // Trimming comes before cutting, so surrounding spaces do not use up the 500-character
        // allowance; null becomes an empty string.
        string m = (motivo ?? "").Trim();
        return m.Length > MaxMotivo ? m[..MaxMotivo] : m;
    }

    /// <summary>Nombre de descarga del PDF: el guardado o "orden{id}.pdf", sin ruta.</summary>
    public static string NombrePdfDescarga(string? nombre, int id)
        => Path.GetFileName(nombre ?? $"orden{id}.pdf");

    /// <summary>Mensaje tras intentar la factura: si falló, el error (vacío si es null);
    /// si no, la confirmación con el folio.</summary>
    public static string MensajeFactura(bool ok, string folio, string? error)
        => !ok
            ? error ?? ""
            : $"Factura {folio} creada, pagada y copiada al buzón del vendedor.";
}
