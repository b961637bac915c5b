/*
 * Weekly stock snapshot a requisition request may carry; the API passes it through unread.
 */
namespace EnlaceComercialPro.Modulos.Compras.Servicios.Recetario;

public sealed class MenuStockSemana
{
}
