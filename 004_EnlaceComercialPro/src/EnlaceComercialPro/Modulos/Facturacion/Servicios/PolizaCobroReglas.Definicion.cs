/*
 * The rules PolizaCobroDefinicion calls, under the names it uses, joined to the members of this
 * class that do that work: the entry lines of a payment (Armar) and the header text (ConceptoCabecera).
 */
namespace EnlaceComercialPro.Modulos.Facturacion.Servicios;

public static partial class PolizaCobroReglas
{
    public static (List<Movimiento> Movimientos, string? Error) Generar(IEnumerable<Partida> partidas, Cobro c) => Armar(partidas, c);

    public static string Plantilla(string plantilla, Cobro c) => ConceptoCabecera(plantilla, c);
}
