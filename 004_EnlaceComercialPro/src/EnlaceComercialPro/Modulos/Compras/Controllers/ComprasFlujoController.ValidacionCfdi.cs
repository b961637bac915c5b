/*
 * Runs a chain of admission checks on a parsed invoice. Each check returns null when it passes, or
 * a message when it fails, so callers treat null as accepted. ValidarCfdiAdmision runs the checks
 * in a fixed order and stops at the first message. Only the supplier-rules check collects several
 * failures and joins them into one message. A separate helper records a supplier purchase price
 * through ComprasFlujoService, logging and swallowing any error so that recording a price never
 * interrupts the caller.
 */
using System.IO.Compression;
using System.Xml.XPath;
using Dapper;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Compras.Modelos;
using EnlaceComercialPro.Modulos.Compras.Servicios;
using EnlaceComercialPro.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http.Headers;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

public partial class ComprasFlujoController : ControllerBase
{
    private async Task MarcarSelProvAsync(SqlConnection db, long supplierId, long productoId,
        double precio, double? precioPrev, string vigencia, string unidad, double? minimo,
        string moneda, string origen)
    {
        try
        {
            // An empty or unparsable vigencia becomes null rather than an error, and a parsed
            // value keeps only its date, so a value with a time of day is stored as midnight of
            // that day.
            var vig = DateTime.TryParse(vigencia, out var fechaVigencia) ? (DateTime?)fechaVigencia.Date : null;
            // Blank moneda and origen fall back to USD and CFDI. The current user name, or an
            // empty string when there is none, is passed along.
            var mon = string.IsNullOrWhiteSpace(moneda) ? "USD" : moneda;
            var org = string.IsNullOrWhiteSpace(origen) ? "CFDI" : origen;
            await ComprasFlujoService.MarcarSelProvAsync(db, supplierId, productoId, precio, precioPrev,
                vig, unidad, minimo, mon, org, User?.Identity?.Name ?? "");
        }
        catch (Exception ex)
        {
            // Any exception from the service call is logged as a warning and not rethrown.
            _logger.LogWarning(ex, "No se pudo marcar Supplier.sel_precio_compra supplierId={Supplier} productoId={Producto}");
        }
    }

    /// <summary>El RFC emisor del CFDI debe coincidir con el RFC registrado del proveedor.</summary>
    private async Task<string?> ValidarEmisorProveedor(SqlConnection db, CfdiDatos c, long provId, string contexto)
    {
        // A non-positive supplier id is rejected before any database lookup.
        if (provId <= 0)
        {
            return nsj.dltz(31227);
        }
        RfcEntidadFila? fila = await ComprasFlujoService.CargarRfcProveedorAsync(db, provId);
        // Values are trimmed and compared ignoring case, so the issuer passes if it equals either
        // Num or Key. A missing row behaves like a row with both values empty.
        var rfcCfdi = (c.RfcEmisor ?? "").Trim();
        var num = (fila?.Num ?? "").Trim();
        var key = (fila?.Key ?? "").Trim();
        // A supplier with neither value registered rejects the invoice instead of skipping the
        // check.
        if (num.Length == 0 && key.Length == 0)
        {
            return nsj.dltz(31228) + contexto + nsj.dltz(31229);
        }
        if (rfcCfdi.Length == 0
            || (!string.Equals(num, rfcCfdi, StringComparison.OrdinalIgnoreCase)
            && !string.Equals(key, rfcCfdi, StringComparison.OrdinalIgnoreCase)))
        {
            // The message quotes Num when it is present and Key otherwise.
            return nsj.dltz(31230) + c.RfcEmisor + nsj.dltz(31231) + contexto + nsj.dltz(31232)
                + (num.Length > 0 ? num : key) + nsj.dltz(31233);
        }
        return null;
    }

    /// <summary>Admisión de CFDI: UUID, tipo, moneda, receptor, emisor, estatus SAT y requisitos del proveedor.</summary>
    private async Task<string?> ValidarCfdiAdmision(SqlConnection db, CfdiDatos c, long provId, string contexto,
        bool validarEmisor, bool satFailClosed)
    {
        // Local checks run before the tax-authority query and the supplier-rule lookups, so an
        // invoice that fails early never triggers those calls.
        if (string.IsNullOrWhiteSpace(c.Uuid))
        {
            return nsj.dltz(30786);
        }
        // The type must equal a fixed text from nsj.dltz exactly, with a case-sensitive
        // comparison.
        if (c.TipoComprobante != nsj.dltz(22313))
        {
            return nsj.dltz(30787) + c.TipoComprobante + nsj.dltz(31234);
        }
        var error = ValidarMonedaMxn(c);
        if (error != null)
        {
            return error;
        }
        error = await ValidarReceptorEmpresa(c);
        if (error != null)
        {
            return error;
        }
        // Issuer matching is optional, but provId is still used below to load the supplier's
        // requirements.
        if (validarEmisor)
        {
            error = await ValidarEmisorProveedor(db, c, provId, contexto);
            if (error != null)
            {
                return error;
            }
        }
        error = await ValidarSatVigente(c, satFailClosed);
        if (error != null)
        {
            return error;
        }
        var requisitos = await CargarRequisitosCFDI(db, provId);
        error = await ValidarRequisitosCFDI(db, requisitos, c);
        if (error != null)
        {
            return error;
        }
        return null;
    }

    /// <summary>Receptor del CFDI: debe ser uno de los RFC de la empresa activa.</summary>
    private async Task<string?> ValidarReceptorEmpresa(CfdiDatos c)
    {
        // If the active company has no registered values, every invoice is refused.
        var (empresa, rfcs) = await EmpresaRfcActiva();
        if (rfcs.Count == 0)
        {
            return nsj.dltz(31235);
        }
        // The receiver is trimmed and upper-cased before the Contains lookup against the company's
        // values.
        var rfcReceptor = (c.RfcReceptor ?? "").Trim().ToUpperInvariant();
        if (!rfcs.Contains(rfcReceptor))
        {
            return nsj.dltz(31236) + c.RfcReceptor + nsj.dltz(21750) + empresa + nsj.dltz(31237);
        }
        return null;
    }

    /// <summary>Requisitos configurados por proveedor: uso, método y forma de pago, EFOS y opinión de cumplimiento.</summary>
    private async Task<string?> ValidarRequisitosCFDI(SqlConnection db, RequisitosCfdi req, CfdiDatos cfdi)
    {
        // A null requirement set, or one reporting nothing configured, passes.
        if (req == null || !req.Any)
        {
            return null;
        }
        // Every rule is evaluated and every failure collected, unlike the admission chain, which
        // stops at the first failure.
        var faltas = new List<string>();
        // Bloquear adds a failure no matter what the invoice contains.
        if (req.Bloquear)
        {
            faltas.Add(nsj.dltz(31238));
        }
        // Each payment rule applies only when it is configured. It compares the trimmed invoice
        // value ignoring case, so a null invoice value fails a configured rule.
        if (!string.IsNullOrWhiteSpace(req.UsoCfdi)
            && !string.Equals(req.UsoCfdi, cfdi.UsoCfdi?.Trim(), StringComparison.OrdinalIgnoreCase))
        {
            faltas.Add(nsj.dltz(31239) + req.UsoCfdi + nsj.dltz(31240) + cfdi.UsoCfdi + nsj.dltz(8495));
        }
        if (!string.IsNullOrWhiteSpace(req.MetodoPago)
            && !string.Equals(req.MetodoPago, cfdi.MetodoPago?.Trim(), StringComparison.OrdinalIgnoreCase))
        {
            faltas.Add(nsj.dltz(31241) + req.MetodoPago + nsj.dltz(31240) + cfdi.MetodoPago + nsj.dltz(8495));
        }
        if (!string.IsNullOrWhiteSpace(req.FormaPago)
            && !string.Equals(req.FormaPago, cfdi.FormaPago?.Trim(), StringComparison.OrdinalIgnoreCase))
        {
            faltas.Add(nsj.dltz(31242) + req.FormaPago + nsj.dltz(31240) + cfdi.FormaPago + nsj.dltz(8495));
        }
        // The EFOS check runs only when it is enabled, a blocking list exists and the invoice
        // names an issuer.
        if (req.ValidarEfos && req.EfosBloqueo.Length > 0 && !string.IsNullOrWhiteSpace(cfdi.RfcEmisor))
        {
            var (consultado, sit) = await EfosSituacionEstricta(db, cfdi.RfcEmisor);
            // A lookup that could not be made counts as a failure, so this check fails closed
            // whatever the caller's SAT setting.
            if (!consultado)
            {
                faltas.Add(nsj.dltz(31243) + cfdi.RfcEmisor + nsj.dltz(31244));
            }
            else if (!string.IsNullOrEmpty(sit)
                && req.EfosBloqueo.Any(s => string.Equals(s, sit, StringComparison.OrdinalIgnoreCase)))
            {
                faltas.Add(nsj.dltz(29950) + cfdi.RfcEmisor + nsj.dltz(31245) + sit + nsj.dltz(31246));
            }
        }
        if (req.OpinionRequerida)
        {
            // The opinion must match a fixed text. It then needs a validity date of today or
            // later: a date of today passes and yesterday fails.
            if (!string.Equals(req.OpinionSentido, nsj.dltz(30916), StringComparison.OrdinalIgnoreCase))
            {
                faltas.Add(nsj.dltz(31247)
                    + (string.IsNullOrWhiteSpace(req.OpinionSentido) ? nsj.dltz(31248) : req.OpinionSentido)
                    + nsj.dltz(8495));
            }
            else if (!req.OpinionVigencia.HasValue)
            {
                faltas.Add(nsj.dltz(31249));
            }
            else if (req.OpinionVigencia.Value.Date < DateTime.Today)
            {
                faltas.Add(nsj.dltz(31250) + req.OpinionVigencia.Value.ToString(nsj.dltz(3677)));
            }
        }
        // All failures are joined with a separator into a single message with a fixed prefix and
        // suffix.
        return faltas.Count > 0
            ? nsj.dltz(31251) + string.Join(nsj.dltz(11886), faltas) + nsj.dltz(8915)
            : null;
    }

    /// <summary>Estatus SAT del CFDI; si el servicio no responde, rechaza solo con failClosed.</summary>
    private async Task<string?> ValidarSatVigente(CfdiDatos c, bool failClosed)
    {
        var (consultado, estado) = await ConsultarEstatusSAT(c.RfcEmisor, c.RfcReceptor, c.Total, c.Uuid);
        if (consultado)
        {
            // One reported status passes and a second gets its own message naming the UUID. Any
            // other reported status is rejected with the status quoted.
            if (string.Equals(estado, nsj.dltz(3849), StringComparison.OrdinalIgnoreCase))
            {
                return null;
            }
            if (string.Equals(estado, nsj.dltz(11243), StringComparison.OrdinalIgnoreCase))
            {
                return nsj.dltz(31252) + c.Uuid + nsj.dltz(31253);
            }
            return nsj.dltz(31254) + estado + nsj.dltz(31255) + c.Uuid + nsj.dltz(31256);
        }
        // When the query could not be made, failClosed decides the outcome: reject, or log a
        // warning with the UUID and accept.
        if (failClosed)
        {
            return nsj.dltz(31257) + c.Uuid + nsj.dltz(9085);
        }
        _logger.LogWarning(nsj.dltz(31258), c.Uuid);
        return null;
    }
}
