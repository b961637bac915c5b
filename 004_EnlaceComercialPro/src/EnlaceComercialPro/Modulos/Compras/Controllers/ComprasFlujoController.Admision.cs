/*
 * Members of ComprasFlujoController that the ValidacionCfdi piece (CFDI admission rules) calls and that stand in no
 * piece, written from their callers and joined to what the built pieces already do: the company's
 * RFCs (ObtenerRfcsEmpresaAsync), the SAT status query (ConsultarEstadoSatAsync), the peso check
 * (MonedaEsPesos) and the requirements the module stores (ComprasCfdiRequisitosDatos: the supplier's
 * row over the global settings that config-bootstrap reads).
 */
using System.Globalization;
using EnlaceComercialPro.Modulos.Compras.Datos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

public partial class ComprasFlujoController
{
    private Task<(string, HashSet<string>)> EmpresaRfcActiva() => ObtenerRfcsEmpresaAsync();

    private Task<(bool, string)> ConsultarEstatusSAT(string rfcEmisor, string rfcReceptor, decimal total, string uuid) =>
        ConsultarEstadoSatAsync(uuid, rfcEmisor, rfcReceptor, total.ToString("0.00####", CultureInfo.InvariantCulture));

    private static string? ValidarMonedaMxn(CfdiDatos c) =>
        MonedaEsPesos(c.Moneda) ? null : "El CFDI debe estar en pesos MXN (trae " + c.Moneda + ").";

    private static async Task<RequisitosCfdi> CargarRequisitosCFDI(SqlConnection db, long provId)
    {
        var cfg = await ComprasCfdiRequisitosDatos.ConfiguracionAsync(db);
        string Valor(string clave) => (cfg.FirstOrDefault(c => c.Clave == clave)?.Valor ?? "").Trim();
        var prov = provId > 0 ? await ComprasCfdiRequisitosDatos.DelProveedorAsync(db, provId) : null;
        var situaciones = Valor("ComprasFlujoEfosSituaciones");
        return new RequisitosCfdi
        {
            FormaPago = prov?.ReqFormaPago ?? NullIfEmpty(Valor("ComprasFlujoFormaPago")),
            UsoCfdi = prov?.ReqUsoCFDI ?? NullIfEmpty(Valor("ComprasFlujoUsoCFDI")),
            MetodoPago = prov?.ReqMetodoPago ?? NullIfEmpty(Valor("ComprasFlujoMetodoPago")),
            ValidarEfos = Valor("ComprasFlujoEfos") == "1",
            EfosBloqueo = (situaciones.Length == 0 ? "Definitivo" : situaciones)
                .Split(',', StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries),
            OpinionRequerida = Valor("ComprasFlujoOpinion32D") == "1",
            OpinionSentido = prov?.Opinion32D,
            OpinionVigencia = prov?.Opinion32DVigencia,
        };
    }
}
