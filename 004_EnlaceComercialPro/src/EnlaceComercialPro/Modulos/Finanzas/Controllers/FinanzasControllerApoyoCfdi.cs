/*
 * Members that FinanzasController.Imprimir (Print), .Cobranza (unapplied payment, statement PDF) and the
 * CpDocumentoEmitido piece (CFDI 4.0 rebuild from the issued document) call and no piece declares,
 * written from their callers. The issued-document look-ups read FinanzasControladoresSql
 * (compile-only: their tables are not in the source); the unapplied payment writes the tables the
 * older Controllers/FinanzasController writes (ECP_ContraRecibos, ECP_PagosRecibidos) and reads the
 * customer's RFC from view_CR_BusinessEntity, as the counter-receipt format does.
 */
using System.Data;
using System.Globalization;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml.Linq;
using Dapper;
using EnlaceComercialPro.Modulos.Finanzas.Datos;
using EnlaceComercialPro.Modulos.Finanzas.Modelos;
using EnlaceComercialPro.Modulos.Finanzas.Servicios;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Finanzas.Controllers
{
    public partial class FinanzasController
    {
        // ---- CFDI 4.0 of an issued document (CpDocumentoEmitido) ----
        private static Task<dynamic?> ObtenerDocumentoEmitidoAsync(SqlConnection cn, long documentId)
            => cn.QueryFirstOrDefaultAsync(FinanzasControladoresSql.DocumentoEmitido, new { documentId });

        private static Task<dynamic?> ObtenerEmisorAsync(SqlConnection cn, long emisorId)
            => cn.QueryFirstOrDefaultAsync(FinanzasControladoresSql.EmisorDocumento, new { emisorId });

        private static Task<dynamic?> ObtenerReceptorAsync(SqlConnection cn, long receptorId)
            => cn.QueryFirstOrDefaultAsync(FinanzasControladoresSql.ReceptorDocumento, new { receptorId });

        private static Task<string?> ObtenerClaveMonedaAsync(SqlConnection cn, int monedaId)
            => cn.QueryFirstOrDefaultAsync<string?>(FinanzasControladoresSql.ClaveMoneda, new { monedaId });

        // The stored terms are either their text or the id of a terms row.
        private static async Task<string?> ObtenerCondicionesPagoAsync(SqlConnection cn, object? condiciones)
        {
            if (condiciones is null or DBNull) return null;
            if (condiciones is string texto) return string.IsNullOrWhiteSpace(texto) ? null : texto.Trim();
            return await cn.QueryFirstOrDefaultAsync<string?>(FinanzasControladoresSql.CondicionesPago, new { condiciones });
        }

        private static Task<IEnumerable<dynamic>> ObtenerConceptosAsync(SqlConnection cn, long documentId)
            => cn.QueryAsync(FinanzasControladoresSql.ConceptosDocumento, new { documentId });

        private static Task<IEnumerable<dynamic>> ObtenerImpuestosConceptosAsync(SqlConnection cn, long documentId)
            => cn.QueryAsync(FinanzasControladoresSql.ImpuestosConceptos, new { documentId });

        // The issuer's address as template tokens, in the receiver tokens' form.
        private static async Task AgregarTokensEmisorAsync(SqlConnection cn, long documentId, long emisorId,
            Dictionary<string, string> tags, Func<string, string> escapar)
        {
            var emisor = await ObtenerEmisorAsync(cn, emisorId);
            tags["__EMISOR_CALLE__"] = escapar((string?)emisor?.Calle ?? "");
            tags["__EMISOR_NO_EXTERIOR__"] = escapar((string?)emisor?.NumeroExterior ?? "");
            tags["__EMISOR_NO_INTERIOR__"] = escapar((string?)emisor?.NumeroInterior ?? "");
            tags["__EMISOR_COLONIA__"] = escapar((string?)emisor?.Colonia ?? "");
            tags["__EMISOR_MUNICIPIO__"] = escapar((string?)emisor?.Municipio ?? "");
            tags["__EMISOR_ESTADO__"] = escapar((string?)emisor?.Estado ?? "");
            tags["__EMISOR_CP__"] = escapar((string?)emisor?.CodigoPostal ?? "");
            tags["__EMISOR_PAIS__"] = escapar((string?)emisor?.Pais ?? "");
        }

        // "601 - General de Ley Personas Morales" gives "601"; text without a leading clave gives "".
        internal static string ClaveRegimenFiscal(string? regimen)
        {
            var m = Regex.Match(regimen ?? "", @"^\s*(\d{3})\b");
            return m.Success ? m.Groups[1].Value : "";
        }

        // SAT tax catalogue: ISR 001, IVA 002, IEPS 003; a clave already given is kept.
        internal static string ClaveImpuesto(string? impuesto)
        {
            var v = (impuesto ?? "").Trim();
            return v.ToUpperInvariant() switch
            {
                "ISR" => "001",
                "IVA" => "002",
                "IEPS" => "003",
                _ => v,
            };
        }

        internal static string EscaparXml(string? valor)
            => string.IsNullOrEmpty(valor) ? "" : valor.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;")
                .Replace("\"", "&quot;").Replace("'", "&apos;");

        // The seal (SHA-256 with RSA over the original chain) verifies with the comprobante dated `fecha`.
        internal static bool SelloValidoConFecha(string fecha, XElement? comprobante, XNamespace cfdi, RSA? rsa, byte[] sello)
        {
            if (comprobante == null || rsa == null || sello.Length == 0) return false;
            var cadena = CadenaOriginalUnica(comprobante, cfdi, fecha);
            return rsa.VerifyData(Encoding.UTF8.GetBytes(cadena), sello, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1);
        }

        // ---- Print (Imprimir) ----
        // The issued document's issuer and receiver tokens, for a template filled from a stored XML.
        private async Task<Dictionary<string, string>?> ObtenerExtraTokensAsync(long documentId)
        {
            var (_, tags) = await ObtenerTagsDesdeDocumentoAsync(documentId, permitirBorrador: true);
            return tags.Count == 0 ? null : tags;
        }

        // ---- Unapplied payment and statement (Cobranza) ----
        private static Task<string?> ObtenerClienteRfc(SqlConnection cn, int clienteId)
            => cn.QueryFirstOrDefaultAsync<string?>(
                "SELECT TOP (1) RFC FROM view_CR_BusinessEntity WHERE BusinessEntityID = @clienteId", new { clienteId });

        // The unapplied payment's virtual counter-receipt: its id is the payment's folio number.
        private static Task<int> ReservarFolioWebVersionado(SqlConnection cn, IDbTransaction tx, int clienteId)
            => cn.QuerySingleAsync<int>(@"
                INSERT INTO ECP_ContraRecibos (BusinessEntityID, FechaCR, Planta)
                VALUES (@clienteId, GETDATE(), 'PAGO SIN APLICAR');
                SELECT CAST(SCOPE_IDENTITY() as int);", new { clienteId }, tx);

        private static Task GuardarRespaldoPago(SqlConnection cn, int idContraRecibo, string folio, decimal monto, string ruta,
            string json, string usuario, string empresa, DateTime? fechaPago, IDbTransaction tx)
            => cn.ExecuteAsync(@"INSERT INTO ECP_PagosRecibidos (IdContraRecibo, FolioRecepcion, MontoValidado, RutaArchivo, JSON_Acuse, Usuario, Empresa, FechaPago)
                                 VALUES (@idContraRecibo, @folio, @monto, @ruta, @json, @usuario, @empresa, @fechaPago)",
                new { idContraRecibo, folio, monto, ruta, json, usuario, empresa, fechaPago }, tx);

        private IActionResult GenerarEstadoCuentaPdf(EstadoCuentaDocumento estado)
            => File(EstadoCuentaPdf.Generar(estado), "application/pdf", "EstadoCuenta.pdf");
    }

    internal static class FinanzasEstadoCuentaService
    {
        internal static Task<EstadoCuentaDocumento?> ObtenerEstadoCuentaCompletoAsync(string conexion, int clienteId,
            string? inicio, string? fin, bool detallado, int? diasManual)
            => EstadoCuentaServicio.ArmarAsync(conexion, clienteId, inicio, fin, detallado, diasManual);
    }

    /// <summary>The account statement as a PDF: period, credit days, the invoices and, when detailed, the counter-receipts.</summary>
    internal static class EstadoCuentaPdf
    {
        internal static byte[] Generar(EstadoCuentaDocumento d)
        {
            using var ms = new MemoryStream();
            var doc = new iTextSharp.text.Document(iTextSharp.text.PageSize.Letter.Rotate(), 30, 30, 30, 30);
            var writer = iTextSharp.text.pdf.PdfWriter.GetInstance(doc, ms);
            doc.Open();
            doc.Add(new iTextSharp.text.Paragraph("Estado de cuenta"));
            doc.Add(new iTextSharp.text.Paragraph(
                (d.Periodo.ConInicio ? d.Periodo.Inicio.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) + " - " : "")
                + d.Periodo.Fin.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) + "   Días de crédito: " + d.DiasCredito));
            AgregarTabla(doc, d.Facturas);
            if (d.Detallado && d.ContraRecibos != null)
                AgregarTabla(doc, d.ContraRecibos);
            doc.Close();
            writer.Close();
            return ms.ToArray();
        }

        // One column per field of the rows (Dapper rows or objects), in the first row's order.
        private static void AgregarTabla(iTextSharp.text.Document doc, IEnumerable<object> filas)
        {
            var lista = filas.Select(Campos).ToList();
            if (lista.Count == 0) { doc.Add(new iTextSharp.text.Paragraph("Sin movimientos")); return; }
            var columnas = lista[0].Keys.ToList();
            var tabla = new iTextSharp.text.pdf.PdfPTable(columnas.Count) { WidthPercentage = 100, SpacingBefore = 10 };
            foreach (var c in columnas) tabla.AddCell(c);
            foreach (var fila in lista)
                foreach (var c in columnas)
                    tabla.AddCell(fila.TryGetValue(c, out var v) ? Convert.ToString(v, CultureInfo.InvariantCulture) ?? "" : "");
            doc.Add(tabla);
        }

        internal static IDictionary<string, object?> Campos(object fila)
            => fila as IDictionary<string, object?>
               ?? fila.GetType().GetProperties().ToDictionary(p => p.Name, p => p.GetValue(fila));
    }

    internal static partial class ClaimsFinanzasWeb
    {
        // A customer user prints only its own documents: the customer of its session.
        internal static long? GetIdClienteWeb(this System.Security.Claims.ClaimsPrincipal user) => user.GetClienteId();

        // Staff keep the customer they ask for; a customer user gets its own.
        internal static long? ObtenerClienteIdOComparar(this System.Security.Claims.ClaimsPrincipal user, long solicitado)
            => ResourceAuthorization.ClienteIdDelUsuario(user, solicitado);
    }
}
