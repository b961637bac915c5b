using System.Collections.Generic;

namespace EnlaceComercialPro.Modulos.Ventas.Modelos;

/// <summary>
/// Ficha de un cliente para el módulo Ventas Móvil: límite, saldo, vencido, días de crédito,
/// facturas y plantas.
/// </summary>
public sealed record FichaClienteMovil(
    object Cliente,
    decimal Limite,
    decimal Saldo,
    decimal Vencido,
    int DiasCredito,
    IEnumerable<object> Facturas,
    IEnumerable<string> Plantas);
