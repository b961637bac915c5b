/*
 * Builds the journal lines for a customer payment from a list of configured line rules and the
 * payment's applied invoices, with no database access. Armar first rejects a payment with no
 * invoices, or one whose cent-rounded total differs from the sum of its cent-rounded invoice
 * payments. It then walks the rules in Orden order, picks each amount by its source code and books
 * it on the debit or credit side. ConceptoCabecera and the local Concepto pass serie and folio
 * only when exactly one invoice exists. ParsearCuenta splits a stored account text into digits and
 * an uppercase alias.
 */
namespace EnlaceComercialPro.Modulos.Facturacion.Servicios;

/// <summary>
/// Motor puro del armado de la póliza contable de un cobro. Implementa el párrafo 9
/// del requirement-04-contabilidad-total.md.
///
/// Es estático y sin dependencias para poder probarse sin base de datos.
/// </summary>
public static partial class PolizaCobroReglas
{
    /// <summary>Fuente del importe: el total del cobro.</summary>
    public const int FuenteTotal = 20;
    /// <summary>Fuente del importe: la aplicación sobre la factura (<c>imp_pagado</c>).</summary>
    public const int FuentePagadoFactura = 27;
    /// <summary>Fuente del importe: el anticipo.</summary>
    public const int FuenteAnticipo = 28;
    /// <summary>Fuente del importe: el IVA del pago (párrafo 9 de contabilidad-total.md).</summary>
    public const int FuenteIva = 24;
    /// <summary>Fuente del importe: el IVA no asignado.</summary>
    public const int FuenteIvaNoAsignado = 25;
    /// <summary>Fuente del importe: la parte cambiaria del pago.</summary>
    public const int FuenteCambiaria = 23;

    /// <summary>Redondea a centavos con punto medio alejado de cero.</summary>
    private static decimal Cent(decimal x) => decimal.Round(x, 2, MidpointRounding.AwayFromZero);

    /// <summary>
    /// Suma el IVA del pago: cada factura aporta su IVA redondeado a centavos y el del pago es la
    /// suma de esos redondeos.
    /// </summary>
    public static decimal IvaDelPago(IEnumerable<decimal> ivaPorFactura) => ivaPorFactura.Sum(Cent);

    /// <summary>
    /// Resuelve la plantilla de la cabecera con la primera factura; con varias facturas, serie y folio van vacíos.
    /// </summary>
    public static string ConceptoCabecera(string plantilla, Cobro c)
    {
        var f1 = c.Facturas.FirstOrDefault();
        // With no invoices f1 is null and una is false, so f1.Serie and f1.Folio are never read;
        // with two or more invoices, serie and folio are passed as empty strings.
        bool una = c.Facturas.Count == 1;
        return PolizaConcepto.Armar(plantilla, f1?.Modulo,
            una ? f1.Serie : "", una ? f1.Folio : "", c.FinOpId, c.Cliente, c.Descripcion);
    }

    /// <summary>
    /// Arma los movimientos de la póliza del cobro según la configuración de partidas.
    /// </summary>
    /// <param name="partidas">La configuración de renglones <c>taPolizaCobros*</c>.</param>
    /// <param name="c">Los datos del cobro.</param>
    /// <returns>Los movimientos armados y el motivo si el cobro no es contabilizable.</returns>
    public static (List<Movimiento> Movimientos, string? Error) Armar(IEnumerable<Partida> partidas, Cobro c)
    {
        var movsAsiento = new List<Movimiento>();
        // Every movement that is not split per invoice carries the ids of all applied invoices.
        var aAplicados = c.Facturas.Select(f => f.DocumentId).ToList();
        var f1 = c.Facturas.FirstOrDefault();
        bool una = c.Facturas.Count == 1;
        decimal aTotalAplicado = c.Facturas.Sum(f => Cent(f.Pagado));
        // Example: a Total of 100.00 applied as 60.004 and 40.00 rounds to 60.00 + 40.00 and
        // leaves 0; a Total of 100.01 leaves 0.01.
        decimal nAnticipo = Cent(c.Total) - aTotalAplicado;

        if (c.Facturas.Count == 0)
            return (movsAsiento, "No se puede contabilizar un cobro sin facturas aplicadas (es un anticipo, no un cobro sobre factura).");
        // Any leftover of one cent or more is above this threshold, so only an exact cent match
        // goes on to build movements.
        if (Math.Abs(nAnticipo) > 0.005m)
            return (movsAsiento, $"El cobro no está aplicado en su totalidad: anticipo {nAnticipo} sin contabilizar (requirement-04-contabilidad-total.md párrafo 9).");

        // Each invoice VAT is rounded before summing, so invoice VAT of 1.004 and 2.004 gives 3.00 here.
        decimal totalIva = IvaDelPago(c.Facturas.Select(f => f.Iva));
        // On an error return the list already holds the movements from rules handled before the
        // failing one, so callers must check Error first.
        foreach (var p in partidas.OrderBy(p => p.Orden))
        {
            // Only -1 and 1 are accepted, the two values A uses to choose the debit or credit
            // side.
            if (p.TipoMovimiento is not (-1 or 1))
                return (movsAsiento, $"La partida {p.Orden} del cobro tiene un tipo de movimiento inválido ({p.TipoMovimiento}).");

            switch (p.Fuente)
            {
                case FuenteTotal:
                    A(p, c.Total, Concepto(p), aAplicados);
                    break;
                // FuenteTotal + 7 is 27, the same value as FuentePagadoFactura.
                case FuenteTotal + 7:
                    // With Concentrar, one movement gets the rounded applied total and all invoice
                    // ids; otherwise each invoice gets its own movement with its Pagado, concept
                    // fields taken from that invoice, and only its own id.
                    if (p.Concentrar) A(p, aTotalAplicado, Concepto(p), aAplicados);
                    else foreach (var f in c.Facturas)
                            A(p, f.Pagado, PolizaConcepto.Armar(p.Concepto, f.Modulo, f.Serie, f.Folio, f.DocumentId, f.Cliente, c.Descripcion), [f.DocumentId]);
                    break;
                case FuenteIva:
                    A(p, totalIva, Concepto(p), aAplicados);
                    break;
                case FuenteIvaNoAsignado:
                // These sources always book zero, which A drops when SuprimirCeros is set and
                // otherwise adds as an all-zero line.
                case FuenteAnticipo:
                case FuenteCambiaria:
                    A(p, 0m, Concepto(p), aAplicados);
                    break;
                default:
                    // An unknown source stops the whole build instead of skipping that rule.
                    return (movsAsiento, $"La partida {p.Orden} del cobro tiene una fuente de monto desconocida ({p.Fuente}); no se puede contabilizar con certeza.");
            }
        }

        return (movsAsiento, null);

        // Uses the first invoice's module and the payment's bank, with serie and folio filled only
        // for a single invoice.
        string? Concepto(Partida p) => PolizaConcepto.Armar(p.Concepto, f1?.Modulo, una ? f1.Serie : "", una ? f1.Folio : "", c.FinOpId, c.Banco, c.Descripcion);

        void A(Partida p, decimal importe, string? concepto, IReadOnlyList<long> facturas)
        {
            // Rounding happens before the zero test, so 0.004 counts as zero and can be
            // suppressed.
            importe = Cent(importe);
            if (importe == 0m && p.SuprimirCeros) return;
            // Example: an amount of 50.00 on a rule with TipoMovimiento -1 gives Debe 50.00 and
            // Haber 0; with 1 the two sides swap.
            movsAsiento.Add(new Movimiento(p.Orden, p.Cuenta, p.TipoMovimiento == -1 ? importe : 0m, p.TipoMovimiento == 1 ? importe : 0m, concepto, facturas));
        }
    }

    /// <summary>
    /// Separa la cuenta del renglón: lo de antes del <c>|</c> son los dígitos de la cuenta; lo de después
    /// es el alias de display. Sin alias, el dígito se muestra crudo.
    /// </summary>
    public static (string Digitos, string? Alias) ParsearCuenta(string? cuenta)
    {
        string raw = (cuenta ?? "").Trim();
        int pipe = raw.IndexOf('|');
        // Example: " '1102' | banco " yields digits 1102 and alias BANCO, with surrounding spaces
        // and quotes stripped from both parts.
        string digitos = (pipe < 0 ? raw : raw[..pipe]).Trim().Trim('"', '\'').Trim();
        string? alias = pipe < 0 ? null : raw[(pipe + 1)..].Trim().Trim('"', '\'').Trim().ToUpperInvariant();
        // Null input yields an empty digit string, and a pipe with nothing after it yields no
        // alias.
        return (digitos, string.IsNullOrEmpty(alias) ? null : alias);
    }

    /// <summary>Renglón del asiento: una partida de la configuración más su importe, concepto y signo.</summary>
    public sealed record Movimiento(int Orden, string Cuenta, decimal Debe, decimal Haber, string? Concepto, IReadOnlyList<long> Facturas);

    /// <summary>Una partida de la configuración <c>taPolizaCobros*</c>.</summary>
    public sealed record Partida(int Orden, int TipoMovimiento, string Cuenta, int Fuente, bool Concentrar, bool SuprimirCeros, string Concepto);

    /// <summary>Factura (o documento relacionado) al que se aplicó el cobro.</summary>
    public sealed record FacturaPagada(long DocumentId, string? Serie, string? Folio, string? Modulo, string? Cliente, decimal Pagado, decimal Iva);

    /// <summary>Cobro a contabilizar: total del cobro y facturas a las que se aplicó.</summary>
    public sealed record Cobro(long FinOpId, decimal Total, string? Banco, string? Cliente, string? Descripcion, IReadOnlyList<FacturaPagada> Facturas);
}
