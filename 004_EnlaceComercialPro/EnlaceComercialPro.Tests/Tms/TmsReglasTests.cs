/*
 * Checks TMS business rules that answer before any database work. These cover liquidation input,
 * driver app expense limits, trip editability, concept and text normalization, state codes, and
 * amount parsing from chat messages and PDF text.
 */
using EnlaceComercialPro.Modulos.Tms.Modelos;
using EnlaceComercialPro.Modulos.Tms.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Tms;

public class TmsReglasTests
{
    [Fact]
    public async Task Liquidacion_sin_operador_o_con_montos_negativos_se_rechaza_antes_de_la_base()
    {
        var liq = new TmsLiquidacionService(new SinConexion(), NullLogger<TmsLiquidacionService>.Instance);

        // A missing operator returns the whole tuple, with zero as its third item.
        Assert.Equal((false, "Seleccione un operador.", 0), await liq.CrearAsync(new TmsLiquidacionCrear(), "u"));
        var (ok, mensaje, _) = await liq.CrearAsync(new TmsLiquidacionCrear { OperadorId = 7, Anticipos = -1m }, "u");
        Assert.False(ok);
        Assert.Contains("negativos", mensaje);
    }

    [Fact]
    public void Gasto_de_la_app_pide_clave_importe_o_foto_dentro_de_tope()
    {
        // The clave corta is refused for its length, and with no importe and no third value the
        // amount is reported missing.
        Assert.Equal(ReglasMovilChofer.MsgFaltaClave, ReglasMovilChofer.ErrorGasto("corta", 100m, null, 5000m));
        Assert.Equal(ReglasMovilChofer.MsgFaltaImporte, ReglasMovilChofer.ErrorGasto("clave_larga_1", null, null, 5000m));
        Assert.NotNull(ReglasMovilChofer.ErrorGasto("clave_larga_1", 5000.01m, null, 5000m));
        // A third value of 0 triggers MsgFotoGrande.
        Assert.Equal(ReglasMovilChofer.MsgFotoGrande, ReglasMovilChofer.ErrorGasto("clave_larga_1", null, 0, 5000m));
        // An importe equal to the 5000 tope passes, while 5000.01 above it fails.
        Assert.Null(ReglasMovilChofer.ErrorGasto("clave_larga_1", 5000m, 1000, 5000m));
        // The hyphen, space, dot and slash are removed, while the underscore stays.
        Assert.Equal("abc_123", ReglasMovilChofer.LimpiarClave("a-b c_1.2/3"));
    }

    [Fact]
    public void Viaje_finalizado_cancelado_o_liquidado_no_se_edita()
    {
        Assert.Equal("Viaje no encontrado.", TmsService.MotivoNoEditable(null!));
        // Cancelled is reported ahead of liquidated when both apply.
        Assert.Equal("Está cancelado; no se puede editar.", TmsService.MotivoNoEditable(new TmsViaje { Estado = "cancelado", LiquidacionId = 3 }));
        Assert.Equal("Ya está liquidado; no se puede editar.", TmsService.MotivoNoEditable(new TmsViaje { Estado = "Creado", LiquidacionId = 3 }));
        Assert.Null(TmsService.MotivoNoEditable(new TmsViaje { Estado = "En proceso" }));
    }

    [Fact]
    public void Concepto_de_gasto_se_lleva_al_catalogo_o_a_otros()
    {
        // Matching trims the text and ignores case and accents; unknown concepts map to Otros.
        Assert.Equal("Viáticos", TmsService.NormalizarConcepto(" VIATICOS "));
        Assert.Equal("Otros", TmsService.NormalizarConcepto("llantas"));
    }

    [Fact]
    public void Referencia_y_textos_del_viaje_se_ajustan_a_sus_columnas()
    {
        // A blank referencia falls back to the second argument before uppercasing.
        Assert.Equal("TARIFA CLIENTE", TmsReglas.MayusTodos(TmsReglas.EnsureReferenciaReal("  ", "tarifa cliente")));
        Assert.Equal("abc", TmsReglas.Trunc("abcdef", 3));
        Assert.Null(TmsReglas.Trunc(null, 3));
    }

    [Fact]
    public void Estado_Mexico_es_la_clave_15_y_Mexico_DF_la_09()
    {
        Assert.Equal("15", EstadosMx.Codigo("Mexico"));
        Assert.Equal("09", EstadosMx.Codigo("Mexico DF"));
    }

    [Fact]
    public void Gasto_por_WhatsApp_reconoce_el_importe_del_mensaje()
    {
        Assert.Equal((850m, false), TmsChoferGastoService.ParsearImporte("Diesel 850"));
        // In chat text the comma is read as the decimal separator, so 85,50 becomes 85.5.
        Assert.Equal((85.5m, false), TmsChoferGastoService.ParsearImporte("Caseta $85,50"));
    }

    [Fact]
    public void Comprobante_PDF_lee_el_importe_con_separador_de_miles()
    {
        // ImporteDeTexto is private and static, so it is reached through reflection; renaming it
        // breaks the test at run time with a null method.
        var m = typeof(TmsAdjuntoService).GetMethod("ImporteDeTexto",
            System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Static)!;
        // Here the comma is a thousands separator, unlike in the chat parser above.
        Assert.Equal(1500.00m, (decimal?)m.Invoke(null, new object[] { "Total: $1,500.00 MXN" }));
    }

    private sealed class SinConexion : IConnectionStringAccessor
    {
        public string GetConexionIBC() => "";
    }
}
