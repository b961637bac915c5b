/*
 * Turns raw recipe and purchase data into costs without touching storage or the network. Clave and
 * Unidad first reduce names and units to canonical keys. Factor maps a recipe unit onto the unit a
 * price is quoted in, ResolverPrecio picks one price per ingredient, and CostoLinea multiplies
 * quantity, factor and price into a line that Totalizar sums and divides by the yield. Escalar,
 * CantidadCompra and CantidadCompraNeta handle the purchasing side: they scale recipe quantities
 * and round what must be bought up to whole presentations. All inputs are passed in, and the only
 * shared data are two read-only lookup tables.
 */
using System.Text;

namespace SynoBex.Modulos.Compras.Servicios.Recetario
{
    /// <summary>
    /// Lógica pura del cálculo de costos de recetas estandarizadas, con el costeo propio de
    /// Enlace: el precio del insumo en la presentación en que se compra.
    ///
    /// No toca la base de datos ni el servicio HTTP: solo aritmética y reglas, para poder
    /// probarla sin ninguna infraestructura.
    ///
    /// Costeo: el precio base sale de la lista del proveedor, de la última compra o de una
    /// cotización, y se lleva a la unidad de uso de la receta con el factor de
    /// <see cref="Factor"/>.
    ///
    /// Las conversiones estimadas (kg↔pza a partir de un peso por pieza promedio) salen marcadas
    /// como estimadas: son aproximaciones para orientar, no costos exactos.
    /// </summary>
    public static partial class RecetarioCalculo {

        /// <summary>Porciones que rinde una receta cuando no se dice otra cosa.</summary>
        public const int RendimientoDefault = 100;

        /// <summary>
        /// Forma canónica de un nombre de ingrediente para empatar el mismo insumo escrito de
        /// distintas formas: mayúsculas, espacios dobles y acentos varían de una captura a otra.
        /// </summary>
        public static string Clave(string nombre) {
            // Null becomes an empty string, so the result is never null; for example "  Jitomate
            // Saladét " ends up as "jitomate saladet".
            string n = (nombre ?? "").Trim().ToLowerInvariant();
            StringBuilder sinAcento = new StringBuilder(n.Length);
            // FormD splits each accented letter into its base letter plus a combining mark, so
            // dropping the NonSpacingMark characters removes accents (é → e, ñ → n).
            foreach (char c in n.Normalize(NormalizationForm.FormD)) {
                if (Char.GetUnicodeCategory(c) != System.Globalization.UnicodeCategory.NonSpacingMark) sinAcento.Append(c);
            }
            // Recomposing with FormC and collapsing every whitespace run, tabs included, into one
            // space makes keys from differently typed captures compare equal.
            return System.Text.RegularExpressions.Regex.Replace(
                sinAcento.ToString().Normalize(NormalizationForm.FormC), @"\s+", " ");
        }

        /// <summary>
        /// Clave de unidad canónica, en mayúsculas y sin espacios: "kg. " → "KG", "Pza" →
        /// "PZA", "Litro" → "L". Sin unidad → null.
        /// </summary>
        public static string? Unidad(string? u) {
            // Dots are removed before the lookup, so "kg." and "Kg" both reach the switch as "KG";
            // an input made only of spaces and dots yields null.
            string x = (u ?? "").Trim().Replace(".", "").ToUpperInvariant();
            if (x.Length == 0) return null;
            // Canónica por pares conocidos: gramo, kilo, litro, pieza…
            switch (x) {
                case "GR": case "GRS": case "GRAMO": case "GRAMOS": return "GR";
                case "KG": case "KGS": case "KILO": case "KILOS":
                case "KILOGRAMO": case "KILOGRAMOS": return "KG";
                case "ML": return "ML";
                case "L": case "LT": case "LTS": case "LITRO": case "LITROS": return "L";
                case "PZA": case "PZS": case "PIEZA": case "PIEZAS": return "PZA";
                case "PAQ": case "PQT": case "PQTS": return "PAQ";
                case "LATA": case "LATAS": return "LATA";
                case "CAJA": case "CAJAS": return "CAJA";
                case "BOLSA": case "BOLSAS": return "BOLSA";
                case "TARRO": case "TARROS": return "TARRO";
                case "BOTE": case "BOTES": return "BOTE";
                case "ROLLO": case "ROLLOS": return "ROLLO";
                case "CAJILLA": case "CAJILLAS": return "CAJILLA";
                case "BOTELLA": case "BOTELLAS": return "BOTELLA";
                case "FRASCO": case "FRASCOS": return "FRASCO";
                case "PORCION": case "PORCIONES": return "PORCION";
            }
            // Lo que no es un par conocido se devuelve tal cual, ya en mayúsculas, recortado a
            // 18 caracteres.
            return x.Length <= 18 ? x : x.Substring(0, 18);
        }

        /// <summary>
        /// Factor de conversión de la unidad de uso de la receta a la unidad del precio, para
        /// aterrizar el precio en el costo de la porción: precio por unidad de precio × factor =
        /// costo por unidad de receta. Sin conversión posible devuelve null.
        /// </summary>
        public static decimal? Factor(string? unidad, string? unidadPrecio,
                IReadOnlyDictionary<string, (decimal Valor, bool Estimado)>? equivalencias,
                out bool estimado) {
            estimado = false;
            // A line with no recognizable unit is assumed to already be in the price unit, which
            // makes the next check return factor 1.
            string? u = Unidad(unidad) ?? unidadPrecio;
            // Same unit on both sides needs no conversion and is never marked as estimated.
            if (u == unidadPrecio) return 1m;
            // Equivalences are keyed by the recipe unit and give price units per recipe unit; for
            // example {"GR": (0.001, false)} with a price of 20 per KG costs a gram at 0.02. A
            // value of zero or below is ignored and falls through to the later rules.
            if (equivalencias != null && equivalencias.TryGetValue(u, out var eq) && eq.Valor > 0) {
                estimado = eq.Estimado;        // la equivalencia dice si es un dato estimado
                return eq.Valor;
            }
            // Sin dato propio del insumo, litro y kilo se toman como equivalentes.
            if ((u == "L" && unidadPrecio == "KG") || (u == "KG" && unidadPrecio == "L")) {
                // This fallback only applies when no equivalence exists, so an ingredient-specific
                // entry always takes precedence over it.
                estimado = true;                // unidades distintas sin calibrar: orden de magnitud
                return 1m;
            }
            return null;
        }

        /// <summary>
        /// Precio por unidad de precio de un insumo, con su rastro de origen. Prioridad: lista
        /// de precios del proveedor → precio de la última compra → cotización. La lista y la
        /// compra necesitan factor de presentación; sin él, el insumo queda marcado con
        /// <see cref="PrecioInsumo.FaltaPresentacion"/> y solo la cotización puede darle precio.
        /// </summary>
        public static PrecioInsumo ResolverPrecio(
                decimal? factorCompra, decimal? precioLista, string? proveedorLista,
                decimal? ultimaCompra, string? proveedorCompra,
                decimal? cotizacion, string? proveedorCot, bool cotRevisar) {
            // Hay precio de lista o de compra, pero sin factor de presentación no se puede
            // llevar a la unidad de precio.
            bool faltaPresentacion = (precioLista > 0 || ultimaCompra > 0)
                && (factorCompra is null || factorCompra <= 0);
            // When the factor is missing, list and purchase prices are skipped entirely, because
            // dividing by a null or zero factor cannot produce a price.
            if (!faltaPresentacion) {
                if (precioLista is > 0) {
                    // The list price is for a whole presentation; dividing by the factor brings it
                    // to the price unit, for example 240 per box of 12 gives 20.
                    return new PrecioInsumo {
                        Precio = Math.Round(precioLista.Value / factorCompra!.Value, 6),
                        Fuente = "lista", Proveedor = proveedorLista,
                    };
                }
                // Sin lista, el precio de la última compra.
                if (ultimaCompra is > 0) {
                    // Reached only when there is no positive list price; it uses the same factor
                    // division as the list price.
                    return new PrecioInsumo {
                        Precio = Math.Round(ultimaCompra.Value / factorCompra!.Value, 6),
                        Fuente = "compra", Proveedor = proveedorCompra,
                    };
                }
            }
            // Sin lista ni compra utilizables, la cotización capturada para el producto.
            if (cotizacion is > 0) {
                // A quote is used as-is, with no factor division. It also carries
                // FaltaPresentacion, so a caller can see that a list or purchase price existed but
                // could not be used.
                return new PrecioInsumo {
                    Precio = cotizacion, Fuente = "cotización",
                    Proveedor = proveedorCot, Revisar = cotRevisar,
                    FaltaPresentacion = faltaPresentacion,
                };
            }
            // With no usable source, Precio stays null; CostoLinea then reports the line as having
            // no price.
            return new PrecioInsumo { FaltaPresentacion = faltaPresentacion };
        }

        /// <summary>
        /// Costo de una línea de la receta a partir de la cantidad en su unidad, el factor y el
        /// precio por unidad de precio. Pure: no toca la base, así que se prueba sin nada.
        /// </summary>
        public static LineaCosto CostoLinea(
                decimal cantidad, string? unidad, string unidadPrecio,
                IReadOnlyDictionary<string, (decimal Valor, bool Estimado)>? equivalencias,
                PrecioInsumo precio) {
            // The factor is computed before the quantity check so that even a zero-quantity line
            // reports whether its unit can be converted.
            decimal? factor = Factor(unidad, unidadPrecio, equivalencias, out bool estimado);
            // A zero or negative quantity gets no Importe, so Totalizar counts it as missing
            // rather than as zero cost.
            if (cantidad <= 0)
                return new LineaCosto { Cantidad = 0, Unidad = Unidad(unidad),
                    SinCantidad = true, SinPrecio = precio.Precio is null,
                    SinConversion = factor is null };
            // La conversión ausente va antes que el precio ausente; la línea sin conversión
            // avisa también si le falta precio.
            if (factor is null)
                return new LineaCosto { Cantidad = cantidad, Unidad = Unidad(unidad),
                    SinConversion = true, SinPrecio = precio.Precio is null };
            // This line has a conversion but no price, so it still carries the estimated flag from
            // Factor.
            if (precio.Precio is null)
                return new LineaCosto { Cantidad = cantidad, Unidad = Unidad(unidad),
                    SinPrecio = true, Estimado = estimado };
            // Example: a price of 20 per KG with a recipe line of 0.35 KG gives factor 1, unitario
            // 20 and Importe 7.0000. The unit cost and the amount are each rounded to 4 decimals
            // from the unrounded product.
            decimal unitario = precio.Precio.Value * factor.Value;
            return new LineaCosto {
                Cantidad = cantidad,
                Unidad = Unidad(unidad),
                PrecioUnidad = Math.Round(unitario, 4),
                Importe = Math.Round(cantidad * unitario, 4),
                Estimado = estimado,
                Revisar = precio.Revisar,
            };
        }

        /// <summary>
        /// Roll-up de las líneas de la receta: total, divisor entre el rendimiento en
        /// porciones, y contadores de las líneas sin costo completo. Pure.
        /// </summary>
        public static CostoReceta Totalizar(IReadOnlyList<LineaCosto> lineas, int rendimiento) {
            // Lines without an Importe add nothing to the total; they are counted in Faltantes
            // instead.
            decimal total = lineas.Sum(l => l.Importe ?? 0);
            // The per-portion cost is divided from the unrounded total. For example, a total of
            // 1234.5678 over 100 portions gives Total 1234.57 and PorPorcion 12.3457. With a yield
            // of zero or less, PorPorcion is null.
            return new CostoReceta {
                Total = Math.Round(total, 2),
                PorPorcion = rendimiento > 0 ? Math.Round(total / rendimiento, 4) : null,
                Lineas = lineas.Count,
                Faltantes = lineas.Count(l => l.Importe is null),
                Estimados = lineas.Count(l => l.Importe is not null && l.Estimado),
                Revisar = lineas.Count(l => l.Importe is not null && l.Revisar),
            };
        }

        /// <summary>
        /// Unidades de presentación con las que una cotización necesita decir su contenido
        /// en la descripción.
        /// </summary>
        private static readonly HashSet<string> UnidadesDudosas =
            new HashSet<string>(StringComparer.OrdinalIgnoreCase);

        /// <summary>
        /// Una cotización es dudosa cuando viene en una unidad de presentación y su
        /// descripción no dice el contenido.
        /// </summary>
        public static bool CotizacionDudosa(string? unidadOrigen, string? descripcion) {
            // The unit is canonicalized before the set lookup, so "Cajas." and "CAJA" match the
            // same entry.
            string? u = Unidad(unidadOrigen);
            if (u == null || !UnidadesDudosas.Contains(u)) return false;
            // Only a lowercase 'x' in the description counts as stating the content; a null
            // description counts as stating nothing.
            return !(descripcion ?? "").Contains('x');
        }

        /// <summary>
        /// Unidad de precio de una cotización a partir de las unidades de sus renglones: si
        /// alguno está marcado como principal, solo cuentan esos. Gana la unidad más frecuente
        /// y, a igual frecuencia, KG. Sin ninguna unidad reconocible, KG. Pure.
        /// </summary>
        public static string UnidadPrecioDe(IEnumerable<(string? Unidad, bool Principal)> renglones) {
            // Rows whose unit does not canonicalize, such as blank units, are discarded before any
            // counting.
            var validos = renglones
                .Select(r => (Unidad: Unidad(r.Unidad), r.Principal))
                .Where(r => r.Unidad != null)
                .ToList();
            IEnumerable<(string? Unidad, bool Principal)> candidatos =
                validos.Any(r => r.Principal) ? validos.Where(r => r.Principal) : validos;
            // GroupBy keeps first-appearance order and the sort is stable, so ties go to KG and
            // otherwise to the unit seen first. For example, PZA, L, L, PZA gives PZA.
            return candidatos
                .GroupBy(r => r.Unidad)
                .OrderByDescending(g => g.Count())
                .ThenBy(g => g.Key != "KG" ? 1 : 0)
                .FirstOrDefault()?.Key ?? "KG";
        }

        /// <summary>Cantidad en unidades de compra que cubre una cantidad en unidad de
        /// precio, redondeada hacia arriba: a milésimas cuando se compra en la misma unidad
        /// (factor 1) y a unidades enteras cuando se compra por presentación. Pure.</summary>
        public static decimal CantidadCompra(decimal cantidadUnidadPrecio, decimal factorCompra) {
            // Nothing to cover, or a non-positive factor, yields zero instead of a division by
            // zero.
            if (cantidadUnidadPrecio <= 0) return 0;
            if (factorCompra <= 0) return 0;
            decimal c = cantidadUnidadPrecio / factorCompra;
            // Rounding to 6 decimals before the ceiling absorbs division residue that would
            // otherwise push an exact amount up one step. With factor 1, 2.3451 becomes 2.346;
            // with factor 12, a need of 30 becomes 3 presentations.
            return factorCompra == 1m
                ? Math.Ceiling(Math.Round(c * 1000, 6)) / 1000m
                : Math.Ceiling(Math.Round(c, 6));
        }

        /// <summary>
        /// Cantidad a comprar descontando la existencia en mano: la existencia, en unidades
        /// de compra, se lleva a la unidad de precio y se resta de lo que pide la receta; lo
        /// que falte se redondea como en <see cref="CantidadCompra"/>. Pure.
        /// </summary>
        public static decimal CantidadCompraNeta(
                decimal cantidadUnidadPrecio, decimal factorCompra,
                decimal existenciaUnidadesCompra) {
            // Negative stock is treated as none. Example: 2 boxes of 12 on hand cover 24, a need
            // of 30 leaves 6, and 6 / 12 = 0.5 rounds up to 1 box.
            decimal aplicadoUp = Math.Max(0m, existenciaUnidadesCompra) * factorCompra;
            return CantidadCompra(
                Math.Max(0m, cantidadUnidadPrecio - aplicadoUp), factorCompra);
        }

        /// <summary>Cantidad de una receta escalada a las porciones que se van a preparar:
        /// cantidad_receta × porciones / rendimiento. Sin rendimiento o sin porciones da
        /// cero. Pure.</summary>
        public static decimal Escalar(decimal cantidadReceta, int porciones, int rendimiento) {
            // Example: 2.5 KG in a recipe yielding 100 portions, scaled to 250 portions, gives
            // 6.25 KG. The result is not rounded.
            if (rendimiento <= 0) return 0m;
            if (porciones <= 0) return 0m;
            return (cantidadReceta * porciones) / rendimiento;
        }

        /// <summary>
        /// Factor ESTIMADO entre pieza y kilogramo desde el peso por pieza: receta en piezas
        /// con precio por kg → kg por pieza; receta en kg con precio por pieza → piezas por kg.
        /// Solo entre esas dos unidades; sin peso no hay estimado. Pure.
        /// </summary>
        public static decimal? FactorDesdeKgPorPieza(
                string unidadUso, string unidadPrecio, decimal kgPorPieza) {
            // Units are compared literally, so callers must pass keys already canonicalized by
            // Unidad. Example: 0.25 kg per piece gives 0.25 for PZA→KG and 4 for KG→PZA.
            if (kgPorPieza <= 0) return null;
            if (unidadUso == "PZA" && unidadPrecio == "KG")
                return Math.Round(kgPorPieza, 6);
            if (unidadUso == "KG" && unidadPrecio == "PZA")
                return Math.Round(decimal.One / kgPorPieza, 6);
            return null;
        }

        /// <summary>Peso estimado, en kg, de una pieza de los insumos que se compran por
        /// pieza.</summary>
        public static readonly IReadOnlyDictionary<string, decimal> KgPorPiezaEstimado =
            new Dictionary<string, decimal>();

        /// <summary>
        /// Chosen price per price unit and where it came from, as built by ResolverPrecio. Revisar
        /// is set only when the price comes from a quote.
        /// </summary>
        public sealed class PrecioInsumo {
            public decimal? Precio { get; init; }
            /// <summary>lista · compra · cotización — de dónde salió el precio.</summary>
            public string? Fuente { get; init; }
            public string? Proveedor { get; init; }
            public bool Revisar { get; init; }
            /// <summary>El insumo tiene precio de lista o de compra pero le falta el factor de
            /// presentación, así que ese precio no se usa.</summary>
            public bool FaltaPresentacion { get; init; }
        }

        /// <summary>
        /// Costed recipe line. Importe and PrecioUnidad are set only when quantity, conversion and
        /// price are all present; the Sin* flags say which of these was missing.
        /// </summary>
        public sealed class LineaCosto {
            public decimal Cantidad { get; init; }
            public string? Unidad { get; init; }
            public decimal? Importe { get; init; }
            public decimal? PrecioUnidad { get; init; }
            public bool SinPrecio { get; init; }
            public bool SinCantidad { get; init; }
            public bool SinConversion { get; init; }
            public bool Estimado { get; init; }
            public bool Revisar { get; init; }
        }

        /// <summary>
        /// Recipe totals. Faltantes counts lines without an Importe, while Estimados and Revisar
        /// count only lines that were costed.
        /// </summary>
        public sealed class CostoReceta {
            public decimal Total { get; init; }
            public decimal? PorPorcion { get; init; }
            public int Lineas { get; init; }
            public int Faltantes { get; init; }
            public int Estimados { get; init; }
            public int Revisar { get; init; }
        }
    }
}
