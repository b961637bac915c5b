/*
 * Takes an uploaded purchase-order PDF and refuses it when a record with the same SHA-256 hash
 * already exists. Otherwise it extracts the order with PdfPig and falls back to the AI extractor
 * when the text is unreadable or, if AI is enabled, the figures don't balance. Inside one SQL
 * transaction it checks the hash again, compares the document's RFCs with the company's own RFC
 * and the customer catalogue, and flags an OC number already registered for that customer. It then
 * inserts the header and its lines, storing the collected findings as observations on the header,
 * and writes the log entry only after commit.
 */
using System.IO;
using System.Security.Cryptography;
using EnlaceComercialPro.Modulos.Ventas.Modelos;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC;

public partial class BuzonOCService : IBuzonOCService
{
    /// <summary>
    /// Rejections come back through resultado.Error with an early return rather than an exception,
    /// and Ok is set true only after commit.
    /// </summary>
    public async Task<BuzonResultadoSubida> SubirAsync(string nombreArchivo, byte[] pdf, string? remitente, string usuario, string? asunto = null)
    {
        var resultado = new BuzonResultadoSubida { Archivo = nombreArchivo };
        // The hash is the lowercase hex of the SHA-256 digest, 64 characters, and is the key for
        // duplicate detection.
        var hash = Convert.ToHexString(SHA256.HashData(pdf)).ToLowerInvariant();

        // This first check uses its own connection and runs before any parsing, so a repeated file
        // is refused without extraction work.
        await using (var dup = new SqlConnection(_cfg.GetConexionIBC()))
        {
            int? idDup = await BuzonOCRepositorio.BuscarDuplicadoPorHashAsync(dup, hash, null);
            if (idDup != null) { resultado.Error = $"Ya existe una OC con el mismo archivo (ID {idDup})."; return resultado; }
        }

        OcExtraida? extraida;
        bool extraidaPorIa = false;
        try
        {
            extraida = ExtraerDelPdf(new MemoryStream(pdf, false));
        }
        catch (InvalidDataException ex)
        {
            // Any InvalidDataException from PdfPig parsing sends the bytes to the AI extractor,
            // and a null result ends the upload with the parser's message.
            extraida = await ExtraerConIaAsync(pdf, nombreArchivo);
            if (extraida == null) { resultado.Error = ex.Message + (IaHabilitada ? " El PDF de la OC no es legible y la IA no pudo recuperarlo." : ""); return resultado; }
            extraidaPorIa = true;
        }
        // A PdfPig result that doesn't balance is replaced only when the AI result balances;
        // otherwise the PdfPig data is kept.
        if (!extraidaPorIa && !extraida.Cuadra && IaHabilitada)
        {
            var porIa = await ExtraerConIaAsync(pdf, nombreArchivo);
            if (porIa != null && porIa.Cuadra) { extraida = porIa; extraidaPorIa = true; }
        }
        if (extraidaPorIa) extraida.Observaciones.Insert(0, "Datos extraidos con IA (pdftotext fallo) - verificar la imagen.");

        await using var conn = new SqlConnection(_cfg.GetConexionIBC());
        await conn.OpenAsync();
        await using var tran = (SqlTransaction)await conn.BeginTransactionAsync();

        int sistema = await BuzonOCRepositorio.ObtenerSistemaDeAjusteAsync(conn, tran, PrefijoClaveHash + hash);
        // Returning here disposes the uncommitted transaction, which rolls it back, so nothing is
        // written.
        if (sistema < 0) { resultado.Error = "No se pudo determinar el sistema de ajuste."; return resultado; }
        // The check is repeated inside the transaction so that a same-hash upload committed while
        // this file was being parsed is still refused.
        int? idDup2 = await BuzonOCRepositorio.BuscarDuplicadoPorHashAsync(conn, hash, tran);
        if (idDup2 != null) { resultado.Error = $"Ya existe una OC con el mismo archivo (ID {idDup2})."; return resultado; }

        var obs = new List<string>(extraida.Observaciones);
        string? rfcPropio = await BuzonOCRepositorio.ObtenerRfcPropioAsync(conn, tran);
        bool rfcEnDoc = rfcPropio != null && extraida.Rfcs.Any(x => x == rfcPropio);
        // With no own RFC configured, the first RFC in the document becomes the customer RFC.
        string? rfcCliente = extraida.Rfcs.FirstOrDefault(x => x != rfcPropio);
        if (!rfcEnDoc && extraida.Rfcs.Count > 0)
        {
            obs.Add($"No aparece el RFC propio ({rfcPropio ?? "no configurado"}) entre los RFC del documento ({string.Join(",", extraida.Rfcs)}) - posible documento de otra empresa.");
            if (extraida.Rfcs.Count > 1) obs.Add("Mas de un RFC distinto de propio en la OC (cliente y/o compania, esperado) - se usa el primero para mapear.");
        }
        if (rfcCliente == null) obs.Add("No se encontro RFC de cliente en el documento.");
        int? idCliente = null;
        if (rfcCliente != null) idCliente = await BuzonOCRepositorio.BuscarClientePorRfcAsync(conn, tran, rfcCliente);
        if (rfcCliente != null && idCliente == null) obs.Add($"RFC {rfcCliente} no existe en cat_cli_proveedor - verificar.");
        int? idOc = null;
        if (rfcCliente != null && !string.IsNullOrWhiteSpace(extraida.NumeroOC))
        {
            idOc = await BuzonOCRepositorio.BuscarOcDuplicadaAsync(conn, tran, rfcCliente, extraida.NumeroOC);
            if (idOc != null) obs.Add($"Ya existe la OC {extraida.NumeroOC} para este cliente en Enlace (Id {idOc}).");
        }

        string? obsFinal = obs.Count == 0 ? null : string.Join(" | ", obs);
        // This keeps the stored text at 1020 characters at most: for example, 1500 characters
        // become the first 1017 plus "...".
        if (obsFinal != null && obsFinal.Length > 1020) obsFinal = obsFinal[..1017] + "...";

        // Cuadra is stored true only when the totals balance, no OC with that number exists for
        // the customer, and the own RFC appears in the document.
        int idEntrante = await BuzonOCRepositorio.InsertarEntranteAsync(conn, tran, remitente != null, new BuzonEntradaNueva
        {
            Origen = extraidaPorIa ? "IA_IMAGEN" : "PDFPIG",
            NumeroOC = Recorta(extraida.NumeroOC, 50), Requisicion = Recorta(extraida.Requisicion, 50),
            FechaOC = extraida.Fecha, FechaOCTexto = Recorta(extraida.FechaTexto, 100),
            RfcCliente = rfcCliente, NombreCliente = Recorta(extraida.NombreCliente, 400), Beid = idCliente,
            Moneda = Recorta(extraida.Moneda, 5),
            Subtotal = extraida.Subtotal, Descuento = extraida.Descuento, IvaPorcentaje = extraida.IvaPorcentaje, Iva = extraida.Iva, Total = extraida.Total,
            Cuadra = extraida.Cuadra && idOc == null && rfcEnDoc,
            Obs = obsFinal, Dup = idOc,
            ArchivoNombre = Recorta(nombreArchivo, 9999), Hash = hash, Pdf = pdf,
            Usuario = Recorta(usuario, 100), Remitente = Recorta(remitente, 400), Asunto = Recorta(asunto, 300)
        });
        // Lines go through the same transaction, so a failure on any line before commit leaves
        // neither the header nor the lines.
        foreach (var l in extraida.Lineas)
            await BuzonOCRepositorio.InsertarLineaEntranteAsync(conn, tran, idEntrante, l.Linea, Recorta(l.CodigoCliente, 50), l.Descripcion, Recorta(l.Moneda, 5),
                l.Cantidad, l.PrecioUnitario, l.Importe, l.Cuadra);

        await tran.CommitAsync();
        await RegistrarBitacoraAsync(idEntrante, "SUBIDA",
            $"{nombreArchivo} | OC {extraida.NumeroOC ?? "?"} | {extraida.Lineas.Count} lineas" + (extraidaPorIa ? " | extraida por IA" : "") + (!resultado.Cuadra && !(extraida.Cuadra && idOc == null && rfcEnDoc) ? " | N cuadra" : ""), usuario);
        _log.LogInformation("Entrante OC creado id {Id} oc {Oc} lineas {Lin} cuadra {Cuadra}", idEntrante, extraida.NumeroOC, extraida.Lineas.Count, extraida.Cuadra);
        resultado.Ok = true;
        resultado.IdEntrante = idEntrante;
        resultado.NumeroOC = extraida.NumeroOC;
        resultado.Cuadra = extraida.Cuadra && idOc == null && rfcEnDoc;
        return resultado;
    }
}
