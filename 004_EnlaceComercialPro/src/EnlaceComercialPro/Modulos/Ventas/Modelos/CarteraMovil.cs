using System.Collections.Generic;

namespace EnlaceComercialPro.Modulos.Ventas.Modelos;

/// <summary>
/// Cartera de clientes para Ventas Móvil, con indicador de filtrado y totales de clientes
/// y de vencidos.
/// </summary>
public sealed record CarteraMovil(
    List<object> Clientes,
    bool CarteraFiltrada,
    int TotalClientes,
    int TotalVencidos);
