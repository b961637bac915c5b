/*
 * Exercises the module's counter-receipt, finance and account-statement controllers, plus the
 * ResourceAuthorization and VCR_Cliente helpers, on branches that answer before any database work.
 * SinEmpresa supplies empty connection data and HttpContext carries no user unless a test adds
 * one, so each call must be decided by input checks alone. Result values are read by property name
 * because the controllers return untyped objects.
 */
using System.Security.Claims;
using EnlaceComercialPro.Modulos.Finanzas.Controllers;
using EnlaceComercialPro.Modulos.Finanzas.Modelos;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging.Abstractions;
using ModuloContraRecibo = EnlaceComercialPro.Modulos.Finanzas.Controllers.ContraReciboController;
using ModuloFinanzas = EnlaceComercialPro.Modulos.Finanzas.Controllers.FinanzasController;

namespace EnlaceComercialPro.Tests.Finanzas;

/// <summary>The module's counter-receipt, finance and account-statement controllers where they work before the database.</summary>
public class ModuloFinanzasControladoresTests
{
    /// <summary>
    /// Company context with empty connection strings; the tested branches end at validation before
    /// a connection is needed.
    /// </summary>
    private sealed class SinEmpresa : ICompanyContext
    {
        public string ConnectionString => "";
        public string EmpresaActual => "";
        public string GetConnectionStringFor(string empresaId) => "";
    }

    /// <summary>
    /// rutaDocumentos becomes AppConfiguration:RutaDocumentosXml; when null the key has no value.
    /// </summary>
    private static ModuloContraRecibo ContraRecibo(string? rutaDocumentos = null) => new(
        new ConfigurationBuilder().AddInMemoryCollection(new Dictionary<string, string?> { ["AppConfiguration:RutaDocumentosXml"] = rutaDocumentos }).Build(),
        null!, NullLogger<ModuloContraRecibo>.Instance, new SinEmpresa())
    {
        ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext() }
    };

    /// <summary>
    /// Empty configuration and null data dependencies: only request validation in the finance
    /// controller can run.
    /// </summary>
    private static ModuloFinanzas Finanzas() => new(new ConfigurationBuilder().Build(), null!, null!, NullLogger<ModuloFinanzas>.Instance);

    private static object? Prop(object? o, string nombre) => o!.GetType().GetProperty(nombre)!.GetValue(o);

    [Fact]
    public async Task Confirmar_un_pago_parcial_sin_monto_a_aplicar_se_rechaza()
    {
        // A MontoAplicar of 0 fails the rule that the amount must be greater than zero.
        var r = await ContraRecibo().ConfirmarPagoParcial(new PagoParcialRequest { IdContraRecibo = 5, MontoAplicar = 0m, ReferenciaPago = "REF" });

        Assert.Equal("El monto a aplicar debe ser mayor a 0.", Prop(Assert.IsType<BadRequestObjectResult>(r).Value, "mensaje"));
    }

    [Fact]
    public async Task Registrar_un_pago_con_fecha_futura_se_rechaza()
    {
        // A payment date three days ahead is future and gets the invalid-date message.
        var r = await ContraRecibo().RegistrarPago(new PagoParcialRequest { Monto = 10m, FechaPago = DateTime.Today.AddDays(3).ToString("yyyy-MM-dd") });

        Assert.Equal("Fecha de pago inválida.", Prop(Assert.IsType<BadRequestObjectResult>(r).Value, "mensaje"));
    }

    [Fact]
    public async Task Descargar_un_archivo_fuera_de_la_carpeta_de_documentos_se_rechaza()
    {
        var docs = Directory.CreateTempSubdirectory("ecp-cr").FullName;
        try
        {
            // A relative path that climbs out of the configured folder gets BadRequest "Ruta
            // inválida".
            var r = await ContraRecibo(docs).DescargarArchivo("../../etc/hostname");

            Assert.Equal("Ruta inválida", Assert.IsType<BadRequestObjectResult>(r).Value);
        }
        finally { Directory.Delete(docs, true); }
    }

    [Fact]
    public async Task Un_usuario_externo_solo_alcanza_los_archivos_de_contrarecibos()
    {
        var externo = new ClaimsPrincipal(new ClaimsIdentity(new[] { new Claim("ClienteId", "7") }, "prueba"));

        // An identity without a ClienteId claim is allowed here. A user with ClienteId is limited
        // to contrarecibo files, and an encoded slash plus ".." does not get out of that area.
        Assert.True(await ResourceAuthorization.TieneAccesoAsync("", new ClaimsPrincipal(new ClaimsIdentity()), "Facturas/F-1.pdf"));
        Assert.False(await ResourceAuthorization.TieneAccesoAsync("", externo, "Facturas/F-1.pdf"));
        Assert.False(await ResourceAuthorization.TieneAccesoAsync("", externo, "CR%2F..%2Fotro.pdf"));
        // The ClienteId claim wins over the fallback value 99.
        Assert.Equal(7L, ResourceAuthorization.ClienteIdDelUsuario(externo, 99));
    }

    [Fact]
    public void El_enlace_del_pdf_del_cliente_se_resuelve_contra_su_pagina()
    {
        var cliente = new VCR_Cliente { CRPDF = "https://cliente.example/portal/cr.html", Cliente = "ACME" };

        // The index.html link is passed over, and the relative PDF link is resolved against the
        // CRPDF page, with ".." climbing one folder; HTML with no link gives null.
        Assert.Equal("https://cliente.example/docs/CR-15.pdf", cliente.CrpDestinoLink("<a href='index.html'>x</a><a href=\"../docs/CR-15.pdf\">CR</a>"));
        Assert.Null(cliente.CrpDestinoLink("<p>sin enlaces</p>"));
    }

    [Fact]
    public async Task Conciliar_sin_movimiento_o_pago_se_rechaza()
    {
        // IdMovBanco 0 counts as no bank movement, and an empty bulk list is refused too.
        Assert.IsType<BadRequestObjectResult>(await Finanzas().ConciliarAsync(new ConciliacionRequest { IdMovBanco = 0, IdPagoRecibido = 3 }));
        Assert.IsType<BadRequestObjectResult>(await Finanzas().ConciliacionBulk(new List<ConciliacionRequest>()));
    }

    [Fact]
    public async Task El_estado_de_cuenta_propio_sin_cliente_en_la_sesion_no_se_consulta()
    {
        var c = new EstadoCuentaClienteController(new SinEmpresa(), NullLogger<EstadoCuentaClienteController>.Instance)
        {
            ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext() }
        };

        // Without ClienteId in the session, the own statement answers with a 401 ContentResult and
        // no query is run.
        var r = Assert.IsType<ContentResult>(await c.MiEstadoCuenta("2025-01-01", "2025-01-31", null));

        Assert.Equal(401, r.StatusCode);
    }
}
