/*
 * Turns a customer payment operation into accounting entry lines. CobroAsync loads the payment
 * data and the invoices it paid into the input for the rules. ArmarAsync passes that input and the
 * definition's lines to PolizaCobroReglas.Generar, then resolves the ledger account for each
 * resulting movement. CuentaPolizaAsync handles full accounts and the bank and customer wildcards,
 * and ResolverCuentaCompaniaUnica accepts exactly one matching child account. All queries run on
 * the caller's connection and transaction, and configuration problems are raised as
 * PolizaConfiguracionException.
 */
using Microsoft.Data.SqlClient;
using EnlaceComercialPro.Modulos.Facturacion.Datos;
using EnlaceComercialPro.Services.Contabilidad;
using static EnlaceComercialPro.Services.PolizaDefinitionEngine;

namespace EnlaceComercialPro.Modulos.Facturacion.Servicios;

public static class PolizaCobroDefinicion {
    /// <summary>
    /// If no payment info is found, info is null and the Cobro gets null bank, customer and
    /// description. Non-null text is trimmed.
    /// </summary>
    public static async Task<(PolizaCobroReglas.Cobro Cobro,PolizaCobroDatos.CobroInfo Info)> CobroAsync(SqlConnection db,SqlTransaction tx,long finOpId,decimal total){
        var info = await PolizaCobroDatos.ObtenerCobroInfoAsync(db, tx, finOpId);
        var facturas = await PolizaCobroDatos.ObtenerFacturasPagadasAsync(db, tx, finOpId);
        return (new(finOpId, total, info?.Banco?.Trim(), info?.Cliente?.Trim(), info?.Descripcion?.Trim(), facturas), info);
    }

    public sealed record Resultado(List<Linea> Lineas, string ConceptoCabecera, string Entidad);
    public sealed record Linea(PolizaLinea Poliza, string Concepto, IReadOnlyList<long> Facturas);
    public static async Task<Resultado> ArmarAsync(SqlConnection db, SqlTransaction tx, long finOpId, int defId, decimal total, string plantilla) {
        var (cobro, info) = await CobroAsync(db, tx, finOpId, total);
        var partidas = await PolizaCobroDatos.ObtenerPartidasAsync(db, tx, defId);
        if (partidas.Count == 0)
            throw new PolizaConfiguracionException($"La definicion de cobro {defId} no tiene partidas.");
        var (movimientos, error) = PolizaCobroReglas.Generar(partidas, cobro);
        // Capitalizes the first character of the rules' message before raising it.
        if (error is not null) throw new PolizaConfiguracionException(char.ToUpper(error[0]) + error[1..]);
        // Keyed by the definition's account text, ignoring case, so "X" and "x" share one lookup
        // per call. Only account, name and catalog are reused; amounts come from each movement.
        var cache = new Dictionary<string, PolizaLinea>(StringComparer.OrdinalIgnoreCase);
        var lineas = new List<Linea>();
        foreach (var m in movimientos) {
            if(!cache.TryGetValue(m.Cuenta, out var displayBase)) {
                var cuentaContable = await CuentaPolizaAsync(db, tx, m.Cuenta, info, defId);
                var displayContable = await PolizaCobroDatos.ResolverCuentaContableAsync(db, cuentaContable, tx);
                displayBase = displayContable ?? throw new PolizaConfiguracionException($"Cuenta contable '{cuentaContable}' no existe en cuentash.");
                cache[m.Cuenta] = displayBase;
            }
            // TipoMovto is -1 only when Debe is positive, otherwise 1. For example, Debe 0 with
            // Haber 500 gives 1. Currency is always MXN.
            var display = new PolizaLinea { Cuenta = displayBase.Cuenta, NombreCta = displayBase.NombreCta, CatalogID = displayBase.CatalogID,
                Debe = m.Debe, Haber = m.Haber, TipoMovto = m.Debe > 0 ? -1 : 1, Moneda = "MXN" };
            lineas.Add(new(display, m.Concepto, m.Facturas));
        }
        // The entity falls back from bank to customer to an empty string.
        return new(lineas, PolizaCobroReglas.Plantilla(plantilla, cobro), cobro.Banco ?? cobro.Cliente ?? "");
    }

    private static async Task<string> CuentaPolizaAsync(SqlConnection db, SqlTransaction tx, string cuentaDef, PolizaCobroDatos.CobroInfo? info, int defId){
        // A null code means cuentaDef is a full account and is looked up as given.
        var (raiz, code) = WildcardPolizaCuenta.Split(cuentaDef);
        if (code is null) {
            var cuenta = await PolizaCobroDatos.ObtenerCuentaAsync(db, tx, raiz);
            return cuenta ?? throw new PolizaConfiguracionException($"Cuenta contable '{raiz}' (partida {defId}) no existe en cuentash.");
        }
        if (code == WildcardPolizaCuenta.Banco) {
            var segmento = info?.SegmentoBanco ?? "";
            // A missing or empty bank segment is rejected before any child accounts are queried.
            if (segmento == "") throw new PolizaConfiguracionException($"El banco '{info?.Banco}' no tiene cuenta contable configurada.");
            var cuentas = await PolizaCobroDatos.ObtenerCuentasHijasBancoAsync(db, tx, raiz, segmento);
            return ResolverCuentaCompaniaUnica(cuentas, $"del banco '{info?.Banco}' (prefijo {segmento}) en la cuenta distinta '{raiz}'");
        }
        if (code == WildcardPolizaCuenta.ClientesCxc) {
            var segmento = info?.SegmentoCliente ?? "";
            // A customer with no segment falls back to the customer's default account, passing 0
            // when there is no customer id.
            if (segmento != "") {
                var cuentas = await PolizaCobroDatos.ObtenerCuentasHijasBancoAsync(db, tx, raiz, segmento);
                return ResolverCuentaCompaniaUnica(cuentas, $"del cliente '{info?.Cliente}' (prefijo {segmento}) en la cuenta distinta '{raiz}'");
            }
            return await PolizaCobroDatos.ObtenerCuentaPorDefectoClienteAsync(db, info?.ClienteId ?? 0, info?.Cliente, info?.ClienteRfc, 0, raiz, tx);
        }
        // Any other wildcard code is refused for payment definitions.
        throw new PolizaConfiguracionException($"La definicion de cobro {defId} usa el comodin {cuentaDef}, pero el concepto de cobro no admite SubCuentas. Use una cuenta completa.");
    }

    /// <summary>
    /// Zero matches and several matches both fail. With seven matches, the message reports 7 and
    /// lists only the first five.
    /// </summary>
    private static string ResolverCuentaCompaniaUnica(List<string> cuentas, string que) => cuentas.Count switch {
        0 => throw new PolizaConfiguracionException($"No hay cuentas contables {que}."),
        1 => cuentas[0],
        _ => throw new PolizaConfiguracionException($"Hay {cuentas.Count} cuentas {que}: {string.Join(", ", cuentas.Take(5))}. Ajusta el prefijo de la cuenta."),
    };
}
