/*
 * Exercises four document paths of the finance module: the duplicate-invoice check on saving a
 * counter-receipt, Print authorization, unapplied payments and the statement PDF, and CFDI
 * rebuilding. The CFDI part covers seal verification, catalog keys, XML escaping, REP payment XML
 * and the invoice QR. Stub connection providers return empty strings and each controller gets a
 * ClaimsPrincipal built from the given claims, so results depend only on input and claims. The
 * CFDI helpers are called as static methods on XElement or dictionary input, with no database. A
 * throwaway RSA key and template file keep those tests self-contained.
 */
using System.Security.Claims;
using System.Security.Cryptography;
using System.Xml.Linq;
using EnlaceComercialPro.Controladores;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Modulos.Finanzas.Controllers;
using EnlaceComercialPro.Modulos.Finanzas.Modelos;
using EnlaceComercialPro.Modulos.Finanzas.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging.Abstractions;
using ModuloContraRecibo = EnlaceComercialPro.Modulos.Finanzas.Controllers.ContraReciboController;
using ModuloFinanzas = EnlaceComercialPro.Modulos.Finanzas.Controllers.FinanzasController;

namespace EnlaceComercialPro.Tests.Finanzas;

/// <summary>The module pieces ContraReciboController.Actualizar (counter-receipt save), FinanzasController.Imprimir
/// (Print), FinanzasController.Cobranza (unapplied payment, statement PDF) and CpDocumentoEmitido (CFDI rebuild),
/// where they work before the database.</summary>
public class ModuloFinanzasDocumentosTests
{
    /// <summary>
    /// Empty company connection data; only checks before database access are reached.
    /// </summary>
    private sealed class SinEmpresa : ICompanyContext
    {
        public string ConnectionString => "";
        public string EmpresaActual => "";
        public string GetConnectionStringFor(string empresaId) => "";
    }

    /// <summary>
    /// Empty IBC connection string for the finance controller, for the same reason.
    /// </summary>
    private sealed class SinConexion : IConnectionStringAccessor
    {
        public string GetConexionIBC() => "";
    }

    /// <summary>
    /// A principal carrying just the given claims; the non-empty authentication type makes it
    /// authenticated.
    /// </summary>
    private static ClaimsPrincipal Usuario(params Claim[] claims) => new(new ClaimsIdentity(claims, "prueba"));

    private static ModuloContraRecibo ContraRecibo(ClaimsPrincipal usuario) => new(
        new ConfigurationBuilder().Build(), null!, NullLogger<ModuloContraRecibo>.Instance, new SinEmpresa())
    {
        ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext { User = usuario } }
    };

    private static ModuloFinanzas Finanzas(ClaimsPrincipal usuario) => new(
        new ConfigurationBuilder().Build(), new SinConexion(), null!, NullLogger<ModuloFinanzas>.Instance)
    {
        ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext { User = usuario } }
    };

    /// <summary>
    /// Result values are untyped, so properties are read by name through reflection.
    /// </summary>
    private static object? Prop(object? o, string nombre) => o!.GetType().GetProperty(nombre)!.GetValue(o);

    [Fact]
    public async Task Un_contrarecibo_con_la_misma_factura_dos_veces_se_rechaza_sin_importar_mayusculas()
    {
        // Folios are trimmed and compared without regard to case, so " A-10 " and "a-10" are one
        // invoice, and the message shows the trimmed first spelling.
        var datos = new MaestroContraRecibo
        {
            BusinessEntityID = 12,
            Detalles = new List<DetalleFactura> { new() { Folio = " A-10 " }, new() { Folio = "a-10" } },
        };

        var r = await ContraRecibo(Usuario(new Claim("TipoUsuario", "Interno"))).ActualizarContraRecibo(datos);

        Assert.Equal("La factura 'A-10' está repetida en el contrarecibo.", Prop(Assert.IsType<BadRequestObjectResult>(r).Value, "message"));
        // The same data sent by an external user gets Forbid instead.
        Assert.IsType<ForbidResult>(await ContraRecibo(Usuario(new Claim("TipoUsuario", "Externo"))).ActualizarContraRecibo(datos));
    }

    [Fact]
    public async Task Imprimir_sin_documento_niega_al_cliente_y_al_interno_le_dice_que_no_existe()
    {
        // With no document identifiers, a user with ClienteId and tipo_usuario externo gets
        // Forbid, while an internal user gets NotFound carrying a diagnostico value.
        var cliente = await Finanzas(Usuario(new Claim("ClienteId", "7"), new Claim("tipo_usuario", "externo"))).Print(null, null, null, null!);
        var interno = await Finanzas(Usuario(new Claim("tipo_usuario", "interno"))).Print(null, null, null, null!);

        Assert.IsType<ForbidResult>(cliente);
        Assert.NotNull(Prop(Assert.IsType<NotFoundObjectResult>(interno).Value, "diagnostico"));
    }

    [Fact]
    public async Task Un_pago_sin_aplicar_sin_cliente_se_rechaza()
    {
        // ClienteId 0 counts as no client, so the report is refused.
        var r = await Finanzas(Usuario()).ReportarPagoSinAplicar(new PagoSinAplicarRequest { ClienteId = 0, Monto = 100m });

        Assert.IsType<BadRequestObjectResult>(r);
    }

    [Fact]
    public void El_estado_de_cuenta_en_pdf_lleva_las_facturas()
    {
        // Invoice rows can be dictionaries; Campos returns their keys in insertion order, which
        // gives the columns.
        var doc = new EstadoCuentaDocumento
        {
            Cliente = new { Nombre = "ACME" },
            Facturas = new object[] { new Dictionary<string, object?> { ["Folio"] = "F-1", ["Saldo"] = 10.5m } },
            MiEmpresa = new EmpresaEmisoraDto(),
            Periodo = EstadoCuentaReglas.Periodo("2025-01-01", "2025-01-31", new DateTime(2025, 2, 1)),
        };

        var pdf = EstadoCuentaPdf.Generar(doc);

        // Only the signature is checked: the bytes start with "%PDF".
        Assert.Equal("%PDF", System.Text.Encoding.ASCII.GetString(pdf, 0, 4));
        Assert.Equal(new[] { "Folio", "Saldo" }, EstadoCuentaPdf.Campos(doc.Facturas.First()).Keys);
    }

    [Fact]
    public void El_sello_solo_valida_con_la_fecha_con_que_se_firmo()
    {
        // Builds a minimal CFDI 4.0 Comprobante whose Fecha attribute is two seconds later than
        // the date used for signing.
        XNamespace c = "http://www.sat.gob.mx/cfd/4";
        var comp = new XElement(c + "Comprobante", new XAttribute("Version", "4.0"), new XAttribute("Folio", "10"),
            new XAttribute("Fecha", "2025-01-02T10:00:00"), new XAttribute("Total", "116.00"),
            new XElement(c + "Emisor", new XAttribute("Rfc", "AAA010101AAA")), new XElement(c + "Receptor", new XAttribute("Rfc", "XAXX010101000")),
            new XElement(c + "Conceptos"));
        using var rsa = RSA.Create(2048);
        // Signs the original string built with the earlier date, using RSA SHA-256 with PKCS#1
        // v1.5 padding as the seal.
        var sello = rsa.SignData(System.Text.Encoding.UTF8.GetBytes(CfdiCadenaOriginal.Construir(comp, c, "2025-01-02T09:59:58")),
            HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1);

        // SelloValidoConFecha rebuilds the original string with the given date in place of Fecha,
        // so only the date used for signing verifies.
        Assert.True(ModuloFinanzas.SelloValidoConFecha("2025-01-02T09:59:58", comp, c, rsa, sello));
        Assert.False(ModuloFinanzas.SelloValidoConFecha("2025-01-02T10:00:00", comp, c, rsa, sello));
        // ClaveRegimenFiscal keeps the leading code of a "code - description" text, ClaveImpuesto
        // maps IVA to 002, and EscaparXml turns &, <, > and double quotes into entities.
        Assert.Equal("601", ModuloFinanzas.ClaveRegimenFiscal("601 - General de Ley Personas Morales"));
        Assert.Equal("002", ModuloFinanzas.ClaveImpuesto("IVA"));
        Assert.Equal("a &amp; &lt;b&gt; &quot;c&quot;", ModuloFinanzas.EscaparXml("a & <b> \"c\""));
    }

    [Fact]
    public void El_rep_se_arma_desde_su_cabecera_y_documentos_y_sus_tokens_toman_la_forma_de_pago_del_xml()
    {
        var cab = new Dictionary<string, object?> { ["Serie"] = "P", ["Folio"] = "5", ["FechaPago"] = new DateTime(2025, 3, 1, 12, 0, 0),
            ["FormaPagoP"] = "03", ["Monto"] = 116m, ["RfcEmisor"] = "AAA010101AAA", ["RfcReceptor"] = "XAXX010101000" };
        var docs = new List<IDictionary<string, object?>> { new Dictionary<string, object?> { ["IdDocumento"] = "UUID-1", ["ImpPagado"] = 116m, ["ImpSaldoAnt"] = 116m } };

        // ImpSaldoInsoluto is derived as ImpSaldoAnt − ImpPagado = 116 − 116 = 0.00. Amounts are
        // written with two decimals, and FechaPago is written in ISO form without an offset.
        var xml = XmlFacturaHelper.ConstruirXmlRepDesdeBd(cab, docs)!;
        // The payment form token is read back from the generated XML, so it reflects FormaPagoP
        // "03".
        var tokens = XmlFacturaHelper.ConstruirTokensPagoRep(xml, "1", null);

        XNamespace p = "http://www.sat.gob.mx/Pagos20";
        var docto = XDocument.Parse(xml).Descendants(p + "DoctoRelacionado").Single();
        Assert.Equal("116.00", docto.Attribute("ImpPagado")!.Value);
        Assert.Equal("0.00", docto.Attribute("ImpSaldoInsoluto")!.Value);
        Assert.Equal("2025-03-01T12:00:00", XDocument.Parse(xml).Descendants(p + "Pago").Single().Attribute("FechaPago")!.Value);
        Assert.Equal("03", tokens["__FORMA_PAGO_PAGO__"]);
        // With no related documents no REP can be built, and the result is null.
        Assert.Null(XmlFacturaHelper.ConstruirXmlRepDesdeBd(cab, new List<IDictionary<string, object?>>()));
    }

    [Fact]
    public async Task ElQrDeLaFacturaLlevaElTotalSinSeparadorDeMiles()
    {
        // A template holding only the QR placeholder, so the output is essentially the replaced QR
        // content.
        var plantilla = Path.GetTempFileName();
        try
        {
            File.WriteAllText(plantilla, "[CodigoBidimensional]");
            var html = await new PdfGeneratorService(plantilla).GenerarFacturaHtmlAsync(
                "<cfdi:Comprobante xmlns:cfdi=\"http://www.sat.gob.mx/cfd/4\" Total=\"1234.50\"/>");
            // The QR data is URL-encoded, and "tt=1234.50&" shows the total with two decimals and
            // no thousands separator.
            Assert.Contains("tt%3D1234.50%26", html);
        }
        finally { File.Delete(plantilla); }
    }
}
