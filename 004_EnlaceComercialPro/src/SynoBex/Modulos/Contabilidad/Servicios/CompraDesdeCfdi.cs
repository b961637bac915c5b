/*
 * Turns a supplier CFDI into a CompraCfdi purchase and decides whether it can be posted
 * automatically, without touching the database or the network. ValidarRegistro screens stored
 * header data. AplicarXml fills the purchase from the stamped XML, or AplicarPartidas fills it
 * from SAT line items, and Validar then checks the filled purchase. Each step reports a failure as
 * a RechazoCompraCfdi with a code and a message, and null means go on. AplicarXml and
 * AplicarPartidas only append to c.Lineas and raise flags, so within this code Validar is the step
 * that acts on TieneImpuestoNoSoportado.
 */
using System.Globalization;
using System.Xml.Linq;
using EnlaceComercialPro.Modulos.Contabilidad.Servicios;

namespace SynoBex.Modulos.Contabilidad.Servicios;

/// <summary>
/// Lógica pura (sin BD ni red) para el alta de compra desde un CFDI de proveedor: rellenar
/// los campos del registro extrayendo los datos del XML o de las partidas del SAT, y validar
/// el resultado antes de registrarlo.
/// </summary>
public static class CompraDesdeCfdi
{
    public const string MsgReceptorDistinto = "El CFDI no está dirigido a esta empresa (el RFC receptor es distinto).";
    public const string MsgSoloIngreso      = "Solo se pueden registrar CFDI de tipo Ingreso (I). Las notas de crédito y otros tipos deben registrarse en BriteVex.";
    public const string MsgMonedaExtranjera = "Por ahora las facturas en moneda extranjera deben registrarse en BriteVex.";

    // Namespaces CFDI 4.0 y 3.3 (el SAT acepta ambos).
    private static readonly XNamespace CfdiNs = "http://www.sat.gob.mx/cfd/4";
    private static readonly XNamespace CfdiNs33 = "http://www.sat.gob.mx/cfd/3";
    private static readonly XNamespace TfdNs = "http://www.sat.gob.mx/TimbreFiscalDigital";

    /// <summary>Validaciones previas a consultar/registrar: mismo receptor que la empresa
    /// y solo CFDI I/MXN. Devuelve el rechazo o null si pasa; no toca el SAT ni la BD.</summary>
    public static RechazoCompraCfdi? ValidarRegistro(string rfcReceptorBd, string tipoBd, string monedaBd, string rfcEmpresa)
    {
        // RFCs are compared ordinally, so the stored receptor and the company RFC must already
        // match in case and spacing.
        if (!string.Equals(rfcReceptorBd, rfcEmpresa, StringComparison.Ordinal))
            return new RechazoCompraCfdi(403, MsgReceptorDistinto, false);
        if (!tipoBd.StartsWith("I", StringComparison.Ordinal))
            return new RechazoCompraCfdi(409, MsgSoloIngreso, false);
        // An empty currency is accepted as if it were MXN.
        if (monedaBd != "" && monedaBd != "MXN")
            return new RechazoCompraCfdi(409, MsgMonedaExtranjera, false);
        return null;
    }

    /// <summary>Aplica a la compra todo lo que da el XML (sin red ni BD): receptor == RFC de la
    /// empresa, tipo I y MXN, y lista las líneas con el IVA.
    /// <c>uuid</c> es el folio SAT consultado, que debe aparecer en el TimbreFiscalDigital.
    /// Devuelve el rechazo si el XML no es un CFDI válido, no corresponde al comprobante o no pasa los filtros;
    /// <c>null</c> si se aplicó.</summary>
    public static RechazoCompraCfdi? AplicarXml(XDocument doc, string uuid, string rfcEmpresa, CompraCfdi c)
    {
        // Tries the CFDI 4.0 namespace first and then 3.3, and every later element lookup reuses
        // the namespace of the root that was found.
        var root = doc.Element(CfdiNs + "Comprobante") ?? doc.Element(CfdiNs33 + "Comprobante");
        if (root == null)
            return new RechazoCompraCfdi(409, "El comprobante del SAT no es un CFDI válido.", false);
        XNamespace ns = root.Name.Namespace;

        // A missing Complemento or stamp gives an empty UUID. The comparison ignores case, so an
        // uppercase and a lowercase folio match.
        var tfdUuid = (root.Element(ns + "Complemento")?.Element(TfdNs + "TimbreFiscalDigital")?.Attribute("UUID")?.Value ?? "").Trim();
        if (!string.Equals(tfdUuid, uuid, StringComparison.OrdinalIgnoreCase))
            return new RechazoCompraCfdi(409, "El XML recibido del SAT no corresponde al comprobante consultado.", false);

        var rfcReceptor = (root.Element(ns + "Receptor")?.Attribute("Rfc")?.Value ?? "").Trim().ToUpperInvariant();
        // The XML RFC is trimmed and uppercased but rfcEmpresa is compared as given, so the caller
        // must pass it trimmed and uppercased.
        if (rfcReceptor != rfcEmpresa)
            return new RechazoCompraCfdi(403, MsgReceptorDistinto, false);

        // Mismos filtros que la ruta no-SAT (ValidarRegistro): solo facturas I en MXN.
        var tipo = (root.Attribute("TipoDeComprobante")?.Value ?? "").Trim().ToUpperInvariant();
        if (tipo != "I")
            return new RechazoCompraCfdi(409, MsgSoloIngreso, false);
        // A missing Moneda attribute counts as MXN, which matches the empty-currency rule in
        // ValidarRegistro.
        var moneda = (root.Attribute("Moneda")?.Value ?? "MXN").Trim().ToUpperInvariant();
        if (moneda != "MXN")
            return new RechazoCompraCfdi(409, MsgMonedaExtranjera, false);

        var emisor = root.Element(ns + "Emisor");
        var rfcEmisor = (emisor?.Attribute("Rfc")?.Value ?? "").Trim().ToUpperInvariant();
        // Emisor data overwrites the purchase only when present, so any value already set is kept.
        if (rfcEmisor != "") c.RfcEmisor = rfcEmisor;
        var nombreEmisor = (emisor?.Attribute("Nombre")?.Value ?? "").Trim();
        if (nombreEmisor != "") c.NombreEmisor = nombreEmisor;

        // Serie and Folio also keep their earlier values when the attribute is absent.
        c.Serie = (root.Attribute("Serie")?.Value ?? c.Serie).Trim();
        c.Folio = (root.Attribute("Folio")?.Value ?? c.Folio).Trim();
        // A missing or unparsable Fecha leaves c.Fecha unchanged.
        if (DateTime.TryParse(root.Attribute("Fecha")?.Value, CultureInfo.InvariantCulture, DateTimeStyles.None, out var f))
            c.Fecha = f;
        c.Total = DecAttr(root, "Total");
        c.SubTotal = DecAttr(root, "SubTotal");

        // El IVA viene línea por línea en el desglose del XML. Se marca la falta de soporte si hay
        // retenciones o impuestos distintos del IVA ⇒ fallback BriteVex (nunca un insert parcial).
        c.Descuento = DecAttr(root, "Descuento");
        // A missing header Impuestos element reads as 0 and does not set the flag.
        if (DecAttr(root.Element(ns + "Impuestos"), "TotalImpuestosRetenidos") > 0)
            c.TieneImpuestoNoSoportado = true;

        foreach (var n in root.Element(ns + "Conceptos")?.Elements(ns + "Concepto") ?? Enumerable.Empty<XElement>())
        {
            var importe = DecAttr(n, "Importe");
            var cant = DecAttr(n, "Cantidad");
            var desc = DecAttr(n, "Descuento");
            // Example: Importe 1000, Descuento 100 and Cantidad 3 give Base 900 and Precio 300.
            var brutoCpto = importe - desc;         // importe del concepto ya sin su descuento
            decimal tasaIva = 0m;

            var imps = n.Element(ns + "Impuestos");
            // Only a Traslado with Impuesto 002 and TipoFactor Tasa sets the rate, and if several
            // appear the last one wins. IVA with any other factor leaves the rate at 0, for
            // example "0.160000" as Tasa becomes 16.
            foreach (var tr in imps?.Element(ns + "Traslados")?.Elements(ns + "Traslado") ?? new List<XElement>())
            {
                var impuesto = tr.Attribute("Impuesto")?.Value ?? "";
                var tf = tr.Attribute("TipoFactor")?.Value ?? "";
                if (impuesto == "002")
                {
                    // IVA: TasaOCuota viene como fracción decimal ("0.160000"); se maneja en % en el registro.
                    if (tf == "Tasa")
                        tasaIva = DecAttr(tr, "TasaOCuota") * 100;
                }
                else if (tf != "Exento")
                {
                    // IEPS u otros impuestos: se registran en BriteVex, no se inventa desglose.
                    c.TieneImpuestoNoSoportado = true;
                }
            }
            if (imps != null)
            {
                var rets = imps.Element(ns + "Retenciones");
                if (rets != null && rets.Elements(ns + "Retencion").Any())
                    c.TieneImpuestoNoSoportado = true;
            }
            // A zero or missing Cantidad is treated as 1 so the unit-price division cannot divide
            // by zero, and the line then carries the whole amount as its price.
            if (cant == 0) cant = 1;

            // Lines are appended to c.Lineas and never cleared, so any lines already present
            // remain.
            c.Lineas.Add(new LineaCompra
            {
                Clave = (n.Attribute("NoIdentificacion")?.Value ?? "").Trim(),
                Descripcion = (n.Attribute("Descripcion")?.Value ?? "").Trim(),
                Cantidad = cant,
                Precio = Math.Round(brutoCpto / cant, 6),
                Base = brutoCpto,
                TasaIva = tasaIva
            });
        }
        // Reaching here means the purchase was filled even if the unsupported-tax flag was set,
        // and Validar rejects it later.
        return null;
    }

    /// <summary>Aplica a la compra las partidas por concepto que devuelve el SAT
    /// (<see cref="PartidaCfdiSat"/>), con su tasa de IVA. Si el encabezado trae descuento
    /// se marca <c>TieneImpuestoNoSoportado</c>.</summary>
    public static void AplicarPartidas(IEnumerable<PartidaCfdiSat> items, CompraCfdi c)
    {
        foreach (var x in items)
        {
            var cant = x.Cantidad ?? 0m;
            var importe = x.Importe ?? 0m;
            // When Importe is missing or not positive it is rebuilt as quantity times unit price,
            // for example 2 × 50 = 100.
            if (importe <= 0m) importe = cant * (x.ValorUnitario ?? 0m);

            // La tasa del SAT (IVAPerc fracción 0.16 o porcentaje 16) → % que usa el registro.
            var tasa = x.IVAPerc ?? 0m;
            // Values strictly between 0 and 1 are read as fractions, so 0.16 becomes 16 while 16
            // stays 16.
            if (tasa > 0m && tasa < 1m) tasa *= 100m;

            if (cant == 0) cant = 1;

            c.Lineas.Add(new LineaCompra
            {
                Clave = (x.ClaveProdServ ?? "").Substring(0, Math.Min(255, (x.ClaveProdServ ?? "").Length)),
                Descripcion = (x.Descripcion ?? "").Substring(0, Math.Min(255, (x.Descripcion ?? "").Length)),
                Cantidad = cant,
                Precio = Math.Round(importe / cant, 6),
                Base = importe,
                TasaIva = tasa
            });
        }
        // The discount check runs after the loop and only when lines exist, so a purchase with no
        // lines is left to the no-concepts rejection in Validar.
        if (c.Descuento > 0 && c.Lineas.Count > 0)
            c.TieneImpuestoNoSoportado = true;
    }

    /// <summary>Validaciones que siguen aplicando: hay al menos una línea, total>0, no hay impuesto
    /// no soportado, y BaseTotal+IvaTotal cuadra con Total (1¢ por línea; sin tope absoluto para que
    /// 200+ líneas del XML no choquen). Devuelve el rechazo o <c>null</c> si todo cuadra.</summary>
    public static RechazoCompraCfdi? Validar(CompraCfdi c)
    {
        // Checks run in a fixed order and the first failure is returned, so an empty purchase
        // reports missing concepts even if other checks would also fail.
        if (c.Lineas.Count == 0)
            return new RechazoCompraCfdi(502, "El comprobante del SAT no trae conceptos; no es posible registrarlo automáticamente.", false);

        if (c.Total == 0)
            return new RechazoCompraCfdi(502, "El Total del CFDI no puede ser 0 para registrar la compra automáticamente.", false);

        if (c.TieneImpuestoNoSoportado)
            return new RechazoCompraCfdi(502, "El CFDI incluye impuestos, retenciones o descuentos que por ahora deben registrarse en BriteVex.", false);

        // Example: with 3 lines the tolerance is 0.03. BaseTotal 1000 plus IvaTotal 160 against a
        // Total of 1160.02 passes, while 1160.05 fails. This is the only rejection built with true
        // as its last argument.
        var tolerancia = 0.01m * c.Lineas.Count;
        if (Math.Abs((c.BaseTotal + c.IvaTotal) - c.Total) > tolerancia)
            return new RechazoCompraCfdi(502, "Los conceptos del CFDI no cuadran con el Total del comprobante; deben registrarse en BriteVex.", true);

        // Por coherencia con el flujo actual, el RFC del proveedor es obligatorio.
        if (string.IsNullOrEmpty(c.RfcEmisor))
            return new RechazoCompraCfdi(502, "El comprobante del SAT no trae RFC del proveedor.", false);
        return null;
    }

    // ── Auxiliares (conversión segura de valores) ─────────────────────────────

    /// <summary>"1777.600000" → 1777.600000m. Tolera null/DBNull y formatos no numéricos (cae a 0).</summary>
    public static decimal Dec(object? v)
    {
        // null and DBNull both give 0, and so does any value Convert cannot turn into a decimal,
        // such as non-numeric text or an overflowing number.
        if (v is null || v is DBNull) return 0m;
        try { return Convert.ToDecimal(v, CultureInfo.InvariantCulture); }
        catch (Exception) { return 0m; }
    }

    /// <summary>
    /// Parses with the invariant culture and float style, so a dot is the decimal separator and
    /// exponents are accepted. A missing element, a missing attribute or bad text gives 0.
    /// </summary>
    public static decimal DecAttr(XElement? e, string attr)
        => decimal.TryParse(e?.Attribute(attr)?.Value, NumberStyles.Float, CultureInfo.InvariantCulture, out var d) ? d : 0m;

    /// <summary>Normaliza object?→string: vacío cuando no hay valor, resto trimeado.</summary>
    public static string Str(object? v)
        => (v is null || v is DBNull) ? "" : (Convert.ToString(v, CultureInfo.InvariantCulture) ?? "").Trim();
}
